Imports NbxSwitch
Imports SollaRio

''' <summary>Runs the phone switch stand-in at 127.0.0.2 for the SerialSource tests.</summary>
Public Class SwitchFixture
    Implements IDisposable
    ''' <summary>
    ''' One switch serves every test in SerialSourceTests through IClassFixture. It is started once
    ''' when the fixture is made and stopped in Dispose after the class's last test, so its data
    ''' carries over between tests and each test's constructor must reset it.
    ''' </summary>
    Public ReadOnly Switch As New PhoneSwitch
    Public Sub New()
        Switch.Start()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Switch.Stop()
    End Sub
End Class

''' <summary>
''' xUnit runs the classes of one named collection one after another, never in parallel. These tests
''' therefore never share the switch, the archive file or open windows with the other "Windows"
''' classes at the same time.
''' </summary>
<Collection("Windows")>
Public Class SerialSourceTests
    Implements IClassFixture(Of SwitchFixture)
    Implements IDisposable

    ''' <summary>
    ''' The same fixed path is used by every source. Dispose deletes it after each test, so every
    ''' test starts without an archive file, whatever an earlier test left there.
    ''' </summary>
    Private Const Archive As String = "c:\nbxcalldata.dat"
    Private ReadOnly nbx As PhoneSwitch
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so this list holds only the Status
    ''' events raised during the current test.
    ''' </summary>
    Private ReadOnly statuses As New List(Of String)
    ''' <summary>
    ''' A GUID in "N" form (32 hex digits, no dashes) makes the folder name unique per test. The
    ''' trailing slash means the path handed to GetMessages already ends in a separator.
    ''' </summary>
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath, "voicemail" & Guid.NewGuid.ToString("N")) & "/"

    ''' <summary>
    ''' Puts the shared switch back to a known state before each test: the newer firmware, admin
    ''' password "password", daylight saving on, and no account codes, users, calls or mailboxes.
    ''' Tests then change these fields to steer the switch.
    ''' </summary>
    Public Sub New(ByVal fixture As SwitchFixture)
        nbx = fixture.Switch
        nbx.Firmware = "R6.0.13"
        nbx.AdminPassword = "password"
        nbx.DaylightSaving = True
        nbx.AccountCodes.Clear()
        nbx.Users.Clear()
        nbx.Calls.Clear()
        nbx.Mailboxes.Clear()
        ' All 100 slots, 0 to 99, are blanked with empty strings rather than left Nothing, because
        ' the speed-dial test compares slots it never set.
        For slot As Integer = 0 To 99
            nbx.SpeedDials(slot) = New SpeedDial With {.Number = "", .AccountCode = "", .Comment = ""}
        Next
        IO.Directory.CreateDirectory(folder)
    End Sub

    ''' <summary>
    ''' File.Delete does not throw when the archive was never written. The folder is deleted
    ''' together with everything GetMessages saved into it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(Archive)
        IO.Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' The third argument matches the AdminPassword set in the constructor. A test that changes
    ''' AdminPassword afterwards therefore makes this source's requests fail.
    ''' </summary>
    Private Function Connect(Optional ByVal address As String = "127.0.0.2") As SerialSource
        Dim source As New SerialSource(address, "billing", "password")
        ' Each status is stored as the code's text and the message joined by one space. An empty
        ' message leaves a trailing space, as in "MSGALLDELETED ".
        AddHandler source.Status, Sub(code, text) statuses.Add(code.ToString & " " & text)
        Return source
    End Function

    <Fact>
    Public Sub VersionAndSerialComeFromEitherFirmwaresPages()
        Dim source As SerialSource = Connect()
        Assert.Equal("R6.0.13", source.Version)
        Assert.Equal("0123456789", source.GetSerial)
        ' With the older firmware the version changes but the same serial is still expected, so
        ' the pages of both firmware versions must yield it.
        nbx.Firmware = "R5.1.4"
        source = Connect()
        Assert.Equal("R5.1.4", source.Version)
        Assert.Equal("0123456789", source.GetSerial)
        ' The source already made keeps its own password. After the switch's password changes,
        ' GetSerial returns an empty string and leaves a bad response for GetLastError, so each
        ' GetSerial call goes back to the switch.
        nbx.AdminPassword = "changed"
        Assert.Equal("", source.GetSerial)
        Assert.Equal(SerialSource.NBXError.NBXERROR_NBXBADRESPONSE, source.GetLastError)
    End Sub

    <Fact>
    Public Sub SettingTheTimeChangesTheSwitchClock()
        ' The switch clock is compared down to the minute only. Daylight saving is expected to
        ' stay on after the time is set.
        Connect().Time = New Date(2024, 7, 15, 15, 30, 0)
        Assert.Equal({2024, 7, 15, 15, 30}, {nbx.Clock.Year, nbx.Clock.Month, nbx.Clock.Day, nbx.Clock.Hour, nbx.Clock.Minute})
        Assert.True(nbx.DaylightSaving)
        ' A source made with only an address returns Date's default value instead of throwing.
        Assert.Equal(New Date, New SerialSource("127.0.0.2").Time)
        Dim source As SerialSource = Connect()
        ' Even with the billing credentials, reading Time is expected to give the default value
        ' and to leave a bad response for GetLastError.
        Assert.Equal(New Date, source.Time)
        Assert.Equal(SerialSource.NBXError.NBXERROR_NBXBADRESPONSE, source.GetLastError)
    End Sub

    <Fact>
    Public Sub AccountCodesAreReadFoundAndReplaced()
        nbx.AccountCodes.Add(New AccountCode With {.Code = "1001", .Name = "Sales", .Description = "Sales calls", .IsPublic = True})
        nbx.AccountCodes.Add(New AccountCode With {.Code = "2002", .Name = "Legal", .Description = "Counsel", .IsPublic = False})
        Dim source As SerialSource = Connect()
        ' GetAccountCodes fills AccountCodes, which is indexed by the code string. isPublic comes
        ' back as a Boolean for both the public and the private code.
        Assert.Equal(SerialSource.NBXError.NBXERROR_OK, source.GetAccountCodes)
        Assert.Equal({"Sales", "Sales calls", "True"}, {source.AccountCodes("1001").Name, source.AccountCodes("1001").Description, source.AccountCodes("1001").isPublic.ToString})
        Assert.False(source.AccountCodes("2002").isPublic)

        Dim codes As SerialSource.AccountCodeType() = {New SerialSource.AccountCodeType With {.Code = "3003", .Name = "Field work", .Description = "On site", .isPublic = True},
                                                      New SerialSource.AccountCodeType With {.Code = "4004", .Name = "Internal", .Description = "Staff", .isPublic = False}}
        ' UpdateAccountCodes replaces the switch's whole list. Afterwards only the two new codes
        ' remain, in the order given.
        Assert.Equal(SerialSource.NBXError.NBXERROR_OK, source.UpdateAccountCodes(codes))
        Assert.Equal({"3003 Field work On site True", "4004 Internal Staff False"}, nbx.AccountCodes.Select(Function(c) String.Join(" ", c.Code, c.Name, c.Description, c.IsPublic)))
        ' Each code produces one upload status carrying the share sent so far: with two codes, the
        ' first gives 50 and the second 100.
        Assert.Equal({"ACCTCODEUPLOADED 50", "ACCTCODEUPLOADED 100"}, statuses)
    End Sub

    <Fact>
    Public Sub AccountCodesNeedAddressPasswordAndRecords()
        ' With no admin password, the call reports that more information is needed.
        Assert.Equal(SerialSource.NBXError.NBXERROR_NEEDMOREINFO, New SerialSource("127.0.0.2").GetAccountCodes)
        ' The constructor emptied the switch's codes, so a good login with nothing to read gives
        ' NORECORDS rather than OK.
        Assert.Equal(SerialSource.NBXError.NBXERROR_NORECORDS, Connect().GetAccountCodes)
        nbx.AdminPassword = "changed"
        Assert.Equal(SerialSource.NBXError.NBXERROR_NBXBADRESPONSE, Connect().GetAccountCodes)
        Dim absent As New SerialSource() With {.Address = "127.0.0.9", .AdminPassword = "password"}
        ' An address where no switch answers is also reported as a bad response here. GetMessages
        ' reports NOCONNECT for the same case.
        Assert.Equal(SerialSource.NBXError.NBXERROR_NBXBADRESPONSE, absent.GetAccountCodes)
    End Sub

    <Fact>
    Public Sub SpeedDialsAreReadWithAndWithoutAccountCodeAndAllHundredSet()
        nbx.SpeedDials(0) = New SpeedDial With {.Number = "5551234", .AccountCode = "", .Comment = "Front desk"}
        nbx.SpeedDials(1) = New SpeedDial With {.Number = "5559876", .AccountCode = "1001", .Comment = "Field office"}
        Dim source As SerialSource = Connect()
        Assert.Equal(SerialSource.NBXError.NBXERROR_OK, source.GetSpeedDials)
        ' A slot without an account code comes back as an empty string, and each slot keeps its
        ' index from the switch.
        Assert.Equal({"5551234", "", "Front desk"}, {source.SpeedDials(0).Number, source.SpeedDials(0).AccountCode, source.SpeedDials(0).Comment})
        Assert.Equal({"5559876", "1001", "Field office"}, {source.SpeedDials(1).Number, source.SpeedDials(1).AccountCode, source.SpeedDials(1).Comment})

        ' This declares 100 elements, 0 to 99. Only element 2 is filled; the other 99 stay
        ' Nothing.
        Dim dials(99) As SerialSource.SpeedDialType
        dials(2) = New SerialSource.SpeedDialType With {.Number = "5550100", .AccountCode = "2002", .Comment = "Night line"}
        Assert.Equal(SerialSource.NBXError.NBXERROR_OK, source.SetSpeedDials(dials))
        Assert.Equal({"5550100", "2002", "Night line"}, {nbx.SpeedDials(2).Number, nbx.SpeedDials(2).AccountCode, nbx.SpeedDials(2).Comment})
        ' Slot 0 held a number before the upload and its element was left unset, so SetSpeedDials
        ' is expected to blank that slot too.
        Assert.Equal("", nbx.SpeedDials(0).Number)
        ' Each slot produces one status, so with 100 slots the last status carries 100.
        Assert.Equal(100, statuses.Count)
        Assert.Equal("SPDDIALUPLOADED 100", statuses.Last)
    End Sub

    <Fact>
    Public Sub UsersComeThroughTheFirstAccessModeOrElseTheSecond()
        ' An empty user list still gives OK, whereas GetAccountCodes gives NORECORDS when there is
        ' nothing to read.
        Assert.Equal(SerialSource.NBXError.NBXERROR_OK, Connect().GetUsers)
        nbx.Users.Add(New User With {.Extension = "1001", .DeviceName = "Phone 1001", .FirstName = "Pat", .LastName = "Lee"})
        nbx.Users.Add(New User With {.Extension = "1002", .DeviceName = "Phone 1002", .FirstName = "Sam", .LastName = "Ray"})
        Dim source As SerialSource = Connect()
        Assert.Equal(SerialSource.NBXError.NBXERROR_OK, source.GetUsers)
        Assert.Equal({"1002", "Phone 1002", "Sam"}, {source.Users("Ray").Extension, source.Users("Ray").DeviceName, source.Users("Ray").FirstName})
        ' The older firmware sends GetUsers through its second access mode. That mode must return
        ' the same two users, indexed by last name, with the same fields.
        nbx.Firmware = "R5.1.4"
        source = Connect()
        Assert.Equal(SerialSource.NBXError.NBXERROR_OK, source.GetUsers)
        Assert.Equal(2, source.Users.Length)
        Assert.Equal({"1002", "Phone 1002", "Sam"}, {source.Users("Ray").Extension, source.Users("Ray").DeviceName, source.Users("Ray").FirstName})
    End Sub

    <Fact>
    Public Sub CallDataIsReadAndArchivedAndNeedsTheBillingPassword()
        ' No calls since yesterday gives NOCALLDATA. A source without the password gives
        ' NEEDMOREINFO.
        Assert.Equal(SerialSource.NBXError.NBXERROR_NOCALLDATA, Connect().GetCallData(Today.AddDays(-1)))
        Assert.Equal(SerialSource.NBXError.NBXERROR_NEEDMOREINFO, New SerialSource("127.0.0.2").GetCallData(Today))
        ' Without an archive file, GetCallArchive with no argument reports WOULDINITIALIZE.
        ' Passing True, as further on, lets the call go ahead.
        Assert.Equal(SerialSource.NBXError.NBXERROR_WOULDINITIALIZE, Connect().GetCallArchive())

        nbx.Calls.Add(New CallRecord With {.Start = Today, .Type = 1, .Extension = "1002", .Name = "Sam Ray", .AccountCode = "", .Destination = "1002", .Seconds = 12, .Party = "5559876"})
        nbx.Calls.Add(New CallRecord With {.Start = Today.AddDays(-3).AddHours(16).AddMinutes(5), .Type = 2, .Extension = "1001", .Name = "Pat Lee", .AccountCode = "4004", .Destination = "95551234", .Seconds = 65, .Party = "5551234"})
        Dim source As SerialSource = Connect()
        ' The records are expected oldest first, although the switch's list holds today's call
        ' before the older one. An empty account code leaves two spaces in the joined line.
        Assert.Equal(SerialSource.NBXError.NBXERROR_OK, source.GetCallData(Today.AddDays(-5)))
        Assert.Equal({Today.AddDays(-3).ToString("yyyy-MM-dd") & " 16:05 2 1001 Pat Lee 4004 95551234 65 5551234", Today.ToString("yyyy-MM-dd") & " 00:00 1 1002 Sam Ray  1002 12 5559876"},
                     DirectCast(source.CallData, SerialSource.CallDataType()).Select(Function(c) String.Join(" ", c.startTime.ToString("yyyy-MM-dd HH:mm"), CInt(c.theType), c.OriginatingExtension, c.OriginatingName, c.authCode, c.DestinationExtension, c.secondDuration, c.PartyCalled)))

        Assert.Equal(SerialSource.NBXError.NBXERROR_OK, Connect().GetCallArchive(True))
        ' A fresh source reads CallData back from the archive file, so the two records saved by
        ' the previous call are present.
        Assert.Equal(2, Connect().CallData.Length)
        nbx.Calls.Add(New CallRecord With {.Start = Today.AddMinutes(1), .Type = 1, .Extension = "1003", .Name = "Lou Kim", .AccountCode = "", .Destination = "1001", .Seconds = 5, .Party = "5550100"})
        ' Once the archive exists, a plain GetCallArchive succeeds. The new call follows the two
        ' already archived, giving three names in start order.
        Assert.Equal(SerialSource.NBXError.NBXERROR_OK, Connect().GetCallArchive())
        Assert.Equal({"Pat Lee", "Sam Ray", "Lou Kim"}, DirectCast(Connect().CallData, SerialSource.CallDataType()).Select(Function(c) c.OriginatingName))
    End Sub

    <Fact>
    Public Sub AnExistingArchiveIsLoadedAndPurged()
        ' Builds a 500-byte archive from ASCII text in zero-filled 50-byte slots. Offset 0 holds
        ' today's date as Date.ToBinary text and offset 50 holds "1" for the one record. The eight
        ' record fields follow at 100 + 50 × field, so field 7 starts at 450 and ends at 500.
        Dim fields As String() = {"1001", "1002", "Pat Lee", "5551234", "65", New Date(2024, 7, 15, 9, 5, 0).ToBinary.ToString, "1", "5551234"}
        Dim file(499) As Byte
        Text.Encoding.ASCII.GetBytes(Today.ToBinary.ToString).CopyTo(file, 0)
        Text.Encoding.ASCII.GetBytes("1").CopyTo(file, 50)
        For field As Integer = 0 To 7
            Text.Encoding.ASCII.GetBytes(fields(field)).CopyTo(file, 100 + 50 * field)
        Next
        IO.File.WriteAllBytes(Archive, file)
        ' CallData is read from this file. The name, the duration and the start time written with
        ' ToBinary must come back unchanged down to the minute.
        Dim calls As SerialSource.CallDataType() = Connect().CallData
        Assert.Equal({"Pat Lee", "65", "15/07/2024 09:05"}, {calls(0).OriginatingName, calls(0).secondDuration.ToString, calls(0).startTime.ToString("dd/MM/yyyy HH:mm")})
        ' PurgeArchive returns True when it deleted an existing archive and False when there was
        ' none.
        Assert.True(Connect().PurgeArchive)
        Assert.False(IO.File.Exists(Archive))
        Assert.False(Connect().PurgeArchive)
    End Sub

    <Fact>
    Public Sub MessagesAreSavedAsWaveFilesAndDeleted()
        Dim box As New Mailbox With {.Password = "1234"}
        box.Messages.Add(Text.Encoding.ASCII.GetBytes("RIFF first message"))
        box.Messages.Add(Text.Encoding.ASCII.GetBytes("RIFF second message"))
        nbx.Mailboxes.Add(1001, box)
        ' With the delete flag True, each message is saved as a file in the folder and the mailbox
        ' is then emptied.
        Assert.Equal(SerialSource.NBXError.NBXERROR_OK, Connect().GetMessages(1001, "1234", folder, True))
        ' Sorting the file names puts them in download order, and each file must hold the message
        ' bytes exactly as they were on the switch.
        Dim files As String() = IO.Directory.GetFiles(folder).OrderBy(Function(f) f).ToArray
        Assert.Equal({"RIFF first message", "RIFF second message"}, files.Select(Function(f) IO.File.ReadAllText(f)))
        ' The MSGDOWNLOADING entries are filtered out because their number is not fixed. The rest
        ' must come in this order: the count, then an "n of total" entry and the saved path for
        ' each message, then the deletion.
        Assert.Equal({"MSGAMOUNT 2", "MSGNEWMESSAGE 1 of 2", "MSGDOWNLOADED " & files(0), "MSGNEWMESSAGE 2 of 2", "MSGDOWNLOADED " & files(1), "MSGALLDELETED "},
                     statuses.Where(Function(s) Not s.StartsWith("MSGDOWNLOADING")))
        Assert.Contains(statuses, Function(s) s.StartsWith("MSGDOWNLOADING"))
        ' The empty mailbox is waited for, not asserted at once, since it may empty after
        ' GetMessages has returned.
        Assert.True(Dialogs.WaitUntil(Function() box.Messages.Count = 0))

        statuses.Clear()
        ' On the now empty mailbox and without the delete flag, the call reports a count of 0 and
        ' an empty mailbox, and still returns OK.
        Assert.Equal(SerialSource.NBXError.NBXERROR_OK, Connect().GetMessages(1001, "1234", folder))
        Assert.Equal({"MSGAMOUNT 0", "MSGMAILBOXEMPTY "}, statuses.Where(Function(s) Not s.StartsWith("MSGDOWNLOADING")))
    End Sub

    <Fact>
    Public Sub MessagesNeedTheRightPasswordAndAReachableSwitch()
        nbx.Mailboxes.Add(1001, New Mailbox With {.Password = "1234"})
        ' A wrong mailbox password gives BADCREDENTIALS rather than the bad-response code used for
        ' the admin password.
        Assert.Equal(SerialSource.NBXError.NBXERROR_BADCREDENTIALS, Connect().GetMessages(1001, "9999", folder))
        Dim absent As New SerialSource() With {.Address = "127.0.0.9"}
        ' An unreachable switch gives NOCONNECT here.
        Assert.Equal(SerialSource.NBXError.NBXERROR_NOCONNECT, absent.GetMessages(1001, "1234", folder))
    End Sub

    <Fact>
    Public Sub FindNbxHearsTheSwitchAnnounceItself()
        Dim address As String = Nothing
        ' FindNBX fills the ByRef variable, which starts as Nothing, with the address of the
        ' switch that announced itself.
        Assert.Equal(SerialSource.NBXError.NBXERROR_OK, SerialSource.FindNBX(address))
        Assert.Equal("127.0.0.2", address)
    End Sub
End Class
