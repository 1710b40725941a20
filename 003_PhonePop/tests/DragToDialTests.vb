''' <summary>
''' Checks how text dropped on the drag-and-drop window becomes a dialed number. Drop raises the
''' window's protected OnDragDrop through reflection with a text DataObject. Each case then reads
''' the number the line called, or the balloon shown. Letters and punctuation are stripped, and a
''' leading 1 before ten digits or 9 before seven is dropped. Results of three, four, seven or ten
''' digits are dialed; two digits, or eight digits not starting with 9, are refused.
''' </summary>
<Collection("Windows")>
Public Class DragToDialTests
    Implements IDisposable

    Private ReadOnly app As New Licensed

    Public Sub Dispose() Implements IDisposable.Dispose
        app.Dispose()
    End Sub

    ''' <summary>Drops text on the drag-and-drop server's window, as a user would.</summary>
    Private Sub Drop(ByVal text As String)
        Dim window As Form = Application.OpenForms.Cast(Of Form).Last(Function(f) f.Text = "Drop a number to dial")
        Dim drop As New DragEventArgs(New DataObject(DataFormats.Text, text), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)
        GetType(Control).GetMethod("OnDragDrop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(window, {drop})
    End Sub

    <Theory>
    <InlineData("x123", "123")>
    <InlineData("Ext. 1001", "1001")>
    <InlineData("555-1234", "5551234")>
    <InlineData("95551234", "5551234")>
    <InlineData("(617) 555-0100", "6175550100")>
    <InlineData("1 (617) 555-0100", "6175550100")>
    <InlineData("9 617 555 0100", "6175550100")>
    Public Sub DroppedTextIsCleanedToDigitsAndDialed(ByVal text As String, ByVal dialed As String)
        Drop(text)
        Assert.Equal(dialed, app.Line.Calls.Single.CallInfo(JulMar.Tapi3.CALLINFO_STRING.CalledIDNumber))
    End Sub

    <Theory>
    <InlineData("85551234", "85551234")>
    <InlineData("12", "12")>
    <InlineData("555-12345", "55512345")>
    Public Sub AnythingElseShowsDontUnderstand(ByVal text As String, ByVal digits As String)
        Drop(text)
        Assert.Empty(app.Line.Calls)
        Assert.Equal({"Don't understand", "'" & digits & "' does not appear to be a valid phone number."}, Licensed.Balloon)
    End Sub
End Class
