' Downloads the content behind a URI over HTTP into memory for the DevExpress document engine;
' every failure yields an empty stream instead of an exception.
Imports System.IO
Imports System.Net
Imports DevExpress.Office.Services
Public Class CustomImageStreamProvider
    Implements IUriStreamProvider

    Private Function GetStream(ByVal uri As String) As Stream Implements IUriStreamProvider.GetStream
        Try
            Dim request As HttpWebRequest = HttpWebRequest.Create(uri)
            request.Timeout = 1000
            request.UserAgent = "RichEditDocument"
            Try
                Dim wr As WebResponse = request.GetResponse()
                Dim inStream As Stream = wr.GetResponseStream()
                ' ContentLength is -1 when the server sends no length, so it is clamped to 0 for
                ' the initial capacity; the stream grows during the copy.
                Dim outStream As New MemoryStream(CInt(Math.Max(wr.ContentLength, 0)))
                inStream.CopyTo(outStream)
                wr.Close()
                ' Rewinding is needed so the reader starts at the first byte.
                outStream.Seek(0, SeekOrigin.Begin)
                Return outStream
            Catch ex As Exception
                request.Abort()
                Return New MemoryStream()
            End Try
        Catch ex As Exception
            Return New MemoryStream()
        End Try
    End Function
End Class
