Imports Limilabs.Mail
Imports TelviMex.Core

''' <summary>
''' Reads every message in a POP3 mailbox with the Limilabs client and converts each through
''' MailtoSYRINEXMail. Unlike the IMAP classes, it does not implement the receiver interface.
''' </summary>
Public Class cl_MailPOP3
    Inherits clMailsConverter


    Public Function VerbindungTesten(Anmeldung As cl_Mail_Postfach) As Boolean

    End Function

    ''' <summary>
    ''' Returns a logged-in client, or Nothing. The port is passed as stored, with no default for 0,
    ''' and no certificate handler is attached.
    ''' </summary>
    Private Function GetPOP3(anmeldung As cl_Mail_Postfach) As Limilabs.Client.POP3.Pop3
        Try
            Dim pop3Client As New Limilabs.Client.POP3.Pop3
            If anmeldung.Posteingang.SSL Then
                pop3Client.ConnectSSL(anmeldung.Posteingang.Server, anmeldung.Posteingang.Port)
            Else
                pop3Client.Connect(anmeldung.Posteingang.Server, anmeldung.Posteingang.Port)
            End If

            pop3Client.UseBestLogin(anmeldung.Posteingang.Benutzer, anmeldung.Posteingang.Passwort)
            If pop3Client.Connected Then
                Return pop3Client
            Else
                Return Nothing
            End If
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Downloads all messages on the server on every call, keyed by their POP3 UIDs. A failed login
    ''' or any fetch error is logged and gives Nothing rather than a partial list.
    ''' </summary>
    Public Function GetMails(anmeldung As cl_Mail_Postfach) As cl_SYRINEXMail_Inhalt()

        Try
            Dim Mails As New List(Of cl_SYRINEXMail_Inhalt)
            Using pop3 As Limilabs.Client.POP3.Pop3 = GetPOP3(anmeldung)

                For Each uid In pop3.GetAll
                    Dim bytes() As Byte = pop3.GetMessageByUID(uid)
                    Dim Msg As IMail = New MailBuilder().CreateFromEml(bytes)
                    Mails.Add(MailtoSYRINEXMail(Msg, uid))
                Next
            End Using
            Return Mails.ToArray
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
        End Try
        Return Nothing
    End Function

End Class
