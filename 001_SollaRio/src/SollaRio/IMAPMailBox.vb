' Keeps a local, file-cached copy of one server mailbox, refreshed on background threads and
' exposed to callers through message IDs and events. The constructor loads the cache file, runs a
' first Reload cycle and, when polling is requested, arms a timer that starts further cycles.
' Reload connects through the Telnet class, lists the mailbox, fetches headers and bodies for UIDs
' not yet held, pushes read flags, and drops local messages the server no longer lists. Deletions
' go through FireDeletions, either at once or queued in DeletionBuffer until the next cycle.
' CurrentStatus is the shared gate: cycles start only from READY, and callers wait by polling it.
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace SollaRio
Public Class IMAPMailBox : Implements IDisposable
#Region "VariableDECL"
    ''' <summary>
    ''' Used in ReadMessageBody as the resource index for the first section pattern.
    ''' </summary>
    Private Const cMIME As Integer = 45
    ''' <summary>
    ''' Compared with LastWriteFails using equality, so the terminal error fires on exactly the 25th
    ''' consecutive read-only response.
    ''' </summary>
    Private Const cMAXWRITE As Integer = 25  'how many times can the program try to write before reporting an error
    ''' <summary>
    ''' Only created when polling is requested; otherwise it stays Nothing and ReleaseResources
    ''' skips it.
    ''' </summary>
    Private WithEvents CheckForNew As Timers.Timer
    ''' <summary>
    ''' Each Reload and FireDeletions call replaces this with a fresh connection, so it always
    ''' refers to the most recently opened session.
    ''' </summary>
    Friend WithEvents LowlevelConnection As Telnet 'low-level connection class
    Private UpdateThread As Thread
    Public Event ErrorEvent(ByVal errorCode As IMAPERROR)
    ''' <summary>
    ''' Holds the cache file path, built in the constructor from the cache prefix, the untrimmed
    ''' username and a resource suffix.
    ''' </summary>
    Private mp_uid As String 'mailbox path 
    ''' <summary>
    ''' Once set, ComputeArrayPosition reports every UID as absent and timer ticks stop starting
    ''' cycles.
    ''' </summary>
    Private m_Disposed As Boolean = False  'should the class no longer respond to calls
    Private m_password As String
    Private m_status As IMAPSTATUS
    Private m_username As String
    Public Event MessageDeleted(ByVal messageId As Integer)
    Public Event MessageRead(ByVal messageId As Integer)
    ''' <summary>
    ''' The local message store: filled from the cache file, extended and pruned by Reload, written
    ''' back by SaveNow, and set to Nothing on release.
    ''' </summary>
    Private Messages As New Generic.List(Of message)
    ''' <summary>
    ''' UIDs queued for deletion. VisibleIds hides them at once, and they are sent at the start of
    ''' the next Reload.
    ''' </summary>
    Private DeletionBuffer As New Generic.List(Of Integer)
    Private ToRead As New Generic.List(Of Integer)
    Public Event NewMessage(ByVal messageId As Integer)
    ''' <summary>
    ''' Also decides whether RemoveMessage queues a deletion or sends it immediately.
    ''' </summary>
    Private m_checkfornewmessages As Boolean
    ''' <summary>
    ''' Holds the constructor's mailboxpath argument, which is converted with CInt and used as the
    ''' connection port.
    ''' </summary>
    Private RemoteMailServerPort As String
    Private RemoteMailServer As String
    Public Event StatusChanged(ByVal newStatus As IMAPSTATUS)
    Private m_lasterr As IMAPERROR
    ''' <summary>
    ''' When True, Reload pushes read flags to the server. It starts True, so the first writable
    ''' cycle always pushes. FireDeletions, unread new messages and SetReadSync can set it again.
    ''' </summary>
    Private dirty As Boolean = True
    ''' <summary>
    ''' Counts consecutive read-only listings across both Reload and FireDeletions; any writable
    ''' listing resets it to 0.
    ''' </summary>
    Private LastWriteFails As Integer = 0
    Public Enum IMAPSTATUS
        IMAP_STATUS_BUSY = 0
        IMAP_STATUS_ERROR = 1
        IMAP_STATUS_READY = 2
        IMAP_STATUS_DISPOSED = 3
    End Enum
    Public Enum IMAPERROR
        IMAP_ERROR_OK = 0
        IMAP_ERROR_BADCRDENTIALS = 1
        IMAP_ERROR_CANTCONNECT = 2
        IMAP_ERROR_BADMSG = 3
        IMAP_ERROR_PANIC = 4
        IMAP_ERROR_INPROGRESS = 5
        IMAP_ERROR_DISPOSED = 6
        IMAP_ERROR_MAILBOXREADONLY = 7
        IMAP_ERROR_MAXWRITEFAILS = 8
        IMAP_ERROR_CANNOTDECODE = 9
    End Enum
#End Region
#Region "public stuff"
    ''' <summary>
    ''' Shorter overloads fill the missing arguments from resource strings, with polling off and a
    ''' 45-second interval.
    ''' </summary>
    Public Sub New(ByVal username As String, ByVal password As String, ByVal server As String)
        Me.New(username, password, server, Resources3.StringDecoder.GetDecodedString(4, Nothing), False, Resources3.StringDecoder.GetDecodedString(5, Nothing), 45)
    End Sub
    ''' <summary>Class constructor
    ''' </summary>
    ''' <param name="username">username for the imap account</param>
    ''' <param name="password">password for the imap account</param>
    ''' <param name="server">location of the mail server</param>
    ''' <param name="mailboxpath">port of the mail server</param>
    Public Sub New(ByVal username As String, ByVal password As String, ByVal server As String, ByVal mailboxpath As String)
        Me.New(username, password, server, mailboxpath, False, Resources3.StringDecoder.GetDecodedString(5, Nothing), 45)
    End Sub
    Public Sub New(ByVal username As String, ByVal password As String, ByVal server As String, ByVal mailboxpath As String, ByVal checkfornewmessages As Boolean)
        Me.New(username, password, server, mailboxpath, checkfornewmessages, Resources3.StringDecoder.GetDecodedString(5, Nothing), 45)
    End Sub
    Public Sub New(ByVal username As String, ByVal password As String, ByVal server As String, ByVal mailboxpath As String, ByVal checkfornewmessages As Boolean, ByVal cacheprefix As String)
        Me.New(username, password, server, mailboxpath, checkfornewmessages, cacheprefix, 45)
    End Sub
    ''' <summary>
    ''' The status stays BUSY while the cache loads and becomes READY only just before
    ''' StartUpdateCycle, because Reload refuses to run unless it sees READY. MailCheckInterval is
    ''' in seconds, so 45 gives a 45000 ms timer interval.
    ''' </summary>
    Public Sub New(ByVal username As String, ByVal password As String, ByVal server As String, ByVal mailboxpath As String,
                   ByVal checkfornewmessages As Boolean, ByVal cacheprefix As String, ByVal MailCheckInterval As Integer)
        Me.CurrentStatus = IMAPSTATUS.IMAP_STATUS_BUSY
        RemoteMailServer = server
        RemoteMailServerPort = mailboxpath
        m_checkfornewmessages = checkfornewmessages
        ' Only the credentials are trimmed. The cache path below uses the raw username, so " bob"
        ' and "bob" log in the same way but use different cache files.
        Me.m_username = username.Trim
        m_password = password.Trim
        mp_uid = cacheprefix & username & Resources3.StringDecoder.GetDecodedString(3, Nothing)
        Me.LoadNow()
        CurrentStatus = IMAPSTATUS.IMAP_STATUS_READY

        ' Blocks until the new Reload thread moves the status away from READY.
        StartUpdateCycle() 'start a new thread with the reader in it
        ' Without polling there is no timer, so later refreshes happen only through Update or
        ' RefreshNow.
        If Not (m_checkfornewmessages = True) Then
            Exit Sub
        End If
        Me.CheckForNew = New Timers.Timer
        Me.CheckForNew.Interval = MailCheckInterval * 1000
        Me.CheckForNew.Start()
    End Sub
    Public ReadOnly Property GetAllIDs() As Integer()
        Get
            Return VisibleIds
        End Get
    End Property
    ''' <summary>
    ''' Returns UIDs in the order of the local list, leaving out any that are queued in
    ''' DeletionBuffer.
    ''' </summary>
    Friend ReadOnly Property VisibleIds() As Integer()
        Get
            Dim messageids As Generic.List(Of Integer) = New Generic.List(Of Integer)
            For Each msg As message In Messages
                If Not (DeletionBuffer.Contains(msg.MessageId)) Then messageids.Add(msg.MessageId)
            Next
            Return messageids.ToArray
        End Get
    End Property
    Public Function GetMessage(ByVal id As Integer) As message
        Return FindMessage(id)
    End Function
    ''' <summary>
    ''' Linear lookup by UID. When the UID is not held, this returns Nothing and records BADMSG; a
    ''' successful lookup leaves the previous error in place.
    ''' </summary>
    Friend Function FindMessage(ByVal id As Integer) As message
        Dim i As Integer = ComputeArrayPosition(id)
        If Not (i = -1) Then
            Return Messages.Item(i)
        End If
        'otherwise...

        m_lasterr = IMAPERROR.IMAP_ERROR_BADMSG
        Return Nothing

    End Function
    Public ReadOnly Property LastError() As IMAPERROR
        Get
            Return CurrentError
        End Get
    End Property
    Friend ReadOnly Property CurrentError() As IMAPERROR
        Get
            Return m_lasterr
        End Get
    End Property
    Private Property Reader() As Telnet
        Get
            Return LowlevelConnection
        End Get
        Set(ByVal value As Telnet)
            LowlevelConnection = value
        End Set
    End Property
    ''' <summary>
    ''' Every assignment raises StatusChanged, even when the value does not change, on whichever
    ''' thread made the assignment (usually the Reload worker).
    ''' </summary>
    Private Property CurrentStatus() As IMAPSTATUS
        Get
            Return m_status
        End Get
        Set(ByVal value As IMAPSTATUS)
            m_status = value
            RaiseEvent StatusChanged(m_status)
        End Set
    End Property
    Public ReadOnly Property Status() As IMAPSTATUS
        Get
            Return StatusSnapshot
        End Get
    End Property
    Friend ReadOnly Property StatusSnapshot() As IMAPSTATUS
        Get
            Return CurrentStatus
        End Get
    End Property
#End Region
#Region "weevents"
    ''' <summary>
    ''' Runs on a thread-pool thread at each timer tick and repeats while the timer's default
    ''' AutoReset is on. Each tick starts a separate cycle thread.
    ''' </summary>
    Private Sub timecheck(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CheckForNew.Elapsed
        If m_Disposed Then Exit Sub
        StartUpdateCycle()
    End Sub
#End Region
#Region "reader-threaded"
    ''' <summary>
    ''' Runs on UpdateThread. It sends queued deletions, reconnects, checks whether the mailbox is
    ''' writable, reads the size and unread UIDs, adds messages with unseen UIDs, pushes read flags,
    ''' and finally removes local messages that the server no longer lists.
    ''' </summary>
    Private Sub Reload()
        Dim i As Integer = 0
        Dim tmp_loc As String = Nothing
        Dim matches As MatchCollection = Nothing
        Dim tprev As Integer = 0
        Dim tmp_msg As Object = Nothing
        Dim toptions As MatchCollection = Nothing
        Dim tempmessage As message = Nothing
        Dim server_mailbox_readonly As Boolean = False
        Dim mini As Integer = Int32.MaxValue
        Dim maxi As Integer = Int32.MinValue
        ' Exits without work while another cycle holds BUSY, after an ERROR, or once disposed.
        If Not (Me.CurrentStatus = IMAPSTATUS.IMAP_STATUS_READY) Or m_Disposed Then Exit Sub
        CurrentStatus = IMAPSTATUS.IMAP_STATUS_BUSY
        ' Deletions go first on their own connection, so the listing that follows no longer
        ' contains those UIDs.
        If DeletionBuffer.Count > 0 Then
            Me.FireDeletions(DeletionBuffer)
        End If
        ' CInt throws on a non-numeric port string, and that exception is raised on the worker
        ' thread.
        Reader = New Telnet(RemoteMailServer, CInt(RemoteMailServerPort), False)
        ' A failed connection disposes the whole mailbox, so no later cycle runs.
        If Not Reader.Connect Then
            Me.CurrentStatus = IMAPSTATUS.IMAP_STATUS_ERROR
            m_lasterr = IMAPERROR.IMAP_ERROR_CANTCONNECT
            RaiseEvent ErrorEvent(IMAPERROR.IMAP_ERROR_CANTCONNECT)
            Me.Dispose()

            Exit Sub
        End If
        With Me.Reader
            ' The result of this first Login is ignored; the second call decides whether the
            ' credentials are accepted.
            .Login(Resources3.StringDecoder.GetDecodedString(6, Nothing), Resources3.StringDecoder.GetDecodedString(7, Nothing) & Me.m_username & Resources3.StringDecoder.GetDecodedString(8, Nothing) & m_password)
            If Not .Login(Resources3.StringDecoder.GetDecodedString(9, Nothing), Resources3.StringDecoder.GetDecodedString(10, Nothing)) Then
                Me.CurrentStatus = IMAPSTATUS.IMAP_STATUS_ERROR
                m_lasterr = IMAPERROR.IMAP_ERROR_BADCRDENTIALS
                RaiseEvent ErrorEvent(IMAPERROR.IMAP_ERROR_BADCRDENTIALS)
                Me.Dispose()
                Exit Sub
            End If
            ' After GetDir, Reader.Response holds the listing that is used below for the read-only
            ' check and the inbox size.
            .GetDir(Resources3.StringDecoder.GetDecodedString(9, Nothing), False)
        End With
        Dim direct As String = Reader.Response

        ' A response equal to resource string 0 counts as a panic: the status becomes ERROR and
        ' the mailbox is disposed.
        If direct = Resources3.StringDecoder.GetDecodedString(0, Nothing) Then Me.CurrentStatus = IMAPSTATUS.IMAP_STATUS_ERROR : m_lasterr = IMAPERROR.IMAP_ERROR_PANIC : RaiseEvent ErrorEvent(IMAPERROR.IMAP_ERROR_PANIC) : Me.Dispose() : Exit Sub


        ' In a read-only mailbox the cycle still reads mail but skips the flag push. For example,
        ' 24 read-only cycles in a row each raise MAILBOXREADONLY; the 25th raises MAXWRITEFAILS
        ' instead and disposes.
        If direct.ToLower.Contains(Resources3.StringDecoder.GetDecodedString(11, Nothing)) Then
            LastWriteFails += 1
            If LastWriteFails = cMAXWRITE Then
                m_lasterr = IMAPERROR.IMAP_ERROR_MAXWRITEFAILS
                RaiseEvent ErrorEvent(IMAPERROR.IMAP_ERROR_MAXWRITEFAILS)
                Me.Dispose()
                Exit Sub
            Else
                RaiseEvent ErrorEvent(IMAPERROR.IMAP_ERROR_MAILBOXREADONLY)
            End If
            server_mailbox_readonly = True
        Else
            LastWriteFails = 0
        End If
        'Compute the current size of the inbox
        Dim inboxSize As Integer = CInt(Regex.Match(direct, Resources3.StringDecoder.GetDecodedString(12, Nothing)).Groups(1).Value)
        ' Starts as every held UID. UIDs that the server still lists are removed in the loop, so
        ' whatever remains has disappeared from the server and is deleted at the end.
        Dim newm As New Generic.List(Of Integer)
        For i = 0 To (Messages.Count - 1)

            newm.Add(Messages.Item(i).uniqueID)
        Next

        'first, lets figure whats changed
        'Look for any new messages
        Dim unreadMessages As Generic.List(Of Integer) = New Generic.List(Of Integer)
        ' With an empty inbox nothing is fetched and the loop below does not run, so every held
        ' message ends up in newm and is removed.
        If inboxSize > 0 Then
            ' This response maps sequence numbers to UIDs; the loop below matches each number i in
            ' it.
            Reader.Exec(Resources3.StringDecoder.GetDecodedString(13, Nothing) & inboxSize & Resources3.StringDecoder.GetDecodedString(14, Nothing))
            Reader.WaitFor(0, Resources3.StringDecoder.GetDecodedString(15, Nothing))

            tmp_loc = Reader.Response

            Reader.Exec(Resources3.StringDecoder.GetDecodedString(16, Nothing))
            Reader.WaitFor(0, Resources3.StringDecoder.GetDecodedString(17, Nothing))

            ' The whole text of each match (group 0) is parsed as the UID of an unread message.
            matches = Regex.Matches(Reader.Response, Resources3.StringDecoder.GetDecodedString(18, Nothing))
            For Each found As Match In matches
                unreadMessages.Add(CInt(found.Groups.Item(0).Value))
            Next
            ' Merges local read-state edits into the unread list before new messages are
            ' classified and before flags are pushed.
            Call Me.ClearBlocked(unreadMessages)
        End If
        ' mini and maxi track the lowest and highest UID seen, which bound the range used by the
        ' flag push below.
        For i = 1 To inboxSize
            'first, find the uid
            tmp_msg = Regex.Match(tmp_loc, Resources3.StringDecoder.GetDecodedString(19, Nothing) & i & Resources3.StringDecoder.GetDecodedString(20, Nothing)).Groups.Item(1).Value
            ' Gives the message's index in Messages, or -1 when that UID is not held yet.
            tprev = ComputeArrayPosition(CInt(tmp_msg))
            If tmp_msg > maxi Then
                maxi = CInt(tmp_msg)
            End If
            If tmp_msg < mini Then
                mini = CInt(tmp_msg)
            End If
            ' A message that is already held is kept as it is; its stored headers and body are not
            ' fetched again.
            If Not (tprev = -1) Then '-1 is not found
                newm.Remove(CInt(tmp_msg))
            Else
                'If its not in the list, Add
                tempmessage = New message


                ' The unread list has already been adjusted by ClearBlocked, so local edits win
                ' here as well.
                If unreadMessages.Contains(CInt(tmp_msg)) Then
                    tempmessage.hasbeenRead = False
                Else
                    tempmessage.hasbeenRead = True
                End If
                ' Header fetch. The matches are read by position: 0 is the date; 1 is the subject;
                ' 2, 4 and 5 build the sender; 14, 16 and 17 build the recipient. A reply with
                ' fewer matches throws on the worker thread.
                Reader.Exec(Resources3.StringDecoder.GetDecodedString(21, Nothing) & tmp_msg & Resources3.StringDecoder.GetDecodedString(22, Nothing))
                Reader.WaitFor(0, Resources3.StringDecoder.GetDecodedString(15, Nothing))

                direct = Reader.Response
                toptions = Regex.Matches(direct, Resources3.StringDecoder.GetDecodedString(23, Nothing))
                ' The date text is cut one character before the first occurrence of resource
                ' string 24, then parsed with an exact format and culture that also come from
                ' resource strings.
                tempmessage.m_date = DateTime.ParseExact(toptions.Item(0).Groups.Item(1).Value.Substring(0, toptions.Item(0).Groups.Item(1).Value.IndexOf(Resources3.StringDecoder.GetDecodedString(24, Nothing)) - 1), Resources3.StringDecoder.GetDecodedString(25, Nothing), New System.Globalization.CultureInfo(Resources3.StringDecoder.GetDecodedString(26, Nothing), True))
                tempmessage.m_subject = toptions.Item(1).Groups.Item(1).Value
                tempmessage.m_from = (Resources3.StringDecoder.GetDecodedString(27, Nothing) & toptions.Item(2).Groups.Item(1).Value & Resources3.StringDecoder.GetDecodedString(28, Nothing) & toptions.Item(4).Groups.Item(1).Value & Resources3.StringDecoder.GetDecodedString(29, Nothing) & toptions.Item(5).Groups.Item(1).Value & Resources3.StringDecoder.GetDecodedString(30, Nothing))
                tempmessage.m_to = (Resources3.StringDecoder.GetDecodedString(27, Nothing) & toptions.Item(14).Groups.Item(1).Value & Resources3.StringDecoder.GetDecodedString(28, Nothing) & toptions.Item(16).Groups.Item(1).Value & Resources3.StringDecoder.GetDecodedString(29, Nothing) & toptions.Item(17).Groups.Item(1).Value & Resources3.StringDecoder.GetDecodedString(30, Nothing))
                tempmessage.uniqueID = CInt(tmp_msg)
                ' A second fetch for the same UID, whose response becomes the raw body given to
                ' ReadMessageBody.
                Reader.Exec(Resources3.StringDecoder.GetDecodedString(21, Nothing) & CStr(tmp_msg) & Resources3.StringDecoder.GetDecodedString(31, Nothing))
                Reader.WaitFor(0, Resources3.StringDecoder.GetDecodedString(15, Nothing))
                direct = Reader.Response

                ' A panic at this point sets ERROR and ends the cycle without disposing, and the
                ' half-built message is not added.
                If direct = Resources3.StringDecoder.GetDecodedString(0, Nothing) Then Me.CurrentStatus = IMAPSTATUS.IMAP_STATUS_ERROR : m_lasterr = IMAPERROR.IMAP_ERROR_PANIC : RaiseEvent ErrorEvent(IMAPERROR.IMAP_ERROR_PANIC) : Exit Sub

                ' An unread arrival forces a flag push in this same cycle.
                If tempmessage.hasbeenRead = False Then
                    Me.dirty = True
                End If

                ' Decoding errors are reported through ErrorEvent, but the message is still added
                ' with whatever parts were parsed.
                Me.ReadMessageBody(tempmessage, direct)
                Messages.Add(tempmessage)
                ' Raised on the worker thread once for each added UID.
                RaiseEvent NewMessage(CInt(tmp_msg))

            End If
        Next i
        If Not (server_mailbox_readonly) Then 'if its in read-only mode we cant talk to the server
            If Me.dirty Then
                ' When every message is unread, one command over the UID range mini..maxi covers all
                ' of them. Otherwise a range command is sent first, then one command per unread
                ' UID. Example: UIDs 10..14 with 12 unread sends the range 10:14, then a command
                ' for 12 alone.
                If unreadMessages.Count >= inboxSize Then
                    Reader.Exec(Resources3.StringDecoder.GetDecodedString(32, Nothing) & mini & Resources3.StringDecoder.GetDecodedString(33, Nothing) & maxi & Resources3.StringDecoder.GetDecodedString(34, Nothing))
                    Reader.WaitFor(0, Resources3.StringDecoder.GetDecodedString(35, Nothing))
                Else
                    Reader.Exec(Resources3.StringDecoder.GetDecodedString(32, Nothing) & mini & Resources3.StringDecoder.GetDecodedString(33, Nothing) & maxi & Resources3.StringDecoder.GetDecodedString(36, Nothing))
                    Reader.WaitFor(0, Resources3.StringDecoder.GetDecodedString(35, Nothing))
                    ' Each unread UID gets its own command, and the list is emptied as it goes.
                    While unreadMessages.Count > 0
                        Reader.Exec(Resources3.StringDecoder.GetDecodedString(32, Nothing) & unreadMessages.Item(0) & Resources3.StringDecoder.GetDecodedString(34, Nothing))
                        Reader.WaitFor(0, Resources3.StringDecoder.GetDecodedString(35, Nothing))
                        unreadMessages.RemoveAt(0)
                    End While

                End If
            End If
            ' This is reached only in writable mode, so in read-only mode a pending push carries
            ' over to the next cycle.
            Me.dirty = False
        End If
        ' Sends the same closing command, resource string 37, that FireDeletions and
        ' ReleaseResources send.
        Reader.Exec(Resources3.StringDecoder.GetDecodedString(37, Nothing))
        i = 0

        ' Example: the cache holds UIDs 3, 5 and 8, and the server lists 5, 8 and 9. The loop adds
        ' 9, newm ends as {3}, so 3 is removed here, dropped from DeletionBuffer, and reported
        ' through MessageDeleted.
        While i <= newm.Count - 1
            Messages.RemoveAt(ComputeArrayPosition(newm.Item(i)))
            If DeletionBuffer.Contains(newm.Item(i)) Then
                DeletionBuffer.Remove(newm.Item(i))
            End If
            RaiseEvent MessageDeleted(newm.Item(i))
            i += 1
        End While
        ' Returning to READY releases callers that wait in RefreshNow or ReleaseResources.
        CurrentStatus = IMAPSTATUS.IMAP_STATUS_READY

    End Sub
#End Region
#Region "don'tartclasses"
    ''' <summary>
    ''' Opens its own connection, separate from Reload's. ToDelete is ByRef and may be
    ''' DeletionBuffer itself. The status seen on entry is restored on the success and read-only
    ''' paths; early exits leave IMAP_STATUS_ERROR and return the error.
    ''' </summary>
    Private Function FireDeletions(ByRef ToDelete As Generic.List(Of Integer)) As IMAPERROR
        ' Index of the UID in Messages, or -1 when it is not held.
        Dim pos As Integer = 0
        ' When Reload is the caller this is BUSY, so restoring it keeps Reload's cycle marked
        ' busy.
        Dim curstat As IMAPSTATUS = Me.CurrentStatus
        Dim ToSave As Boolean = False
        CurrentStatus = IMAPSTATUS.IMAP_STATUS_BUSY
        ' Replaces Reader. When Reload is the caller, Reload then opens its own new connection
        ' right after this returns.
        Reader = New Telnet(RemoteMailServer, CInt(RemoteMailServerPort), False)
        If Not Me.Reader.Connect Then
            m_lasterr = IMAPERROR.IMAP_ERROR_CANTCONNECT
            Me.CurrentStatus = IMAPSTATUS.IMAP_STATUS_ERROR
            Return m_lasterr
        End If
        With Reader
            .Login(Resources3.StringDecoder.GetDecodedString(6, Nothing), Resources3.StringDecoder.GetDecodedString(7, Nothing) & Me.m_username & Resources3.StringDecoder.GetDecodedString(8, Nothing) & m_password)
            ' Uses CheckLogin where Reload uses Login for the same credential check.
            If Not .CheckLogin(Resources3.StringDecoder.GetDecodedString(9, Nothing), Resources3.StringDecoder.GetDecodedString(10, Nothing)) Then
                m_lasterr = IMAPERROR.IMAP_ERROR_BADCRDENTIALS
                Me.CurrentStatus = IMAPSTATUS.IMAP_STATUS_ERROR
                Return m_lasterr
            End If
            ' Waits for resource string 9 and then takes the listing from Response for the
            ' read-only check.
            .WaitFor(0, Resources3.StringDecoder.GetDecodedString(9, Nothing))
            Dim tmpdir As String = .Response
            If tmpdir = Resources3.StringDecoder.GetDecodedString(0, Nothing) Then m_lasterr = IMAPERROR.IMAP_ERROR_PANIC : Me.CurrentStatus = IMAPSTATUS.IMAP_STATUS_ERROR : Return m_lasterr

            ' Counts toward the same LastWriteFails as Reload.
            If tmpdir.ToLower.Contains(Resources3.StringDecoder.GetDecodedString(11, Nothing)) Then 'Mailbox is read-only
                'Server is configured to only read mailboxes
                'Still do deletes so we dont get stuck in a loop
                'Add failures into the FailToWrite
                LastWriteFails += 1
                If LastWriteFails = cMAXWRITE Then
                    m_lasterr = IMAPERROR.IMAP_ERROR_MAXWRITEFAILS
                    RaiseEvent ErrorEvent(IMAPERROR.IMAP_ERROR_MAXWRITEFAILS)
                    Dispose()
                    Return IMAPERROR.IMAP_ERROR_MAXWRITEFAILS
                End If
                ' Nothing is deleted. The whole buffer is replaced by ToDelete, so those UIDs stay
                ' queued. When Reload passes DeletionBuffer itself, this assignment changes
                ' nothing. The function returns OK while LastError reports MAILBOXREADONLY.
                DeletionBuffer = ToDelete
                m_lasterr = IMAPERROR.IMAP_ERROR_MAILBOXREADONLY
                RaiseEvent ErrorEvent(IMAPERROR.IMAP_ERROR_MAILBOXREADONLY)
                CurrentStatus = curstat
                Return IMAPERROR.IMAP_ERROR_OK
            Else
                LastWriteFails = 0
            End If
            ' Walks a copy, because ToDelete may be DeletionBuffer itself and Remove below would
            ' change it during the walk. UIDs that are not held are skipped.
            For Each i As Integer In ToDelete.ToArray
                pos = ComputeArrayPosition(i)
                If Not (pos = -1) Then
                    ' Each UID gets a single-item range, i:i, with the flag suffix from resource
                    ' string 38.
                    .Exec(Resources3.StringDecoder.GetDecodedString(32, Nothing) & i & Resources3.StringDecoder.GetDecodedString(33, Nothing) & i & Resources3.StringDecoder.GetDecodedString(38, Nothing))
                    .GetDir(Resources3.StringDecoder.GetDecodedString(39, Nothing), False)
                    ' The local copy is removed without checking the server's reply, and no
                    ' MessageDeleted event is raised for it.
                    Messages.RemoveAt(pos)
                    DeletionBuffer.Remove(i)
                    ToSave = True
                End If
            Next i
            ' After at least one deletion, one extra command is sent and dirty is set, so the next
            ' Reload pushes read flags.
            If ToSave Then
                .Exec(Resources3.StringDecoder.GetDecodedString(40, Nothing))
                .WaitFor(0, Resources3.StringDecoder.GetDecodedString(41, Nothing))
                dirty = True
            End If
            .Exec(Resources3.StringDecoder.GetDecodedString(37, Nothing))
            m_lasterr = IMAPERROR.IMAP_ERROR_OK
            ' Clears every requested UID, including any that were skipped because they were not
            ' held.
            ToDelete.Clear()
            CurrentStatus = curstat

        End With
    End Function
    Public Function DeleteMessage(ByVal messageid As Integer) As IMAPERROR
        Return RemoveMessage(messageid)
    End Function
    ''' <summary>
    ''' In polling mode the UID is only queued: it is hidden from VisibleIds at once and sent at the
    ''' start of the next Reload. Otherwise it is sent immediately on the caller's thread over a new
    ''' connection.
    ''' </summary>
    Friend Function RemoveMessage(ByVal messageid As Integer) As IMAPERROR
        If m_checkfornewmessages Then
            DeletionBuffer.Add(messageid)
            Return IMAPERROR.IMAP_ERROR_OK
        End If
        Dim t As New Generic.List(Of Integer)
        t.Add(messageid)
        Return Me.FireDeletions(t)
    End Function
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Me.ReleaseResources()
    End Sub
    ''' <summary>
    ''' Runs once. It waits up to 1400 ms (7 polls of 200 ms) for a running cycle to return to
    ''' READY, then aborts the worker unless the worker itself is disposing. The cache is saved
    ''' before the lists are released.
    ''' </summary>
    Friend Overridable Sub ReleaseResources()
        ' The flag is set before any waiting, so repeated or recursive Dispose calls return at
        ' once.
        If m_Disposed Then Exit Sub
        m_Disposed = True
        Dim timeout As Integer = 0
        ' An ERROR status never becomes READY, so it also waits the full 1400 ms.
        While Not (Me.CurrentStatus = IMAPSTATUS.IMAP_STATUS_READY)
            Thread.Sleep(200)
            timeout += 200
            If timeout = 1400 Then Exit While
        End While
        Me.CurrentStatus = IMAPSTATUS.IMAP_STATUS_DISPOSED
        ' When Reload itself disposes (connect failure, bad login, panic, too many write
        ' failures), the worker is not aborted and finishes its own exit.
        If UpdateThread IsNot Thread.CurrentThread Then UpdateThread.Abort() 'Abort the thread, unless this is it
        ' Connect is called on the existing Reader again; only when that succeeds are the final
        ' two commands sent.
        If Reader.Connect Then
            Reader.GetDir(Resources3.StringDecoder.GetDecodedString(39, Nothing), False)
            Reader.Exec(Resources3.StringDecoder.GetDecodedString(37, Nothing))
        End If
        If Not (CheckForNew Is Nothing) Then
            CheckForNew.Dispose()
        End If
        ' The cache is written while Messages still holds data; the lists are set to Nothing
        ' afterwards.
        Me.SaveNow()
        DeletionBuffer = Nothing
        Messages = Nothing
        CheckForNew = Nothing
    End Sub
    ''' <summary>
    ''' Splits the raw message on the last boundary found and skips section 0. Each later section
    ''' that is typed as resource string 50 is appended to the body; every other section becomes an
    ''' attachment. Any exception stops parsing, keeps the parts already handled, and reports
    ''' CANNOTDECODE.
    ''' </summary>
    Private Sub ReadMessageBody(ByRef msg As message, ByVal rawm As String)
        Dim re_boundarydetector As String = Nothing
        Dim sections() As String = Nothing
        Dim i As Integer = Nothing
        Dim refinement As MatchCollection = Nothing
        Dim t_body As String = Nothing
        Dim t_mime_encoding As String = Nothing
        Dim t_content As String = Nothing
        Dim c_start As Integer = Nothing
        Dim c_end As Integer = Nothing
        Dim t_name As String = Nothing
        Dim FromBase64 As attachment = Nothing
        Dim FromPlain As attachment = Nothing
        Dim FromQP As attachment = Nothing
        Try
            refinement = Regex.Matches(rawm, Resources3.StringDecoder.GetDecodedString(42, Nothing))
            ' Regex.Escape makes characters in the boundary match literally when the boundary is
            ' built into the split pattern.
            re_boundarydetector = Resources3.StringDecoder.GetDecodedString(43, Nothing) & Regex.Escape(refinement.Item(refinement.Count - 1).Groups.Item(1).Value) & Resources3.StringDecoder.GetDecodedString(44, Nothing)
            sections = Regex.Split(rawm, re_boundarydetector)
            'go through every part looking for an attachment
            msg.m_body = Resources3.StringDecoder.GetDecodedString(0, Nothing)

            For i = 1 To sections.GetUpperBound(0)
                Regex.Match(sections(i), Resources3.StringDecoder.GetDecodedString(cMIME, Nothing)).Groups(1).Value.Trim()
                t_name = Regex.Match(sections(i), Resources3.StringDecoder.GetDecodedString(46, Nothing)).Groups(1).Value.Trim
                t_mime_encoding = Regex.Match(sections(i), Resources3.StringDecoder.GetDecodedString(47, Nothing)).Groups(1).Value.Trim
                t_body = Regex.Match(sections(i), Resources3.StringDecoder.GetDecodedString(48, Nothing)).Groups(1).Value.Trim
                'now we have the name, mime encoding and content, we can go finding the body
                c_start = sections(i).IndexOf(Resources3.StringDecoder.GetDecodedString(49, Nothing)) + 4
                c_end = sections(i).LastIndexOf(Resources3.StringDecoder.GetDecodedString(39, Nothing)) - 1
                t_content = sections(i).Substring(c_start, c_end - c_start + 1)
                'run though 'types'
                Select Case t_body
                    Case Resources3.StringDecoder.GetDecodedString(50, Nothing)

                        msg.m_body += t_content

                    Case Else
                        Select Case t_mime_encoding
                            Case Resources3.StringDecoder.GetDecodedString(51, Nothing)
                                FromBase64 = New attachment
                                FromBase64.name = t_name
                                ' Invalid Base64 throws here, which ends the loop through the
                                ' Catch.
                                FromBase64.data = Convert.FromBase64String(t_content)
                                msg.m_attachments.Add(FromBase64)
                            Case Resources3.StringDecoder.GetDecodedString(52, Nothing)
                                FromPlain = New attachment
                                FromPlain.name = t_name
                                ' Content is stored as its raw ASCII bytes without any decoding.
                                FromPlain.data = System.Text.Encoding.ASCII.GetBytes(t_content)
                                msg.m_attachments.Add(FromPlain)
                            Case Else
                                FromQP = New attachment
                                FromQP.name = t_name
                                ' Every other encoding is stored undecoded as ASCII bytes, the
                                ' same as the plain case.
                                FromQP.data = System.Text.Encoding.ASCII.GetBytes(t_content)
                                msg.m_attachments.Add(FromQP)
                        End Select
                End Select
            Next
        Catch ex As Exception
            m_lasterr = IMAPERROR.IMAP_ERROR_CANNOTDECODE
            RaiseEvent ErrorEvent(IMAPERROR.IMAP_ERROR_CANNOTDECODE)
        End Try
    End Sub
    ''' <summary>
    ''' The finalizer runs the full Dispose path, including the status wait and the cache write.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Try
            Me.Dispose()
        Finally
            MyBase.Finalize()
        End Try
    End Sub
    ''' <summary>
    ''' Linear search that returns the first index whose UID matches, or -1. The disposed flag is
    ''' checked again on each step, so a disposal during a scan yields -1.
    ''' </summary>
    Private Function ComputeArrayPosition(ByVal uniqueid As Integer) As Integer
        Dim i As Integer = Nothing
        If m_Disposed Then Return -1
        For i = 0 To (Me.Messages.Count - 1)
            If Messages.Item(i).uniqueID = uniqueid Then
                Return i
            End If
            If m_Disposed Then Return -1
        Next
        Return -1
    End Function
    ''' <summary>
    ''' A missing file leaves the empty store. A read error, or any cached message with ID 0, clears
    ''' both lists and deletes the file, so the next cycle rebuilds everything from the server.
    ''' </summary>
    Private Sub LoadNow()
        Dim mReader As IO.BinaryReader = Nothing

        If Not (My.Computer.FileSystem.FileExists(mp_uid)) Then Exit Sub 'No file = no messages?
        Dim mStream As IO.FileStream = New IO.FileStream(mp_uid, IO.FileMode.Open)

        Try
            mReader = New IO.BinaryReader(mStream)
            Messages = ReadCache(mReader) 'read the message store
            ' Calls the stream method named by resource string 53 through late binding.
            CallByName(mStream, Resources3.StringDecoder.GetDecodedString(53, Nothing), CallType.Method)
            For Each m As message In Messages
                If m.MessageId = 0 Then
                    Throw New Exception(Resources3.StringDecoder.GetDecodedString(54, Nothing)) 'The cache has been corrupted so we kill all messages
                End If
            Next


        Catch ex As Exception
            CallByName(mStream, Resources3.StringDecoder.GetDecodedString(53, Nothing), CallType.Method)
            Messages.Clear()
            DeletionBuffer.Clear()
            My.Computer.FileSystem.DeleteFile(mp_uid)
        End Try

    End Sub
    ''' <summary>
    ''' FileMode.Create overwrites any earlier cache; the layout is the one defined by WriteCache.
    ''' </summary>
    Private Sub SaveNow()
        Dim mStream As IO.Stream
        Dim mWriter As IO.BinaryWriter
        mStream = New IO.FileStream(mp_uid, IO.FileMode.Create)
        mWriter = New IO.BinaryWriter(mStream)
        WriteCache(mWriter, Messages)
        mWriter.Flush()
        mStream.Close()

    End Sub
    ''' <summary>
    ''' Layout: Int32 count, then for each message: Int32 UID, Boolean read, Boolean changed, Int64
    ''' date, the four text fields, and an Int32 attachment count. Each attachment is its text name,
    ''' an Int32 length (-1 for Nothing), then the bytes. ReadCache must read in exactly this order.
    ''' </summary>
    Private Shared Sub WriteCache(ByVal writer As IO.BinaryWriter, ByVal list As Generic.List(Of message))
        writer.Write(list.Count)
        For Each m As message In list
            writer.Write(m.uniqueID)
            writer.Write(m.hasbeenRead)
            writer.Write(m.m_changed)
            ' ToBinary keeps the DateTime Kind, and FromBinary in ReadCache restores it.
            writer.Write(m.m_date.ToBinary)
            WriteText(writer, m.m_subject)
            WriteText(writer, m.m_from)
            WriteText(writer, m.m_to)
            WriteText(writer, m.m_body)
            writer.Write(m.m_attachments.Count)
            For Each item As attachment In m.m_attachments
                WriteText(writer, item.name)
                If item.data Is Nothing Then
                    writer.Write(-1)
                Else
                    writer.Write(item.data.Length)
                    writer.Write(item.data)
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Mirrors WriteCache field by field. A length of -1 leaves data as Nothing. A truncated file
    ''' throws, and LoadNow catches that.
    ''' </summary>
    Private Shared Function ReadCache(ByVal reader As IO.BinaryReader) As Generic.List(Of message)
        Dim result As New Generic.List(Of message)
        Dim count As Integer = reader.ReadInt32
        For n As Integer = 1 To count
            Dim m As New message
            m.uniqueID = reader.ReadInt32
            m.hasbeenRead = reader.ReadBoolean
            m.m_changed = reader.ReadBoolean
            m.m_date = Date.FromBinary(reader.ReadInt64)
            m.m_subject = ReadText(reader)
            m.m_from = ReadText(reader)
            m.m_to = ReadText(reader)
            m.m_body = ReadText(reader)
            Dim attachmentCount As Integer = reader.ReadInt32
            For a As Integer = 1 To attachmentCount
                Dim item As New attachment
                item.name = ReadText(reader)
                Dim length As Integer = reader.ReadInt32
                If length >= 0 Then item.data = reader.ReadBytes(length)
                m.m_attachments.Add(item)
            Next
            result.Add(m)
        Next
        Return result
    End Function
    ''' <summary>
    ''' A leading Boolean marks presence, so Nothing round-trips as Nothing. The string itself uses
    ''' BinaryWriter's length-prefixed form.
    ''' </summary>
    Private Shared Sub WriteText(ByVal writer As IO.BinaryWriter, ByVal text As String)
        writer.Write(text IsNot Nothing)
        If text IsNot Nothing Then writer.Write(text)
    End Sub
    Private Shared Function ReadText(ByVal reader As IO.BinaryReader) As String
        If reader.ReadBoolean Then Return reader.ReadString
        Return Nothing
    End Function
    ''' <summary>
    ''' Reconciles each held message with the server's unread list. Local edits win: a locally
    ''' unread message is added to the list, and a locally read one is removed from it. Without a
    ''' local edit, the server's state is applied. Example: server unread {4}, message 4 read
    ''' locally, message 6 unread and unedited: 4 leaves the list, 6 becomes read and MessageRead(6)
    ''' is raised.
    ''' </summary>
    Private Sub ClearBlocked(ByRef input As Generic.List(Of Integer))
        Dim currmsg As message = Nothing
        For i As Integer = 0 To Messages.Count - 1
            currmsg = Messages.Item(i)
            ' The changed flag is cleared here, so each local edit is applied only once.
            If currmsg.m_changed Then
                currmsg.m_changed = False
                If Not (currmsg.IsRead) And Not (input.Contains(currmsg.uniqueID)) Then
                    input.Add(currmsg.uniqueID) 'new message and not in input?
                ElseIf currmsg.IsRead AndAlso input.Contains(currmsg.uniqueID) Then
                    input.Remove(currmsg.uniqueID) ' message read even though server said its unread
                End If
            ElseIf input.Contains(currmsg.uniqueID) Then 'server knows no different
                ' The server's state is set on the field, so it does not count as a local edit.
                currmsg.hasbeenRead = False
            Else
                If Not currmsg.IsRead Then RaiseEvent MessageRead(currmsg.uniqueID)
                currmsg.hasbeenRead = True
            End If
            ' message is a class, so this stores the same reference that was already in the list.
            Messages.Item(i) = currmsg 'save changes
        Next i
    End Sub
#End Region
#Region "mangementstuff"
    Public Function Update() As IMAPERROR
        Return RefreshNow()
    End Function
    ''' <summary>
    ''' Blocks the caller, polling every 350 ms while the cycle is BUSY. If the cycle ends in ERROR,
    ''' ErrorEvent is raised again and the stored error is returned; a DISPOSED status returns OK.
    ''' </summary>
    Friend Function RefreshNow() As IMAPERROR
        If Not (CurrentStatus = IMAPSTATUS.IMAP_STATUS_READY) Then Return IMAPERROR.IMAP_ERROR_INPROGRESS
        StartUpdateCycle()
        While CurrentStatus = IMAPSTATUS.IMAP_STATUS_BUSY
            Thread.Sleep(350)
        End While
        If Not (CurrentStatus = IMAPSTATUS.IMAP_STATUS_ERROR) Then Return IMAPERROR.IMAP_ERROR_OK
        RaiseEvent ErrorEvent(CurrentError)
        Return CurrentError
    End Function
    ''' <summary>
    ''' Creates a new thread on every call and overwrites UpdateThread, so ReleaseResources only
    ''' knows about the latest one. It waits until Reload moves the status off READY; a
    ''' ThreadStateException is ignored.
    ''' </summary>
    Private Sub StartUpdateCycle()
        UpdateThread = New Thread(AddressOf Reload)
        ' Background threads do not keep the process alive.
        UpdateThread.IsBackground = True 'it dies when i ask it to die
        Try
            UpdateThread.Start()
            While CurrentStatus = IMAPSTATUS.IMAP_STATUS_READY
                Thread.Sleep(100)
            End While

        Catch ex As ThreadStateException
        End Try
    End Sub
    ''' <summary>
    ''' Only marks a flag push as pending; the push happens in the next Reload cycle.
    ''' </summary>
    Public Sub UpdateReadMessages()
        RequestReadSync()
    End Sub
    Friend Sub RequestReadSync()
        'Just call UpdateReadMessages with True
        SetReadSync(True)
    End Sub
    Public Sub UpdateReadMessages(ByVal bool As Boolean)
        SetReadSync(bool)
    End Sub
    Friend Sub SetReadSync(ByVal bool As Boolean)
        dirty = bool
    End Sub
#End Region
#Region "messageStructs"
    ''' <summary>
    ''' The mailbox sets these Friend fields directly. Only the Read setter marks a local edit for
    ''' ClearBlocked.
    ''' </summary>
    <System.Serializable()> _
    Public Class message
        Friend hasbeenRead As Boolean
        Friend m_attachments As New Generic.List(Of attachment)
        Friend m_body As String
        Friend m_changed As Boolean
        Friend m_date As Date
        Friend m_from As String
        Friend m_subject As String
        Friend m_to As String
        Friend uniqueID As Integer
        Public ReadOnly Property Attachments() As Generic.List(Of attachment)
            Get
                Return AttachmentList
            End Get
        End Property
        Friend ReadOnly Property AttachmentList() As Generic.List(Of attachment)
            Get
                Return m_attachments
            End Get
        End Property
        Public ReadOnly Property Body() As String
            Get
                Return BodyText
            End Get
        End Property
        Friend ReadOnly Property BodyText() As String
            Get
                Return m_body
            End Get
        End Property

        Public ReadOnly Property From() As String
            Get
                Return SenderAddress
            End Get
        End Property
        Friend ReadOnly Property SenderAddress() As String
            Get
                Return m_from
            End Get
        End Property

        Public ReadOnly Property ID() As Integer
            Get
                Return MessageId
            End Get
        End Property
        Friend ReadOnly Property MessageId() As Integer
            Get
                Return uniqueID
            End Get
        End Property

        Public ReadOnly Property MsgTo() As String
            Get
                Return RecipientAddress
            End Get
        End Property
        Friend ReadOnly Property RecipientAddress() As String
            Get
                Return m_to
            End Get
        End Property

        Public Property Read() As Boolean
            Get
                Return IsRead
            End Get
            Set(ByVal value As Boolean)
                IsRead = value
            End Set
        End Property
        ''' <summary>
        ''' Setting any value, even the current one, marks the message as edited locally.
        ''' </summary>
        Friend Property IsRead() As Boolean
            Get
                Return hasbeenRead
            End Get
            Set(ByVal value As Boolean)
                hasbeenRead = value
                m_changed = True
            End Set
        End Property
        Public ReadOnly Property Subject() As String
            Get
                Return SubjectText
            End Get
        End Property
        Friend ReadOnly Property SubjectText() As String
            Get
                Return m_subject
            End Get
        End Property
        Public ReadOnly Property TimeStamp() As Date
            Get
                Return SentTime
            End Get
        End Property
        Friend ReadOnly Property SentTime() As Date
            Get
                Return m_date
            End Get
        End Property

    End Class
    ''' <summary>
    ''' data may be Nothing; the cache stores that case with length -1.
    ''' </summary>
    <System.Serializable(), System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=8)> _
    Public Structure attachment
        Public name As String
        Public data() As Byte
    End Structure
#End Region

End Class
End Namespace
