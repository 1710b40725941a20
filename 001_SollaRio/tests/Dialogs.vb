Imports System.Reflection

''' <summary>
''' Answers the modal dialogs (message boxes, input boxes) that a call opens on this thread, so
''' that no test waits on a person: each dialog's text is kept in Seen, a text box gets the
''' answer, and the dialog closes with the result.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly m_Answer As String
    Private ReadOnly m_Result As DialogResult
    Private WithEvents poll As New Timer With {.Interval = 50}

    Public Sub New(Optional ByVal answer As String = "", Optional ByVal result As DialogResult = DialogResult.OK)
        m_Answer = answer
        m_Result = result
        poll.Start()
    End Sub

    Private Sub poll_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles poll.Tick
        For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList
            Dim message As FieldInfo = dialog.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            Seen.Add(dialog.Text & ": " & If(message Is Nothing, TextOf(dialog), CStr(message.GetValue(dialog))))
            For Each box As TextBox In Descendants(dialog).OfType(Of TextBox)()
                box.Text = m_Answer
            Next
            dialog.DialogResult = m_Result
        Next
    End Sub

    Private Shared Function Descendants(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

    Private Shared Function TextOf(ByVal dialog As Form) As String
        Return String.Join(" ", Descendants(dialog).OfType(Of Label).Select(Function(l) l.Text))
    End Function

    ''' <summary>Pumps this thread's messages until the condition holds; False after the timeout.</summary>
    Public Shared Function WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal milliseconds As Integer = 5000) As Boolean
        Dim deadline As Date = Now.AddMilliseconds(milliseconds)
        Do Until condition()
            If Now > deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        poll.Dispose()
    End Sub
End Class
