Imports DevExpress.XtraRichEdit

''' <summary>HTML export of the rich-edit documents for mails, with the CSS inlined where asked.</summary>
Public Class RTF2HTML

    ''' <summary>
    ''' GetCleanHTML later checks this same option to decide on PreMailer, so a server created here
    ''' with InlineCss True gets its CSS inlined.
    ''' </summary>
    Public Function GetRichEditDocumentServer(InlineCss As Boolean) As RichEditDocumentServer
        Dim server As New RichEditDocumentServer
        server.Options.Export.Html.CssPropertiesExportType = If(InlineCss, Export.Html.CssPropertiesExportType.Inline, Export.Html.CssPropertiesExportType.Style)
        Return server
    End Function

    Public Function GetCleanHTML(server As RichEditDocumentServer) As String
        Dim html As String = server.HtmlText
        If server.Options.Export.Html.CssPropertiesExportType = Export.Html.CssPropertiesExportType.Inline Then
            ' PreMailer moves the rules from style blocks into style attributes, and True removes
            ' the style elements afterwards.
            html = PreMailer.Net.PreMailer.MoveCssInline(html, True).Html
        End If
        Return html
    End Function
End Class
