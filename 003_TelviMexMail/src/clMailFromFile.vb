Imports TelviMex.Core.Models
Imports System.IO
Imports Limilabs.Mail
Imports Limilabs.Mail.Headers

''' <summary>
''' Loads a saved .eml file into a Limilabs IMail through MailBuilder, returning either the parsed
''' message or only its body as HTML.
''' </summary>
Public Class clMailFromFile

    Public Function GetMailByFile(pfad As String) As Limilabs.Mail.IMail
        If System.IO.File.Exists(pfad) Then


            Dim mailgen As New MailBuilder
            Dim mail As Limilabs.Mail.IMail = mailgen.CreateFromEmlFile(pfad)


            Return mail

        End If
        ' A missing file gives Nothing rather than an exception, so callers must check the result.
        Return Nothing
    End Function

    ''' <summary>
    ''' The file is parsed without an existence check, unlike GetMailByFile.
    ''' </summary>
    Public Function OpenMailFile(pfad As String) As String
        Dim mailgen As New MailBuilder
        Dim mail As Limilabs.Mail.IMail = mailgen.CreateFromEmlFile(pfad)
        Return mail.GetBodyAsHtml(True)


    End Function


End Class
