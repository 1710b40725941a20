Imports System.Net
Imports System.Net.Sockets
Imports JulMar.Tapi3
Imports PhonePop.My

''' <summary>
''' Being in the "Windows" collection, this class runs after, never alongside, the other classes in
''' it.
''' </summary>
<Collection("Windows")>
Public Class PopupAndTrayTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own Licensed and MainForm, and Dispose closes them along with the windows
    ''' they opened.
    ''' </summary>
    Private ReadOnly app As New Licensed

    Public Sub Dispose() Implements IDisposable.Dispose
        app.Dispose()
    End Sub

    ''' <summary>
    ''' This is the phone object Licensed put in MainForm's thePhone field. Tests place calls
    ''' through it and read its state.
    ''' </summary>
    Private ReadOnly Property Phone As SollaRio.NbxPhone
        Get
            Return CType(app.Member("thePhone"), SollaRio.NbxPhone)
        End Get
    End Property

    ''' <summary>
    ''' Returns the controls of type T found one level inside the popup window's children, where the
    ''' two picture boxes and the "x" label are. Indexes 0 and 1 follow their order there.
    ''' </summary>
    Private Shared Function Header(Of T As Control)() As List(Of T)
        Return Licensed.PopupWindow.Controls.Cast(Of Control).SelectMany(Function(c) c.Controls.OfType(Of T)()).ToList
    End Function

    Private Sub ClickTheCallText()
        Dim link As LinkLabel = Licensed.PopupWindow.Controls.Cast(Of Control).SelectMany(Function(c) c.Controls.OfType(Of LinkLabel)()).Single
        ' Raises the protected OnLinkClicked with the first link, as a click on the call text
        ' would, then waits until the line events the click caused are handled.
        GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))})
        app.Settle()
    End Sub

    ''' <summary>The contact window that shows the text, once the Outlook stand-in has opened it.</summary>
    Private Shared Function ContactWindow(ByVal shows As String) As Form
        Dim window As Form = Nothing
        Assert.True(Dialogs.WaitUntil(Function()
                                          ' The window is assigned inside the lambda so the match
                                          ' from the last poll is returned. It is waited for
                                          ' because the contact window may appear after the click
                                          ' has returned.
                                          window = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Text = "ContactItem" AndAlso f.Controls.Count > 0 AndAlso f.Controls(0).Text.Contains(shows))
                                          Return window IsNot Nothing
                                      End Function))
        Return window
    End Function

    <Fact>
    Public Sub ClickingTheCallTextAnswersAndAtLevelTwoOpensTheContactAndAtLevelThreeARingDoes()
        ' At level 2, a click on the call text answers the call, saves a journal item naming the
        ' contact and number, and opens the contact.
        MySettings.Default.popupLevel = 2
        Dim contact As New Outlook.ContactItem With {.FullName = "Pat Lee", .BusinessTelephoneNumber = "(555) 123-4567"}
        contact.Save()
        app.Ring()
        ClickTheCallText()
        Assert.True(Phone.OnCall)
        Assert.Equal(MainForm.ICONSTATE.ICONSTATE_GREEN, app.IdleState)
        Assert.Equal("Phone call from Pat Lee,5551234567", Licensed.Saved(Of Outlook.JournalItem).Single.Subject)
        ContactWindow("FullName: Pat Lee")
        ' At level 3, the contact opens on the ring itself with no click. For an unknown number,
        ' it is a new contact prefilled with the number.
        MySettings.Default.popupLevel = 3
        app.Ring("5550001111")
        ' Posting an empty delegate to the window and waiting for it shows that the window's
        ' thread still handles messages within five seconds.
        Assert.True(ContactWindow("BusinessTelephoneNumber: 5550001111").BeginInvoke(New MethodInvoker(Sub() Return)).AsyncWaitHandle.WaitOne(5000))
    End Sub

    <Fact>
    Public Sub ClickingTheCallTextDuringACallAsksBeforeDroppingIt()
        Phone.Dial("1002")
        app.Settle()
        app.Ring()
        ' Answering Yes drops the current call and answers the ringing one. Caller ID becomes the
        ' new number, ringing stops, the ring animation timer is off and Hang Up is offered.
        Using dialogs As New Dialogs(result:=DialogResult.Yes)
            ClickTheCallText()
            Assert.Equal({"Please verify: End current phone call?"}, dialogs.Seen)
        End Using
        Assert.Equal("5551234567", Phone.CallerID)
        Assert.False(Phone.Ringing)
        Assert.False(app.Member("RingAnimate").Enabled)
        Assert.True(app.Form.HangUpToolStripMenuItem.Available)
    End Sub

    <Fact>
    Public Sub TheImageButtonsSendTheCallToVoicemailOrTheFavouriteAndCloseHides()
        app.Form.txtFavTransfer.Text = "3003"
        Dim first As TCall = app.Ring()
        ' The first picture box sends the call to the fixed target the test expects. The second
        ' sends it to the favourite in txtFavTransfer, which is also stored in the favTransfer
        ' setting.
        Licensed.Click(Header(Of PictureBox)()(0))
        Assert.Equal("*691001#", first.TransferredTo)
        Dim second As TCall = app.Ring()
        Licensed.Click(Header(Of PictureBox)()(1))
        Assert.Equal("3003", second.TransferredTo)
        Assert.Equal("3003", MySettings.Default.favTransfer)
        app.Ring()
        ' The "x" label closes the popup, and the icon and idle state return to green.
        Licensed.Click(Header(Of Label)().First(Function(l) l.Text = "x"))
        Assert.Null(Licensed.PopupWindow)
        Assert.Equal(MainForm.ICONSTATE.ICONSTATE_GREEN, app.IdleState)
        Assert.Same(app.Member("iconGreen"), app.Form.NotifyIcon1.Icon)
    End Sub

    <Fact>
    Public Sub TheOptionsMenuTransfersToTypedExtensionsAndTheRecentOnes()
        Dim first As TCall = app.Ring()
        app.Form.ToolStripTextBox1.Text = "2002"
        ' Losing focus commits the typed extension. The call is transferred, and the extension
        ' takes the first recent slot while the second stays "Empty".
        app.Handle("ToolStripTextBox1_LostFocus")
        Assert.Equal("2002", first.TransferredTo)
        Assert.Equal({"2002", "Empty"}, {app.Form.menuSpeedDial1.Text, app.Form.menuSpeedDial2.Text})
        Dim second As TCall = app.Ring()
        app.Handle("menuSpeedDial1_Click")
        Assert.Equal("2002", second.TransferredTo)
        Assert.Equal(MainForm.ICONSTATE.ICONSTATE_GREEN, app.IdleState)
    End Sub

    <Fact>
    Public Sub EditContactPrefillsANewContactAndRemindMeLaterSavesAnAppointment()
        app.Ring("5550001111")
        ' For an unknown caller, Edit Contact opens a new contact holding the bare number and logs
        ' a journal item with only the number in its subject.
        app.Form.EditContactToolStripMenuItem.PerformClick()
        ContactWindow("BusinessTelephoneNumber: 5550001111")
        Assert.Equal("Phone call from 5550001111", Licensed.Saved(Of Outlook.JournalItem).Single.Subject)

        Dim contact As New Outlook.ContactItem With {.FullName = "Pat Lee", .BusinessTelephoneNumber = "(555) 123-4567", .HomeTelephoneNumber = "(555) 222-3333"}
        contact.Save()
        app.Ring()
        ' The reminder's subject uses the business number as saved, and its body lists the name
        ' and each number with its kind. Its start is expected 14 to 15 minutes from now, with a
        ' reminder set.
        app.Form.MinutesToolStripMenuItem1.PerformClick()
        Dim reminder As Outlook.AppointmentItem = Licensed.Saved(Of Outlook.AppointmentItem).Single
        Assert.Equal("Call reminder - (555) 123-4567", reminder.Subject)
        Assert.Equal("Pat Lee" & vbCrLf & "Business: (555) 123-4567" & vbCrLf & "Home: (555) 222-3333", reminder.Body)
        Assert.InRange(reminder.Start, Now.AddMinutes(14), Now.AddMinutes(15))
        Assert.True(reminder.ReminderSet)
        app.Ring("", "")
        app.Form.MinutesToolStripMenuItem1.PerformClick()
        ' A call with no number and no name still saves an appointment. Appending "" turns a
        ' Nothing body into an empty string, so both count as empty.
        Assert.Equal("", Licensed.Saved(Of Outlook.AppointmentItem).Single(Function(a) a.Subject = "Call reminder - ").Body & "")
    End Sub

    <Fact>
    Public Sub TheTrayHangsUpShowsTheMissedCallAndCallsBack()
        app.Ring().HangUpFarEnd()
        app.Settle()
        ' Moving the mouse over the tray icon shows the missed-call balloon. By then the far end
        ' has hung up and the state is green again.
        app.Handle("NotifyIcon1_MouseMove", app.Form, New MouseEventArgs(MouseButtons.None, 0, 0, 0, 0))
        Assert.Equal({"Missed phone call", "Last missed call from 5551234567"}, Licensed.Balloon)
        Assert.Equal(MainForm.ICONSTATE.ICONSTATE_GREEN, app.IdleState)
        Using dialogs As New Dialogs(result:=DialogResult.Yes)
            ' Clicking the balloon asks before calling back. With Yes the number is dialed, and
            ' Hang Up then ends that call, leaving the line's last call disconnected.
            app.Handle("NotifyIcon1_BalloonTipClicked")
            Assert.Equal({"Call back?: Call 5551234567"}, dialogs.Seen)
        End Using
        app.Settle()
        Assert.True(Phone.OnCall)
        app.Form.HangUpToolStripMenuItem.PerformClick()
        Assert.False(Phone.OnCall)
        app.Settle()
        Assert.Equal(CALL_STATE.Disconnected, app.Line.Calls.Last.CallState)
    End Sub

    <Fact>
    Public Sub DoubleClickingTheTrayIconShowsTheWindow()
        Assert.False(app.Form.Visible)
        ' Licensed hid the form and took it off the taskbar, so a double click must bring back
        ' both, in the normal window state.
        app.Handle("NotifyIcon1_MouseDoubleClick", app.Form, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
        Assert.True(app.Form.Visible AndAlso app.Form.ShowInTaskbar)
        Assert.Equal(FormWindowState.Normal, app.Form.WindowState)
    End Sub

    <Fact>
    Public Sub AwayIsSetByHandOrByIdleTimeAndClearedByInputUnlessSetByHand()
        ' Replaces the form's idle timer with one built with 1. Away must then turn on by itself,
        ' and a mouse move made with xdotool must turn it off again.
        app.Member("userIdleTimer") = New SollaRio.WinAPI.IdleTime(1)
        Assert.True(Dialogs.WaitUntil(Function() app.Form.mnuAway.Checked))
        Process.Start("xdotool", "mousemove_relative 5 5").WaitForExit()
        Assert.True(Dialogs.WaitUntil(Function() Not app.Form.mnuAway.Checked))
        ' Once Away is set by hand, input must not clear it. The waits on a predicate that never
        ' holds are plain 2.5-second pauses before and after the mouse moves.
        app.Form.mnuAway.PerformClick()
        Assert.True(app.Form.mnuAway.Checked)
        Dialogs.WaitUntil(Function() False, 2500)
        Process.Start("xdotool", "mousemove_relative 5 5").WaitForExit()
        Dialogs.WaitUntil(Function() False, 2500)
        Assert.True(app.Form.mnuAway.Checked)
    End Sub

    <Fact>
    Public Sub ExitSavesTheSchedulesAndRulesThatTheNextStartLoads()
        app.Form.Schedules.Add(New ScheduleItem("9:00am", "5:00pm", "Office"))
        app.Form.TransferRules.Add(New TransferRule("555*", "2002", app.Form.Schedules(0)))
        ' Exit writes the schedules and rules. A new MainForm's LoadData must read them back, with
        ' the rule still tied to its schedule.
        app.Form.ExitToolStripMenuItem.PerformClick()
        Using restarted As New MainForm
            restarted.LoadData()
            Assert.Equal("Office", restarted.Schedules.Single.Name)
            Assert.Equal({"555*", "2002", "Office"}, {restarted.TransferRules.Single.CallFrom, restarted.TransferRules.Single.CallTo, restarted.TransferRules.Single.Schedule.Name})
        End Using
        ' Holding Schedules.dat open with FileShare.None stops LoadData from reading it. The
        ' schedules come back empty, but the rules file is still read.
        Using held As New IO.FileStream("Schedules.dat", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None), restarted As New MainForm
            restarted.LoadData()
            Assert.Empty(restarted.Schedules)
            Assert.Equal("555*", restarted.TransferRules.Single.CallFrom)
        End Using
    End Sub

    <Fact>
    Public Sub ErrorsShowABalloonAndDebugLogWritesAndMailsTheException()
        ' Dialing 911 is expected to show a balloon saying it would have been dialed.
        Phone.Dial("911")
        Assert.Equal("Would have dialed 911", Licensed.Balloon(0))
        app.Ring()
        ' Transferring to text that is not an extension must fail with a balloon showing the
        ' target and the error code.
        Phone.Transfer("front desk")
        Assert.Equal({"NBX OCP Error", "front desk" & vbCrLf & "Code: NBXPHONE_ERROR_CANNOTTRANSFER"}, Licensed.Balloon)

        ' A one-mail SMTP server listens on port 25. The thread accepts a single client and keeps
        ' what it sent.
        Dim server As New TcpListener(IPAddress.Parse("127.0.0.3"), 25)
        server.Start()
        Dim mail As String = Nothing
        Dim listener As New Threading.Thread(Sub() mail = Smtp(server.AcceptTcpClient())) With {.IsBackground = True}
        listener.Start()
        MySettings.Default("errorMailServer") = "127.0.0.3"
        ' Clearing the Outlook application makes Edit Contact fail. The failure must show a
        ' dialog, write debuglog.txt and mail the exception to the server set above.
        app.Member("oApp") = Nothing
        Using dialogs As New Dialogs
            app.Form.EditContactToolStripMenuItem.PerformClick()
            ' Each dialog text is cut after its first ": ", so only the message is compared and
            ' not the title.
            Assert.Equal({"Communication with outlook failed. Please check outlook"}, dialogs.Seen.Select(Function(s) s.Substring(s.IndexOf(": ") + 2)))
        End Using
        Assert.True(listener.Join(5000))
        server.Stop()
        Assert.Contains(" : Could not do ContactPopup", IO.File.ReadAllText("debuglog.txt"))
        Assert.Contains("Subject: OCP ERROR - ", mail)
        Assert.Contains("Target Site: ContactPopup", mail)
        ' A second failure must again show exactly one dialog.
        Using dialogs As New Dialogs
            app.Form.EditContactToolStripMenuItem.PerformClick()
            Assert.Single(dialogs.Seen)
        End Using
    End Sub

    ''' <summary>Takes one mail as an SMTP server would and returns what was sent.</summary>
    Private Shared Function Smtp(ByVal client As TcpClient) As String
        ' Answers DATA with 354 and then reads up to a line holding only ".", answers QUIT with
        ' 221 and stops, and answers any other line with 250. It also stops when ReadLine returns
        ' Nothing. Every line received, body included, is returned.
        Using client
            Dim reader As New IO.StreamReader(client.GetStream)
            Dim writer As New IO.StreamWriter(client.GetStream) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim received As New Text.StringBuilder
            writer.WriteLine("220 localhost")
            Do
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Exit Do
                received.AppendLine(line)
                If line.StartsWith("DATA") Then
                    writer.WriteLine("354 go on")
                    Do
                        line = reader.ReadLine()
                        received.AppendLine(line)
                    Loop Until line = "."
                    writer.WriteLine("250 queued")
                ElseIf line.StartsWith("QUIT") Then
                    writer.WriteLine("221 bye")
                    Exit Do
                Else
                    writer.WriteLine("250 ok")
                End If
            Loop
            Return received.ToString
        End Using
    End Function
End Class
