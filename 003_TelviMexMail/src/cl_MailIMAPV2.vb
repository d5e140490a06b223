Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports TelviMex.Basic
Imports TelviMex.Core
Imports MailKit

Partial Public Class cl_MailIMAPV2
    Inherits clMailsConverter
    Implements iSYRINEXMailReceiver

    ''' <summary>
    ''' Connects and authenticates with MailKit, returns IsConnected, then logs out through
    ''' Disconnect(True). Failures are logged and leave the initial False. Revocation checking is
    ''' off, so Validate alone decides on the certificate.
    ''' </summary>
    Private Function VerbindungTesten(Anmeldung As cl_Mail_Postfach) As Boolean Implements iSYRINEXMailReceiver.VerbindungTesten
        VerbindungTesten = False
        Try
            Using imap As New MailKit.Net.Imap.ImapClient()
                imap.CheckCertificateRevocation = False
                imap.ServerCertificateValidationCallback = AddressOf Validate
                ' For office365 hosts a token is fetched through clOAUTH_Microsoft and sent by
                ' OAuth2 SASL under Emailadresse. The connection always goes to
                ' outlook.office365.com on 993 with implicit TLS; the configured server and port
                ' are only logged.
                If Anmeldung.Posteingang.Server.ToLower.Contains("office365") Then
                    SYRINEXLog.Write($"IMAP ConnectSSL {Anmeldung.Posteingang.Server}:{Anmeldung.Posteingang.Port}", Me, False)
                    Anmeldung = New clOAUTH_Microsoft().Login(Anmeldung, True)
                    Dim credentials As New MailKit.Security.SaslMechanismOAuth2(Anmeldung.Emailadresse, Anmeldung.Posteingang.Passwort)
                    imap.Connect("outlook.office365.com", 993, MailKit.Security.SecureSocketOptions.SslOnConnect)
                    imap.Authenticate(credentials)
                Else
                    ' The flags pick exactly one connect. SSL off gives a plain connection and
                    ' STARTTLS is then ignored. SSL without STARTTLS gives implicit TLS. SSL with
                    ' STARTTLS connects plain and then upgrades. MailKit treats port 0 as the
                    ' default port for the chosen option.
                    If Anmeldung.Posteingang.SSL = False Then
                        SYRINEXLog.Write($"Imap Login ohne SSL {Anmeldung.Posteingang.Server}:{Anmeldung.Posteingang.Port}", Me, False)
                        imap.Connect(Anmeldung.Posteingang.Server, Anmeldung.Posteingang.Port, MailKit.Security.SecureSocketOptions.None)
                    ElseIf Not Anmeldung.Posteingang.STARTTLS Then
                        SYRINEXLog.Write($"IMAP ConnectSSL {Anmeldung.Posteingang.Server}:{Anmeldung.Posteingang.Port}", Me, False)
                        imap.Connect(Anmeldung.Posteingang.Server, Anmeldung.Posteingang.Port, MailKit.Security.SecureSocketOptions.SslOnConnect)
                    End If
                    ' STARTTLS applies to an SSL mailbox, as in ConnectAndAuthenticate.
                    If Anmeldung.Posteingang.SSL AndAlso Anmeldung.Posteingang.STARTTLS Then
                        SYRINEXLog.Write($"STARTTLS=True", Me, False)
                        imap.Connect(Anmeldung.Posteingang.Server, Anmeldung.Posteingang.Port, MailKit.Security.SecureSocketOptions.StartTls)
                    End If
                    imap.Authenticate(Anmeldung.Posteingang.Benutzer, Anmeldung.Posteingang.Passwort)
                End If
                VerbindungTesten = imap.IsConnected
                SYRINEXLog.Write($"Erolgreich:{VerbindungTesten}", Me, False)
                imap.Disconnect(True)
            End Using
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
        End Try

    End Function


    ''' <summary>
    ''' Returns inbox UIDs as decimal strings. The base query is SearchQuery.New, which matches
    ''' recent unseen mail. It is narrowed by DeliveredAfter when Startdatum is given and by a UID
    ''' range when LastUID is above 0: LastUID 120 searches 121 up to the highest UID. A LastUID of
    ''' 0 or below adds no UID filter. Parse errors, or a LastUID of UInteger.MaxValue where CUInt
    ''' overflows, are logged and give Nothing.
    ''' </summary>
    Public Function GetUIDS(anmeldung As cl_Mail_Postfach, LastUID As String, Optional Startdatum As DateTime = Nothing) As String() Implements iSYRINEXMailReceiver.GetUIDS
        Try
            Dim UIDint As Long = Long.Parse(LastUID)
            Dim MailIDS As New List(Of String)

            Using imap As New MailKit.Net.Imap.ImapClient()
                imap.CheckCertificateRevocation = False
                imap.ServerCertificateValidationCallback = AddressOf Validate
                ConnectAndAuthenticate(imap, anmeldung)
                ' Opened read-only (EXAMINE), so searching and fetching leave message flags
                ' unchanged.
                imap.Inbox.Open(FolderAccess.ReadOnly)

                Dim Suchbegriff As MailKit.Search.SearchQuery = MailKit.Search.SearchQuery.[New]

                ' An omitted Startdatum equals Nothing, that is DateTime.MinValue, and adds no
                ' date filter.
                If Startdatum <> Nothing Then
                    Suchbegriff = Suchbegriff.And(MailKit.Search.SearchQuery.DeliveredAfter(Startdatum))
                End If
                ' After a known id only the mails that came later are searched.
                If UIDint > 0 Then
                    Suchbegriff = Suchbegriff.And(MailKit.Search.SearchQuery.Uids(New UniqueIdRange(New UniqueId(CUInt(UIDint + 1)), UniqueId.MaxValue)))
                End If

                Dim Mails As List(Of UniqueId) = imap.Inbox.Search(Suchbegriff).ToList

                For Each iD In Mails
                    MailIDS.Add(iD.Id.ToString)
                Next

            End Using
            Return MailIDS.ToArray
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Fetches and converts each UID, in input order, into one list. UIDs are parsed as UInteger,
    ''' so a negative or too large value throws. Any exception discards the whole batch and returns
    ''' Nothing.
    ''' </summary>
    Public Function GetMails(anmeldung As cl_Mail_Postfach, UIDs As String()) As cl_SYRINEXMail_Inhalt() Implements iSYRINEXMailReceiver.GetMails
        Try
            Dim Mails As New List(Of cl_SYRINEXMail_Inhalt)


            Using imap As New MailKit.Net.Imap.ImapClient()
                imap.CheckCertificateRevocation = False
                imap.ServerCertificateValidationCallback = AddressOf Validate
                ConnectAndAuthenticate(imap, anmeldung)
                imap.Inbox.Open(FolderAccess.ReadOnly)

                For Each uidStr In UIDs
                    Dim uid As New UniqueId(UInteger.Parse(uidStr))
                    Dim message As MimeKit.MimeMessage = imap.Inbox.GetMessage(uid)
                    Dim Msg As cl_SYRINEXMail_Inhalt = ConvertMimeMessageToSYRINEXMail(message, uidStr)

                    Mails.Add(Msg)
                Next
            End Using

            Return Mails.ToArray
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns only MimeKit's TextBody, which is Nothing when the message has no text part; no HTML
    ''' is returned. Errors, including a UID outside the UInteger range, are logged and give
    ''' String.Empty.
    ''' </summary>
    Public Function GetMailBody(anmeldung As cl_Mail_Postfach, UID_long As Long) As String Implements iSYRINEXMailReceiver.GetMailBody
        Try


            Using imap As New MailKit.Net.Imap.ImapClient()
                imap.CheckCertificateRevocation = False
                imap.ServerCertificateValidationCallback = AddressOf Validate
                ConnectAndAuthenticate(imap, anmeldung)
                imap.Inbox.Open(FolderAccess.ReadOnly)
                Dim uid As New UniqueId(UInteger.Parse(UID_long.ToString))
                Dim message As MimeKit.MimeMessage = imap.Inbox.GetMessage(uid)
                Return message.TextBody
            End Using
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Shared connect and login for GetUIDS, GetMails and GetMailBody, following the same flag
    ''' rules as VerbindungTesten. The mailbox returned by Login replaces only this ByVal parameter,
    ''' so the caller's variable keeps the mailbox it passed in.
    ''' </summary>
    Private Sub ConnectAndAuthenticate(imap As MailKit.Net.Imap.ImapClient, anmeldung As cl_Mail_Postfach)
        If anmeldung.Posteingang.Server.ToLower.Contains("office365") Then
            SYRINEXLog.Write($"IMAP ConnectSSL {anmeldung.Posteingang.Server}:{anmeldung.Posteingang.Port}", Me, False)
            Dim token As New clOAUTH_Microsoft
            anmeldung = token.Login(anmeldung, True)
            Dim credentials As New MailKit.Security.SaslMechanismOAuth2(anmeldung.Emailadresse, anmeldung.Posteingang.Passwort)
            imap.Connect("outlook.office365.com", 993, MailKit.Security.SecureSocketOptions.SslOnConnect)
            imap.Authenticate(credentials)
        Else
            If anmeldung.Posteingang.SSL Then
                If anmeldung.Posteingang.STARTTLS Then
                    imap.Connect(anmeldung.Posteingang.Server, anmeldung.Posteingang.Port, MailKit.Security.SecureSocketOptions.StartTls)
                Else
                    imap.Connect(anmeldung.Posteingang.Server, anmeldung.Posteingang.Port, MailKit.Security.SecureSocketOptions.SslOnConnect)
                End If
            Else
                imap.Connect(anmeldung.Posteingang.Server, anmeldung.Posteingang.Port, MailKit.Security.SecureSocketOptions.None)
            End If

            imap.Authenticate(anmeldung.Posteingang.Benutzer, anmeldung.Posteingang.Passwort)
        End If
    End Sub

    ''' <summary>
    ''' Has the signature of MailKit's certificate callback and returns True only when there are no
    ''' SSL policy errors.
    ''' </summary>
    Private Function Validate(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        If sslPolicyErrors = SslPolicyErrors.None Then
            Return True
        End If
        Return False
    End Function
End Class
