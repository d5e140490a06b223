' Rebuilds the text of a ticket group as one HTML document from its stored TicketTexteHTML
' entries. AllesNeuAufBauen reads the group's non-deleted texts newest first and converts entries
' that have only plain text into HTML. It filters the entries by Art and sender flags and appends
' them, with optional underlined headers, to a RichEditDocumentServer. Depending on the flags, the
' loop stops at a mail entry, so the result runs from the newest text back to that mail. Unless
' AllesZurückgeben or ProblemZuruckGeben is set, it also blanks four text columns of the tickets
' row before returning the HTML.
Imports DevExpress.XtraRichEdit
Imports System.Data

Public Class cl_TicketTexteFunktionen
    Public Function AllesNeuAufBauen(TicketsID As Integer, Optional AllesZurückgeben As Boolean = False, Optional ImmerMitHeader As Boolean = False, Optional OhneEigeneEmails As Boolean = False, Optional GruppeInHeader As String = "", Optional ProblemZuruckGeben As Boolean = False, Optional TextIDRausLassen As Integer = 0) As String

        ' Sorting by Datum descending puts the newest text first, which the early exits below
        ' depend on; a NULL Geloescht counts as not deleted.
        Dim strSQL = "Select Von,HTMLText,VonAdresse,Mail,Art,PlainText,Datum,ID from TicketTexteHTML where (Geloescht <> 1 or Geloescht Is Null) and TicketsID=" & TicketsID.ToString & " order by Datum desc"
        Dim dt = db.Ticket.SQLausführen(strSQL, False)
        Dim EigeneEmail As Boolean = False

        Dim doc As New DevExpress.XtraRichEdit.RichEditDocumentServer
        Dim Empty = True

        For Each dr As DataRow In dt.Rows
            Dim ID As Integer = GetSafe.ToInt(dr("ID"))
            ' TextIDRausLassen leaves out a single entry by its ID.
            If ID = TextIDRausLassen Then Continue For

            Dim HTML As String = GetSafe.ToStr(dr("HTMLText"))
            Dim Text As String = ""
            If dr("PlainText") IsNot DBNull.Value Then Text = dr("PlainText").ToString

            ' An entry with only plain text gets its HTML by loading the text into a temporary
            ' RichEditDocumentServer.
            If HTML = "" And Text <> "" Then
                Using d2 As New DevExpress.XtraRichEdit.RichEditDocumentServer
                    d2.Text = Text

                    HTML = d2.HtmlText
                End Using

            End If
            Dim VonAdresse As Boolean = False
            Dim ArtID = 0
            Dim VonAdresseText = dr("VonAdresse").ToString

            Select Case VonAdresseText
                Case "True" : VonAdresseText = "1"
                Case "False" : VonAdresseText = "0"
            End Select
            If dr("Art") IsNot DBNull.Value Then ArtID = CInt(dr("Art"))
            ' Art values above 3 are dropped unless AllesZurückgeben is set, and are always
            ' dropped when OhneEigeneEmails is set.
            If ArtID > 3 And AllesZurückgeben = False Then Continue For
            If ArtID > 3 And OhneEigeneEmails Then Continue For

            ' A NULL VonAdresse counts as False.
            If dr("VonAdresse") Is DBNull.Value Then
                VonAdresse = False

            Else
                VonAdresse = dr("VonAdresse")
            End If

            ' With OhneEigeneEmails set, mail entries not marked VonAdresse are skipped.
            If VonAdresse = False And dr("Mail") IsNot DBNull.Value And OhneEigeneEmails Then
                Dim Val As Boolean = dr("Mail")
                If Val Then
                    Continue For
                End If
            End If

            Dim istMail = GetSafe.ToBool(dr("Mail"))

            ' By operator precedence this reads (VonAdresse = False And EigeneEmail = False) Or
            ' OhneEigeneEmails. Once an entry takes the Else branch, EigeneEmail stays True, and
            ' every later entry goes there too unless OhneEigeneEmails is set.
            If VonAdresse = False And EigeneEmail = False Or OhneEigeneEmails Then
                ' The first entry appended gets no header and no leading blank lines unless
                ' ImmerMitHeader is set; later entries are preceded by two line breaks and a
                ' header.
                If Empty And Not ImmerMitHeader Then
                    doc.Document.AppendHtmlText(HTML)
                    Empty = False
                Else
                    doc.Document.AppendText(Environment.NewLine & Environment.NewLine)

                    ' When VonAdresse is False and GruppeInHeader is given, the header shows the
                    ' group and the entry's date; otherwise Von is used, and a NULL Von gives no
                    ' header.
                    If VonAdresse = False And GruppeInHeader <> "" Then
                        doc.Document.AppendHtmlText($"<u>{GruppeInHeader} / {GetSafe.ToDate(dr("Datum")).ToString}:</u>")
                        doc.Document.AppendText(Environment.NewLine)
                    Else
                        If dr("Von") IsNot DBNull.Value Then
                            doc.Document.AppendHtmlText("<u>" & dr("Von").ToString & ":</u>")
                            doc.Document.AppendText(Environment.NewLine)
                        End If
                    End If

                    doc.Document.AppendHtmlText(HTML)

                End If

                ' A mail ends the collection here, so older entries are left out.
                If istMail Then
                    Exit For
                End If
            Else
                EigeneEmail = True
                ' Entries on this branch are appended directly, with no header or separating
                ' lines.
                doc.Document.AppendHtmlText(HTML)

                ' ProblemZuruckGeben stops at a mail even when AllesZurückgeben is set.
                If ProblemZuruckGeben And istMail Then Exit For

                If VonAdresse = False And AllesZurückgeben = False Then
                    If istMail Then
                        Exit For
                    End If
                End If
            End If
        Next

        ' Empty strings, not NULL, are written to the four text columns of the tickets row.
        If AllesZurückgeben = False And ProblemZuruckGeben = False Then
            Dim Para As New List(Of SqlClient.SqlParameter)

            Para.Add(New SqlClient.SqlParameter With {.ParameterName = "Ticket", .Value = ""})
            Para.Add(New SqlClient.SqlParameter With {.ParameterName = "Tickettext", .Value = ""})
            Para.Add(New SqlClient.SqlParameter With {.ParameterName = "Bemerkung", .Value = ""})
            Para.Add(New SqlClient.SqlParameter With {.ParameterName = "Bemerkungtext", .Value = ""})

            db.Ticket.SQLausführen("Update tickets SET Ticket=@Ticket, Ticket_text=@Tickettext, Bemerkung=@Bemerkung, Bemerkung_text=@Bemerkungtext where ID=" & TicketsID, Para.ToArray)

        End If

        ' The HTML is read before the document is disposed; the temporary conversion documents are
        ' disposed by their Using blocks.
        AllesNeuAufBauen = doc.HtmlText
        doc.Dispose()
    End Function

End Class
