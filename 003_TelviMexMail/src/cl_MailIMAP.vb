Imports Limilabs.Client
Imports Limilabs.Client.IMAP
Imports TelviMex.Core
Imports Limilabs.Mail
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports TelviMex.Basic

''' <summary>
''' Receives mail over IMAP with the Limilabs client. Each receiver method opens its own connection
''' through GetImap, so no session is kept between calls.
''' </summary>
Public Class cl_MailIMAP
    Inherits clMailsConverter
    Implements iSYRINEXMailReceiver

    ''' <summary>
    ''' Connects, logs in and returns whether the client is still connected. Any failure is logged
    ''' and leaves the function's default, False. For office365 hosts the stored password goes
    ''' straight to LoginOAUTH2 as the token, with no clOAUTH_Microsoft call, and the configured
    ''' port is not used.
    ''' </summary>
    Public Function VerbindungTesten(Anmeldung As cl_Mail_Postfach) As Boolean Implements iSYRINEXMailReceiver.VerbindungTesten
        Try

            Using imap As New Limilabs.Client.IMAP.Imap()
                AddHandler imap.ServerCertificateValidate, AddressOf Validate
                If Anmeldung.Posteingang.Server.ToLower.Contains("office365") Then
                    SYRINEXLog.Write($"IMAP ConnectSSL {Anmeldung.Posteingang.Server}:{Anmeldung.Posteingang.Port}", Me, False)
                    imap.ConnectSSL(Anmeldung.Posteingang.Server)
                    imap.LoginOAUTH2(Anmeldung.Posteingang.Benutzer, Anmeldung.Posteingang.Passwort)
                Else
                    If Anmeldung.Posteingang.SSL = False Then
                        SYRINEXLog.Write($"Imap Login ohne SSL {Anmeldung.Posteingang.Server}:{Anmeldung.Posteingang.Port}", Me, False)
                        ' A port of 0 or less counts as unset, so the library's default port for
                        ' this connection type is used.
                        If Anmeldung.Posteingang.Port > 0 Then
                            imap.Connect(Anmeldung.Posteingang.Server, Anmeldung.Posteingang.Port)
                        Else
                            imap.Connect(Anmeldung.Posteingang.Server)
                        End If
                    Else
                        SYRINEXLog.Write($"IMAP ConnectSSL {Anmeldung.Posteingang.Server}:{Anmeldung.Posteingang.Port}", Me, False)
                        If Anmeldung.Posteingang.Port > 0 Then
                            imap.ConnectSSL(Anmeldung.Posteingang.Server, Anmeldung.Posteingang.Port)
                        Else
                            imap.ConnectSSL(Anmeldung.Posteingang.Server)
                        End If
                    End If
                    ' STARTTLS is requested after either connect call, so with both flags set it
                    ' is sent on an already SSL connection.
                    If Anmeldung.Posteingang.STARTTLS Then
                        SYRINEXLog.Write($"STARTTLS=True", Me, False)
                        imap.StartTLS()
                    End If
                    imap.UseBestLogin(Anmeldung.Posteingang.Benutzer, Anmeldung.Posteingang.Passwort)
                End If
                ' Read before Close, which ends the session.
                VerbindungTesten = imap.Connected
                SYRINEXLog.Write($"Erolgreich:{VerbindungTesten}", Me, False)
                imap.Close()
            End Using
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
        End Try

    End Function
    ''' <summary>
    ''' Used by both connect paths: a certificate is accepted only when no SSL policy errors are
    ''' reported.
    ''' </summary>
    Private Sub Validate(ByVal sender As Object, ByVal e As Limilabs.Client.ServerCertificateValidateEventArgs)
        If e.SslPolicyErrors = SslPolicyErrors.None Then
            e.IsValid = True
        Else
            e.IsValid = False
        End If
    End Sub
    ''' <summary>
    ''' Builds a logged-in client with the inbox selected, or returns Nothing when the login leaves
    ''' it unconnected or any step throws. The caller owns the returned client. On the office365
    ''' path the mailbox returned by clOAUTH_Microsoft.Login supplies the server, user and token.
    ''' </summary>
    Private Function GetImap(anmeldung As cl_Mail_Postfach) As Imap
        Try

            Dim imap As New Imap

            AddHandler imap.ServerCertificateValidate, AddressOf Validate

            If anmeldung.Posteingang.Server.ToLower.Contains("office365") Then
                Dim NewOath As New clOAUTH_Microsoft
                anmeldung = NewOath.Login(anmeldung, True)
                imap.ConnectSSL(anmeldung.Posteingang.Server)
                imap.LoginOAUTH2(anmeldung.Posteingang.Benutzer, anmeldung.Posteingang.Passwort)
            Else
                If anmeldung.Posteingang.SSL Then
                    If anmeldung.Posteingang.Port > 0 Then
                        imap.ConnectSSL(anmeldung.Posteingang.Server, anmeldung.Posteingang.Port)
                    Else
                        imap.ConnectSSL(anmeldung.Posteingang.Server)
                    End If
                Else
                    If anmeldung.Posteingang.Port > 0 Then
                        imap.Connect(anmeldung.Posteingang.Server, anmeldung.Posteingang.Port)
                    Else
                        imap.Connect(anmeldung.Posteingang.Server)
                    End If
                End If
                If anmeldung.Posteingang.STARTTLS Then imap.StartTLS()
                imap.UseBestLogin(anmeldung.Posteingang.Benutzer, anmeldung.Posteingang.Passwort)
            End If

            If imap.Connected Then
                imap.SelectInbox()
                Return imap
            Else
                SYRINEXLog.Write($"{anmeldung.Posteingang.Server} --IMAP Anmeldung nicht möglich", Me, True)
                Return Nothing
            End If
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns inbox UIDs as decimal strings. With _LastUID "0" it returns all UIDs, or those sent
    ''' since Startdatum when one was given; an omitted date has Ticks 0. Otherwise it searches from
    ''' _LastUID upward and removes _LastUID itself, so last 120 with UIDs 118 to 122 gives 121 and
    ''' 122. A failed login gives an empty array. A non-numeric _LastUID or a server error is logged
    ''' and gives Nothing.
    ''' </summary>
    Public Function GetUIDS(anmeldung As cl_Mail_Postfach, _LastUID As String, Optional Startdatum As DateTime = Nothing) As String() Implements iSYRINEXMailReceiver.GetUIDS
        Try
            Dim UIDint As Integer = Integer.Parse(_LastUID)
            Dim MailIDS_int As New List(Of Long)
            Using imap As Imap = GetImap(anmeldung)
                If imap Is Nothing = False Then
                    If UIDint = 0 Then
                        If Startdatum.Ticks = 0 Then
                            MailIDS_int = imap.GetAll
                        Else
                            MailIDS_int = imap.Search.Where(Expression.SentSince(Startdatum))
                        End If

                    Else
                        MailIDS_int = imap.Search.Where(Expression.UID(Range.From(UIDint)))
                        MailIDS_int.Remove(CLng(UIDint))
                    End If
                End If
            End Using
            Dim mailids As New List(Of String)
            For Each i In MailIDS_int
                mailids.Add(i.ToString)
            Next
            Return mailids.ToArray

        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Downloads each UID as raw EML, parses it and converts it, keeping the UID string on the
    ''' result. Messages that parse to Nothing are logged and skipped, so the result can be shorter
    ''' than UIDS. Any exception, such as a non-numeric UID, discards the mails already loaded and
    ''' returns Nothing.
    ''' </summary>
    Public Function GetMails(anmeldung As cl_Mail_Postfach, UIDS As String()) As cl_SYRINEXMail_Inhalt() Implements iSYRINEXMailReceiver.GetMails
        Try
            Dim Mails As New List(Of cl_SYRINEXMail_Inhalt)
            Using imap As Imap = GetImap(anmeldung)
                If imap Is Nothing = False Then
                    For Each uidl In UIDS
                        Dim bytes() As Byte = imap.GetMessageByUID(Long.Parse(uidl))
                        Dim Msg As IMail = New MailBuilder().CreateFromEml(bytes)

                        If Msg Is Nothing Then
                            SYRINEXLog.Write($"E-Mail konnte nicht geladen werden UID:'{uidl}'!", Me, True)
                        Else
                            Mails.Add(MailtoSYRINEXMail(Msg, uidl.ToString))
                        End If
                    Next
                End If
            End Using
            Return Mails.ToArray
        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the body structure first, then the HTML part. The plain-text part is used only when
    ''' there is no HTML part or it came back empty. Returns "" when login fails or neither part
    ''' exists. There is no Try here, so server errors reach the caller.
    ''' </summary>
    Public Function GetMailBody(anmeldung As cl_Mail_Postfach, UID As Long) As String Implements iSYRINEXMailReceiver.GetMailBody
        Dim MailBody As String = ""
        Using imap As Imap = GetImap(anmeldung)
            If imap Is Nothing = False Then
                Dim Body As BodyStructure = imap.GetBodyStructureByUID(UID)
                If Body.Html Is Nothing = False Then
                    MailBody = imap.GetTextByUID(Body.Html)
                End If
                ' And evaluates both sides; MailBody = "" is what makes text only a fallback.
                If Body.Text Is Nothing = False And MailBody = "" Then
                    MailBody = imap.GetTextByUID(Body.Text)
                End If
                imap.Dispose()
            End If
        End Using
        Return MailBody
    End Function

    ''' <summary>
    ''' Returns the folder names joined with ";", for example "INBOX;Sent", or "" when login fails.
    ''' It is not part of the receiver interface.
    ''' </summary>
    Public Function GetFolders(anmeldung As cl_Mail_Postfach) As String
        Dim folders As List(Of FolderInfo)
        Dim imap As Imap = GetImap(anmeldung)
        If imap Is Nothing Then Return ""
        folders = imap.GetFolders

        Return String.Join(";", folders.Select(Function(f) f.Name))

    End Function

End Class
