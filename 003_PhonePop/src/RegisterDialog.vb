''' <summary>
''' Collects a serial key typed across three boxes and enables OK only while their joined text
''' passes the licensing library's key check against 10005. On load it shows a customer ID from the
''' licensing object and, if the saved key still passes that check, splits it back into the boxes.
''' On OK the main form's license validates the key, then the key is saved to settings and either a
''' purchase or a trial message with days left is shown. Each box uppercases and strips spaces when
''' it loses focus, and text changes in the boxes rerun the check.
''' </summary>
Public Class RegisterDialog
    Dim JoshLicensing As SollaRio.Licensing = New SollaRio.Licensing

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        Dim myName As String = ""
        ' InputBox returns an empty string when the user cancels, so this keeps asking until some
        ' text is entered.
        While myName = ""

            myName = InputBox("Please enter your full name")
        End While

        MainForm.SoftLicense.KeyAsString = serial1Box.Text + Serial2Box.Text + Serial3Box.Text
        If Not MainForm.SoftLicense.IsValid(10005) Then
            MsgBox("That serial number is invalid or has expired.", MsgBoxStyle.Critical, "Bad serial number")
            ' OK stays disabled until an edit to the first, second or third box makes the key
            ' check pass again.
            OK_Button.Enabled = False
            Exit Sub
        End If

        My.Settings.regKey = serial1Box.Text + Serial2Box.Text + Serial3Box.Text
        My.Settings.Save()

        Dim daysLeft As Integer = MainForm.SoftLicense.DaysLeft
        ' A DaysLeft of -1 is taken as a purchased licence; any other value is reported as trial
        ' days, e.g. 14 gives "You have 14 days", since Str puts a leading space before positive
        ' numbers.
        If daysLeft = -1 Then
            MsgBox("Thank you for purchasing!", MsgBoxStyle.Information, "Thank you very much!")
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            MsgBox("Thank you for trying out the software. You have" & Str(daysLeft) & " days left in your trial period.", MsgBoxStyle.Information, "Trial activated")
            Me.DialogResult = Windows.Forms.DialogResult.OK

        End If
        Me.Close()
      
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub NBXSerialTextBox_MaskInputRejected(ByVal sender As Object, ByVal e As System.Windows.Forms.MaskInputRejectedEventArgs)

    End Sub

    Private Sub RegisterDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        IDBox.Text = JoshLicensing.GenerateCustomerID
        If SollaRio.Licensing.IsKeyValid(My.Settings.regKey, 10005) Then
            ' The saved key is split into consecutive 12-character slices: characters 0–11, 12–23
            ' and 24–35.
            serial1Box.Text = My.Settings.regKey.Substring(0, 12)
            Serial2Box.Text = My.Settings.regKey.Substring(12, 12)
            Serial3Box.Text = My.Settings.regKey.Substring(24, 12)

        End If
    End Sub

    Private Sub serial1Box_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles serial1Box.LostFocus
        ' Setting Text here also raises TextChanged, so the key check reruns on the normalised
        ' text.
        serial1Box.Text = serial1Box.Text.ToUpper.Replace(" ", "")
    End Sub

    Private Sub SerialTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles serial1Box.TextChanged
        CheckBoxes()
    End Sub

    Private Sub Serial3Box_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Serial3Box.LostFocus
        Serial3Box.Text = Serial3Box.Text.ToUpper.Replace(" ", "")
    End Sub

    Private Sub Serial3Box_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Serial3Box.TextChanged
        CheckBoxes()
    End Sub

    Private Sub CheckBoxes()
        If SollaRio.Licensing.IsKeyValid(serial1Box.Text + Serial2Box.Text + Serial3Box.Text, 10005) Then
            OK_Button.Enabled = True
        Else
            OK_Button.Enabled = False
        End If
    End Sub

    Private Sub Serial2Box_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Serial2Box.LostFocus
        Serial2Box.Text = Serial2Box.Text.ToUpper.Replace(" ", "")
    End Sub

    Private Sub Serial2Box_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Serial2Box.TextChanged
        CheckBoxes()
    End Sub
End Class
