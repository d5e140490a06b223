Imports System.Text.RegularExpressions
Imports DevExpress.XtraRichEdit

''' <summary>
''' The body of an outgoing mail as HTML: RTF is converted, and each embedded image (data URI) is
''' written to a file that is added to the visuals and referenced by its content id.
''' </summary>
Public Class clRTFMail2HTML
    Private ReadOnly _text As String
    Private ReadOnly _visuals As List(Of String)

    Public Property html As String

    Public Sub New(rtf As String, visuals As List(Of String))
        _text = rtf
        _visuals = visuals
    End Sub

    Public Sub Export()
        Dim inhalt As String = _text
        If inhalt.TrimStart.StartsWith("{\rtf") Then
            Dim conv As New RTF2HTML
            Dim server As RichEditDocumentServer = conv.GetRichEditDocumentServer(False)
            server.RtfText = inhalt
            inhalt = conv.GetCleanHTML(server)
        End If
        Dim ordner As String = IO.Path.Combine(IO.Path.GetTempPath, "TelviMex", Guid.NewGuid.ToString)
        html = Regex.Replace(inhalt, "src=([""'])data:image/(\w+);base64,([^""']+)\1", Function(m)
                                                                                           IO.Directory.CreateDirectory(ordner)
                                                                                           Dim pfad As String = IO.Path.Combine(ordner, $"bild{_visuals.Count + 1}.{m.Groups(2).Value}")
                                                                                           IO.File.WriteAllBytes(pfad, Convert.FromBase64String(m.Groups(3).Value))
                                                                                           _visuals.Add(pfad)
                                                                                           Return $"src={m.Groups(1).Value}cid:{pfad.Remove(0, pfad.LastIndexOf("\") + 1)}{m.Groups(1).Value}"
                                                                                       End Function)
    End Sub
End Class
