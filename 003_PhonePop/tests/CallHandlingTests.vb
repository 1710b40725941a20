Imports JulMar.Tapi3
Imports PhonePop.My

''' <summary>
''' This class shares the "Windows" collection, so its tests never run alongside those of the other
''' classes in it.
''' </summary>
<Collection("Windows")>
Public Class CallHandlingTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own Licensed and MainForm, and Dispose tears them down afterwards.
    ''' </summary>
    Private ReadOnly app As New Licensed

    Public Sub Dispose() Implements IDisposable.Dispose
        app.Dispose()
    End Sub

    Private Sub SaveContact(ByVal number As String)
        ' Only the business number varies between tests. The company name holds an ampersand,
        ' which the popup must show as text.
        Dim contact As New Outlook.ContactItem With {.FullName = "Pat Lee", .CompanyName = "Ortiz & Reyes", .BusinessTelephoneNumber = number, .MobileTelephoneNumber = "(555) 999-0000"}
        contact.Save()
    End Sub

    <Fact>
    Public Sub AnIncomingCallLooksUpTheContactAndRingsThePopup()
        SaveContact("(555) 123-4567")
        Dim theCall As TCall = app.Ring("5551234567")
        Dim link As LinkLabel = Licensed.PopupWindow.Controls.Cast(Of Control).SelectMany(Function(c) c.Controls.OfType(Of LinkLabel)()).Single
        ' UseMnemonic False draws the ampersand as-is instead of underlining the next letter. The
        ' contact was saved formatted while the call arrived as bare digits, yet it is still
        ' found.
        Assert.Equal({"Ortiz & Reyes" & vbCrLf & "Pat Lee" & vbCrLf & "(555) 123-4567", "False"}, {link.Text, link.UseMnemonic.ToString})
        Assert.Equal({"Incoming Call", "15000", "True"}, {app.Popup.TitleText, app.Popup.ShowDelay.ToString, app.Popup.CustomButton.ToString})
        Assert.NotNull(Licensed.PopupWindow)
        Assert.True(app.Form.TransferToolStripMenuItem.Available)
        Assert.Equal(MainForm.ICONSTATE.ICONSTATE_BLUE, app.IdleState)
        ' While ringing, the tray icon animates and must reach the red icon. After the far end
        ' hangs up, it settles on the blue icon that IdleState names.
        Assert.True(Dialogs.WaitUntil(Function() app.Form.NotifyIcon1.Icon Is app.Member("iconRed")))
        theCall.HangUpFarEnd()
        app.Settle()
        Assert.Same(app.Member("iconBlue"), app.Form.NotifyIcon1.Icon)
    End Sub

    <Fact>
    Public Sub TheContactIsFoundByRawDigitsAndAnUnknownCallerShowsTheAlphaTag()
        SaveContact("5559876543")
        app.Ring("5559876543")
        Assert.Equal("Ortiz & Reyes" & vbCrLf & "Pat Lee" & vbCrLf & "(555) 987-6543", app.Popup.ContentText)
        ' An unknown caller shows the caller-ID name, an empty line where a company would be, and
        ' the formatted number. The transfer menu and the custom button are then off.
        app.Ring("5550001111", "CITY OF BOSTON", "2002")
        Assert.Equal("CITY OF BOSTON" & vbCrLf & vbCrLf & "(555) 000-1111", app.Popup.ContentText)
        Assert.False(app.Form.TransferToolStripMenuItem.Available)
        Assert.False(app.Popup.CustomButton)
    End Sub

    ''' <summary>The time of day on yesterday's date, as in a schedule made or saved on an earlier day.</summary>
    Private Shared Function Yesterday(ByVal time As String) As String
        Return Today.AddDays(-1).ToShortDateString & " " & time
    End Function

    ''' <summary>
    ''' Returns a time that many minutes from now, on yesterday's date. Since the "now" case expects
    ''' a match, only the time of day must count when a schedule is checked.
    ''' </summary>
    Private Shared Function Clock(ByVal minutes As Integer) As String
        Return Yesterday(Now.AddMinutes(minutes).ToShortTimeString)
    End Function

    ''' <summary>
    ''' A pattern must match the whole number from its start: "555*" misses "9995551234", and "1234"
    ''' misses "5551234". The overnight windows start after they end. From 61 to 60 minutes ahead
    ''' covers everything but that one minute, so now is inside; from 2 to -2 leaves out only the
    ''' four minutes around now.
    ''' </summary>
    <Theory>
    <InlineData("555*", "5551234", "Always", True)>
    <InlineData("555123?", "5551234", "Always", True)>
    <InlineData("555*", "9995551234", "Always", False)>
    <InlineData("1234", "5551234", "Always", False)>
    <InlineData("5551234", "5551234", "Away", True)>
    <InlineData("5551234", "5551234", "Away, but present", False)>
    <InlineData("5551234", "5551234", "Disabled", False)>
    <InlineData("5551234", "5551234", "now", True)>
    <InlineData("5551234", "5551234", "later today", False)>
    <InlineData("5551234", "5551234", "overnight, now in it", True)>
    <InlineData("5551234", "5551234", "overnight, now outside", False)>
    Public Sub TheFirstMatchingRuleWithAnActiveScheduleTransfersTheCall(ByVal pattern As String, ByVal caller As String, ByVal schedule As String, ByVal transfers As Boolean)
        Dim windows As New Dictionary(Of String, ScheduleItem) From {
            {"Always", New ScheduleItem(Yesterday("12:00am"), Yesterday("11:59pm"), "Always")},
            {"now", New ScheduleItem(Clock(-2), Clock(2), "Now")},
            {"later today", New ScheduleItem(Clock(1), Clock(2), "Later")},
            {"overnight, now in it", New ScheduleItem(Clock(61), Clock(60), "Night")},
            {"overnight, now outside", New ScheduleItem(Clock(2), Clock(-2), "Night")}}
        ' Away is on in every case except "Away, but present", which checks the Away schedule
        ' while the user is present.
        app.Form.mnuAway.Checked = schedule <> "Away, but present"
        ' Cases missing from the table look up their schedule by the name before the comma, such
        ' as "Away" or "Disabled".
        app.Form.TransferRules.Add(New TransferRule(pattern, "2002", If(windows.ContainsKey(schedule), windows(schedule), app.Form.GetScheduleFromName(schedule.Split(","c)(0)))))
        Dim theCall As TCall = app.Ring(caller)
        Assert.Equal(If(transfers, "2002", Nothing), theCall.TransferredTo)
        ' A transferred call must show no popup.
        Assert.Equal(transfers, app.Popup Is Nothing)
    End Sub

    <Fact>
    Public Sub RulesAreSkippedWhenDisabledOrOnACall()
        app.Form.TransferRules.Add(New TransferRule("555*", "2002", ScheduleItem.DefaultScheduleAlways))
        MySettings.Default.disableTransferRules = True
        Assert.Null(app.Ring("5551234").TransferredTo)
        MySettings.Default.disableTransferRules = False
        ' A call of this phone's own is under way when the second ring arrives, and a matching
        ' rule must still not transfer it.
        CType(app.Member("thePhone"), SollaRio.NbxPhone).Dial("1002")
        app.Settle()
        Assert.Null(app.Ring("5551234").TransferredTo)
    End Sub
End Class
