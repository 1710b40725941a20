''' <summary>
''' Edits phone-call transfer rules and named time schedules in two grids, copying them to and from
''' MainForm's TransferRules and Schedules lists. On load, both grids are filled from those lists,
''' and CellValidating handlers clean or reject each edit as it is committed. On Apply or OK,
''' SaveData rebuilds both lists from the grid rows and then calls MainForm.SaveData. Schedules are
''' rebuilt before rules because each rule looks up its schedule by name through
''' MainForm.GetScheduleFromName. The rules grid's schedule column offers three fixed entries plus
''' the names in the schedule grid. Deleting a schedule, by the Delete key or the menu, asks for
''' confirmation and switches rules that used it to Disabled.
''' </summary>
Public Class transfer

    Private Sub DataGridView1_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles DataGridView1.CellValidating
        ' Clears any earlier error so a corrected value removes the row's error marker; the
        ' new-row placeholder is never validated.
        DataGridView1.Rows(e.RowIndex).ErrorText = ""
        Dim FromTrimmed As String, ToTrimmed As String
        Select Case e.ColumnIndex
            Case 0
                If Not DataGridView1.Rows(e.RowIndex).IsNewRow Then
                    ' Keeps only digits, '*' and '?', so "(555) 123-4567" becomes "5551234567"; a
                    ' value with none of these ends up empty and is rejected.
                    FromTrimmed = System.Text.RegularExpressions.Regex.Replace(e.FormattedValue, "[^\d*?]", "")
                    If FromTrimmed = "" Then
                        DataGridView1.Rows(e.RowIndex).ErrorText = "Invalid phone number"
                        ' Cancelling keeps the user in the cell until a valid value is entered.
                        e.Cancel = True
                    Else
                        ' The stripped number is written back and RefreshEdit shows it in the
                        ' editing control.
                        DataGridView1.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = FromTrimmed
                        DataGridView1.RefreshEdit()
                    End If
                End If
            Case 1
                If Not DataGridView1.Rows(e.RowIndex).IsNewRow Then
                    ToTrimmed = System.Text.RegularExpressions.Regex.Replace(e.FormattedValue, "[^\d*?]", "")
                    If ToTrimmed = "" Then
                        DataGridView1.Rows(e.RowIndex).ErrorText = "Invalid phone number"
                        e.Cancel = True
                    Else
                        DataGridView1.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = ToTrimmed
                        DataGridView1.RefreshEdit()
                    End If
                End If
            Case 2
                If Not DataGridView1.Rows(e.RowIndex).IsNewRow Then
                    ' Only an empty choice is refused; any item from the combo list is accepted.
                    If e.FormattedValue = "" Then
                        DataGridView1.Rows(e.RowIndex).ErrorText = "Invalid schedule."
                        e.Cancel = True
                    End If
                End If
        End Select
    End Sub

    Private Sub DataGridView2_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles DataGridView2.CellValidating
        DataGridView2.Rows(e.RowIndex).ErrorText = ""
        Dim NewSchedName As String, NewStart As Date, NewStop As Date
        Select Case e.ColumnIndex
            Case 0
                If Not DataGridView2.Rows(e.RowIndex).IsNewRow Then
                    NewSchedName = Trim(e.FormattedValue)
                    ' Trimming gives the stored value, but the pattern is tested on the untrimmed
                    ' text and allows only letters, digits, underscores and spaces, so "Night
                    ' shift" passes and "Night-shift" fails.
                    If NewSchedName = "" OrElse Not System.Text.RegularExpressions.Regex.IsMatch(e.FormattedValue, "^[\w ]+$") Then
                        DataGridView2.Rows(e.RowIndex).ErrorText = "Invalid name for a schedule"
                        e.Cancel = True
                    Else
                        DataGridView2.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = NewSchedName
                        DataGridView2.RefreshEdit()
                    End If
                End If
            Case 1
                If Not DataGridView2.Rows(e.RowIndex).IsNewRow Then
                    NewStart = Nothing
                    ' A failed parse leaves NewStart at the default Date, and the check below
                    ' treats that default as invalid.
                    Date.TryParse(e.FormattedValue, NewStart)
                    If NewStart = Nothing Then
                        DataGridView2.Rows(e.RowIndex).ErrorText = "Invalid start time."
                        e.Cancel = True
                    End If
                End If
            Case 2
                If Not DataGridView2.Rows(e.RowIndex).IsNewRow Then
                    NewStop = Nothing
                    Date.TryParse(e.FormattedValue, NewStop)
                    If NewStop = Nothing Then
                        DataGridView2.Rows(e.RowIndex).ErrorText = "Invalid stop time."
                        e.Cancel = True
                    End If
                End If
        End Select
    End Sub

    Private Sub transfer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DataGridView1.Rows.Clear()
        DataGridView2.Rows.Clear()
        ' Schedules are loaded first; each rule then shows its schedule by name in the third
        ' column.
        For Each sch As ScheduleItem In MainForm.Schedules
            DataGridView2.Rows.Add(sch.Name, sch.StartTime, sch.StopTime)
        Next
        For Each tr As TransferRule In MainForm.TransferRules
            DataGridView1.Rows.Add(tr.CallFrom, tr.CallTo, tr.Schedule.Name)
        Next
    End Sub

    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApply.Click
        SaveData()
    End Sub

    Private Sub SaveData()
        ' Both lists are emptied and rebuilt wholesale, so rows deleted from a grid disappear from
        ' MainForm.
        MainForm.Schedules.Clear()
        For Each r As DataGridViewRow In DataGridView2.Rows
            ' Rows with no name or an empty start or stop time are skipped, including the blank
            ' new-row placeholder.
            If Not IsNothing(r.Cells(0).Value) AndAlso r.Cells(1).Value <> "" AndAlso r.Cells(2).Value <> "" Then
                Dim SchedItm As New ScheduleItem
                With SchedItm
                    .StartTime = r.Cells(1).Value
                    .StopTime = r.Cells(2).Value
                    .Name = r.Cells(0).Value
                End With
                MainForm.Schedules.Add(SchedItm)
            End If
        Next
        MainForm.TransferRules.Clear()
        For Each r As DataGridViewRow In DataGridView1.Rows
            If Not IsNothing(r.Cells(0).Value) AndAlso r.Cells(1).Value <> "" AndAlso r.Cells(2).Value <> "" Then
                Dim Rule As New TransferRule
                With Rule
                    .CallFrom = r.Cells(0).Value
                    .CallTo = r.Cells(1).Value
                    ' The schedule is resolved by name from the schedule list just rebuilt above,
                    ' so a renamed or removed schedule is looked up under its current grid value.
                    .Schedule = MainForm.GetScheduleFromName(r.Cells(2).Value)
                End With
                MainForm.TransferRules.Add(Rule)
            End If
        Next

        ' Runs only after both lists are fully rebuilt.
        MainForm.SaveData()
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        SaveData()
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Closes without copying any grid edits back to MainForm.
        Me.Close()
    End Sub

    Private Sub DataGridView1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGridView1.GotFocus
        ' The choices are rebuilt each time this grid gets focus, so schedules added or renamed in
        ' the other grid become selectable.
        CType(DataGridView1.Columns(2), DataGridViewComboBoxColumn).Items.Clear()
        CType(DataGridView1.Columns(2), DataGridViewComboBoxColumn).Items.Add("Always")
        CType(DataGridView1.Columns(2), DataGridViewComboBoxColumn).Items.Add("Away")
        CType(DataGridView1.Columns(2), DataGridViewComboBoxColumn).Items.Add("Disabled")
        For Each row As DataGridViewRow In DataGridView2.Rows
            ' Rows whose name cell is unset, such as the new-row placeholder, add no entry.
            If Not IsNothing(row.Cells(0).Value) Then
                CType(DataGridView1.Columns(2), DataGridViewComboBoxColumn).Items.Add(row.Cells(0).Value)
            End If
        Next
    End Sub

    Private Sub DataGridView2_UserDeletingRow(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowCancelEventArgs) Handles DataGridView2.UserDeletingRow
        ' The row is kept when the user answers No.
        e.Cancel = Not CheckScheduleDelete(e.Row.Cells(0).Value)
    End Sub

    Private Function CheckScheduleDelete(ByVal scheduleName As String) As Boolean
        If MsgBox("Are you sure? All transfer rules using schedule '" & scheduleName & "' will be set to 'Disabled'.", MsgBoxStyle.YesNo, "Please verify") = MsgBoxResult.Yes Then
            ' Stops at RowCount - 2, which leaves out the last row, the new-row placeholder.
            For i As Integer = 0 To DataGridView1.RowCount - 2
                ' Every rule that names the schedule is reset, and the user must confirm first,
                ' because a deleted schedule name would no longer be in the combo list.
                If DataGridView1.Rows(i).Cells(2).Value = scheduleName Then
                    DataGridView1.Rows(i).Cells(2).Value = "Disabled"
                End If
            Next
            DataGridView1.RefreshEdit()
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub DeleteRowToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteRowToolStripMenuItem.Click
        'If focus is the data grid view... Deal with it in a different way!
        If DataGridView1.Focused Then
            Try
                DataGridView1.Rows.Remove(DataGridView1.CurrentRow)
            Catch ex As Exception
                DataGridView1.CurrentRow.Cells(0).Value = ""
                DataGridView1.CurrentRow.Cells(1).Value = ""
                DataGridView1.CurrentRow.Cells(2).Value = ""
                DataGridView1.RefreshEdit()
            End Try
        Else
            ' Runs the same confirmation as the Delete key, so rules using the schedule are set to
            ' Disabled before the row goes.
            If CheckScheduleDelete(DataGridView2.CurrentRow.Cells(0).Value) Then
                Try
                    DataGridView2.Rows.Remove(DataGridView2.CurrentRow)
                Catch ex As Exception
                    DataGridView2.CurrentRow.Cells(0).Value = ""
                    DataGridView2.CurrentRow.Cells(1).Value = ""
                    DataGridView2.CurrentRow.Cells(2).Value = ""
                    DataGridView2.RefreshEdit()
                End Try
            End If
        End If
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        TransferHelp.Show()
        ' Keeps the help window above this form while the user goes on editing.
        TransferHelp.TopMost = True
    End Sub

End Class
