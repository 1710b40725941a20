Imports System.Net

Namespace SollaRio
Public Class URLDownloader

    Public Enum DownloaderResponse
        BADPAGE
        ERRORDOWNLOADING
        DOWNLOADING
        FINISHED
    End Enum

    Public Event Status(ByVal Response As DownloaderResponse, ByVal Status As String)

    Private WithEvents theWebClient As New WebClient

    ''' <summary>
    '''  Starts downloading the specified URL as text; progress and the result are reported through the Status event
    ''' </summary>
    ''' <param name="URL">The URL to Download</param>
    ''' <returns>DOWNLOADING once the download has started, BADPAGE when it cannot start</returns>
    Public Function DownloadAsString(ByVal URL As String) As DownloaderResponse
        Dim ToReturn As DownloaderResponse = DownloaderResponse.DOWNLOADING

        Try
            theWebClient.DownloadStringAsync(New Uri(URL))
        Catch
            ToReturn = DownloaderResponse.BADPAGE
        End Try

        Return ToReturn

    End Function

#Region "Event Handlers"

    Private Sub WBD_ProgressChanged(ByVal sender As System.Object, ByVal e As System.Net.DownloadProgressChangedEventArgs) Handles theWebClient.DownloadProgressChanged
        RaiseEvent Status(DownloaderResponse.DOWNLOADING, e.ProgressPercentage.ToString)
    End Sub

    Private Sub WBD_DownloadStringCompleted(ByVal sender As Object, ByVal e As System.Net.DownloadStringCompletedEventArgs) Handles theWebClient.DownloadStringCompleted
        If Not e.Cancelled AndAlso e.Error Is Nothing Then
            RaiseEvent Status(DownloaderResponse.FINISHED, e.Result)
        Else
            RaiseEvent Status(DownloaderResponse.ERRORDOWNLOADING, Resources3.StringDecoder.GetDecodedString(0, Nothing))
        End If
    End Sub

#End Region

End Class
End Namespace
