Imports PhonePop.My

''' <summary>
''' Tests in the same xUnit collection never run in parallel; these tests share the default form
''' instance and the .dat files in the working directory.
''' </summary>
<Collection("Windows")>
Public Class TransferDialogTests
    Implements IDisposable

    Private ReadOnly app As New Licensed
    ''' <summary>
    ''' A My.Forms default instance is created again after it has been disposed, so each test gets a
    ''' fresh dialog even though Dispose closes the previous one.
    ''' </summary>
    Private ReadOnly dialog As transfer = MyProject.Forms.transfer

    Public Sub New()
        app.Form.Schedules.Add(New ScheduleItem("9:00am", "5:00pm", "Office"))
        app.Form.TransferRules.Add(New TransferRule("555*", "2002", app.Form.Schedules(0)))
        dialog.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        dialog.Dispose()
        app.Dispose()
    End Sub

    Private Function Rows(ByVal grid As DataGridView) As String()
        ' Skips the grid's new-row placeholder and joins each row's cell values with "|", e.g. the
        ' cells 555*, 2002 and Office become "555*|2002|Office".
        Return grid.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) CStr(c.Value)))).ToArray
    End Function

    ''' <summary>
    ''' Each case gives the grid (1 = rules, 2 = schedules), the column, the typed text, and either
    ''' the value stored in the cell or "refused: " followed by the row's error text.
    ''' </summary>
    <Theory>
    <InlineData(1, 0, "(555) 123-4567", "5551234567")>
    <InlineData(1, 0, "555*12?", "555*12?")>
    <InlineData(1, 0, "front desk", "refused: Invalid phone number")>
    <InlineData(1, 1, "x2002", "2002")>
    <InlineData(1, 2, "", "refused: Invalid schedule.")>
    <InlineData(1, 2, "Away", "Office")>
    <InlineData(2, 0, " Night shift ", "Night shift")>
    <InlineData(2, 0, "Night-shift", "refused: Invalid name for a schedule")>
    <InlineData(2, 1, "soon", "refused: Invalid start time.")>
    <InlineData(2, 2, "25:00", "refused: Invalid stop time.")>
    Public Sub CellsAreCleanedOrRefused(ByVal gridNumber As Integer, ByVal column As Integer, ByVal typed As String, ByVal result As String)
        Dim grid As DataGridView = If(gridNumber = 1, dialog.DataGridView1, dialog.DataGridView2)
        ' The event args have a non-public constructor taking (column, row, formatted value), so
        ' reflection builds them for row 0.
        Dim check As Object = Activator.CreateInstance(GetType(DataGridViewCellValidatingEventArgs), BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance, Nothing, {column, 0, typed}, Nothing)
        ' Calls the private handler by its built name, e.g. "DataGridView2_CellValidating", just
        ' as the grid would raise it.
        GetType(transfer).GetMethod("DataGridView" & gridNumber & "_CellValidating", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dialog, {grid, check})
        Dim refused As Boolean = CType(check, DataGridViewCellValidatingEventArgs).Cancel
        ' A handler refuses by setting Cancel. Otherwise the cleaned value must already be in the
        ' cell, e.g. "(555) 123-4567" is stored as "5551234567".
        Assert.Equal(result, If(refused, "refused: " & grid.Rows(0).ErrorText, CStr(grid.Rows(0).Cells(column).Value)))
    End Sub

    <Fact>
    Public Sub TheGridsLoadOfferTheSchedulesAndApplyRebuildsAndSaves()
        Assert.Equal({"555*|2002|Office"}, Rows(dialog.DataGridView1))
        Assert.Equal("Office", Rows(dialog.DataGridView2).Single.Split("|"c)(0))
        ' The combo column's items are checked only after the GotFocus handler has run.
        GetType(transfer).GetMethod("DataGridView1_GotFocus", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dialog, {dialog.DataGridView1, EventArgs.Empty})
        Assert.Equal({"Always", "Away", "Disabled", "Office"}, CType(dialog.DataGridView1.Columns(2), DataGridViewComboBoxColumn).Items.Cast(Of String))
        dialog.DataGridView1.Rows.Add("1001", "3003", "Always")
        dialog.btnApply.PerformClick()
        ' Apply copies the grid into the rule list in row order, keeping the loaded rule first.
        Assert.Equal({"555*>2002@Office", "1001>3003@Always"}, app.Form.TransferRules.Select(Function(r) r.CallFrom & ">" & r.CallTo & "@" & r.Schedule.Name))
        Assert.True(IO.File.Exists("TransferRules.dat") AndAlso IO.File.Exists("Schedules.dat"))
        dialog.DataGridView1.Rows.Add("1002", "4004", "Away")
        ' Cancel drops the unapplied row, so the count stays at the two rules from Apply.
        dialog.btnCancel.PerformClick()
        Assert.Equal(2, app.Form.TransferRules.Count)
    End Sub

    <Fact>
    Public Sub DeletingAScheduleAsksAndDisablesItsRulesAndDeleteRowWorksOnEitherGrid()
        dialog.DataGridView2.Focus()
        dialog.DataGridView2.CurrentCell = dialog.DataGridView2.Rows(0).Cells(0)
        Using dialogs As New Dialogs(result:=DialogResult.No)
            dialog.DeleteRowToolStripMenuItem.PerformClick()
            Assert.Equal({"Please verify: Are you sure? All transfer rules using schedule 'Office' will be set to 'Disabled'."}, dialogs.Seen)
        End Using
        Assert.Single(Rows(dialog.DataGridView2))
        Using dialogs As New Dialogs(result:=DialogResult.Yes)
            dialog.DeleteRowToolStripMenuItem.PerformClick()
        End Using
        Assert.Empty(Rows(dialog.DataGridView2))
        ' Once the deletion is confirmed, the rule that used "Office" now shows "Disabled" instead
        ' of being removed.
        Assert.Equal({"555*|2002|Disabled"}, Rows(dialog.DataGridView1))
        dialog.DataGridView1.Focus()
        ' Focus may arrive later, and the delete item acts on whichever grid has focus, so the
        ' test waits for it before choosing the cell.
        Assert.True(Dialogs.WaitUntil(Function() dialog.DataGridView1.Focused))
        dialog.DataGridView1.CurrentCell = dialog.DataGridView1.Rows(0).Cells(0)
        dialog.DeleteRowToolStripMenuItem.PerformClick()
        Assert.Empty(Rows(dialog.DataGridView1))
    End Sub

    <Fact>
    Public Sub AFileThatCannotBeReadIsDeleted()
        IO.File.WriteAllText("Schedules.dat", "not a schedule list")
        app.Form.Schedules.Clear()
        ' LoadData must delete the unreadable file and leave the schedule list empty rather than
        ' fail.
        app.Form.LoadData()
        Assert.False(IO.File.Exists("Schedules.dat"))
        Assert.Empty(app.Form.Schedules)
    End Sub

    <Fact>
    Public Sub HelpOpensTheHelpWindowOnTop()
        dialog.btnHelp.PerformClick()
        Assert.True(MyProject.Forms.TransferHelp.Visible AndAlso MyProject.Forms.TransferHelp.TopMost)
        MyProject.Forms.TransferHelp.Dispose()
    End Sub

    <Fact>
    Public Sub TheSettingsControlsAreBoundAndSurviveARestart()
        app.Form.TrackBar1.Value = 30
        Assert.Equal("30 seconds", app.Form.lblSeconds.Text)
        app.Form.trackPopFreq.Value = 3
        app.Form.txtFavTransfer.Text = "3003"
        dialog.CheckBox1.Checked = True
        ' Saving and then reloading proves each control writes through to the setting, not just to
        ' an in-memory copy.
        MySettings.Default.Save()
        MySettings.Default.Reload()
        Assert.Equal({"30", "3", "3003", "True"}, {MySettings.Default.popUpDelay.ToString, MySettings.Default.popupLevel.ToString, MySettings.Default.favTransfer, MySettings.Default.disableTransferRules.ToString})
    End Sub

    <Fact>
    Public Sub DialingRulesShowsWhatTheTranslatorReads()
        app.Form.DialingRulesToolStripMenuItem1.PerformClick()
        Dim found As Boolean = Dialogs.WaitUntil(Function()
                                                     ' xdotool prints the id of each window whose name
                                                     ' matches; any output means the window appeared.
                                                     Dim search As Process = Process.Start(New ProcessStartInfo("xdotool", "search --name ""Dialing Rules""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                                                     Return search.StandardOutput.ReadToEnd.Trim <> ""
                                                 End Function)
        ' Any xmessage process is ended before the assertion, so no window is left open even when
        ' the search fails.
        Process.Start("pkill", "-x xmessage").WaitForExit()
        Assert.True(found)
    End Sub

    <Fact>
    Public Sub RegisterStaysDisabledForAKeyThatIsNotValid()
        Using register As New RegisterDialog
            ' Three 12-character parts that do not form a valid key must leave OK disabled.
            register.serial1Box.Text = "ABCDEFGHIJKL"
            register.Serial2Box.Text = "MNOPQRSTUVWX"
            register.Serial3Box.Text = "YZ0123456789"
            Assert.False(register.OK_Button.Enabled)
        End Using
    End Sub
End Class
