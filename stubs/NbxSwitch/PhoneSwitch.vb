' Stand-in for the NBX phone switch (a device, not to be had here). It serves the admin pages
' that SerialSource reads and changes (HTTP on port 80, basic credentials admin/AdminPassword;
' the call report checks the billing password), the voicemail line protocol on port 143, and
' announces itself with one UDP datagram to 127.0.0.1:2096 every quarter second. It listens on
' a loopback address of its own (127.0.0.2 by default) and sends nothing off this machine.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace NbxSwitch

    Public Class AccountCode
        Public Code, Name, Description As String
        Public IsPublic As Boolean
    End Class

    Public Class SpeedDial
        Public Number, AccountCode, Comment As String
    End Class

    Public Class User
        Public Extension, DeviceName, FirstName, LastName As String
    End Class

    Public Class CallRecord
        Public Start As Date
        Public Type, Seconds As Integer
        Public Extension, Name, AccountCode, Destination, Party As String
    End Class

    Public Class Mailbox
        Public Password As String
        ''' <summary>The voice messages, as .wav file contents.</summary>
        Public ReadOnly Messages As New List(Of Byte())
    End Class

    Public Class PhoneSwitch
        Public Property Address As String = "127.0.0.2"
        ''' <summary>Versions below 6 serve the older page names.</summary>
        Public Property Firmware As String = "R6.0.13"
        Public Property Serial As String = "123456789"
        Public Property AdminPassword As String = "password"
        Public Property BillingPassword As String = "billing"
        Public Property DaylightSaving As Boolean = True
        Public ReadOnly AccountCodes As New List(Of AccountCode)
        Public ReadOnly SpeedDials(99) As SpeedDial
        Public ReadOnly Users As New List(Of User)
        Public ReadOnly Calls As New List(Of CallRecord)
        Public ReadOnly Mailboxes As New Dictionary(Of Integer, Mailbox)

        Private m_ClockOffset As TimeSpan
        Private m_Web As HttpListener
        Private m_Voicemail As TcpListener
        Private m_Announcer As Threading.Timer

        Public Sub New()
            For slot As Integer = 0 To 99
                SpeedDials(slot) = New SpeedDial With {.Number = "", .AccountCode = "", .Comment = ""}
            Next
        End Sub

        Public Property Clock As Date
            Get
                Return Now + m_ClockOffset
            End Get
            Set(ByVal value As Date)
                m_ClockOffset = value - Now
            End Set
        End Property

        Private ReadOnly Property Major As Integer
            Get
                Return CInt(Val(Firmware.TrimStart("xXrR".ToCharArray)))
            End Get
        End Property

        Public Sub Start()
            m_Web = New HttpListener
            m_Web.Prefixes.Add("http://" & Address & ":80/")
            m_Web.AuthenticationSchemeSelectorDelegate = Function(request) If(request.Url.AbsolutePath.Contains("login_form") OrElse request.Url.AbsolutePath.StartsWith("/acctcodereport"), AuthenticationSchemes.Anonymous, AuthenticationSchemes.Basic)
            m_Web.Start()
            m_Web.BeginGetContext(AddressOf Serve, Nothing)
            m_Voicemail = New TcpListener(IPAddress.Parse(Address), 143)
            m_Voicemail.Start()
            m_Voicemail.BeginAcceptTcpClient(AddressOf Accept, Nothing)
            Dim beacon As New UdpClient(New IPEndPoint(IPAddress.Parse(Address), 0))
            m_Announcer = New Threading.Timer(Sub()
                                                  Try
                                                      beacon.Send({78, 66, 88}, 3, New IPEndPoint(IPAddress.Loopback, 2096))
                                                  Catch
                                                  End Try
                                              End Sub, Nothing, 0, 250)
        End Sub

        Public Sub [Stop]()
            m_Announcer.Dispose()
            m_Web.Close()
            m_Voicemail.Stop()
        End Sub

#Region "Admin pages"

        Private Sub Serve(ByVal result As IAsyncResult)
            Dim context As HttpListenerContext
            Try
                context = m_Web.EndGetContext(result)
                m_Web.BeginGetContext(AddressOf Serve, Nothing)
            Catch
                Return
            End Try
            Dim page As String = Nothing
            SyncLock Me
                Dim identity As HttpListenerBasicIdentity = If(context.User Is Nothing, Nothing, TryCast(context.User.Identity, HttpListenerBasicIdentity))
                If identity IsNot Nothing AndAlso (identity.Name <> "admin" OrElse identity.Password <> AdminPassword) Then
                    context.Response.StatusCode = 401
                    context.Response.AddHeader("WWW-Authenticate", "Basic realm=""NBX""")
                Else
                    Try
                        page = PageFor(context.Request.Url.AbsolutePath, context.Request.QueryString)
                        If page Is Nothing Then context.Response.StatusCode = 404
                    Catch
                        context.Response.StatusCode = 500
                    End Try
                End If
            End SyncLock
            Dim bytes As Byte() = Encoding.ASCII.GetBytes(If(page, "Not found"))
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End Sub

        Private Function PageFor(ByVal path As String, ByVal query As Specialized.NameValueCollection) As String
            Select Case path
                Case "/login_form_c.i" : Return If(Major < 6, LoginPage(), Nothing)
                Case "/.nbx/login_form_c.htm" : Return If(Major >= 6, LoginPage(), Nothing)
                Case "/reset_msk_c.bin" : Return If(Major < 6, "<html><body><p id=""serialnumber"">Serial number: <strong>" & Serial & " </ForPartNumber></strong></p></body></html>", Nothing)
                Case "/.nbx/syshost.htm" : Return If(Major >= 6, "System host" & vbLf & "Serial Number: " & Serial & vbLf & "Firmware: " & Firmware & vbLf, Nothing)
                Case "/status_v625.wgh" : Return StatusPage()
                Case "/status_v625.wfm"
                    If query("cmd") = "set" Then SetClock(query)
                    Return ClockForm()
                Case "/acctcodeconfig.acs"
                    Dim action As String = If(query("action"), "")
                    If action.Contains("delete") Then AccountCodes.RemoveAll(Function(c) c.Code = query("name"))
                    If action.Contains("add") Then AccountCodes.Add(New AccountCode With {.Code = query("name"), .Name = Unescape(query("N")), .Description = Unescape(query("D")), .IsPublic = query("R") = "notpriv"})
                    Return Records(AccountCodes.Select(Function(c) {c.Code, c.Name, c.Description, If(c.IsPublic, "notpriv", "priv")}), {"Account Name", "Description", "Type"})
                Case "/spdialconfig.acs"
                    If query("x") IsNot Nothing Then SetSpeedDial(CInt(query("x")) - 100, query)
                    Return SpeedDialPage()
                Case "/avconfig.acs" : Return If(Major >= 6, Records(Users.Select(Function(u) {u.Extension, u.DeviceName, u.FirstName, u.LastName}), {"Device", "First Name", "Last Name"}), Nothing)
                Case "/admin/directory.eak" : Return String.Concat(Users.Select(Function(u) String.Format("addEntry('\x20{0}','{1}','{2}','{3}','00E0BB00{0}','0','1','0','0','0');" & vbCrLf, u.Extension, u.DeviceName, u.FirstName, u.LastName)))
                Case "/acctcodereport.acs" : Return If(query("PSWD") = BillingPassword, CallReport(Date.Parse(query("SDATE"), Globalization.CultureInfo.InvariantCulture)), Nothing)
            End Select
            Return Nothing
        End Function

        ''' <summary>The switch writes a space in a parameter as \x20 and a # as NUM3NUM.</summary>
        Private Shared Function Unescape(ByVal value As String) As String
            Return If(value, "").Replace("\x20", " ").Replace("NUM3NUM", "#")
        End Function

        Private Function LoginPage() As String
            Return "<html><body><table><tr><td class=""cl""><manufacturer>NBX</manufacturer></td>" & vbCrLf &
                   "<td class=""cm"" align=""center"" valign=""top"" width=""200"">" & vbCrLf &
                   "<div class=""cm"">" & Firmware & "</div></td></tr></table></body></html>"
        End Function

        Private Function StatusPage() As String
            Dim time As Date = Clock
            Return "<html><body><table>" & vbCrLf &
                   "<tr><td class=cl>Date</td><td class=cm align=center>" & time.ToString("dddd, MMMM d, yyyy", Globalization.CultureInfo.InvariantCulture) & "</td></tr>" & vbCrLf &
                   "<tr><td class=cl>Time</td><td class=cm align=center>" & time.ToString("h:mm tt", Globalization.CultureInfo.InvariantCulture) & "</td></tr>" & vbCrLf &
                   "<tr><td class=cl>Time Zone</td><td class=cm align=center>(GMT  -08:00 PST) Pacific</td></tr>" & vbCrLf &
                   "</table></body></html>"
        End Function

        Private Function ClockForm() As String
            Return "<html><body><form action=status_v625.wfm method=get>" & vbCrLf &
                   "<select name=DST><option selected>DST=" & If(DaylightSaving, "Yes", "No") & "</option></select>" & vbCrLf &
                   "<select name=TZ><option selected value=""-08:00"">(GMT  -08:00 PST) Pacific</option></select>" & vbCrLf &
                   "<input type=submit name=action value=SET></form></body></html>"
        End Function

        ''' <summary>Sets the date and time from the form's fields, a field left out keeping its value, and DST on only when sent.</summary>
        Private Sub SetClock(ByVal query As Specialized.NameValueCollection)
            Dim time As Date = Clock
            Dim field As Func(Of String, Integer, Integer) = Function(name, current) If(query(name) Is Nothing, current, CInt(query(name)))
            Dim hour As Integer = field("hour", time.Hour) Mod 12 + If(query("ampm") = "Disabled", 12, 0)
            Clock = New Date(field("year", time.Year), field("month", time.Month), field("day", time.Day), hour, field("minute", time.Minute), 0)
            DaylightSaving = query("DST") = "Enabled"
        End Sub

        Private Sub SetSpeedDial(ByVal slot As Integer, ByVal query As Specialized.NameValueCollection)
            If query("AA") Is Nothing Then
                SpeedDials(slot) = New SpeedDial With {.Number = "", .AccountCode = "", .Comment = ""}
            Else
                SpeedDials(slot) = New SpeedDial With {.Number = Unescape(query("AA")).TrimStart("#"c), .AccountCode = If(query("N"), ""), .Comment = Unescape(query("C"))}
            End If
        End Sub

        ''' <summary>The records block of a configuration page, with the switch's heading row first.</summary>
        Private Shared Function Records(ByVal rows As IEnumerable(Of String()), ByVal headings As String()) As String
            Dim page As New StringBuilder("<html><body><script>" & vbCrLf & "document.Info.BEGIN" & vbCrLf)
            If rows.Any Then page.Append("<name='0'" & Chr(3) & String.Join(Chr(3), headings) & vbCrLf)
            For Each row As String() In rows
                page.Append("<name='" & String.Join(Chr(3), row) & vbCrLf)
            Next
            Return page.Append("document.Info.END" & vbCrLf & "</script></body></html>").ToString
        End Function

        Private Function SpeedDialPage() As String
            Dim page As New StringBuilder("<html><body><script>" & vbCrLf & "document.Info.BEGIN" & vbCrLf)
            For slot As Integer = 0 To 99
                Dim dial As SpeedDial = SpeedDials(slot)
                Dim number As String = If(dial.AccountCode = "", dial.Number, vbTab & dial.AccountCode & "#" & dial.Number)
                page.Append("<name='" & slot & "';" & number & ";" & dial.Comment & vbCrLf)
            Next
            Return page.Append("document.Info.END" & vbCrLf & "</script></body></html>").ToString
        End Function

        ''' <summary>The account code report: the heading, a row for each call since the date, then the end of the calls.</summary>
        Private Function CallReport(ByVal since As Date) As String
            Dim made As List(Of CallRecord) = Calls.Where(Function(c) c.Start >= since).ToList
            If made.Count = 0 Then Return "<html><body>No calls in this period.</body></html>"
            Dim page As New StringBuilder("<tr bgColor=#006A7F height=30>" & vbCrLf & "<td>Date</td><td>Extension</td>" & vbCrLf & "<td>Time</td><td>Duration</td>" & vbCrLf & "</tr>" & vbCrLf)
            Dim english As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            For row As Integer = 0 To made.Count - 1
                With made(row)
                    page.Append(If(row Mod 2 = 0, "<tr bgColor=#C1E1E7>", "<tr bgColor=#C1E0E7>"))
                    page.Append(String.Join(",", { .Start.ToString("dddd MMMM dd, yyyy", english), CStr(row + 1), "1", "1", CStr(.Type), .Extension, .Name,
                                                   "0", .AccountCode, "0", .Destination, "0.00", "0.00", .Start.ToString("h:mm tt", english), CStr(.Seconds), .Party}) & vbCrLf)
                End With
            Next
            Return page.Append("{" & New String("#"c, 40) & "}" & vbCrLf).ToString
        End Function

#End Region

#Region "Voicemail"

        Private Sub Accept(ByVal result As IAsyncResult)
            Dim client As TcpClient
            Try
                client = m_Voicemail.EndAcceptTcpClient(result)
                m_Voicemail.BeginAcceptTcpClient(AddressOf Accept, Nothing)
            Catch
                Return
            End Try
            Dim session As New Threading.Thread(Sub() Converse(client)) With {.IsBackground = True}
            session.Start()
        End Sub

        ''' <summary>
        ''' One voicemail session: "Login: ", then "login mailbox password", a "Password: " that any
        ''' line answers, and then commands, each answered by the mailbox status and the prompt
        ''' "Password: ". readmsg N base64 sends message N as MIME, deletemsg N marks it (marked
        ''' messages go at logout), deletemsg all deletes every message and logs out.
        ''' </summary>
        Private Sub Converse(ByVal client As TcpClient)
            Dim box As Mailbox = Nothing
            Dim state As Integer = 0
            Dim current As Integer = 1
            Dim marked As New List(Of Byte())
            Using client
                Dim stream As NetworkStream = client.GetStream
                Dim reader As New IO.StreamReader(stream, Encoding.ASCII)
                Dim send As Action(Of String) = Sub(text) stream.Write(Encoding.ASCII.GetBytes(text), 0, text.Length)
                Dim status As Func(Of String) = Function() String.Format("({0} messages, message {1} Size = ""{2}"")" & vbCrLf & "Password: ",
                                                                        box.Messages.Count, current, If(current <= box.Messages.Count, box.Messages(current - 1).Length, 0))
                send("Login: ")
                Do
                    Dim line As String
                    Try
                        line = reader.ReadLine()
                    Catch
                        Exit Do
                    End Try
                    If line Is Nothing Then Exit Do
                    Dim words As String() = line.Trim.Split(" "c)
                    Dim command As String = words(0).ToLowerInvariant
                    If command.StartsWith("logout") Then
                        send("Goodbye" & vbCrLf)
                        Exit Do
                    End If
                    SyncLock Me
                        If state = 0 Then
                            If command = "login" AndAlso words.Length >= 3 AndAlso Mailboxes.TryGetValue(CInt(Val(words(1))), box) AndAlso box.Password = words(2) Then
                                state = 1
                                send("Password: ")
                            Else
                                send("Login incorrect" & vbCrLf & "Login: ")
                            End If
                        ElseIf state = 1 Then
                            state = 2
                            send(status())
                        ElseIf command = "readmsg" AndAlso Val(words(1)) >= 1 AndAlso Val(words(1)) <= box.Messages.Count Then
                            Dim number As Integer = CInt(Val(words(1)))
                            current = number + 1
                            send(String.Format("From: NBX Voice Mail" & vbCrLf & "Subject: Message {0}" & vbCrLf & "Content-Transfer-Encoding: Base64" & vbCrLf &
                                               "Content-Disposition: attachment; filename=""msg{0}.wav""" & vbCrLf & vbCrLf & "{1}" & vbCrLf &
                                               "Content-Type: application/octet-stream" & vbCrLf, number, Convert.ToBase64String(box.Messages(number - 1), Base64FormattingOptions.InsertLineBreaks)) & status())
                        ElseIf command = "deletemsg" AndAlso words.Length > 1 AndAlso words(1) = "all" Then
                            box.Messages.Clear()
                            state = 0
                            send("All messages deleted" & vbCrLf & "Login: ")
                        ElseIf command = "deletemsg" AndAlso words.Length > 1 AndAlso Val(words(1)) >= 1 AndAlso Val(words(1)) <= box.Messages.Count Then
                            marked.Add(box.Messages(CInt(Val(words(1))) - 1))
                            send("Message " & words(1) & " deleted" & vbCrLf & status())
                        Else
                            send(If(command = "", "", "Unknown command" & vbCrLf) & status())
                        End If
                    End SyncLock
                Loop
                SyncLock Me
                    If box IsNot Nothing Then box.Messages.RemoveAll(Function(message) marked.Contains(message))
                End SyncLock
            End Using
        End Sub

#End Region

    End Class

End Namespace
