Imports System.IO
Imports System.Net
Imports DevExpress.Office.Services

''' <summary>
''' Fetches an image or other resource by URI over HTTP for the DevExpress office engine, which asks
''' for one stream per URI. The whole response is copied into memory, so the stream it returns no
''' longer depends on the network connection.
''' </summary>
Public Class CustomImageStreamProvider
    Implements IUriStreamProvider

    Private Function GetStream(uri As String) As Stream Implements IUriStreamProvider.GetStream
        Dim anfrage As HttpWebRequest = DirectCast(WebRequest.Create(uri), HttpWebRequest)
        anfrage.UserAgent = "RichEditDocument"
        Dim antwort As WebResponse = anfrage.GetResponse()
        Dim antwortStream As Stream = antwort.GetResponseStream()
        ' ContentLength is -1 when the server sends no length, so Max clamps the starting capacity
        ' to zero; the MemoryStream still grows as the copy needs.
        Dim speicher As New MemoryStream(CInt(Math.Max(antwort.ContentLength, 0)))
        antwortStream.CopyTo(speicher)
        antwort.Close()
        ' Rewinds after the copy so the caller reads from the first byte.
        speicher.Seek(0, SeekOrigin.Begin)
        Return speicher
    End Function

End Class
