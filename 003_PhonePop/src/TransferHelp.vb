''' <summary>
''' Fills the form's browser control with the help page resource HTML on load.
''' </summary>
Public Class TransferHelp

    Private Sub TransferHelp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.WebBrowser1.DocumentText = My.Resources.helpPage
    End Sub
End Class
