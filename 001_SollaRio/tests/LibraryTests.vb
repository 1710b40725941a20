Imports System.Reflection
Imports System.Drawing.Printing
Imports System.Net
Imports SollaRio
Imports SollaRio.Licensing

''' <summary>
''' xUnit runs tests in the same collection one at a time, so these do not overlap with
''' NbxPhoneTests, which shares forms and the message loop.
''' </summary>
<Collection("Windows")>
Public Class LibraryTests

    ' Keys here are for product 1, never for PhonePop's 10005.
    Private Shared Function KeyExpiring(ByVal expires As Date, Optional ByVal type As VTYPEENUM = VTYPEENUM.VTYPEHARDWARE) As RegistrationKey
        ' The expiry is stored as Date.ToBinary, with product 1 and the given key type.
        Return New RegistrationKey(expires.ToBinary, 1, 0, type, 0)
    End Function

    <Fact>
    Public Sub KeysAreRefusedAndDaysLeftCountsOnTheClock()
        Assert.False(Licensing.IsKeyValid("NOT-A-KEY", 1))
        ' An expiry of Long.MaxValue is asserted to give DaysLeft -1. A date 10 days ahead gives
        ' 10, and a date 3 days past gives 0, never a negative count.
        Assert.Equal(-1, New RegistrationKey(Long.MaxValue, 1, 0, VTYPEENUM.VTYPEHARDWARE, 0).DaysLeft)
        Assert.Equal(10, KeyExpiring(Today.AddDays(10)).DaysLeft)
        Assert.Equal(0, KeyExpiring(Today.AddDays(-3)).DaysLeft)
        ' A key fails IsValid for another product (2), and a VTYPENBXSERIAL key fails even for its
        ' own product while in date.
        Assert.False(KeyExpiring(Today.AddDays(10)).IsValid(2))
        Assert.False(KeyExpiring(Today.AddDays(10), VTYPEENUM.VTYPENBXSERIAL).IsValid(1))
    End Sub

    <Fact>
    Public Sub TextPrintContinuesEachPageAtTheFirstCharacterNotYetPrinted()
        Dim text As String = String.Join(" ", Enumerable.Range(1, 900).Select(Function(n) "word" & n))
        Dim document As New PrintStuff.TextPrint(text)
        Dim starts As New List(Of Integer)
        ' The private currentChar is read each time a page is raised, and that value is taken as
        ' the character where the page begins.
        Dim printed As FieldInfo = GetType(PrintStuff.TextPrint).GetField("currentChar", BindingFlags.NonPublic Or BindingFlags.Instance)
        AddHandler document.PrintPage, Sub() starts.Add(CInt(printed.GetValue(document)))
        Dim pages As PreviewPageInfo() = Preview(document)
        Assert.True(pages.Length > 1)
        For page As Integer = 1 To pages.Length - 1
            ' Page k must look exactly like the first page of a fresh document that starts at the
            ' character recorded for page k.
            Assert.True(SameImage(pages(page).Image, Preview(New PrintStuff.TextPrint(text.Substring(starts(page))))(0).Image), "page " & (page + 1))
        Next
        ' Printing the same document again must give the same page count, so its position has to
        ' go back to the start between jobs.
        Assert.Equal(pages.Length, Preview(document).Length)
    End Sub

    Private Shared Function Preview(ByVal document As PrintDocument) As PreviewPageInfo()
        Dim controller As New PreviewPrintController
        document.PrintController = controller
        document.Print()
        Return controller.GetPreviewPageInfo
    End Function

    Private Shared Function SameImage(ByVal first As Image, ByVal second As Image) As Boolean
        Dim a As New Bitmap(first), b As New Bitmap(second)
        ' Only every second pixel in each direction is compared. Both previews use the same page
        ' settings, so their sizes match.
        For x As Integer = 0 To a.Width - 1 Step 2
            For y As Integer = 0 To a.Height - 1 Step 2
                If a.GetPixel(x, y) <> b.GetPixel(x, y) Then Return False
            Next
        Next
        Return True
    End Function

    <Fact>
    Public Sub DownloaderReportsProgressAndThePageOrABadPage()
        Dim server As New HttpListener
        server.Prefixes.Add("http://127.0.0.1:8631/")
        server.Start()
        ' The listener answers one request with 20000 "x" characters and then closes the response.
        server.BeginGetContext(Sub(result)
                                   Dim context As HttpListenerContext = server.EndGetContext(result)
                                   Dim page As Byte() = Text.Encoding.ASCII.GetBytes(New String("x"c, 20000))
                                   context.Response.OutputStream.Write(page, 0, page.Length)
                                   context.Response.Close()
                               End Sub, Nothing)
        Dim downloader As New URLDownloader
        Dim reports As New Concurrent.ConcurrentQueue(Of String)
        AddHandler downloader.Status, Sub(response, status) reports.Enqueue(response.ToString & " " & status.Length)
        ' A malformed URL is refused at once with BADPAGE. A real one returns DOWNLOADING right
        ' away and finishes later through Status.
        Assert.Equal(URLDownloader.DownloaderResponse.BADPAGE, downloader.DownloadAsString("not a url"))
        Assert.Equal(URLDownloader.DownloaderResponse.DOWNLOADING, downloader.DownloadAsString("http://127.0.0.1:8631/page"))
        ' The "20000" is the length of the status string, which is the whole page. WaitUntil pumps
        ' messages so that Status can be delivered.
        Assert.True(Dialogs.WaitUntil(Function() reports.Contains("FINISHED 20000")))
        Assert.Contains(reports, Function(r) r.StartsWith("DOWNLOADING"))
        server.Close()
    End Sub
End Class
