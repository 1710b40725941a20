Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Text.Encoding
Imports System.IO
Imports System.Threading

Namespace SollaRio
''' <summary>
''' Gathers everything the class offers from one device. Speed dials, account codes, users, version,
''' serial and clock come from admin web pages fetched with HTTP basic credentials under the user
''' name "admin". Call records come from a report page keyed by the billing password. Mailbox
''' messages come over the Telnet helper. Most methods return an NBXError, store it in _LastError,
''' and report progress or failure through the Status event. Call data is also kept in a
''' fixed-layout archive file at c:\nbxcalldata.dat, so later downloads only need records newer than
''' the last save.
''' </summary>
Public Class SerialSource
    ''' <summary>
    ''' One speed-dial slot. DownloadSpeedDials fills it and UploadSpeedDials sends it back. When
    ''' the device field holds a '#', the text after the '#' becomes Number and the text between the
    ''' first comma and the '#' becomes AccountCode.
    ''' </summary>
    Public Structure SpeedDialType
        Public SpeedDialIndex, Number, AccountCode, Comment As String
    End Structure

    ''' <summary>
    ''' One account code. isPublic is True only when the device's fourth field reads "notpriv",
    ''' compared case-insensitively. UploadAccountCodes sends "&amp;R=notpriv" for exactly those
    ''' entries, so the flag round-trips.
    ''' </summary>
    Public Structure AccountCodeType
        Public Code, Name, Description As String
        Public isPublic As Boolean
    End Structure

    ''' <summary>
    ''' One user entry. The download paths in this class set only Extension, DeviceName, FirstName
    ''' and LastName; the MAC, channel and Boolean fields keep their default values.
    ''' </summary>
    Public Structure UserType
        Public Extension, DeviceName, FirstName, LastName, MACAddr As String
        Public Channel As Integer
        Public BoolForwardVM, BoolRcvMaintAlert, BoolExcludeDir, BoolExcludeAA As Boolean
    End Structure

    ''' <summary>
    ''' The numeric values 0, 1 and 2 are what Val reads from the report's type column, so the
    ''' member order must match the device's numbering.
    ''' </summary>
    Public Enum CallType
        CALLTYPE_INTERNAL
        CALLTYPE_OUTGOING
        CALLTYPE_INCOMING
    End Enum

    ''' <summary>
    ''' One call record. startTime is both the sort key used by NbxCallComparer and the only
    ''' identity LoadCallArchive uses to tell new records from archived ones. Each field occupies a
    ''' 50-byte slot in the archive file.
    ''' </summary>
    Public Structure CallDataType
        Public theType As CallType
        Public OriginatingExtension As String
        Public OriginatingName As String
        Public startTime As DateTime
        Public secondDuration As Integer
        Public PartyCalled As String
        Public authCode As String
        Public DestinationExtension As String
    End Structure

    ''' <summary>
    ''' Declared WithEvents so that _mailProgress receives its progress event. RetrieveMessages
    ''' assigns a fresh connection on every call, and the handler follows the new instance
    ''' automatically.
    ''' </summary>
    Private WithEvents theNBX As Telnet
    'Events for UI status reporting
    Public Event Status(ByVal statusCode As NBXStatus, ByVal message As String)
    ''' <summary>
    ''' Codes passed as the first argument of Status. The message argument varies by code: a count
    ''' for MSGAMOUNT, a file path for MSGDOWNLOADED, a slot number for SPDDIALUPLOADED, a
    ''' percentage for ACCTCODEUPLOADED, and the numeric error value for MSGERROR.
    ''' </summary>
    Public Enum NBXStatus
        MSGALLDELETED
        MSGDOWNLOADED
        MSGAMOUNT
        MSGMAILBOXEMPTY
        MSGDOWNLOADING
        MSGNEWMESSAGE
        MSGERROR
        ACCTCODEUPLOADED
        SPDDIALUPLOADED
        CALLDATADOWNLOADING
        CALLDATAERROR
        CALLDATAINFUTURE
        CALLDATAREADY
    End Enum

    ''' <summary>
    ''' Result codes returned by the public operations. Most failures go through _Error, which
    ''' stores the code and also raises Status with MSGERROR. Some early returns skip both steps, so
    ''' _LastError can still hold the result of an earlier call.
    ''' </summary>
    Public Enum NBXError
        NBXERROR_OK
        NBXERROR_BADCREDENTIALS
        NBXERROR_MAILBOXEMPTY
        NBXERROR_NOCONNECT
        NBXERROR_NBXBADRESPONSE
        NBXERROR_NORECORDS
        NBXERROR_NEEDMOREINFO
        NBXERROR_NOTREADY
        NBXERROR_BADPARAMETER
        NBXERROR_WOULDINITIALIZE
        NBXERROR_NOCALLDATA
        NBXERROR_REQFUTUREDATA
    End Enum


    ''' <summary>
    ''' Date of the last archive save. _LoadArchive reads it from the file header and _SaveArchive
    ''' sets it to Today. LoadCallArchive downloads from this date forward and treats the archive as
    ''' stale once the date is more than 61 days old.
    ''' </summary>
    Private _CallDataTime As DateTime
    'Class-level variables
    Private _LastError As NBXError
    ''' <summary>
    ''' Stays empty until _GetVersion finds a version string. SystemVersion retries the fetch while
    ''' it is still empty.
    ''' </summary>
    Private _Version As String = String.Empty
    ''' <summary>
    ''' Holds the estimated message size computed in RetrieveMessages, shown as the "of" part of
    ''' each download-progress message.
    ''' </summary>
    Private _Filename As String
    Private _Address As String
    Private _AdminPassword As String
    Private _BillingPassword As String
    ''' <summary>
    ''' The four arrays below are Nothing until their download method succeeds. The lookup functions
    ''' iterate them directly, so the matching Get method must run first.
    ''' </summary>
    Private _AccountCodeArray As AccountCodeType()
    Private _CallDataArray As CallDataType()
    Private _SpeedDialArray As SpeedDialType()
    Private _UserArray As UserType()

    ' [Constructors]
    ' Use address and admin password if you want to do web things.
    ' Use just address if you only want telnet things.
    ' No parameters if you're scanning for devices only.
    Public Sub New(ByVal address As String)
        ' Passes empty passwords on. Because the three-argument constructor fetches the version,
        ' giving any non-empty address contacts the device during construction.
        Me.New(address, "", "")
    End Sub
    Public Sub New(ByVal address As String, ByVal billingPassword As String)
        Me.New(address, billingPassword, "")
    End Sub
    ''' <summary>
    ''' The version fetch here is a live web request, so a device that is unreachable on both
    ''' version URLs makes construction fail with the exception _GetVersion lets through. An
    ''' existing archive is then loaded so that LoadCallArchive can merge new records into it.
    ''' </summary>
    Public Sub New(ByVal address As String, ByVal billingPassword As String, ByVal adminPassword As String)
        _Address = address
        _AdminPassword = adminPassword
        _BillingPassword = billingPassword
        ' Get the version and set it
        _GetVersion()
        If My.Computer.FileSystem.FileExists("c:\nbxcalldata.dat") Then
            _LoadArchive()
        End If
    End Sub
    ''' <summary>
    ''' With an empty address no version fetch happens, so this form never touches the network. The
    ''' archive is still loaded when the file exists.
    ''' </summary>
    Public Sub New()
        _Address = String.Empty
        _AdminPassword = String.Empty
        _BillingPassword = String.Empty

        If My.Computer.FileSystem.FileExists("c:\nbxcalldata.dat") Then _LoadArchive()

    End Sub

    Public ReadOnly Property AccountCodes As AccountCodeType()
        Get
            Return AccountCodeList
        End Get
    End Property

    ''' <summary>
    ''' Each public member in this class delegates to a Friend counterpart that holds the actual
    ''' work, so behaviour changes belong in the Friend member.
    ''' </summary>
    Friend ReadOnly Property AccountCodeList As AccountCodeType()
        Get
            Return _AccountCodeArray
        End Get
    End Property

    Public ReadOnly Property AccountCodes(ByVal code As String) As AccountCodeType
        Get
            Return FindAccountCodeByCode(code)
        End Get
    End Property

    ''' <summary>
    ''' Linear scan that returns the first entry whose Code matches exactly, case-sensitively. A
    ''' miss returns a default structure with every string Nothing. For Each over a Nothing array
    ''' throws NullReferenceException, so GetAccountCodes must have succeeded first.
    ''' </summary>
    Friend Function FindAccountCodeByCode(ByVal code As String) As AccountCodeType
        Dim notFound As AccountCodeType

        For Each accountCode As AccountCodeType In _AccountCodeArray
            If accountCode.Code = code Then Return accountCode
        Next
        Return notFound
    End Function

    ''' <summary>
    ''' Typed as Object; the value is converted to the String field on assignment, and every URL in
    ''' this class is built from that field.
    ''' </summary>
    Public Property Address As Object
        Get
            Return HostAddress
        End Get
        Set(ByVal value As Object)
            HostAddress = value
        End Set
    End Property
    Friend Property HostAddress As Object
        Get
            Return _Address
        End Get
        Set(ByVal value As Object)
            _Address = value
        End Set
    End Property
    Public Property AdminPassword As Object
        Get
            Return AdminPasswordText
        End Get
        Set(ByVal value As Object)
            AdminPasswordText = value
        End Set
    End Property
    Friend Property AdminPasswordText As Object
        Get
            Return _AdminPassword
        End Get
        Set(ByVal value As Object)
            _AdminPassword = value
        End Set
    End Property
    Public Property BillingPassword As Object
        Get
            Return BillingPasswordText
        End Get
        Set(ByVal value As Object)
            BillingPasswordText = value
        End Set
    End Property
    Friend Property BillingPasswordText As Object
        Get
            Return _BillingPassword
        End Get
        Set(ByVal value As Object)
            _BillingPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live array rather than a copy, so callers that change elements also change what
    ''' _SaveArchive writes.
    ''' </summary>
    Public ReadOnly Property CallData As Object
        Get
            Return CallDataList
        End Get
    End Property
    Friend ReadOnly Property CallDataList As Object
        Get
            Return _CallDataArray
        End Get
    End Property
    Public ReadOnly Property GetLastError As Object
        Get
            Return LastErrorCode
        End Get
    End Property
    Friend ReadOnly Property LastErrorCode As Object
        Get
            Return _LastError
        End Get
    End Property
    Public ReadOnly Property SpeedDials() As SpeedDialType()
        Get
            Return SpeedDialList
        End Get
    End Property
    Friend ReadOnly Property SpeedDialList() As SpeedDialType()
        Get
            Return _SpeedDialArray
        End Get
    End Property

    Public Property Time As DateTime
        Get
            Return ServerTime
        End Get
        Set(ByVal value As DateTime)
            ServerTime = value
        End Set
    End Property

    ''' <summary>
    ''' Scrapes the status page for date and time. Each _ParseData call takes a fixed-length slice
    ''' at a fixed offset from the first occurrence of its marker, and the pieces are joined for
    ''' ParseExact with the en-US culture. Returning Nothing from a DateTime property yields
    ''' DateTime.MinValue, so a missing address or password, a failed download and an unparsable
    ''' page all look the same to the caller; only the last two set _LastError.
    ''' </summary>
    Friend Property ServerTime As DateTime
        Get
            ' Get date/time from NBX. It is key you set the Address and Admin password
            ' BEFORE you call this because we're going to try to connect to the NBX
            Dim page As String
            Dim client As System.Net.WebClient
            Dim url As String

            If (_Address = "") Or (_AdminPassword = "") Then
                Return Nothing
            End If
            Try
                client = New System.Net.WebClient
                ' Every admin page in this class uses basic credentials with the fixed user name
                ' "admin" and the admin password.
                client.Credentials = New NetworkCredential("admin", _AdminPassword)
                url = "http://" + _Address + "/status_v625.wgh"
                page = client.DownloadString(url)

            Catch
                _LastError = NBXError.NBXERROR_NBXBADRESPONSE
                Return Nothing
            End Try

            Dim dateText As String
            Try
                'format= Thursday, March 3, 2011 11:43 AM 619 |PST| -08:00
                'order= Month,Day,Year Hours,minutes am/pm 619 |PST| UTC 
                dateText = _ParseData(page, "Date</td><td class=cm align=center>", 40, 4) + ", "
                dateText += _ParseData(page, ":</td><td class=cm align=center>", 41, 2) + ", "
                dateText += _ParseData(page, " </td><td class=cm align=center>", 39, 2) + " "
                dateText += _ParseData(page, "<td class=cm align=center>", 42, 2) + "/"
                dateText += _ParseData(page, "<td class=cm align=center>", 42, 2) + " "
                Dim position As Integer
                ' The AM/PM part comes from the two characters that start nine past the first
                ' selected option after the end of the select block. Those two characters fill the
                ' "tt" slot of the format.
                position = page.IndexOf("</select</td></td></tr>")
                position = page.IndexOf("<option selected", position) + 9
                dateText += page.Substring(position, 2)
                Return DateTime.ParseExact(dateText, "MMMM,dd,yyyy,hh,mm tt", _
                                           New System.Globalization.CultureInfo("en-US", True))
            Catch
                ' A page that does not read as a date is a bad response, as a failed download is.
                _LastError = NBXError.NBXERROR_NBXBADRESPONSE
                Return Nothing
            End Try

        End Get
        Set(ByVal value As DateTime)
            ' Set date/time in NBX. Note that you will also have to know the admin password
            Dim ampm, page As String
            Dim client As System.Net.WebClient
            Dim url As String
            Dim dstFlag As String
            Dim position As Integer
            Dim timeZone As String
            ' cmd=set
            ' &TIMEMODE=PST+DST=Enabled
            ' &month=
            ' &day=
            ' &year=
            ' &hour=
            ' &minute=
            ' &AM/PM

            If (_Address = "") Or (_AdminPassword = "") Then
                Return
            End If
            ' Reads the current form first so the existing time-zone text and daylight-saving
            ' choice are sent back unchanged, then submits every field in one GET request.
            Try
                client = New System.Net.WebClient
                client.Credentials = New NetworkCredential("admin", _AdminPassword)
                ' The "tt" designator is taken with the current culture; "AM" maps to ampm=Enabled
                ' and anything else to Disabled.
                If value.ToString("tt", Nothing) = "AM" Then ampm = "Enabled" Else ampm = "Disabled"
                url = "http://" + _Address + "/status_v625.wfm"
                page = client.DownloadString(url)
                position = page.IndexOf("<form action=status_v625.wfm ")
                ' The time-zone value is the eight characters ending one character before the
                ' first "PST" after the form tag, with whitespace trimmed.
                position = page.IndexOf("PST", position) - 9
                timeZone = page.Substring(position, 8).Trim


                ' The first selected option anywhere on the page decides daylight saving: a "Y"
                ' twenty-one characters past its start adds &DST=Enabled, and anything else leaves
                ' the parameter out.
                position = page.IndexOf("<option selected") + 21
                If page.Substring(position, 1) = "Y" Then dstFlag = "&DST=Enabled" Else dstFlag = String.Empty

                ' Hours are sent on a 12-hour clock. For 15:05 the request carries hour=3,
                ' minute=5 and ampm=Disabled.
                url = "http://" & _Address & "/status_v625.wfm?cmd=set&month=" & value.Month & _
                       "&day=" & value.Day & "&year=" & value.Year & "&hour=" & value.Hour Mod 12 & "&minute=" & value.Minute & _
                       "&ampm=" & ampm & "&TZ=" & timeZone & dstFlag & "&action=SET"

                page = client.DownloadString(url)
            Catch
                ' A setter cannot return a status, so a failure is visible only through
                ' GetLastError. No Status event is raised here.
                _LastError = NBXError.NBXERROR_NBXBADRESPONSE
            End Try
        End Set
    End Property

    Public ReadOnly Property Users(ByVal name As String) As UserType
        Get
            Return FindUserByName(name)
        End Get
    End Property

    ''' <summary>
    ''' Returns the first user whose first name, last name or extension equals the argument exactly.
    ''' With duplicate names, array order decides which user wins. A miss returns a default
    ''' structure, and _UserArray must have been filled by GetUsers first.
    ''' </summary>
    Friend Function FindUserByName(ByVal name As String) As UserType
        Dim notFound As UserType

        For Each user As UserType In _UserArray
            If user.FirstName = name Or user.LastName = name Or user.Extension = name Then Return user
        Next
        Return notFound
    End Function

    Public ReadOnly Property Users As UserType()
        Get
            Return UserList
        End Get
    End Property
    Friend ReadOnly Property UserList As UserType()
        Get
            Return _UserArray
        End Get
    End Property
    Public ReadOnly Property Version As String
        Get
            Return SystemVersion
        End Get
    End Property
    ''' <summary>
    ''' Caches a non-empty version. If the page gives no match, _Version stays empty and every read
    ''' repeats the web request.
    ''' </summary>
    Friend ReadOnly Property SystemVersion As String
        Get
            If _Version <> String.Empty Then Return _Version
            _GetVersion()
            Return _Version
        End Get
    End Property

    ''' <summary>
    ''' Stores the code and reports it. Val turns the enum into its number, so the message text is
    ''' that number; for example NBXERROR_NEEDMOREINFO arrives as "6".
    ''' </summary>
    Private Sub _Error(ByVal errorCode As NBXError)
        _LastError = errorCode
        RaiseEvent Status(NBXStatus.MSGERROR, Val(errorCode))
    End Sub

    ' parse a single value from a data stream returned from an NBX
    Private Function _ParseData(ByVal data As String, ByVal textMarker As String, ByVal offset As Integer, ByVal length As Integer) As String
        ' Slices length characters starting offset characters after the start of the marker's
        ' first occurrence, not after its end. A slice containing commas loses them and gains one
        ' leading comma, so "3, 2" becomes ",3 2". A missing marker moves the slice to near the
        ' page start, and an out-of-range slice throws for the caller's Try to catch.
        Dim result As String = String.Empty

        If data Is Nothing Then Return result 'Ensure a valid Data String was passed into the parameter
        If textMarker Is Nothing Then Return result 'Ensure a valid textMarker was passed into the parameter

        result = data.Substring(data.IndexOf(textMarker) + offset, length)
        If result.Contains(",") Then
            Return "," + result.Replace(",", String.Empty)
        Else
            Return result
        End If
    End Function

    'Scan LAN for NBX devices. We're looking for NBX MAC addresses, which start with 000D65 
    Public Shared Function FindNBX(ByRef address As String) As NBXError
        ' Shared, so no instance or credentials are needed. The ByRef address receives whatever
        ' the discovery finds.
        Return DiscoverDevice(address)
    End Function

    ''' <summary>
    ''' Combines two discovery paths. A UDP listener starts first. Then, for each IPv4 address of
    ''' this host, arping.exe probes the subnet broadcast and the arp -a table is searched for the
    ''' device's MAC prefix. Finally the method waits up to one second for the listener. A listener
    ''' hit overrides the arp result. Every exception, including a failure to bind the listener's
    ''' port, ends in NBXERROR_NBXBADRESPONSE.
    ''' </summary>
    Friend Shared Function DiscoverDevice(ByRef address As String) As NBXError
        Dim found As Boolean = False
        Dim waited As Integer = 0

        Try
            If My.Computer.Network.IsAvailable Then

                'We're going to fire an arping process for each IP address we have, 
                'because we don't know which interface is connected to the NBX 
                Dim addresses() As IPAddress = Nothing
                Dim hostEntry As IPHostEntry
                ' Created before any probing so that a datagram arriving while arping runs is
                ' already being received.
                Dim finder As New NBXFinder
                Dim arpProcess As Process = Nothing
                Dim broadcast As String = Nothing
                Dim arpingProcess As Process = Nothing
                Dim arpOutput As String
                'Get the IP address list for the host
                hostEntry = Dns.GetHostEntry(Environment.MachineName)
                addresses = hostEntry.AddressList

                For Each hostAddress As IPAddress In addresses
                    ' The broadcast arithmetic below assumes dotted IPv4 text, so IPv6 addresses
                    ' are skipped.
                    If hostAddress.AddressFamily <> Sockets.AddressFamily.InterNetwork Then Continue For
                    broadcast = hostAddress.ToString
                    'Chop off the node address
                    broadcast = broadcast.Substring(0, broadcast.LastIndexOf("."))

                    'Add on the network mask
                    broadcast += ".255"

                    'Now fire arping
                    arpingProcess = New System.Diagnostics.Process()
                    ' Run without a shell or window and waited on, so the arp table is read only
                    ' after the probe has finished.
                    arpingProcess.StartInfo.FileName = "arping.exe"
                    arpingProcess.StartInfo.UseShellExecute = False
                    arpingProcess.StartInfo.Arguments = broadcast + " -Q 1"
                    arpingProcess.StartInfo.CreateNoWindow = True
                    arpingProcess.Start()
                    arpingProcess.WaitForExit()

                    'Now check for the NBX multicast MAC address (000D65)
                    arpProcess = New System.Diagnostics.Process()
                    ' Standard output is redirected so the whole table can be read back as text
                    ' and searched.
                    arpProcess.StartInfo.FileName = "arp.exe"
                    arpProcess.StartInfo.UseShellExecute = False
                    arpProcess.StartInfo.Arguments = "-a"
                    arpProcess.StartInfo.RedirectStandardOutput = True
                    arpProcess.StartInfo.CreateNoWindow = True
                    arpProcess.Start()
                    arpProcess.WaitForExit()
                    arpOutput = arpProcess.StandardOutput.ReadToEnd
                    If arpOutput.Contains("00-0d-65") Then
                        ' The 22 characters just before the first MAC match are taken as that
                        ' row's address column and trimmed. Each interface pass reads the same
                        ' system-wide table, so a later pass overwrites address with the same
                        ' first match.
                        address = arpOutput.Substring(arpOutput.IndexOf("00-0d-65") - 22, 22).Trim
                        found = True
                    End If
                Next


                ' Polls in 200 ms steps, so at most five sleeps, about one second in total.
                While Not (finder.Found) And (waited < 1000)
                    Thread.Sleep(200)
                    waited += 200
                End While
                ' An address heard by the listener takes priority over any address scraped from
                ' the arp table.
                If finder.Found Then
                    address = finder.FoundAddress
                    Return NBXError.NBXERROR_OK
                End If
                If found Then
                    Return NBXError.NBXERROR_OK
                End If
                Return NBXError.NBXERROR_NBXBADRESPONSE
            End If
        Catch
        End Try
        Return NBXError.NBXERROR_NBXBADRESPONSE
    End Function


    Public Function GetAccountCodes() As NBXError
        Return ParseAccountCodes()
    End Function

    ''' <summary>
    ''' Fetches the account-code page and keeps only the text between the BEGIN marker and the END
    ''' marker, starting at record "&lt;name='0'". Records are split on '&lt;' and fields on Chr(3).
    ''' A page without BEGIN counts as a bad response, while a page without record 0 counts as
    ''' NORECORDS, which UploadAccountCodes treats as an empty device.
    ''' </summary>
    Friend Function ParseAccountCodes() As NBXError
        Dim record As String
        Dim page As String
        Dim responseStream As Stream
        Dim reader As StreamReader
        Dim response As HttpWebResponse
        Dim offset As Integer
        Dim fields As String()
        Dim index As Integer

        If (_AdminPassword = "") Or (_Address = "") Then
            _Error(NBXError.NBXERROR_NEEDMOREINFO)
            Return NBXError.NBXERROR_NEEDMOREINFO
        End If

        Dim Request As WebRequest = WebRequest.Create("http://" + _Address + "/acctcodeconfig.acs")
        Request.Credentials = New NetworkCredential("admin", _AdminPassword)


        Try
            response = Request.GetResponse
            responseStream = response.GetResponseStream()
            reader = New StreamReader(responseStream)
            page = reader.ReadToEnd()
            response.Close()
        Catch
            _Error(NBXError.NBXERROR_NBXBADRESPONSE)
            Return NBXError.NBXERROR_NBXBADRESPONSE
        End Try
        'start stripping the datas down, first cut off some boilerplate
        Dim startPos As Integer
        startPos = page.IndexOf("document.Info.BEGIN")
        If startPos = -1 Then
            _Error(NBXError.NBXERROR_NBXBADRESPONSE)
            Return NBXError.NBXERROR_NBXBADRESPONSE
        End If
        startPos = page.IndexOf("<name='0'", startPos)
        If startPos = -1 Then
            _Error(NBXError.NBXERROR_NORECORDS)
            Return NBXError.NBXERROR_NORECORDS
        End If


        'cut off the parts we don't want
        Dim endPos As Integer
        endPos = page.IndexOf("document.Info.END", startPos)
        Dim data As String = page.Substring(startPos, endPos - startPos)

        'kill all carriage returns, tabs, nulls, and the section markers
        data = data.Replace(vbCrLf, String.Empty)
        data = data.Replace(vbTab, "")
        ' The data starts with the '<' of the first record. Dropping it keeps Split from producing
        ' an empty first record, so records(0) begins at name='0'.
        data = data.Substring(1, data.Length - 1)

        'parse records
        Dim separators As Char()
        separators = {"<"c}


        Dim records As String()
        records = data.Split(separators)

        ' UBound gives the last index, so the array holds exactly one entry per record.
        ReDim _AccountCodeArray(UBound(records))

        index = 0
        For Each record In records
            separators = {Chr(3)}

            fields = record.Split(separators)
            ' The code is everything after the first apostrophe of the first field, trimmed.
            offset = fields(0).IndexOf("'") + 1

            With _AccountCodeArray(index)
                .Code = fields(0).Substring(offset, fields(0).Length - offset).Trim
                .Name = fields(1).Trim
                .Description = fields(2).Trim
                ' Only the literal "notpriv", compared case-insensitively after trimming, makes a
                ' code public; any other text makes it private.
                If fields(3).ToLower.Trim <> "notpriv" Then .isPublic = False Else .isPublic = True
            End With
            index += 1
        Next
        _LastError = NBXError.NBXERROR_OK
        Return NBXError.NBXERROR_OK
    End Function

    'Grabs call data for up to the last 61 days, since the NBX keeps only 60 days of data. 
    'Keeps a running stash in a file in its special datafile
    Public Function GetCallArchive() As NBXError
        ' The no-argument form never creates an archive; without the file it returns
        ' NBXERROR_WOULDINITIALIZE.
        Return LoadCallArchiveDefault()
    End Function

    Friend Function LoadCallArchiveDefault() As NBXError
        Return LoadCallArchive(False)
    End Function

    Public Function GetCallArchive(ByVal initialize As Boolean) As NBXError
        Return LoadCallArchive(initialize)
    End Function

    ''' <summary>
    ''' Merges the newest report into the archive. Without an archive file, initialize=True
    ''' downloads the last 61 days and saves them, while False refuses. With a file, records are
    ''' downloaded from the last save date, those whose startTime is not already archived are
    ''' appended, and the result is sorted and saved. A stale archive still merges but returns
    ''' NBXERROR_NORECORDS.
    ''' </summary>
    Friend Function LoadCallArchive(ByVal initialize As Boolean) As NBXError
        Dim i As Long
        Dim result As NBXError = NBXError.NBXERROR_OK
        Dim isNew As Boolean

        If (_Address = "") Or (_BillingPassword = "") Then
            Return NBXError.NBXERROR_NEEDMOREINFO
        End If
        'Check for an archive and whether we want to initialize it, if it doesn't exist
        If Not _
            (My.Computer.FileSystem.FileExists("c:\nbxcalldata.dat")) Then
            If initialize Then
                If DownloadCallData(Today.AddDays(-61)) <> NBXError.NBXERROR_OK Then Return _LastError
                'Dump the data we just got into an archive file
                _SaveArchive()
                _LastError = NBXError.NBXERROR_OK
                Return NBXError.NBXERROR_OK
            Else
                _Error(NBXError.NBXERROR_WOULDINITIALIZE)
                Return NBXError.NBXERROR_WOULDINITIALIZE
            End If
        End If

        If (_CallDataTime.AddDays(61) < Today) Then
            _Error(NBXError.NBXERROR_NORECORDS)
            result = NBXError.NBXERROR_NORECORDS
        Else
            result = NBXError.NBXERROR_OK
        End If

        'Save the state of the current data we have so we can test against it later
        Dim lastCallData As CallDataType()
        ' Clone copies the structures by value, so the following download, which replaces
        ' _CallDataArray, cannot change this snapshot. The method relies on the constructor having
        ' loaded the archive when the file exists.
        lastCallData = _CallDataArray.Clone

        'Now get the latest data from the NBX
        If DownloadCallData(_CallDataTime) <> NBXError.NBXERROR_OK Then Return _LastError

        'Now, compare the last call data array with the current, and build up a stack
        'of new records. 

        Dim newCalls As New Stack(Of CallDataType)
        ' A downloaded call counts as new only if no archived call has the same startTime. Two
        ' calls starting in the same minute therefore merge into one, because the report's
        ' timestamps carry no seconds.
        For Each currentCall As CallDataType In _CallDataArray
            isNew = True
            For i = 0 To lastCallData.GetUpperBound(0)
                If lastCallData(i).startTime = currentCall.startTime Then isNew = False : Exit For
            Next
            If isNew Then newCalls.Push(currentCall)
        Next
        'Now, increase the size of the last call data array by the number of new entries
        Dim oldUpper As Long
        oldUpper = lastCallData.GetUpperBound(0)
        ' Grows the snapshot by the number of new calls. Popping the stack appends them
        ' newest-first, and the sort afterwards puts everything back into time order.
        ReDim Preserve lastCallData(oldUpper + newCalls.Count())
        'Now, stuff the new entries into the end of the old array
        For i = oldUpper + 1 To oldUpper + newCalls.Count()
            lastCallData(i) = newCalls.Pop()
        Next
        'Finally, replace _CallDataArray with our new lastcalldata array, 
        '(which now contains the old data archive plus any new records) 
        _CallDataArray = lastCallData
        ' Sort the call data array and save it
        Array.Sort(_CallDataArray, New NbxCallComparer())
        ' Saving resets _CallDataTime to Today, so the next run downloads only from today forward.
        _SaveArchive()
        Return result
    End Function

    Public Function GetCallData(ByVal startDate As DateTime) As NBXError
        Return DownloadCallData(startDate)
    End Function

    ''' <summary>
    ''' Replaces _CallDataArray with every call the report returns from startDate on. Data rows are
    ''' comma-separated lines. Comment entries embedded as input values become extra records. A
    ''' response that leaves fewer than two lines after cleanup yields REQFUTUREDATA when
    ''' _CallDataTime lies in the future, and NOCALLDATA otherwise. Any exception while fetching or
    ''' parsing ends in NBXERROR_NBXBADRESPONSE.
    ''' </summary>
    Friend Function DownloadCallData(ByVal startDate As DateTime) As NBXError
        Dim page As String
        Dim responseStream As Stream
        Dim request As WebRequest
        Dim count As Long

        Dim text As String
        Dim lines As String()
        Dim reader As StreamReader
        Dim response As HttpWebResponse
        Dim comments As List(Of String)
        Dim fields As String()
        Dim stamp As String


        If (_Address = String.Empty) Or _
            (_BillingPassword = String.Empty) Then
            _Error(NBXError.NBXERROR_NEEDMOREINFO)
            Return NBXError.NBXERROR_NEEDMOREINFO
        End If
        Try


            'DOWNLOAD CALL DATA HERE

            request = WebRequest.Create("http://" & _Address & "/acctcodereport.acs?PSWD=" & _BillingPassword & _
                        "&SDATE=" & Format(startDate, "M/d/yyyy") & _
                        "&PDATE=" & Format(startDate, "M/d/yyyy") & _
                        "&ACTC=" & Format(startDate, "M/d/yyyy"))


            ' The billing password travels as the PSWD query parameter. The request itself carries
            ' only the process's default credentials.
            request.Credentials = CredentialCache.DefaultCredentials
            ' Ten minutes in milliseconds, because a report covering many days can take a long
            ' time to produce.
            request.Timeout = 600000
            response = request.GetResponse
            responseStream = response.GetResponseStream()
            reader = New StreamReader(responseStream)
            page = reader.ReadToEnd()
            response.Close()

            'comments seem to be after the end of the call data. NBX stores the comments and price rates 
            'and account codes after the call data, all in one big file. Now, they put the call comments 
            'in this format after the call data:
            '{###########################################################################################}
            '<input name='1' size=80 maxLength=80 value="..."></tr>
            '<input name='2' size=80 maxLength=80 value="..."></tr>
            ' 
            'which is why we've been skipping lines conditionally below.

            comments = New List(Of String)
            ' Captures the value text of each numbered input before those inputs are removed
            ' below. Lazy matching keeps each capture inside its own input tag.
            For Each commentMatch As Match In Regex.Matches(page, "<input name='\d+' size=80 maxLength=80 value=""(.+?)"">", RegexOptions.Singleline)
                comments.Add(commentMatch.Groups(1).ToString)
            Next

            ' With Singleline, '.' also matches line breaks. These three replacements strip the
            ' input rows, the header row and everything from the first '{' to the last '}', so
            ' that ideally only data rows remain as lines.
            page = Regex.Replace(page, "<input name='.+\s*.+\s*.+\s*</tr>", String.Empty, RegexOptions.Singleline)
            page = Regex.Replace(page, "<tr bgColor=#006A7F height=30>\s*.+\s*.+\s*.+\s*</tr>", String.Empty, RegexOptions.Singleline)
            page = Regex.Replace(page, "\{.+\}(\s*)", String.Empty, RegexOptions.Singleline)
            lines = page.Split({vbCrLf}, StringSplitOptions.None)


            If lines.GetLength(0) < 2 Then
                If _CallDataTime > Now Then
                    _Error(NBXError.NBXERROR_REQFUTUREDATA)
                    Return NBXError.NBXERROR_REQFUTUREDATA
                Else
                    _Error(NBXError.NBXERROR_NOCALLDATA)
                    Return NBXError.NBXERROR_NOCALLDATA
                End If
            End If

            count = 0
            ' Sized for every line plus every comment. Blank lines create no record, and the spare
            ' slots are trimmed at the end of the Try block.
            ReDim _CallDataArray(0 To lines.GetUpperBound(0) - 1 + comments.Count)

            For Each line As String In lines
                ' Both row-start tag variants are removed so that field 0 begins with the call's
                ' own text.
                text = line.Replace("<tr bgColor=#C1E1E7>", String.Empty).Replace("<tr bgColor=#C1E0E7>", String.Empty)

                If text <> String.Empty Then

                    fields = text.Replace("&nbsp;", String.Empty).Split(","c)

                    fields(0) = fields(0).Replace("<tr bgColor=#C1E1E7>", String.Empty)

                    ' The stamp must fit "dddd MMMM dd, yyyy h:mm tt". Field 0 supplies the
                    ' weekday, full month and two-digit day, field 1 the year after its leading
                    ' space, and field 14 the clock time with AM or PM.
                    stamp = fields(0) + "," + fields(1) + " " + fields(14)

                    With _CallDataArray(count)
                        ' Val reads the leading number; a blank or non-numeric column gives 0,
                        ' which is CALLTYPE_INTERNAL.
                        .theType = Val(fields(5))
                        .OriginatingExtension = fields(6)
                        .OriginatingName = fields(7)
                        .startTime = DateTime.ParseExact(stamp, _
                                                         "dddd MMMM dd, yyyy h:mm tt", _
                                                         New System.Globalization.CultureInfo("en-US", True))
                        ' Duration is whole seconds; Val gives 0 for a blank column.
                        .secondDuration = Val(fields(15))
                        .PartyCalled = fields(16)
                        .authCode = fields(9)
                        .DestinationExtension = fields(11)
                    End With
                    count += 1
                End If
            Next

            For Each comment As String In comments
                stamp = String.Concat( _
                    Regex.Match(comment, "<td width=20%>(.+)</td>", RegexOptions.Singleline).Groups(1).ToString, " ", _
                    Regex.Match(comment, "<td width=9% align=right>(.+)</td>", RegexOptions.Singleline).Groups(1).ToString _
                )

                With _CallDataArray(count)

                    ' Comment records carry their fields in table cells, told apart only by their
                    ' width attributes, so each value is pulled out with its own pattern.
                    .theType = Val(Regex.Match(comment, "<td width=1\d% align=right>(.+)</td>", RegexOptions.Singleline).Groups(1).ToString)

                    ' Outgoing calls take the extension from the 9% column and the auth code from
                    ' the 10% column. Other types take the extension from the 20% column and have
                    ' no auth code.
                    If .theType = CallType.CALLTYPE_OUTGOING Then
                        .OriginatingExtension = Regex.Match(comment, "<td width=9% align=right>(.+)</td>", RegexOptions.Singleline).Groups(1).ToString
                        .authCode = Regex.Match(comment, "<td width=10% nowrap =right>(.+)</td>", RegexOptions.Singleline).Groups(1).ToString
                    Else
                        .OriginatingExtension = Regex.Match(comment, "<td width=20%>(.*)</td>", RegexOptions.Singleline).Groups(1).ToString
                        .authCode = String.Empty
                    End If

                    .OriginatingName = Regex.Match(comment, "<td colspan=3 width=35% align=center>(.+)</td>", RegexOptions.Singleline).Groups(1).ToString

                    .secondDuration = Val(Regex.Match(comment, "<td width=12% align=right>(.+)</td>", RegexOptions.Singleline).Groups(1).ToString)

                    .PartyCalled = Regex.Match(comment, "<td width=35% align=right>(.+)</td>", RegexOptions.Singleline).Groups(1).ToString

                    ' Comment records have no separate destination column, so the called party is
                    ' used for it.
                    .DestinationExtension = .PartyCalled
                End With

                count += 1


            Next
            ' Empty rows leave no record, so the slots kept for them go.
            ReDim Preserve _CallDataArray(count - 1)

        Catch
            _Error(NBXError.NBXERROR_NBXBADRESPONSE)
            Return NBXError.NBXERROR_NBXBADRESPONSE
        End Try
        ' Keeps the array in ascending startTime order, which is the order LoadCallArchive merges
        ' and saves.
        Array.Sort(_CallDataArray, New NbxCallComparer())
        _LastError = NBXError.NBXERROR_OK
        Return NBXError.NBXERROR_OK
    End Function

    'Downloads the messages of a mailbox
    Public Function GetMessages(ByVal mailbox As Int32, ByVal password As String, ByVal path As String) As NBXError
        Return RetrieveMessagesDefault(mailbox, password, path)
    End Function

    ''' <summary>
    ''' The short overload keeps the messages on the device.
    ''' </summary>
    Friend Function RetrieveMessagesDefault(ByVal mailbox As Int32, ByVal password As String, ByVal path As String) As NBXError
        Return RetrieveMessages(mailbox, password, path, False)
    End Function

    'Downloads the messages of a mailbox and optionally deletes them
    Public Function GetMessages(ByVal mailbox As Int32, ByVal password As String, ByVal path As String, ByVal deleteMessages As Boolean) As NBXError
        Return RetrieveMessages(mailbox, password, path, deleteMessages)
    End Function

    ''' <summary>
    ''' Logs into the mailbox over the Telnet helper on port 143. It reads the message count, then,
    ''' for each message, asks once for its header to estimate the size and again to capture the
    ''' base64 body, which is decoded into a .wav file. With deleteMessages, each message is marked
    ''' after saving and the mailbox is purged at the end. A timeout or missing reply returns early
    ''' without logging out.
    ''' </summary>
    Friend Function RetrieveMessages(ByVal mailbox As Int32, ByVal password As String, ByVal path As String, ByVal deleteMessages As Boolean) As NBXError
        Dim endPos As Integer = 0
        Dim startPos As Integer = 0
        Dim messageBytes As Byte() = Nothing
        Dim line As String = String.Empty
        Dim stamp As String
        Dim messageCount As Integer
        Dim i As Integer

        ' Each file is named path + stamp + message number + ".wav", with the stamp formatted
        ' MMddhhmmss on a 12-hour clock. The path is concatenated as is, so it must end with a
        ' directory separator; for path "D:\vm\" and message 2 the file is "D:\vm\" + stamp +
        ' "2.wav".
        theNBX = New Telnet(_Address, 143, True)
        ' File name is a concatenation of the path, a timestamp and the message number
        stamp = Format(Date.Now, "MMddhhmmss")


        If (theNBX.Connect()) = False Then
            _Error(NBXError.NBXERROR_NOCONNECT)
            Return NBXError.NBXERROR_NOCONNECT
        End If
        ' Log in on NBX
        theNBX.TransmitCRLF("Login: ", "login " & Trim(Str(mailbox)) & " " & password & vbCrLf)


        ' Normally would check for user prompt for password here, 
        ' but at this point, we just go through the motions
        If (theNBX.TransmitCRLF("Password: ", "")) = False Then
            ' The login command was already sent with the earlier prompt, so this exchange only
            ' checks that the password prompt arrives; its absence is reported as bad credentials.
            _Error(NBXError.NBXERROR_BADCREDENTIALS)
            Return NBXError.NBXERROR_BADCREDENTIALS
        End If

        'Find out how many messages there are
        theNBX.WaitFor("Password:", False)


        line = theNBX.ReceiveLine()
        ' An empty line means nothing came back after login. The code records NEEDMOREINFO but
        ' returns NOCONNECT.
        If line = "" Then

            _Error(NBXError.NBXERROR_NEEDMOREINFO)
            Return NBXError.NBXERROR_NOCONNECT
        End If

        ' The count is the text between the first character and the first space; a reply such as
        ' "+7 messages" gives 7. A reply without a space makes Substring throw, and nothing here
        ' catches that.
        messageCount = Val(line.Substring(1, line.IndexOf(" ") - 1))
        RaiseEvent Status(NBXStatus.MSGAMOUNT, messageCount)
        ' An empty mailbox returns OK straight away, without a logout command and without updating
        ' _LastError.
        If messageCount = 0 Then
            ' We're done here.
            theNBX.Transmit(vbCrLf)
            RaiseEvent Status(NBXStatus.MSGMAILBOXEMPTY, String.Empty)
            Return NBXError.NBXERROR_OK
        End If
        ' Messages are numbered from 1 and fetched strictly one at a time, because each reply is
        ' read up to the next prompt before the next command is sent.
        For i = 1 To messageCount
            ' Retrieve each message and write it into a file, one at a time
            theNBX.Transmit(vbCrLf & "readmsg " + Trim(Str(i)) + " base64")
            theNBX.WaitFor("Password:", False)


            If Not CBool(theNBX.TimedOut) Then
                line = theNBX.ReceiveLine()


                'Suggest a filename for the download based on the message size
                startPos = (line.IndexOf("Size = ")) + 8
                ' "Size = " is seven characters, so adding eight also skips the opening quote, and
                ' the value runs to the closing quote.
                endPos = line.IndexOf(ControlChars.Quote, startPos)
                line = line.Substring(startPos, endPos - startPos)
                ' The estimate is the size times 1.34 plus 400. A size of 1234 gives 1653.56 +
                ' 400, shown as "2053.56".
                line = Trim(Str(Val(line) * 1.34) + 400)
                _Filename = line
                RaiseEvent Status(NBXStatus.MSGNEWMESSAGE, Trim(Str(i)) + " of " + Trim(Str(messageCount)))
                theNBX.Transmit(vbCrLf & "readmsg " + Trim(Str(i)) + " base64" & vbCrLf)

                'This looks weird, but because we're not stripping 
                'carriage returns, I want to try stripping extra prompts out until we get them all out. 
                'since we end transmissions with a carriage return, it'll leave an extra carriage return
                'sitting between the headers and the MIME-encoded body, which screws up the header part of
                'the file. Probably could do it more eloquently, but who cares - this works
                theNBX.SkipPrompts = True 'Skip prompts once we're flagged ready, to let headers through
                ' Prompts are skipped only for this wait so that prompt text inside the message
                ' does not end the capture early. The flag is cleared straight afterwards so later
                ' waits behave normally.
                theNBX.WaitFor("Password:", False)
                theNBX.SkipPrompts = False 'Stop skipping prompts

                If CBool(theNBX.TimedOut) Then
                    _Error(NBXError.NBXERROR_NBXBADRESPONSE)
                    Return NBXError.NBXERROR_NBXBADRESPONSE
                End If
                line = theNBX.ReceiveLine()

                ' Save the file to disk
                startPos = line.IndexOf("Content-Transfer-Encoding: Base64")
                ' The body starts nine characters past the first ".wav" after the encoding header
                ' and ends two characters before the next octet-stream content type.
                ' FromBase64String ignores the embedded line breaks, but any other stray text
                ' makes it throw.
                startPos = line.IndexOf(".wav", startPos) + 9
                endPos = line.IndexOf("Content-Type: application/octet-stream", startPos) - 2
                line = line.Substring(startPos, (endPos - startPos + 1))
                messageBytes = System.Convert.FromBase64String(line)

                ' Overwrites any existing file of the same name rather than appending to it.
                My.Computer.FileSystem.WriteAllBytes(path & stamp & Trim(Str(i)) + ".wav", messageBytes, False)
                If _
                    deleteMessages Then
                    'Mark a file for deletion. Deletion doesn't get attempted until the user is all done with whatever transfer task they're up to.
                    theNBX.Transmit("deletemsg " + Trim(Str(i)) + " filed confirm")
                    theNBX.WaitFor("Password:", False)
                End If

                'Tell the user about the file we just successfully downloaded
                RaiseEvent Status(NBXStatus.MSGDOWNLOADED, _
                                  path & stamp & Trim(Str(i)) + ".wav")
            Else
                _Error(NBXError.NBXERROR_NBXBADRESPONSE)
                Return NBXError.NBXERROR_NBXBADRESPONSE
            End If
        Next
        ' Delete all messages on the NBX if requested, by purging the mailbox
        If _
            deleteMessages Then
            'Purge deleted NBX mailbox messages
            theNBX.Transmit("deletemsg all confirm")
            theNBX.WaitFor("login", False)
            RaiseEvent Status(NBXStatus.MSGALLDELETED, String.Empty)
        End If
        ' We're done here.
        theNBX.Transmit("Logout" + vbCrLf)
        _LastError = NBXError.NBXERROR_OK
        Return NBXError.NBXERROR_OK
    End Function

    ' Reads the serial number; versions 6.x and above keep it in a different page
    Public Function GetSerial() As String
        ' Returns an empty string on every failure; _LastError tells the reasons apart.
        Return ReadSerial()
    End Function

    ''' <summary>
    ''' Chooses the page by major version. Below 6 it reads the text inside the strong tag of the
    ''' serialnumber paragraph; from 6 on it reads the line after "Serial Number: ". Either way a
    ''' result shorter than ten characters gets exactly one leading zero, so "123456789" becomes
    ''' "0123456789", while an eight-character serial only reaches nine.
    ''' </summary>
    Friend Function ReadSerial() As String
        Dim endPos As Integer = 0
        Dim response As HttpWebResponse
        Dim startPos As Integer
        Dim page As String
        Dim serial As String
        Dim responseStream As Stream
        Dim reader As StreamReader
        Dim syshostResponse As HttpWebResponse
        Dim syshostText As String
        Dim syshostStream As IO.Stream
        Dim syshostReader As IO.StreamReader

        If Not _abovev6() Then
            If (_AdminPassword = "") Or (_Address = "") Then
                _Error(NBXError.NBXERROR_NEEDMOREINFO)
                Return String.Empty
            End If
            Dim Request As WebRequest = WebRequest.Create("http://" + _Address + "/reset_msk_c.bin")
            Request.Credentials = New NetworkCredential("admin", _AdminPassword)

            Try
                response = Request.GetResponse
                responseStream = response.GetResponseStream()
                reader = New StreamReader(responseStream)
                page = reader.ReadToEnd()
                response.Close()
            Catch
                _Error(NBXError.NBXERROR_NBXBADRESPONSE)
                Return String.Empty
            End Try
            startPos = page.IndexOf("<p id=""serialnumber"">")
            If startPos = -1 Then
                _Error(NBXError.NBXERROR_NBXBADRESPONSE)
                Return String.Empty 'Return a zero-length string on a bad parse for now
            End If
            ' "<strong>" is eight characters long, so the serial starts right after that tag and
            ' runs up to the closing marker, then is trimmed.
            startPos = page.IndexOf("<strong>", startPos) + 8
            endPos = page.IndexOf(" </ForPartNumber>", startPos)
            serial = page.Substring(startPos, endPos - startPos).Trim

            If _
                serial.Length < 10 Then
                serial = "0" + serial
            End If
            _LastError = NBXError.NBXERROR_OK
            Return serial
        Else
            'Very different way of doing the SN in V6. We just fetch the /.nbx/syshost.htm file 
            'and pick out the serial number. 
            If (_AdminPassword = "") Or (_Address = "") Then
                _Error(NBXError.NBXERROR_NEEDMOREINFO)
                Return String.Empty
            End If
            Dim Request As WebRequest = _
            WebRequest.Create("http://" + _
                              _Address + "/.nbx/syshost.htm")
            Request.Credentials = _
                New NetworkCredential("admin", _AdminPassword)
            Try
                syshostResponse = Request.GetResponse
            Catch
                ' A failed request returns quietly here, with no _Error call and no Status event.
                Return String.Empty
            End Try
            Try
                syshostStream = syshostResponse.GetResponseStream()
                syshostReader = New IO.StreamReader(syshostStream)
                syshostText = syshostReader.ReadToEnd()
                syshostResponse.Close()
            Catch
                _Error(NBXError.NBXERROR_NBXBADRESPONSE)
                Return String.Empty
            End Try
            ' Without Singleline, ".+" stops at the line feed, so the capture is the rest of that
            ' line only.
            serial = Regex.Match(syshostText, "Serial Number: (.+)").Groups(1).ToString
            If serial.Length < 10 Then
                serial = "0" + serial
            End If

            _LastError = NBXError.NBXERROR_OK
            Return serial

        End If
    End Function

    Public Function GetSpeedDials() As NBXError
        Return DownloadSpeedDials()
    End Function

    ''' <summary>
    ''' Uses the same BEGIN/END framing and '&lt;' record split as the account codes, but tabs
    ''' become commas and fields are split on ';'. The array always has 100 slots whatever the
    ''' record count, and slots without a record stay default.
    ''' </summary>
    Friend Function DownloadSpeedDials() As NBXError
        Dim record As String
        Dim page As String
        Dim responseStream As Stream
        Dim reader As StreamReader
        Dim response As HttpWebResponse
        Dim offset As Integer
        Dim fields As String()
        Dim index As Integer

        If (_AdminPassword = "") Or (_Address = "") Then
            _Error(NBXError.NBXERROR_NEEDMOREINFO)
            Return NBXError.NBXERROR_NEEDMOREINFO
        End If

        Dim Request As WebRequest = WebRequest.Create("http://" + _Address + "/spdialconfig.acs")
        Request.Credentials = New NetworkCredential("admin", _AdminPassword)


        Try
            response = Request.GetResponse
            responseStream = response.GetResponseStream()
            reader = New StreamReader(responseStream)
            page = reader.ReadToEnd()
            response.Close()
        Catch
            _Error(NBXError.NBXERROR_NBXBADRESPONSE)
            Return NBXError.NBXERROR_NBXBADRESPONSE
        End Try
        'start stripping the datas down, first cut off some boilerplate
        Dim startPos As Integer
        startPos = page.IndexOf("document.Info.BEGIN")
        If startPos = -1 Then
            _Error(NBXError.NBXERROR_NBXBADRESPONSE)
            Return NBXError.NBXERROR_NBXBADRESPONSE
        End If
        startPos = page.IndexOf("<name='0'", startPos)
        If startPos = -1 Then
            _Error(NBXError.NBXERROR_NORECORDS)
            Return NBXError.NBXERROR_NORECORDS
        End If

        'cut off the parts we don't want
        Dim endPos As Integer
        endPos = page.IndexOf("document.Info.END", startPos)
        Dim data As String = page.Substring(startPos, endPos - startPos)

        'kill all carriage returns, tabs, nulls, and the section markers
        data = data.Replace(vbCrLf, String.Empty)
        data = data.Replace(vbTab, ",")
        data = data.Substring(1, data.Length - 1)

        'parse records
        Dim separators As Char()
        separators = {"<"c}


        Dim records As String()
        records = data.Split(separators)

        ReDim _SpeedDialArray(99)

        index = 0
        For Each record In records
            separators = {";"c}

            fields = record.Split(separators)
            offset = fields(0).IndexOf("'") + 1

            With _SpeedDialArray(index)
                .SpeedDialIndex = fields(0).Substring(offset, fields(0).Length - offset).Trim
                .Comment = fields(2).Trim
                ' A number without '#' is used as is. With '#', for example "x,77#4100", Number
                ' becomes "4100" and AccountCode "77". If there is no comma, AccountCode becomes
                ' everything before the '#'.
                If Not fields(1).Contains("#") Then
                    .Number = fields(1).Trim
                    .AccountCode = String.Empty
                Else
                    .Number = fields(1).Substring(fields(1).IndexOf("#") + 1, fields(1).Length - (fields(1).IndexOf("#") + 1))
                    .AccountCode = fields(1).Substring(fields(1).IndexOf(",") + 1, fields(1).IndexOf("#") - (fields(1).IndexOf(",") + 1))
                End If

            End With
            index += 1
        Next
        _LastError = NBXError.NBXERROR_OK
        Return NBXError.NBXERROR_OK
    End Function

    Public Function GetUsers() As NBXError
        Return DownloadUsers()
    End Function

    ''' <summary>
    ''' Tries the configuration page first and falls back to the directory page only on
    ''' NBXERROR_NBXBADRESPONSE. The first attempt has already raised an MSGERROR Status event
    ''' before the fallback runs, even when the fallback succeeds.
    ''' </summary>
    Friend Function DownloadUsers() As NBXError
        Dim result As NBXError

        result = _GetUsersUsingAccessMode1()
        If result = NBXError.NBXERROR_NBXBADRESPONSE Then
            Return _GetUsersUsingAccessMode2()
        Else
            Return result
        End If
    End Function

    ''' <summary>
    ''' Parses the same framed record layout as the account codes, splitting fields on Chr(3). A
    ''' missing record 0 is reported here as a bad response rather than NORECORDS, so it also
    ''' triggers the fallback.
    ''' </summary>
    Private Function _GetUsersUsingAccessMode1() As NBXError
        ' New, but faithful implementation of user tool.

        Dim page As String
        Dim responseStream As Stream
        Dim reader As StreamReader
        Dim response As HttpWebResponse
        Dim offset As Integer
        Dim fields As String()
        Dim index As Integer

        If (_AdminPassword = "") Or (_Address = "") Then
            _Error(NBXError.NBXERROR_NEEDMOREINFO)
            Return NBXError.NBXERROR_NEEDMOREINFO
        End If

        Dim Request As WebRequest = WebRequest.Create("http://" + _Address + "/avconfig.acs")
        Request.Credentials = New NetworkCredential("admin", _AdminPassword)


        Try
            response = Request.GetResponse
            responseStream = response.GetResponseStream()
            reader = New StreamReader(responseStream)
            page = reader.ReadToEnd()
            response.Close()
        Catch
            _Error(NBXError.NBXERROR_NBXBADRESPONSE)
            Return NBXError.NBXERROR_NBXBADRESPONSE
        End Try
        'start stripping the datas down, first cut off some boilerplate
        Dim startPos As Integer
        startPos = page.IndexOf("document.Info.BEGIN")
        If startPos = -1 Then
            _Error(NBXError.NBXERROR_NBXBADRESPONSE)
            Return NBXError.NBXERROR_NBXBADRESPONSE
        End If
        startPos = page.IndexOf("<name='0'", startPos)
        If startPos = -1 Then
            _Error(NBXError.NBXERROR_NBXBADRESPONSE)
            Return NBXError.NBXERROR_NBXBADRESPONSE
        End If

        'cut off the parts we don't want
        Dim endPos As Integer
        endPos = page.IndexOf("document.Info.END", startPos)
        Dim data As String = page.Substring(startPos, endPos - startPos)

        'kill all carriage returns, tabs, nulls, and the section markers
        data = data.Replace(vbCrLf, String.Empty)
        data = data.Replace(vbTab, ",")
        data = data.Substring(1, data.Length - 1)

        'parse records
        Dim separators As Char()
        separators = {"<"c}


        Dim records As String()
        records = data.Split(separators)
        ReDim _UserArray(UBound(records))

        index = 0
        For Each record As String In records
            separators = {Chr(3)}

            fields = record.Split(separators)
            offset = fields(0).IndexOf("'") + 1

            With _UserArray(index)
                .Extension = fields(0).Substring(offset, fields(0).Length - offset).Trim
                .DeviceName = fields(1).Trim
                .FirstName = fields(2).Trim
                .LastName = fields(3).Trim

            End With
            index += 1
        Next
        _LastError = NBXError.NBXERROR_OK
        Return NBXError.NBXERROR_OK
    End Function

    ''' <summary>
    ''' Takes the text between each "addEntry(" and the next ");", then treats every single-quoted
    ''' value inside it as a positional field. Only the first four fields are read.
    ''' </summary>
    Private Function _GetUsersUsingAccessMode2() As NBXError
        'Old stuff that kinda worked, and who knows? Maybe firmware will be upgraded again.
        Dim page As String
        Dim responseStream As Stream
        Dim reader As StreamReader
        Dim response As HttpWebResponse
        Dim fieldMatches As MatchCollection
        Dim slot As Integer

        If (_AdminPassword = "") Or (_Address = "") Then
            _Error(NBXError.NBXERROR_NEEDMOREINFO)
            Return NBXError.NBXERROR_NEEDMOREINFO
        End If

        Dim Request As WebRequest = WebRequest.Create("http://" + _Address + "/admin/directory.eak")
        Request.Credentials = New NetworkCredential("admin", _AdminPassword)


        Try
            response = Request.GetResponse
            responseStream = response.GetResponseStream()
            reader = New StreamReader(responseStream)
            page = reader.ReadToEnd()
            response.Close()
        Catch
            _Error(NBXError.NBXERROR_NBXBADRESPONSE)
            Return NBXError.NBXERROR_NBXBADRESPONSE
        End Try


        Dim index As Integer = 0

        Dim entries As MatchCollection = Regex.Matches(page, "(?<=addEntry\().*?(?=\);)", RegexOptions.Singleline)

        ' Sized to the match count; zero entries gives an empty array rather than Nothing.
        ReDim _UserArray(entries.Count - 1)

        For Each entry As Match In entries

            '[0]=Extension
            '[1]=DeviceName
            '[2]=First Name
            '[3]=Last name
            '[4]=Mac addr
            '[5]=????
            '[6]=BoolForwardVM
            '[7]=BoolRcvMaintAlert
            '[8]=BoolExcludeDir
            '[9]=BoolExcludeAutoAttendantFwd

            fieldMatches = Regex.Matches(entry.Value, "'(.*?)'", RegexOptions.Singleline)

            slot = index

            With _UserArray(slot)
                ' The extension is the run of digits after a literal backslash-x20 sequence, so a
                ' first field of Main\x20105 yields "105". Without that sequence the extension is
                ' empty.
                .Extension = Regex.Match(fieldMatches(0).Groups(1).ToString, "\\x20([0-9]*)", RegexOptions.Singleline).Groups(1).ToString

                .DeviceName = fieldMatches(1).Groups(1).ToString.Trim

                .FirstName = fieldMatches(2).Groups(1).ToString.Trim

                .LastName = fieldMatches(3).Groups(1).ToString.Trim

                index += 1
            End With
        Next

        _LastError = NBXError.NBXERROR_OK
        Return NBXError.NBXERROR_OK
    End Function

    ''' <summary>
    ''' Tries the first login page; on any exception it falls back to the second. A failure of the
    ''' fallback is not caught here and reaches the caller, including the constructor.
    ''' </summary>
    Private Function _GetVersion() As NBXError
        ' Checks the version on the NBX
        Dim text, url As String

        If _Address = String.Empty Then Return NBXError.NBXERROR_NEEDMOREINFO

        Dim Client As New WebClient
        Try

            url = "http://" + _
                _Address + _
                "/login_form_c.i"
            'Figure out if we're talking to 6.x
            text = Client.DownloadString(url)
        Catch
            url = "http://" + _
                _Address + _
                "/.nbx/login_form_c.htm"
            text = Client.DownloadString(url)
        End Try
        ' A page that downloads but does not match the pattern leaves _Version empty, because
        ' Groups(1) of a failed match is the empty string.
        If text = String.Empty Then Return NBXError.NBXERROR_NBXBADRESPONSE

        ' This is a little hairy, but using a regex, these two bits are all we need
        ' because we do absolutely nothing with the data other than check the version.
        ' 
        _Version = _
            Regex.Match(text, "NBX</manufacturer></td>\s*<td class=""c\S*"" align=""center"" valign=""top"" width=""\d*"">\s*<div class=""cm\S*"">\s*(.*)</div>").Groups(1).ToString.Trim
        Return NBXError.NBXERROR_OK

    End Function

    Public Function PurgeArchive() As Boolean
        Return DeleteArchive()
    End Function

    ''' <summary>
    ''' Only the file is removed; the call data and _CallDataTime stay in memory. The next
    ''' LoadCallArchive then needs initialize=True.
    ''' </summary>
    Friend Function DeleteArchive() As Boolean
        ' Deletes the archived data, usually after reset (usually during a NBXCopy task)
        If _
            Not (My.Computer.FileSystem.FileExists("c:\nbxcalldata.dat")) Then Return False
        My.Computer.FileSystem.DeleteFile("c:\nbxcalldata.dat")
        Return True
    End Function

    ''' <summary>
    ''' File layout: bytes 0 to 49 hold the ASCII text of a DateTime.ToBinary value, bytes 50 to 99
    ''' the ASCII record count, then 400 bytes per record. Those are eight 50-byte NUL-padded slots
    ''' in the order auth code, originating extension, originating name, party called, duration,
    ''' start time, type and destination. Record 2 therefore starts at byte 100 + 2 * 400 = 900.
    ''' </summary>
    Private Sub _LoadArchive()
        ' Reads the archive file
        Dim i As Integer = 0

        Dim fileBytes As Byte() = My.Computer.FileSystem.ReadAllBytes("c:\nbxcalldata.dat")
        Dim header(50), countBytes(50) As Byte  'Header and record count for call data 

        Buffer.BlockCopy(fileBytes, 0, header, 0, 50)
        Buffer.BlockCopy(fileBytes, 50, countBytes, 0, 50)

        _CallDataTime = DateTime.FromBinary(CLng(Text.Encoding.ASCII.GetString(header)))

        ' A save date in the future is only reported through Status; loading carries on.
        If _CallDataTime.CompareTo(Now) > 0 Then RaiseEvent Status(NBXStatus.CALLDATAINFUTURE, _CallDataTime.ToString)

        ' A count of 0 makes an empty array, so the merge in LoadCallArchive still works.
        ReDim _CallDataArray(0 To CInt(Text.Encoding.ASCII.GetString(countBytes)) - 1)


        Dim offset As Long = 100

        Dim fields(7)() As Byte

        ' Each copy below overwrites all 50 bytes of its buffer, so text from an earlier record
        ' cannot leak into the next one.
        Dim blank(49) As Byte

        For i = 0 To 49
            blank(i) = 0
        Next

        fields(0) = blank.Clone
        fields(1) = blank.Clone
        fields(2) = blank.Clone
        fields(3) = blank.Clone
        fields(4) = blank.Clone
        fields(5) = blank.Clone
        fields(6) = blank.Clone
        fields(7) = blank.Clone


        For i = 0 To _CallDataArray.GetUpperBound(0)

            Buffer.BlockCopy(fileBytes, offset, fields(0), 0, 50)
            offset += 50
            Buffer.BlockCopy(fileBytes, offset, fields(1), 0, 50)
            offset += 50
            Buffer.BlockCopy(fileBytes, offset, fields(2), 0, 50)
            offset += 50
            Buffer.BlockCopy(fileBytes, offset, fields(3), 0, 50)
            offset += 50
            Buffer.BlockCopy(fileBytes, offset, fields(4), 0, 50)
            offset += 50
            Buffer.BlockCopy(fileBytes, offset, fields(5), 0, 50)
            offset += 50
            Buffer.BlockCopy(fileBytes, offset, fields(6), 0, 50)
            offset += 50
            Buffer.BlockCopy(fileBytes, offset, fields(7), 0, 50)
            offset += 50

            ' Removing the NUL padding restores the original text, and numbers written as digits
            ' parse back with CInt or CLng.
            _CallDataArray(i).authCode = ASCII.GetString(fields(0)).Replace(vbNullChar, String.Empty)
            _CallDataArray(i).OriginatingExtension = ASCII.GetString(fields(1)).Replace(vbNullChar, String.Empty)
            _CallDataArray(i).OriginatingName = ASCII.GetString(fields(2)).Replace(vbNullChar, String.Empty)
            _CallDataArray(i).PartyCalled = ASCII.GetString(fields(3)).Replace(vbNullChar, String.Empty)
            _CallDataArray(i).secondDuration = CInt(ASCII.GetString(fields(4)).Replace(vbNullChar, String.Empty))
            _CallDataArray(i).startTime = (DateTime.FromBinary(CLng(ASCII.GetString(fields(5)).Replace(vbNullChar, String.Empty))))
            _CallDataArray(i).theType = CInt(ASCII.GetString(fields(6)).Replace(vbNullChar, String.Empty))
            _CallDataArray(i).DestinationExtension = ASCII.GetString(fields(7)).Replace(vbNullChar, String.Empty)

        Next

    End Sub

    ''' <summary>
    ''' Writes the whole array in the layout _LoadArchive reads. The buffer starts zero-filled,
    ''' which supplies the NUL padding. The header stores Today, not the latest call time. The
    ''' strings must not be Nothing, and only names and called parties are cut to 50 characters, so
    ''' every other field must already fit its slot.
    ''' </summary>
    Private Sub _SaveArchive()
        ' Saves the archive file 
        Dim callEntry As CallDataType

        ' A VB upper bound is inclusive, so the buffer is one byte longer than 400 per record plus
        ' 100.
        Dim fileBytes(400 * _CallDataArray.GetLength(0) + 100) As Byte ' Format guarantees each entry will be 400 bytes of data, after 100 bytes of general data ;)
        Dim dateBytes As Byte() = Encoding.ASCII.GetBytes(Today.ToBinary)
        Dim countBytes As Byte() = Encoding.ASCII.GetBytes(_CallDataArray.GetLength(0))

        Buffer.BlockCopy(dateBytes, 0, fileBytes, 0, dateBytes.GetLength(0)) 'DateTime in binary format
        Buffer.BlockCopy(countBytes, 0, fileBytes, 50, countBytes.GetLength(0)) 'Number of entries of call data.


        Dim offset As Long = 100

        Dim fields(7)() As Byte

        For Each archivedCall As CallDataType In _CallDataArray
            callEntry = archivedCall

            ' Cut before encoding so these two fields cannot spill into the next slot.
            If archivedCall.OriginatingName.Length > 50 Then callEntry.OriginatingName = callEntry.OriginatingName.Substring(0, 50)
            If callEntry.PartyCalled.Length > 50 Then callEntry.PartyCalled = callEntry.PartyCalled.Substring(0, 50)

            With callEntry
                ' ASCII encoding replaces any non-ASCII character with '?', so such names come
                ' back altered after a reload.
                fields(0) = Encoding.ASCII.GetBytes(.authCode)
                fields(1) = Encoding.ASCII.GetBytes(.OriginatingExtension)
                fields(2) = Encoding.ASCII.GetBytes(.OriginatingName)
                fields(3) = Encoding.ASCII.GetBytes(.PartyCalled)
                ' Numbers, the binary start time and the call type are stored as decimal text; a
                ' 125-second call stores "125" and CALLTYPE_OUTGOING stores "1".
                fields(4) = Encoding.ASCII.GetBytes(.secondDuration)
                fields(5) = Encoding.ASCII.GetBytes(.startTime.ToBinary)
                fields(6) = Encoding.ASCII.GetBytes(.theType)
                fields(7) = Encoding.ASCII.GetBytes(.DestinationExtension)
            End With

            Buffer.BlockCopy(fields(0), 0, fileBytes, offset, fields(0).GetLength(0)) : offset += 50 'auth code
            Buffer.BlockCopy(fields(1), 0, fileBytes, offset, fields(1).GetLength(0)) : offset += 50
            Buffer.BlockCopy(fields(2), 0, fileBytes, offset, fields(2).GetLength(0)) : offset += 50
            Buffer.BlockCopy(fields(3), 0, fileBytes, offset, fields(3).GetLength(0)) : offset += 50
            Buffer.BlockCopy(fields(4), 0, fileBytes, offset, fields(4).GetLength(0)) : offset += 50
            Buffer.BlockCopy(fields(5), 0, fileBytes, offset, fields(5).GetLength(0)) : offset += 50
            Buffer.BlockCopy(fields(6), 0, fileBytes, offset, fields(6).GetLength(0)) : offset += 50
            Buffer.BlockCopy(fields(7), 0, fileBytes, offset, fields(7).GetLength(0)) : offset += 50

        Next

        ' Replaces the whole file, then records today's date as the new download start point.
        My.Computer.FileSystem.WriteAllBytes("c:\nbxcalldata.dat", fileBytes, False)
        _CallDataTime = Today()
    End Sub


    Public Function SetSpeedDials(ByVal dials As SpeedDialType()) As NBXError
        Return UploadSpeedDials(dials)
    End Function

    ''' <summary>
    ''' Requires exactly 100 entries, which map to device slots 100 to 199 in order. Each entry is
    ''' sent as its own GET. The first failure returns at once without updating _LastError, leaving
    ''' earlier slots already changed on the device. An entry with a number but a Nothing comment
    ''' throws inside the Try and ends the upload.
    ''' </summary>
    Friend Function UploadSpeedDials(ByVal dials As SpeedDialType()) As NBXError
        Dim iDialcode As Integer

        Dim client As WebClient
        Dim url As String

        'Set NBX Speed dials
        If (_AdminPassword = "") Or (_Address = "") Or (dials.GetLength(0) <> 100) Then Return NBXError.NBXERROR_NEEDMOREINFO


        iDialcode = 100

        For Each dial As SpeedDialType In dials
            Try
                client = New WebClient
                client.Credentials = New NetworkCredential("admin", _AdminPassword)
                If Not dial.Number = String.Empty Then
                    url = String.Concat( _
                        "http://", _
                        _Address, _
                        "/spdialconfig.acs?x=", iDialcode, _
                        "&AA=#", dial.Number, _
                        "&N=", dial.AccountCode, _
                        "&C=", dial.Comment.Replace(" ", "\x20"), _
                        "&action=Update")
                    ' Every '#' in the finished URL, including the one before the number, is
                    ' replaced with the literal text the device form expects.
                    url = url.Replace("#", "NUM3NUM")

                Else
                    ' An entry with an empty number sends only the slot and the update action.
                    url = String.Concat("http://", _
                                        _Address, _
                                        "/spdialconfig.acs?x=", iDialcode, _
                                        "&action=Update")

                End If
                client.DownloadString(url)
            Catch
                Return NBXError.NBXERROR_NBXBADRESPONSE
            End Try
            ' Reports the 1-based position, so slot 100 is reported as 1.
            RaiseEvent Status(NBXStatus.SPDDIALUPLOADED, iDialcode - 99)
            iDialcode += 1
        Next
        _LastError = NBXError.NBXERROR_OK
        Return NBXError.NBXERROR_OK
    End Function

    ' Mailbox progress handler. This is a private handler that is attached to indicate
    ' mailbox progress download sizes
    Private Sub _mailProgress(ByVal bytesReceived As Long) Handles theNBX.progress
        ' Pairs the running byte count with the size estimate stored by RetrieveMessages, which
        ' holds the previous message's estimate until the next header is read.
        RaiseEvent Status(NBXStatus.MSGDOWNLOADING, Str(bytesReceived) & " of " & _Filename)
    End Sub

    Public Function UpdateAccountCodes(ByVal codes() As AccountCodeType) As NBXError
        Return UploadAccountCodes(codes)
    End Function

    ''' <summary>
    ''' Reads the device's current codes, deletes each one, then adds every supplied code. NORECORDS
    ''' counts as an empty device. Any other read error fetches the page again and returns that
    ''' result. Because deletion happens first, a failure part-way through the adds leaves the
    ''' device with only the codes sent so far.
    ''' </summary>
    Friend Function UploadAccountCodes(ByVal codes() As AccountCodeType) As NBXError
        Dim Count As Integer = 0
        Dim Client As WebClient
        Dim publicFlag As String
        Dim uploadClient As WebClient
        Dim currentState As NBXError

        If (_AdminPassword = "") Or _
            (_Address = "") Or _
            (codes.GetLength(0) = 0) Then _
            Return NBXError.NBXERROR_NEEDMOREINFO

        ' Get the current ACs on the NBX because we will delete them first

        currentState = ParseAccountCodes()

        If (currentState <> NBXError.NBXERROR_OK) And (currentState <> NBXError.NBXERROR_NORECORDS) Then Return ParseAccountCodes()

        If currentState = NBXError.NBXERROR_OK Then

            ' Delete all existing account codes.

            For Each existingCode As AccountCodeType In _AccountCodeArray

                Try
                    Client = New WebClient
                    Client.Credentials = New NetworkCredential("admin", _AdminPassword)
                    Client.DownloadString("http://" & _Address & "/acctcodeconfig.acs?action=delete&name=" & existingCode.Code & "&action=Update")
                Catch
                    Return NBXError.NBXERROR_NBXBADRESPONSE
                End Try

            Next
        End If
        ' The array is replaced before sending, so it reflects the requested codes even if an add
        ' fails later.
        _AccountCodeArray = codes.Clone
        ' Send the account codes
        For Each newCode As AccountCodeType In _AccountCodeArray


            If Not newCode.isPublic Then
                publicFlag = String.Empty
            Else
                publicFlag = "&R=notpriv"
            End If


            Try
                uploadClient = New WebClient
                uploadClient.Credentials = New NetworkCredential("admin", _AdminPassword)
                uploadClient.DownloadString("http://" & _Address & "/acctcodeconfig.acs?action=add&name=" & newCode.Code & "&N=" & newCode.Name.Replace(" ", "\x20") & _
                                    "&D=" & newCode.Description.Replace(" ", "\x20") & publicFlag & "&action=Update")
            Catch
                Return NBXError.NBXERROR_NBXBADRESPONSE
            End Try


            Count += 1
            ' Progress is a percentage of the list; the third of four codes reports 75.
            RaiseEvent Status(NBXStatus.ACCTCODEUPLOADED, Count / _AccountCodeArray.GetLength(0) * 100)
        Next
        _LastError = NBXError.NBXERROR_OK
        Return NBXError.NBXERROR_OK
    End Function

    '-- Private Methods --

    ' Returns true if we're >= NBX OS 6.x
    Private Function _abovev6() As Boolean
        ' Leading x, X, r and R characters are trimmed, and only the first remaining character is
        ' read as the major version, so "R6.0.3" gives 6 and True. If the version is still empty,
        ' reading Chars(0) throws.
        If SystemVersion = String.Empty Then _GetVersion()
        Dim trimChars As Char() = {"x"c, "X"c, "r"c, "R"c}
        Dim versionText As String = SystemVersion.TrimStart(trimChars)
        If Val(versionText.Chars(0)) >= 6 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Orders call records by startTime, earliest first, for Array.Sort.
    ''' </summary>
    Public Class NbxCallComparer
        Implements IComparer
        Public Overridable Function Compare(ByVal first As Object, ByVal second As Object) As Integer Implements IComparer.Compare
            Return CompareCalls(first, second)
        End Function

        ''' <summary>
        ''' A Nothing argument counts as a default record whose startTime is DateTime.MinValue, so
        ''' it sorts ahead of every real call.
        ''' </summary>
        Friend Overridable Function CompareCalls(ByVal first As Object, ByVal second As Object) As Integer
            Dim emptyCall As SerialSource.CallDataType
            Dim firstCall As CallDataType
            Dim secondCall As CallDataType

            If first Is Nothing Then
                firstCall = emptyCall
            Else
                firstCall = DirectCast(first, SerialSource.CallDataType)
            End If
            If second Is Nothing Then
                secondCall = emptyCall
            Else
                secondCall = DirectCast(second, SerialSource.CallDataType)
            End If


            Return DateTime.Compare(firstCall.startTime, secondCall.startTime)
        End Function
    End Class


    'NBX file finding class nested within the Class
    Public Class NBXFinder
        ''' <summary>
        ''' Bound to the fixed port and closed after the first datagram, so each instance can report
        ''' only one sender.
        ''' </summary>
        Private m_sock As Sockets.UdpClient
        Public Event FoundNBX(ByVal address As String)
        Private m_Address As String
        Private m_Found As Boolean = False
        ''' <summary>
        ''' Binds the port, joins the multicast group and starts a single asynchronous receive, all
        ''' inside the constructor. Listening therefore begins at construction, and a second live
        ''' instance in the same process fails to bind the port.
        ''' </summary>
        Public Sub New()
            ' Initialize the UDP socket on port 2096 and join the NBX multicast address
            m_sock = New Sockets.UdpClient(2096)
            m_sock.JoinMulticastGroup(System.Net.IPAddress.Parse("224.0.0.224"))


            ' Placeholder only; EndReceive replaces it with the sender's endpoint.
            Dim endpoint As IPEndPoint = New IPEndPoint(0, 0)
            Dim state As New FinderState

            state.Endpoint = endpoint
            state.Client = m_sock
            ' Wait for a datagram
            m_sock.BeginReceive(AddressOf _FoundNBX, state)
        End Sub

        Public ReadOnly Property Address As String
            Get
                Return FoundAddress
            End Get
        End Property

        Friend ReadOnly Property FoundAddress As String
            Get
                Return m_Address
            End Get
        End Property

        ''' <summary>
        ''' Set from a thread-pool callback; DiscoverDevice polls it rather than handling the
        ''' FoundNBX event.
        ''' </summary>
        Public ReadOnly Property IsAddressFound As Boolean
            Get
                Return Found
            End Get
        End Property

        Friend ReadOnly Property Found As Boolean
            Get
                Return m_Found
            End Get
        End Property


        ''' <summary>
        ''' Runs on a thread-pool thread when the first datagram arrives. EndReceive fills the local
        ''' endpoint with the sender's address. The socket is then closed, so no later datagram is
        ''' seen. The address is stored before the flag is set, so a poller that sees Found also
        ''' sees the address.
        ''' </summary>
        Private Sub _FoundNBX(ByVal result As IAsyncResult)
            'Async method gets fired off when a message comes over port 2096, and stores the IP 
            ' of the responder in Address. The App should watch for change of state on IsAddressFound
            ' to do something meaningful. 

            Dim state As FinderState = CType(result.AsyncState, FinderState)


            With state
                Dim endpoint As IPEndPoint = .Endpoint
                Dim Sock As System.Net.Sockets.UdpClient = .Client

                Sock.EndReceive(result, endpoint)
                m_sock.DropMulticastGroup(System.Net.IPAddress.Parse("224.0.0.224"))
                m_sock.Close()

                m_Address = endpoint.Address.ToString
                m_Found = True
                RaiseEvent FoundNBX(m_Address)
            End With
        End Sub

        ''' <summary>
        ''' Carries the socket and endpoint through the asynchronous receive's state argument into
        ''' _FoundNBX.
        ''' </summary>
        Private Structure FinderState
            Public Client As System.Net.Sockets.UdpClient
            Public Endpoint As System.Net.IPEndPoint
        End Structure

    End Class


End Class
End Namespace
