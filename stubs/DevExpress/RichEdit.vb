' Stand-in for the parts of DevExpress (RichEdit document server, URI stream provider, object-binding
' attributes) that TelviMex.Core and TelviMex.Mail call; DevExpress can't be had here. The document is
' kept as HTML: HtmlAgilityPack reads HTML and gives plain text; RTF is read as its text and breaks.
Imports System.IO
Imports System.Net
Imports HtmlAgilityPack

Namespace Global.DevExpress.XtraRichEdit

    Public Class RichEditDocumentServer
        Implements IDisposable

        Public ReadOnly Property Document As New API.Native.Document
        ''' <summary>
        ''' Options.Export.Html is never read by HtmlText, which always writes one body style rule;
        ''' DevExpress shapes its HTML export by CssPropertiesExportType.
        ''' </summary>
        Public ReadOnly Property Options As New RichEditDocumentServerOptions

        ''' <summary>The document as plain text; setting it replaces the document.</summary>
        Public Property Text As String
            Get
                Return Document.GetText()
            End Get
            Set(value As String)
                Document.SetBody(API.Native.Document.TextToHtml(value))
            End Set
        End Property

        ''' <summary>The document as a whole HTML page with the default font; setting it replaces the document.</summary>
        Public Property HtmlText As String
            Get
                Return Document.HtmlText
            End Get
            Set(value As String)
                Document.SetBody(API.Native.Document.BodyOf(value))
            End Set
        End Property

        Public WriteOnly Property RtfText As String
            Set(value As String)
                ' Only the text of the RTF is kept, so bold, fonts, tables and pictures are lost,
                ' unlike DevExpress, which imports the formatting.
                Document.SetBody(API.Native.Document.TextToHtml(API.Native.Document.RtfToText(value)))
            End Set
        End Property

        ''' <summary>
        ''' Releases nothing, unlike DevExpress, where disposing the server frees its document.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class RichEditDocumentServerOptions
        Public ReadOnly Property Export As New ExportOptions
    End Class

    Public Class ExportOptions
        Public ReadOnly Property Html As New Export.HtmlDocumentExporterOptions
    End Class

End Namespace

Namespace Global.DevExpress.XtraRichEdit.Export
    Public Class HtmlDocumentExporterOptions
        Public Property CssPropertiesExportType As Html.CssPropertiesExportType

        Public Sub CopyFrom(other As HtmlDocumentExporterOptions)
            CssPropertiesExportType = other.CssPropertiesExportType
        End Sub
    End Class
End Namespace

Namespace Global.DevExpress.XtraRichEdit.Export.Html
    Public Enum CssPropertiesExportType
        Style
        Inline
    End Enum
End Namespace

Namespace Global.DevExpress.XtraRichEdit.API.Native

    Public Enum SearchOptions
        None
    End Enum

    ''' <summary>A position in the document's HTML body.</summary>
    Public Class DocumentPosition
        Friend ReadOnly Offset As Integer

        Friend Sub New(offset As Integer)
            Me.Offset = offset
        End Sub
    End Class

    Public Class DocumentRange
        Public ReadOnly Property Start As DocumentPosition
        Friend ReadOnly Length As Integer

        Friend Sub New(start As Integer, length As Integer)
            Me.Start = New DocumentPosition(start)
            Me.Length = length
        End Sub
    End Class

    ''' <summary>
    ''' Text search and edits on the HTML body. A text may be split by tags in the HTML; a deleted
    ''' or replaced text leaves those tags in place.
    ''' </summary>
    Public Class SubDocument
        Protected _body As String = ""

        ''' <summary>
        ''' The options argument is ignored and matching is always case-sensitive, unlike
        ''' DevExpress, where SearchOptions.None finds text regardless of case. The search also runs
        ''' on HTML-encoded text in the markup, not on document positions.
        ''' </summary>
        Public Function FindAll(text As String, options As SearchOptions) As DocumentRange()
            Dim pattern As String = String.Join("(?:<[^>]*>)*", text.Select(Function(c) System.Text.RegularExpressions.Regex.Escape(WebUtility.HtmlEncode(c.ToString()))))
            Return System.Text.RegularExpressions.Regex.Matches(_body, pattern).Select(Function(m) New DocumentRange(m.Index, m.Length)).ToArray()
        End Function

        Public Sub Delete(range As DocumentRange)
            Replace(range, "")
        End Sub

        Public Sub InsertHtmlText(position As DocumentPosition, html As String)
            _body = _body.Insert(position.Offset, Document.BodyOf(html))
        End Sub

        Public Sub ReplaceAll(text As String, replaceWith As String, options As SearchOptions)
            For Each range In FindAll(text, options).Reverse()
                Replace(range, Document.TextToHtml(replaceWith))
            Next
        End Sub

        Private Sub Replace(range As DocumentRange, html As String)
            Dim tags = System.Text.RegularExpressions.Regex.Matches(_body.Substring(range.Start.Offset, range.Length), "<[^>]*>").Select(Function(m) m.Value)
            _body = _body.Substring(0, range.Start.Offset) & html & String.Concat(tags) & _body.Substring(range.Start.Offset + range.Length)
        End Sub
    End Class

    Public Class CharacterProperties
        Public Property FontName As String
        Public Property FontSize As Single?
    End Class

    Public Class Document
        Inherits SubDocument

        ''' <summary>Where an editor would put the cursor; a server shows none.</summary>
        Public Property CaretPosition As DocumentPosition

        Public ReadOnly Property DefaultCharacterProperties As New CharacterProperties

        Public ReadOnly Property HtmlText As String
            Get
                Dim style As String = ""
                If Not String.IsNullOrEmpty(DefaultCharacterProperties.FontName) Then style &= $"font-family:'{DefaultCharacterProperties.FontName}';"
                If DefaultCharacterProperties.FontSize.HasValue Then style &= $"font-size:{DefaultCharacterProperties.FontSize.Value.ToString(Globalization.CultureInfo.InvariantCulture)}pt;"
                Return $"<html><head><meta charset=""utf-8""><style>body{{{style}}}</style></head><body>{_body}</body></html>"
            End Get
        End Property

        Public Sub AppendHtmlText(html As String)
            _body &= BodyOf(html)
        End Sub

        Public Sub AppendText(text As String)
            _body &= TextToHtml(text)
        End Sub

        Friend Sub SetBody(body As String)
            _body = body
        End Sub

        ''' <summary>Plain text of the document: block ends and line breaks become new lines.</summary>
        Friend Function GetText() As String
            Dim doc As New HtmlDocument()
            doc.LoadHtml(_body.Replace(vbCr, "").Replace(vbLf, " "))
            For Each node In doc.DocumentNode.Descendants().ToList()
                Select Case node.Name
                    Case "br"
                        node.ParentNode.ReplaceChild(doc.CreateTextNode(vbLf), node)
                    Case "p", "div", "li", "tr", "h1", "h2", "h3", "h4", "h5", "h6"
                        node.AppendChild(doc.CreateTextNode(vbLf))
                    Case "script", "style"
                        node.Remove()
                End Select
            Next
            Dim text As String = WebUtility.HtmlDecode(doc.DocumentNode.InnerText)
            Return String.Join(Environment.NewLine, text.Split(vbLf).Select(Function(l) l.Trim())).TrimEnd()
        End Function

        Friend Shared Function TextToHtml(text As String) As String
            Return WebUtility.HtmlEncode(If(text, "")).Replace(vbCrLf, vbLf).Replace(vbLf, "<br>")
        End Function

        ''' <summary>
        ''' Text of an RTF document: groups of destinations (font and colour tables, pictures, "\*")
        ''' are skipped, \par and \line become new lines, \tab a tab, \'hh and \uN characters.
        ''' </summary>
        Friend Shared Function RtfToText(rtf As String) As String
            Dim result As New System.Text.StringBuilder()
            Dim skipDepth As Integer = -1
            Dim depth As Integer = 0
            Dim skipDestinations As String() = {"fonttbl", "colortbl", "stylesheet", "info", "pict", "header", "footer", "listtable", "listoverridetable", "themedata", "datastore", "latentstyles", "xmlnstbl", "rsidtbl", "generator"}
            Dim codePage As System.Text.Encoding = System.Text.CodePagesEncodingProvider.Instance.GetEncoding(1252)
            Dim i As Integer = 0
            rtf = If(rtf, "")
            While i < rtf.Length
                Dim c As Char = rtf(i)
                If c = "{"c Then
                    depth += 1
                    i += 1
                ElseIf c = "}"c Then
                    If depth = skipDepth Then skipDepth = -1
                    depth -= 1
                    i += 1
                ElseIf c = "\"c AndAlso i + 1 < rtf.Length Then
                    Dim n As Char = rtf(i + 1)
                    If n = "'"c AndAlso i + 3 < rtf.Length Then
                        If skipDepth < 0 Then result.Append(codePage.GetString({Convert.ToByte(rtf.Substring(i + 2, 2), 16)}))
                        i += 4
                    ElseIf n = "*"c Then
                        If skipDepth < 0 Then skipDepth = depth
                        i += 2
                    ElseIf Char.IsLetter(n) Then
                        Dim m = System.Text.RegularExpressions.Regex.Match(rtf.Substring(i + 1), "^([a-z]+)(-?\d+)? ?")
                        Dim word As String = m.Groups(1).Value
                        i += 1 + m.Length
                        If skipDepth < 0 Then
                            If skipDestinations.Contains(word) Then
                                skipDepth = depth
                            ElseIf word = "par" OrElse word = "line" Then
                                result.Append(vbLf)
                            ElseIf word = "tab" Then
                                result.Append(vbTab)
                            ElseIf word = "u" Then
                                result.Append(ChrW(CInt(m.Groups(2).Value) And &HFFFF))
                                If i < rtf.Length AndAlso rtf(i) = "?"c Then i += 1
                            End If
                        End If
                    Else
                        If skipDepth < 0 AndAlso n <> vbCr AndAlso n <> vbLf Then result.Append(n)
                        i += 2
                    End If
                Else
                    If skipDepth < 0 AndAlso c <> vbCr AndAlso c <> vbLf Then result.Append(c)
                    i += 1
                End If
            End While
            Return result.ToString().Replace(vbLf, Environment.NewLine).TrimEnd()
        End Function

        ''' <summary>The content of the body element, or the whole text where there is none.</summary>
        Friend Shared Function BodyOf(html As String) As String
            Dim doc As New HtmlDocument()
            doc.LoadHtml(If(html, ""))
            Dim body = doc.DocumentNode.SelectSingleNode("//body")
            Return If(body Is Nothing, If(html, ""), body.InnerHtml)
        End Function
    End Class

End Namespace

Namespace Global.DevExpress.Office.Services
    Public Interface IUriStreamProvider
        Function GetStream(uri As String) As Stream
    End Interface
End Namespace

Namespace Global.DevExpress.DataAccess.ObjectBinding
    ''' <summary>Design-time marker of the report wizard; no effect at run time.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class HighlightedClassAttribute
        Inherits Attribute
    End Class

    ''' <summary>Design-time marker of the report wizard; no effect at run time.</summary>
    <AttributeUsage(AttributeTargets.Constructor Or AttributeTargets.Method)>
    Public Class HighlightedMemberAttribute
        Inherits Attribute
    End Class
End Namespace
