' Runs a notification-area helper for a desk phone. On a licensed start it connects to the Outlook
' contacts folder, a drag-and-drop dialing component and the phone object, then hides. Each
' incoming call arrives through the phone's OnNewCall event, which looks the caller up in the
' contacts and checks the transfer rules; if no rule transfers the call, it shows a popup on the
' UI thread. The popup can answer, hang up or transfer the call, and the tray icon blinks while
' the phone rings. Handlers share lastPhone, oCt and idleState, where blue marks a popup nobody
' acted on. Schedules and transfer rules are binary-serialized to two files, loaded at start and
' saved on a real close or on Save and Minimize.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Net.Mail
Imports SollaRio.WinAPI
Imports Microsoft.Win32
Imports SollaRio
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.RegularExpressions

''' <summary>
''' Main window and tray controller; most of its work happens in event handlers for the phone, the
''' popup, the drop component and the tray icon.
''' </summary>
Public Class MainForm
    ''' <summary>
    ''' Tray icon states. Green is idle and blue marks a popup that has not been answered, dismissed
    ''' or reported as missed. Red is only drawn as the alternate frame of the ringing blink.
    ''' </summary>
    Public Enum ICONSTATE
        ICONSTATE_GREEN
        ICONSTATE_BLUE
        ICONSTATE_RED
    End Enum

    ''' <summary>
    ''' Signature of PopInfo, so the phone's OnNewCall handler can marshal the popup onto the form's
    ''' thread through Me.Invoke.
    ''' </summary>
    Public Delegate Sub PopInfoDelegate(ByVal callerid As String, ByVal textdodisplay As String, ByVal Own As Boolean)

    ''' <summary>
    ''' Used with SetForegroundWindow around pop.Popup, so showing the popup hands focus back to the
    ''' window that had it.
    ''' </summary>
    Public Declare Function GetForegroundWindow Lib "user32" () As Integer
    Public Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As Integer) As Integer

    Private WithEvents pop As PopupNotifier
    Private oApp As Outlook.Application
    Private oNS As Outlook.NameSpace
    Private cContacts As Outlook.MAPIFolder
    Private oItems As Outlook.Items
    ''' <summary>
    ''' Contact matched for the latest incoming call. It is reset at the start of OnNewCall and read
    ''' later by ContactPopup and CreateAppointment, which therefore act on the most recent caller.
    ''' </summary>
    Private oCt As Outlook.ContactItem
    ''' <summary>
    ''' Set by Exit and Save and Quit so FormClosing lets the close proceed and saves, instead of
    ''' hiding to the tray.
    ''' </summary>
    Private reallyclose As Boolean = False
    ''' <summary>
    ''' Raw caller ID of the latest popup, set in PopInfo. Used for call-back, journal subjects,
    ''' reminders and the missed-call balloon.
    ''' </summary>
    Private lastPhone As String
    Private systrayhandle As Integer
    Private systrayprocid As Integer
    Private mythreadid As Integer
    Private WithEvents dropHandler As BITDRAGDROPLib.DragDropCom
    ''' <summary>
    ''' Blinks the tray icon while a call rings. The interval is set to 50 ms in Load, and each tick
    ''' flips between red and green.
    ''' </summary>
    Private WithEvents RingAnimate As System.Windows.Forms.Timer = New System.Windows.Forms.Timer
    ''' <summary>
    ''' Blink phase: true draws red on the next tick, false draws green.
    ''' </summary>
    Private ringflop As Boolean = True
    ''' <summary>
    ''' Built with 5 * 60 = 300. Its idle event checks mnuAway, and its no-longer-idle event clears
    ''' it unless forceAway is set.
    ''' </summary>
    Private WithEvents userIdleTimer As IdleTime = New IdleTime(5 * 60)
    ''' <summary>
    ''' True when the user checked Away by hand, so that returning from idle does not uncheck it.
    ''' </summary>
    Private forceAway As Boolean
    Private WithEvents thePhone As SollaRio.NbxPhone
    ''' <summary>
    ''' Icon state to return to when blinking stops. Disconnect redraws with it, so an unanswered
    ''' call leaves the icon blue.
    ''' </summary>
    Private idleState As ICONSTATE = ICONSTATE.ICONSTATE_GREEN
    Private m_ConnectionPoint As System.Runtime.InteropServices.ComTypes.IConnectionPoint
    ''' <summary>
    ''' Replaced wholesale by LoadData and written by SaveData; GetScheduleFromName searches it for
    ''' names that are not built in.
    ''' </summary>
    Public Schedules As List(Of ScheduleItem) = New List(Of ScheduleItem)
    ''' <summary>
    ''' Checked in order on each new call; the first rule that matches transfers the call.
    ''' </summary>
    Public TransferRules As List(Of TransferRule) = New List(Of TransferRule)
    ''' <summary>
    ''' Icons are built once from the resource bitmaps and reused by DrawNotificationIcon.
    ''' </summary>
    Private iconBlue As Icon = Icon.FromHandle(My.Resources.phone_16x16_blue.GetHicon)
    Private iconRed As Icon = Icon.FromHandle(My.Resources.phone_16x16_red.GetHicon)
    Private iconGreen As Icon = Icon.FromHandle(My.Resources.phone_16x16_green.GetHicon)
    ''' <summary>
    ''' Built from My.Settings.regKey in Load; IsValid(ProductCodes.OCP) decides between the full
    ''' tray mode and the unregistered window.
    ''' </summary>
    Public SoftLicense As SollaRio.Licensing.RegistrationKey

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A user close of a licensed copy only hides the form to the tray and cancels the close.
        ' Exit, Save and Quit, shutdown and the unlicensed window fall through and save.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not reallyclose AndAlso SoftLicense.IsValid(ProductCodes.OCP) Then
            Me.ShowInTaskbar = False
            Me.WindowState = FormWindowState.Minimized
            Me.Hide()
            e.Cancel = True
        Else
            SaveData()
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The key is read only here, which is why registering asks for a restart.
        SoftLicense = New SollaRio.Licensing.RegistrationKey(My.Settings.regKey)

        If SoftLicense.IsValid(ProductCodes.OCP) Then
            ' Loaded first, so a close that follows a failed start saves what was loaded.
            LoadData()
            ' Outlook is required: without the contacts folder's Items, caller lookup cannot work,
            ' so failure ends the application.
            Try
                oApp = New Outlook.ApplicationClass
                oNS = oApp.GetNamespace("MAPI")
                cContacts = oNS.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)
                oItems = cContacts.Items
            Catch ex As Exception
                MsgBox("Cannot communicate with Outlook. Make sure Outlook is installed and working correctly.", MsgBoxStyle.Critical, "OCP Critical Error")
                Application.Exit()
                Exit Sub
            End Try

            ' If creating the drop component fails, it is registered silently with regsvr32 and
            ' creation is retried once. A second failure only shows a balloon and leaves
            ' dropHandler as Nothing.
            Try
                dropHandler = New BITDRAGDROPLib.DragDropCom
            Catch
                Shell("regsvr32 /s bitdragdrop.dll", AppWinStyle.MinimizedFocus)
                Try
                    dropHandler = New BITDRAGDROPLib.DragDropCom
                Catch
                    NotifyIcon1.ShowBalloonTip("2000", "NBX OCP Error", "Could not initialize drag and drop dial. You may need to reinstall the application.", ToolTipIcon.Error)
                End Try
            End Try

            ' The phone object is required, so failure ends the application like the Outlook
            ' failure above.
            Try
                thePhone = New SollaRio.NbxPhone
            Catch ex As Exception
                MsgBox("Cannot initialize communication with the phone. Please check to make sure the NBX TSP is installed and set up with your extension, you are using the latest version of the NBX TSP available, and make sure your phone system is working.", MsgBoxStyle.Critical, "OCP Critical Error")
                Application.Exit()
                Exit Sub
            End Try

            lblUnregistered.Visible = False
            GroupBox1.Visible = True
            GroupBox2.Visible = True
            DrawNotificationIcon(ICONSTATE.ICONSTATE_GREEN)
            ' At 50 ms per tick the icon changes 20 times a second, so one red-plus-green cycle
            ' takes 100 ms.
            RingAnimate.Interval = 50
            lblSeconds.Text = TrackBar1.Value & " seconds"
            ' Guarded because dropHandler stays Nothing when both creation attempts failed.
            If Not IsNothing(dropHandler) Then dropHandler.RegisterDragDropWnd()
            Me.ShowInTaskbar = False
            Me.Hide()
        Else
            ' Unlicensed: the call features stay hidden and the form stays visible in the taskbar
            ' with the unregistered label.
            SaveAndMinimizeToolStripMenuItem1.Visible = False
            FavoriteTransferToolStripMenuItem.Visible = False
            DialingRulesToolStripMenuItem1.Visible = False
            TransferRulesToolStripMenuItem.Visible = False
            lblUnregistered.Visible = True
            GroupBox1.Visible = False
            GroupBox2.Visible = False
            Me.WindowState = FormWindowState.Normal
            Me.ShowInTaskbar = True
        End If
    End Sub

    ''' <summary>
    ''' Answered: blinking stops, the icon goes green, Hang Up becomes available and the popup
    ''' closes.
    ''' </summary>
    Private Sub thePhone_CallPickedUp() Handles thePhone.OnCallAnswered
        idleState = ICONSTATE.ICONSTATE_GREEN
        RingAnimate.Stop()
        DrawNotificationIcon(idleState)
        HangUpToolStripMenuItem.Visible = True
        If Not IsNothing(pop) Then
            pop.Hide()
        End If
    End Sub

    Private Sub thePhone_OnCallDisconnnect(ByVal isCurrentCall As Boolean) Handles thePhone.OnCallDisconnect
        ' The popup is hidden only for a call that is not the current one. The icon is redrawn
        ' with idleState, so a call that was never answered keeps the blue missed-call marker.
        If Not IsNothing(pop) AndAlso Not isCurrentCall Then
            pop.Hide()
        End If
        If isCurrentCall Then HangUpToolStripMenuItem.Visible = False
        RingAnimate.Stop()
        DrawNotificationIcon(idleState)
    End Sub

    Private Sub thePhone_OnError(ByVal what As NbxPhone.NBXPHONE_ERROR, ByVal message As String) Handles thePhone.OnError
        ' Warns separately when the phone refused to dial a number that would have been taken as
        ' 911, quoting the number supplied.
        If what = NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_WOULDHAVEDIALED911 Then
            NotifyIcon1.ShowBalloonTip("2000", "Would have dialed 911", "The number you supplied, " & message & ", would have been interpreted by the phone system as 911. Please check your phone number and your dialing rules and try again.", ToolTipIcon.Warning)
        Else
            NotifyIcon1.ShowBalloonTip("2000", "NBX OCP Error", message & vbCr & vbLf & "Code: " & what.ToString, ToolTipIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Raised by the phone object; the popup work is passed to the UI thread through Me.Invoke
    ''' below.
    ''' </summary>
    Private Sub thePhone_OnNewCall(ByVal CallerID As String, ByVal CallerAlpha As String, ByVal Own As Boolean) Handles thePhone.OnNewCall
        Dim textDoDisplay As String = String.Empty
        Dim delimiter As String = String.Empty

        ' The contact of an earlier call is not this caller's.
        oCt = Nothing
        ' With an empty caller ID, no lookup is done and the popup text stays empty.
        If CallerID <> "" Then
            ' Outlook's Find compares the stored text exactly, so the formatted form is tried
            ' first. For "5551234567" the filter compares each of the three phone fields to '(555)
            ' 123-4567'. If that finds nothing, the raw digits are tried next.
            oCt = oItems.Find(String.Format("[HomeTelephoneNumber]='{0}' or [BusinessTelephoneNumber]='{0}' or [MobileTelephoneNumber]='{0}'", Pretty(CallerID)))
            If IsNothing(oCt) Then oCt = oItems.Find(String.Format("[HomeTelephoneNumber]='{0}' or [BusinessTelephoneNumber]='{0}' or [MobileTelephoneNumber]='{0}'", CallerID))
            If Not IsNothing(oCt) Then
                ' The display text is the company line, then the full name, joined by a line break
                ' only when both exist.
                If oCt.CompanyName <> "" Then
                    textDoDisplay = oCt.CompanyName
                    delimiter = vbCrLf
                End If
                If oCt.FullName <> "" Then
                    textDoDisplay &= delimiter & oCt.FullName
                End If
            End If

            ' The phone's caller name is used only when no contact text was found. The formatted
            ' number is appended last in both cases.
            If CallerAlpha <> "" AndAlso textDoDisplay = "" Then
                textDoDisplay = CallerAlpha & vbCrLf & textDoDisplay
            End If
            textDoDisplay &= vbCrLf & Pretty(CallerID)
        End If

        ' Rules are skipped when disabled in settings or while already on a call. Because And does
        ' not short-circuit, thePhone.OnCall is read even when rules are disabled.
        If My.Settings.disableTransferRules = False And Not thePhone.OnCall Then
            For Each rule As TransferRule In TransferRules
                ' CallFrom is a wildcard pattern over the whole trimmed caller ID: "*" becomes "\d+"
                ' and "?" becomes "\d", so "555*" matches "5551234" but not "9995551234".
                If Regex.IsMatch(Trim(CallerID), "^" & rule.CallFrom.Replace("*", "\d+").Replace("?", "\d") & "$") AndAlso _
                        rule.Schedule.IsActive(mnuAway.Checked) Then
                    ' A transfer ends handling here, so no popup is shown and lastPhone keeps the
                    ' previous caller.
                    thePhone.Transfer(rule.CallTo, False)
                    Return
                End If
            Next
        End If

        ' Invoke runs PopInfo synchronously on the form's thread with these three arguments.
        Me.Invoke(New PopInfoDelegate(AddressOf PopInfo), New Object() {CallerID, textDoDisplay, Own})
        ' popupLevel 3 opens the Outlook contact as soon as the call rings; level 2 does it when
        ' the call is answered from the popup.
        If My.Settings.popupLevel = 3 Then
            ContactPopup()
        End If
    End Sub

    ''' <summary>
    ''' Formats by length alone, with no digit check: "5551234567" gives "(555) 123-4567", "5551234"
    ''' gives "555-1234", and "123" or "1234" give "Extension: 1234". Other lengths return
    ''' unchanged.
    ''' </summary>
    Private Function Pretty(ByVal number As String)
        'Turns a string of just numbers into a pretty string
        Dim returned As String = String.Empty
        Select Case number.Length
            Case 10
                returned = "(" & number.Substring(0, 3) & ") " & number.Substring(3, 3) & "-" & number.Substring(6, 4)
            Case 7
                returned = number.Substring(0, 3) & "-" & number.Substring(3, 4)
            Case 4
                returned = "Extension: " & number
            Case 3
                returned = "Extension: " & number
            Case Else
                returned = number
        End Select
        Return returned
    End Function

    ''' <summary>
    ''' A new PopupNotifier replaces pop on each call. Because pop is WithEvents, its handlers move
    ''' to the new popup.
    ''' </summary>
    Public Sub PopInfo(ByVal CallerID As String, ByVal textDoDisplay As String, ByVal Own As Boolean)
        lastPhone = CallerID
        pop = New PopupNotifier
        pop.ContentText = textDoDisplay
        pop.OptionsButton = True
        pop.OptionsMenu = cmsPopup
        ' The trackbar is in seconds, so 5 gives 5000.
        pop.ShowDelay = TrackBar1.Value * 1000
        pop.TextPadding = New Padding(20, 0, 20, 10)
        pop.TitleText = "Incoming Call"
        pop.BodyColor = Color.Gainsboro
        pop.ShowGrip = False
        pop.TitleColor = Color.DarkGray
        pop.HeaderColor = Color.AntiqueWhite
        pop.BorderColor = Color.AliceBlue
        pop.LinkHoverColor = Color.Blue
        pop.Size = New Size(300, 90)
        pop.TitleFont = New Font("Tahoma", 12, FontStyle.Bold)
        pop.ContentFont = New Font("Tahoma", 9, FontStyle.Bold)
        ' Own decides the extra buttons. The first custom button hangs up, and the second
        ' transfers to the favorite number but appears only when that number is set.
        If Own Then
            'we have this call, so it's ringing here, meaning we can transfer it
            TransferToolStripMenuItem.Visible = True
            pop.CustomButton = True
            pop.CustomButtonImageMouseOff = My.Resources.vm_16x16_normal
            pop.CustomButtonImageMouseOn = My.Resources.vm_16x16_hover
            If txtFavTransfer.Text <> "" Then
                pop.CustomButton2 = True
                pop.CustomButton2ImageMouseOff = My.Resources.fav_16x16_normal
                pop.CustomButton2ImageMouseOn = My.Resources.fav_16x16_hover
            End If
        Else
            TransferToolStripMenuItem.Visible = False
            pop.CustomButton = False
            pop.CustomButton2 = False
        End If
        ' Remember the focused window so the popup does not keep the focus.
        Dim pwh As Integer = GetForegroundWindow()
        pop.Popup()
        SetForegroundWindow(pwh)
        ' Blinking starts, and blue marks the call as pending until it is answered, dismissed or
        ' reported missed.
        RingAnimate.Enabled = True
        RingAnimate.Start()
        idleState = ICONSTATE.ICONSTATE_BLUE
    End Sub

    ''' <summary>
    ''' Example: "(555) 123-4567 x89" becomes "5551234567x89" after spaces, brackets and dashes go,
    ''' then "5551234567" once the text from "x" on is cut. Only a lowercase "x" is recognized.
    ''' </summary>
    Public Function clean(ByVal dirty As String) As String
        'Attempt to turn a phone number and extension to just the phone number
        Dim returned As String = String.Empty

        returned = dirty

        ' An empty or Nothing input returns "" because VB compares Nothing equal to "".
        If returned = "" Then
            Return ""
        Else
            returned = Replace(returned, " ", "")
            returned = Replace(returned, "(", "")
            returned = Replace(returned, ")", "")
            returned = Replace(returned, "-", "")

            If returned.Contains("x") Then
                returned = returned.Substring(0, returned.IndexOf("x"))
            End If

            Return returned
        End If
    End Function

    Private Sub EditContactToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditContactToolStripMenuItem.Click
        ContactPopup()
    End Sub

    ''' <summary>
    ''' Second popup button: transfer to the favorite number typed in txtFavTransfer.
    ''' </summary>
    Private Sub pop_Custom2Click() Handles pop.Custom2Click
        idleState = ICONSTATE.ICONSTATE_GREEN
        thePhone.Transfer(txtFavTransfer.Text)
        pop.Hide()
    End Sub

    ''' <summary>
    ''' First popup button: HangUp(False) on the ringing call.
    ''' </summary>
    Private Sub pop_CustomClick() Handles pop.CustomClick
        idleState = ICONSTATE.ICONSTATE_GREEN
        thePhone.HangUp(False)
        pop.Hide()
    End Sub

    ''' <summary>
    ''' Logs the call as an Outlook journal entry and opens a contact window. The CreateItem
    ''' arguments 2, 4 and 1 in this file match the declared ContactItem, JournalItem and
    ''' AppointmentItem types.
    ''' </summary>
    Private Sub ContactPopup()
        Try
            Dim oJ As Outlook.JournalItem
            If IsNothing(oCt) Then
                'Contact not found
                Dim newContact As Outlook.ContactItem = oApp.CreateItem(2)
                newContact.BusinessTelephoneNumber = lastPhone

                oJ = oApp.CreateItem(4)
                oJ.Subject = "Phone call from " & lastPhone
                oJ.Type = "Phone call"
                oJ.Companies = newContact.Companies
                oJ.Start = Now
                oJ.Body = "[Phone call at " & Now.ToShortDateString & " " & Now.ToShortTimeString & "]" & vbCrLf
                oJ.Save()
                newContact.Display(False)
            Else
                'We found the contact that was calling earlier
                'so show that contact in the contact editing window.
                oJ = oApp.CreateItem(4)
                ' Example subject: the contact's company-and-name text, a comma, then the raw
                ' number such as "5551234567".
                If oCt.CompanyAndFullName <> "" Then
                    oJ.Subject = "Phone call from " & oCt.CompanyAndFullName & "," & lastPhone
                Else
                    oJ.Subject = "Phone call from " & lastPhone
                End If

                oJ.Type = "Phone call"
                oJ.Companies = oCt.Companies
                oJ.Start = Now
                oJ.Body = "[Phone call at " & Now.ToShortDateString & " " & Now.ToShortTimeString & "]" & vbCrLf
                oJ.Save()
                oCt.Display(False)
            End If
        Catch ex As Exception
            ' Passing the exception makes DebugLog mail the details as well as log them.
            DebugLog("Could not do ContactPopup", ex)
            MsgBox("Communication with outlook failed. Please check outlook")
        End Try
    End Sub

    Private Sub pop_Click() Handles pop.LinkClick
        idleState = ICONSTATE.ICONSTATE_GREEN
        ' Answer reports WOULDDISCONNECTCURRENTCALL instead of answering when another call is
        ' active. Only a Yes answer forces it with Answer(True); otherwise nothing more happens.
        If thePhone.Answer() = NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_WOULDDISCONNECTCURRENTCALL Then
            If MsgBox("End current phone call?", MsgBoxStyle.YesNoCancel, "Please verify") = vbYes Then
                thePhone.Answer(True)
                If Not IsNothing(pop) Then pop.Hide()
                idleState = ICONSTATE.ICONSTATE_GREEN
                RingAnimate.Stop()
                DrawNotificationIcon(idleState)
                If My.Settings.popupLevel = 2 Then
                    ContactPopup()
                End If
            End If
        Else
            ' Any other result from Answer is treated as answered: the popup closes, blinking
            ' stops and popupLevel 2 opens the contact.
            If Not IsNothing(pop) Then pop.Hide()
            idleState = ICONSTATE.ICONSTATE_GREEN
            RingAnimate.Stop()
            DrawNotificationIcon(idleState)
            If My.Settings.popupLevel = 2 Then
                ContactPopup()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Offers to dial lastPhone when a balloon is clicked.
    ''' </summary>
    Private Sub NotifyIcon1_BalloonTipClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.BalloonTipClicked
        If (MsgBox("Call " & lastPhone, MsgBoxStyle.YesNo, "Call back?") = MsgBoxResult.Yes) Then
            thePhone.Dial(lastPhone)
        End If
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Me.Show()
        Me.ShowInTaskbar = True
        Me.WindowState = FormWindowState.Normal
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        ' Without reallyclose, FormClosing would only hide the form.
        reallyclose = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Dismissing the popup clears the pending state, so no missed-call balloon follows.
    ''' </summary>
    Private Sub pop_Close() Handles pop.CloseClick
        pop.Hide()
        idleState = ICONSTATE.ICONSTATE_GREEN
        RingAnimate.Stop()
        DrawNotificationIcon(idleState)
    End Sub

    ''' <summary>
    ''' Creates a zero-length Outlook appointment at now plus minutes, with the reminder at its
    ''' start. When a contact matched, its name and its non-empty phone and fax numbers form the
    ''' body.
    ''' </summary>
    Private Sub CreateAppointment(ByVal minutes As Integer, ByVal number As String)
        Try
            Dim appt As Outlook.AppointmentItem
            appt = oApp.CreateItem(1)
            appt.Subject = "Call reminder - " & number
            If Not IsNothing(oCt) Then
                Dim body As String = oCt.FullNameAndCompany
                If oCt.BusinessTelephoneNumber <> "" Then
                    body &= vbCrLf & "Business: " & oCt.BusinessTelephoneNumber
                End If

                If oCt.MobileTelephoneNumber <> "" Then
                    body &= vbCrLf & "Mobile: " & oCt.MobileTelephoneNumber
                End If

                If oCt.HomeTelephoneNumber <> "" Then
                    body &= vbCrLf & "Home: " & oCt.HomeTelephoneNumber
                End If

                If oCt.BusinessFaxNumber <> "" Then
                    body &= vbCrLf & "Business Fax: " & oCt.BusinessFaxNumber
                End If

                If oCt.HomeFaxNumber <> "" Then
                    body &= vbCrLf & "Home Fax: " & oCt.HomeFaxNumber
                End If

                appt.Body = body
            End If
            ' Example: 15 gives a start and end 15 minutes from now, and a reminder 0 minutes
            ' before that.
            appt.Start = Now.AddMinutes(minutes)
            appt.End = Now.AddMinutes(minutes)
            appt.ReminderSet = True
            appt.ReminderMinutesBeforeStart = 0
            appt.IsOnlineMeeting = False
            appt.Save()
        Catch ex As Exception
            DebugLog("CreateAppointment failed")
            MsgBox("Communication with Outlook failed. Please check Outlook.")
        End Try
    End Sub

    ''' <summary>
    ''' The reminder menu items pass 5, 15, 60 and 240 minutes with the formatted last number.
    ''' </summary>
    Private Sub MinutesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MinutesToolStripMenuItem.Click
        CreateAppointment(5, Pretty(lastPhone))
    End Sub

    Private Sub MinutesToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MinutesToolStripMenuItem1.Click
        CreateAppointment(15, Pretty(lastPhone))
    End Sub

    Private Sub HourToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HourToolStripMenuItem.Click
        CreateAppointment(60, Pretty(lastPhone))
    End Sub

    Private Sub HoursToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HoursToolStripMenuItem.Click
        CreateAppointment(240, Pretty(lastPhone))
    End Sub


    ''' <summary>
    ''' "Empty" is the placeholder text of an unused slot; a filled slot transfers to its text.
    ''' </summary>
    Private Sub menuSpeedDial1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSpeedDial1.Click
        If menuSpeedDial1.Text <> "Empty" Then
            idleState = ICONSTATE.ICONSTATE_GREEN
            thePhone.Transfer(menuSpeedDial1.Text)
        End If
    End Sub

    Private Sub menuSpeedDial2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSpeedDial2.Click
        If menuSpeedDial2.Text <> "Empty" Then
            idleState = ICONSTATE.ICONSTATE_GREEN
            thePhone.Transfer(menuSpeedDial2.Text)
        End If
    End Sub

    Private Sub menuSpeedDial3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSpeedDial3.Click
        If menuSpeedDial3.Text <> "Empty" Then
            idleState = ICONSTATE.ICONSTATE_GREEN
            thePhone.Transfer(menuSpeedDial3.Text)
        End If
    End Sub

    Private Sub menuSpeedDial4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSpeedDial4.Click
        If menuSpeedDial4.Text <> "Empty" Then
            idleState = ICONSTATE.ICONSTATE_GREEN
            thePhone.Transfer(menuSpeedDial4.Text)
        End If
    End Sub

    Private Sub menuSpeedDial5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSpeedDial5.Click
        If menuSpeedDial5.Text <> "Empty" Then
            idleState = ICONSTATE.ICONSTATE_GREEN
            thePhone.Transfer(menuSpeedDial5.Text)
        End If
    End Sub


    ''' <summary>
    ''' Keeps the five speed-dial slots as a recent list. A new number fills the first Empty slot,
    ''' or pushes the list down and drops slot 5, so A,B,C,D,E plus F becomes F,A,B,C,D.
    ''' </summary>
    Private Sub ToolStripTextBox1_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripTextBox1.LostFocus
        If menuSpeedDial1.Text <> ToolStripTextBox1.Text AndAlso _
           menuSpeedDial2.Text <> ToolStripTextBox1.Text AndAlso _
           menuSpeedDial3.Text <> ToolStripTextBox1.Text AndAlso _
           menuSpeedDial4.Text <> ToolStripTextBox1.Text AndAlso _
           menuSpeedDial5.Text <> ToolStripTextBox1.Text Then

            If menuSpeedDial1.Text = "Empty" Then
                menuSpeedDial1.Text = ToolStripTextBox1.Text
            ElseIf menuSpeedDial2.Text = "Empty" Then
                menuSpeedDial2.Text = ToolStripTextBox1.Text
            ElseIf menuSpeedDial3.Text = "Empty" Then
                menuSpeedDial3.Text = ToolStripTextBox1.Text
            ElseIf menuSpeedDial4.Text = "Empty" Then
                menuSpeedDial4.Text = ToolStripTextBox1.Text
            ElseIf menuSpeedDial5.Text = "Empty" Then
                menuSpeedDial5.Text = ToolStripTextBox1.Text
            Else
                'No speed dialers are empty
                menuSpeedDial5.Text = menuSpeedDial4.Text
                menuSpeedDial4.Text = menuSpeedDial3.Text
                menuSpeedDial3.Text = menuSpeedDial2.Text
                menuSpeedDial2.Text = menuSpeedDial1.Text
                menuSpeedDial1.Text = ToolStripTextBox1.Text
            End If
        Else
            ' The number moves up to the top, and only the slots above its old one shift down.
            If menuSpeedDial5.Text = ToolStripTextBox1.Text Then menuSpeedDial5.Text = menuSpeedDial4.Text : menuSpeedDial4.Text = ToolStripTextBox1.Text
            ' Example: typing C with A,B,C,D,E gives A,C,B,D,E here, then C,A,B,D,E on the next
            ' line.
            If menuSpeedDial4.Text = ToolStripTextBox1.Text Then menuSpeedDial4.Text = menuSpeedDial3.Text : menuSpeedDial3.Text = ToolStripTextBox1.Text
            If menuSpeedDial3.Text = ToolStripTextBox1.Text Then menuSpeedDial3.Text = menuSpeedDial2.Text : menuSpeedDial2.Text = ToolStripTextBox1.Text
            If menuSpeedDial2.Text = ToolStripTextBox1.Text Then menuSpeedDial2.Text = menuSpeedDial1.Text : menuSpeedDial1.Text = ToolStripTextBox1.Text
            menuSpeedDial1.Text = ToolStripTextBox1.Text
        End If
        ' Losing focus both updates the list and transfers to the typed number.
        idleState = ICONSTATE.ICONSTATE_GREEN
        thePhone.Transfer(ToolStripTextBox1.Text)
    End Sub

    Private Sub MainForm_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        ' Minimized goes to the tray only; restoring puts the form back in the taskbar.
        If Me.WindowState = FormWindowState.Minimized Then
            Me.Hide()
            Me.ShowInTaskbar = False
        Else
            Me.ShowInTaskbar = True
            Me.Show()
        End If
    End Sub

    Private Sub MainForm_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' The minimize button raises no ResizeEnd, so minimizing is handled here too.
        If Me.WindowState = FormWindowState.Minimized Then MainForm_ResizeEnd(sender, e)
    End Sub

    Private Sub TrackBar1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar1.ValueChanged
        ' Keeps the label in step with the popup delay and saves settings on each change.
        lblSeconds.Text = TrackBar1.Value & " seconds"
        My.Settings.Save()
    End Sub

    Private Sub SaveAndMinimizeToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveAndMinimizeToolStripMenuItem1.Click
        ' Saves first, because the Close that follows hides the form through FormClosing without
        ' saving.
        SaveData()
        Me.Close()
    End Sub

    Private Sub SaveAndQuitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveAndQuitToolStripMenuItem.Click
        ' Same as Exit: reallyclose makes FormClosing save and let the application close.
        reallyclose = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Maps a state to its cached icon; failures are logged and mailed through DebugLog.
    ''' </summary>
    Private Sub DrawNotificationIcon(ByVal how As ICONSTATE)
        Try
            Select Case how
                Case ICONSTATE.ICONSTATE_BLUE
                    NotifyIcon1.Icon = iconBlue
                Case ICONSTATE.ICONSTATE_GREEN
                    NotifyIcon1.Icon = iconGreen
                Case ICONSTATE.ICONSTATE_RED
                    NotifyIcon1.Icon = iconRed
            End Select
        Catch ex As Exception
            DebugLog("DrawNotificationIcon", ex)
        End Try
    End Sub

    Private Sub dropHandler_DropedSourceText(ByVal SourceText As String) Handles dropHandler.DropedSourceText
        ' Example: "1 (555) 123-4567" becomes "15551234567" and, being longer than 7 digits with a
        ' leading 1, "5551234567".
        SourceText = System.Text.RegularExpressions.Regex.Replace(SourceText, "\D", "")
        If SourceText.Length > 7 AndAlso SourceText(0) = "1" Then SourceText = SourceText.Remove(0, 1)
        ' Lengths 3 and 4 are dialed as extensions, and 7 and 10 as outside numbers. For 8 or 11
        ' digits the first digit is dropped, but only when it is 9. Any other length only shows a
        ' balloon.
        Select Case SourceText.Length
            Case 3
                thePhone.Dial(SourceText)
            Case 4 'Extension is 4 numbers
                thePhone.Dial(SourceText)
            Case 7
                thePhone.Dial(SourceText)
            Case 8
                ' An 8-digit number starting with 9, like "95551234", dials "5551234". Other
                ' 8-digit numbers are rejected.
                If SourceText(0) = "9" Then
                    SourceText = SourceText.Remove(0, 1)
                    thePhone.Dial(SourceText)
                Else
                    NotifyIcon1.ShowBalloonTip(1000, "Don't understand", "'" & SourceText & "' does not appear to be a valid phone number.", ToolTipIcon.Error)
                End If
            Case 10
                thePhone.Dial(SourceText)
            Case 11
                ' An 11-digit number starting with 9, like "95551234567", dials the 10 digits
                ' after it. A leading 1 was already removed above.
                If SourceText(0) = "9" Then
                    SourceText = SourceText.Remove(0, 1)
                    thePhone.Dial(SourceText)
                Else
                    NotifyIcon1.ShowBalloonTip(1000, "Don't understand", "'" & SourceText & "' does not appear to be a valid phone number.", ToolTipIcon.Error)
                End If
            Case Else
                NotifyIcon1.ShowBalloonTip(1000, "Don't understand", "'" & SourceText & "' does not appear to be a valid phone number.", ToolTipIcon.Error)
        End Select
    End Sub

    Private Sub RingAnimate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RingAnimate.Tick
        ' Alternates red and green every 50 ms while RingAnimate runs.
        If ringflop Then
            DrawNotificationIcon(ICONSTATE.ICONSTATE_RED)
        Else
            DrawNotificationIcon(ICONSTATE.ICONSTATE_GREEN)
        End If
        ringflop = Not ringflop
    End Sub

    Private Sub NotifyIcon1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseMove
        ' Blue while neither on a call nor ringing means the popup was never acted on. Hovering
        ' shows the missed-call balloon once and resets to green.
        If idleState = ICONSTATE.ICONSTATE_BLUE And Not thePhone.OnCall And Not thePhone.Ringing Then
            NotifyIcon1.ShowBalloonTip(5000, "Missed phone call", "Last missed call from " & lastPhone, ToolTipIcon.Info)
            idleState = ICONSTATE.ICONSTATE_GREEN
            DrawNotificationIcon(ICONSTATE.ICONSTATE_GREEN)
        End If
    End Sub

    Private Sub DialingRulesToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DialingRulesToolStripMenuItem1.Click
        ' Opens the Windows telephony control panel, where the system dialing rules are edited.
        Shell("RunDll32.exe shell32.dll,Control_RunDLL telephon.cpl", AppWinStyle.MinimizedFocus)
    End Sub

    Private Sub TransferRulesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TransferRulesToolStripMenuItem.Click
        ' Modal dialog for editing the transfer rules.
        transfer.ShowDialog()
    End Sub

    Private Sub userIdleTimer_OnIdleTimer() Handles userIdleTimer.OnIdleTimer
        ' Setting Checked in code does not raise Click, so forceAway stays false and the
        ' no-longer-idle event can clear Away again.
        mnuAway.Checked = True
    End Sub

    Private Sub userIdleTimer_OnNoLongerIdle() Handles userIdleTimer.OnNoLongerIdle
        If Not forceAway Then
            mnuAway.Checked = False
        End If
    End Sub

    Private Sub txtFavTransfer_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFavTransfer.TextChanged
        ' Copied on each keystroke; this handler does not save settings.
        My.Settings.favTransfer = txtFavTransfer.Text
    End Sub

    Private Sub mnuAway_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAway.Click
        ' Records whether Away was set by hand so the idle timer leaves it alone.
        If mnuAway.Checked Then
            forceAway = True
        Else
            forceAway = False
        End If
    End Sub

    Private Sub DebugLog(ByVal theMessage As String, Optional ByVal ex As System.Exception = Nothing)
        ' Each message gets a date and time, goes to debug output and is appended to debuglog.txt
        ' in the working directory.
        theMessage = Now.ToShortDateString & " " & Now.ToShortTimeString & " : " & theMessage & vbCrLf
        Debug.WriteLine(theMessage)
        My.Computer.FileSystem.WriteAllText("debuglog.txt", theMessage, True)
        ' With an exception, the source, message, target method and stack trace are mailed through
        ' the SMTP server named in My.Settings.errorMailServer.
        If Not IsNothing(ex) Then
            Dim body As String = theMessage & vbCrLf
            body &= My.Computer.Name & " " & My.User.Name & vbCrLf
            body &= "Exception info:" & vbCrLf
            body &= "Source: " & ex.Source & vbCrLf
            body &= "Message: " & ex.Message & vbCrLf
            body &= "Target Site: " & ex.TargetSite?.Name & vbCrLf
            body &= "Stack trace: " & ex.StackTrace

            Dim mail As New MailMessage("ocperror@company.example", "softwarebug@company.example", "OCP ERROR - " & My.Computer.Name, body)
            Dim smtp As New SmtpClient(My.Settings.errorMailServer)
            ' The caller's own error message still shows when the mail cannot be sent.
            Try
                smtp.Send(mail)
            Catch
            End Try
        End If
    End Sub

    Public Sub LoadData()
        Dim dataFile As FileStream
        ' Each file is read on its own; a file that fails to deserialize or cast is closed and
        ' deleted, leaving that list as it was.
        If My.Computer.FileSystem.FileExists("Schedules.dat") Then
            Dim sformatter As BinaryFormatter
            Try
                dataFile = New FileStream("Schedules.dat", FileMode.Open)
                sformatter = New BinaryFormatter
                ' Deserialize returns Object, converted to the list type on assignment. A wrong
                ' type throws inside the Try, so the file is deleted.
                Schedules = sformatter.Deserialize(dataFile)
                dataFile.Close()
            Catch
                If Not IsNothing(dataFile) Then dataFile.Close()
                My.Computer.FileSystem.DeleteFile("Schedules.dat")
            End Try
        End If

        If My.Computer.FileSystem.FileExists("TransferRules.dat") Then
            Dim tformatter As BinaryFormatter
            Try
                dataFile = New FileStream("TransferRules.dat", FileMode.Open)
                tformatter = New BinaryFormatter
                TransferRules = tformatter.Deserialize(dataFile)
                dataFile.Close()
            Catch
                If Not IsNothing(dataFile) Then dataFile.Close()
                My.Computer.FileSystem.DeleteFile("TransferRules.dat")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' FileMode.Create overwrites the existing files. This runs from FormClosing when the form is
    ''' really closing, and from Save and Minimize.
    ''' </summary>
    Public Sub SaveData()
        Dim ffile As FileStream
        Dim formatter As BinaryFormatter

        ' Each list goes to its own file in the working directory, under the names LoadData reads.
        ' There is no Try, so a write error propagates to FormClosing or the menu handler.
        ffile = New FileStream("Schedules.dat", FileMode.Create)
        formatter = New BinaryFormatter
        formatter.Serialize(ffile, Schedules)
        ffile.Close()

        ffile = New FileStream("TransferRules.dat", FileMode.Create)
        formatter = New BinaryFormatter
        formatter.Serialize(ffile, TransferRules)
        ffile.Close()
    End Sub

    Public Function GetScheduleFromName(ByVal name As String) As ScheduleItem
        ' "Always", "Away" and "Disabled" map to the built-in defaults before the list is
        ' searched, so a user schedule with one of these names is not returned here.
        If name = "Always" Then
            Return ScheduleItem.DefaultScheduleAlways
        ElseIf name = "Away" Then
            Return ScheduleItem.DefaultScheduleAway
        ElseIf name = "Disabled" Then
            Return ScheduleItem.DefaultScheduleDisabled
        Else
            ' Returns the first schedule whose Name equals the argument, or Nothing when none
            ' does.
            For Each item As ScheduleItem In Schedules
                If item.Name = name Then
                    Return item
                End If
            Next
            Return Nothing
        End If
    End Function

    Private Sub HangUpToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HangUpToolStripMenuItem.Click
        thePhone.HangUp()
    End Sub

    Private Sub RegisterToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RegisterToolStripMenuItem.Click
        ' The license is read only in Load, so a new key needs a restart.
        If RegisterDialog.ShowDialog = DialogResult.OK Then
            MsgBox("Please restart OCP for registration to take effect.", MsgBoxStyle.Information, "Restart required")
            Application.Exit()
        End If
    End Sub
End Class
