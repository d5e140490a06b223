' Obtains OAuth2 access tokens for an Office365 mailbox through MSAL and writes the user name and
' token into both the incoming and outgoing server settings of the passed mailbox object, which is
' changed in place and returned. Each method builds a public client application from the mailbox's
' client and tenant IDs. Login and LoginAsync attach a token cache keyed by the mailbox
' designation and try a silent acquisition for the first cached account. Login runs only when the
' cache file already exists and keeps a process-wide list of recent tokens, LoginAsync falls back
' to an interactive sign-in, and LoginAsync2 always signs in interactively and then proves the
' token against the IMAP server. On an unexpected error the exception message is placed in the
' incoming user name.
Imports System.Collections.Generic
Imports TelviMex.Core
Imports System.Security
Imports System.Security.AccessControl
Imports Microsoft.Identity.Client

Imports System.IO

Imports Microsoft.Identity.Client.TokenCacheExtensions

Imports System.Security.Cryptography


Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Security
Imports MimeKit

Public Class clOAUTH_Microsoft

    ''' <summary>
    ''' Shared by every instance, so a token obtained by one instance is reused by Login in another;
    ''' entries are matched by account user name, and only Login reads, removes or adds them.
    ''' </summary>
    Shared _AuthHistory As New List(Of MicrosoftTokenSafe)

#Region "Events"

    '''<summary>Wird gesendet wenn ein Fehler auftritt</summary>
    Public Event Fehler(Meldung As String)

#End Region

    '''<summary>Anmeldung am des Office365 Account</summary>
    ''' <param name="onlyRefresh">True = nur Anmeldung über Cache</param>
    Public Function Login(anmeldung As cl_Mail_Postfach, onlyRefresh As Boolean) As cl_Mail_Postfach
        Try

            ' The cache key is the designation with outer blanks, spaces and dots removed, e.g. "
            ' Info Mail.de " becomes "InfoMailde"; LoginAsync uses the same rule, so both methods
            ' read the same cache.
            Dim TokenCache As New TokenCacheHelper(anmeldung.Bezeichnung.Trim.Replace(" ", "").Replace(".", ""))


            ' Without a cache file nothing is attempted: a message asking for the account to be
            ' reconnected is logged and the mailbox comes back unchanged.
            If System.IO.File.Exists(TokenCache.CacheFilePath) Then
                ' Initialize the public client application
                Dim app = PublicClientApplicationBuilder.Create(anmeldung.OAUTH2_ClientID).WithTenantId(Anmeldung.OAUTH2_TenantID).WithRedirectUri("https://login.microsoftonline.com/common/oauth2/nativeclient").Build()

                ' Enable serialization using MSAL token cache
                TokenCache.EnableSerialization(app.UserTokenCache)

                ' Besides IMAP, POP and SMTP access, offline_access makes the service issue a
                ' refresh token, so later silent calls can renew the access token without the
                ' user.
                Dim scopes As String() = New String() {"offline_access", "email", "https://outlook.office.com/IMAP.AccessAsUser.All", "https://outlook.office.com/POP.AccessAsUser.All", "https://outlook.office.com/SMTP.Send"}

                ' Attempt to get an account from the cache
                Dim accounts As IEnumerable(Of IAccount) = app.GetAccountsAsync.GetAwaiter.GetResult
                ' Only the first cached account is used; with an empty cache Account is Nothing
                ' and the method falls through to return the mailbox unchanged.
                Dim Account As IAccount = app.GetAccountsAsync.GetAwaiter.GetResult.FirstOrDefault

                Dim mJa As Boolean = False
                Try
                    If Account IsNot Nothing Then

                        Dim Exist = _AuthHistory.Any(Function(x) x.Anmeldename = Account.Username)
                        If Exist Then
                            Dim _Token = _AuthHistory.First(Function(x) x.Anmeldename = Account.Username)
                            ' A stored token is reused only until it expires (its recorded
                            ' time is the expiry less one hour). An older entry is removed and a
                            ' new token is fetched silently and stored below.
                            If _Token.CreateDate < DateTime.Now.AddHours(-1) Then
                                ' Example: a token expiring at 14:00 is recorded as 13:00; at
                                ' 13:59 the test 13:00 < 12:59 fails and the token is reused, at
                                ' 14:01 the test 13:00 < 13:01 holds and the entry is dropped
                                ' here.
                                _AuthHistory.Remove(_Token)
                            Else
                                ' A still valid stored token is written to both incoming and
                                ' outgoing settings and returned without contacting the service.
                                Anmeldung.Posteingang.Benutzer = Account.Username
                                Anmeldung.Posteingang.Passwort = _Token.AccessToken

                                Anmeldung.Postausgang.Benutzer = Account.Username
                                Anmeldung.Postausgang.Passwort = _Token.AccessToken

                                Return Anmeldung
                            End If

                        End If

                        ' Attempt to acquire token silently
                        Dim result As AuthenticationResult = app.AcquireTokenSilent(scopes, Account).ExecuteAsync.GetAwaiter.GetResult

                        ' AcquireTokenSilent works from the cached account and renews through its
                        ' refresh token when needed; if user interaction is required it throws
                        ' MsalUiRequiredException, which is only logged, so the mailbox is
                        ' returned unchanged.
                        Anmeldung.Posteingang.Benutzer = result.Account.Username
                        Anmeldung.Posteingang.Passwort = result.AccessToken

                        Anmeldung.Postausgang.Benutzer = result.Account.Username
                        Anmeldung.Postausgang.Passwort = result.AccessToken


                        ' The token's expiry less one hour is recorded, so the one-hour check
                        ' above stops reusing it once it has expired, also for a cached token.
                        _AuthHistory.Add(New MicrosoftTokenSafe With {.Anmeldename = Account.Username, .AccessToken = result.AccessToken, .CreateDate = result.ExpiresOn.LocalDateTime.AddHours(-1)})

                        Return Anmeldung
                    End If
                Catch ex As MsalUiRequiredException
                    ' Handle the exception accordingly
                    SYRINEXLog.Write(ex.Message, Me, True)

                End Try
            Else
                SYRINEXLog.Write("E-Mail Office365 TokenCache nicht vorhanden. E-Mail Account muss neu Verbunden werden.", Me, True)
                Return anmeldung
            End If

        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)

            ' The exception message replaces the incoming user name, so callers find the error
            ' text in that field instead of an account name.
            Anmeldung.Posteingang.Benutzer = ex.Message

        End Try

        Return anmeldung

    End Function

    '''<summary>Anmeldung am des Office365 Account</summary>
    ''' <param name="onlyRefresh">True = nur Anmeldung über Cache</param>
    Public async Function LoginAsync(anmeldung As cl_Mail_Postfach, onlyRefresh As Boolean) As task(Of cl_Mail_Postfach)
        Try

            ' Same key rule as in Login, so a cache filled here is the one Login looks for.
            Dim TokenCache As New TokenCacheHelper(anmeldung.Bezeichnung.Trim.Replace(" ", "").Replace(".", ""))

            Dim OAUTH2_ClientID = Anmeldung.OAUTH2_ClientID
            Dim OAUTH2_TenantID = Anmeldung.OAUTH2_TenantID

            ' Initialize the public client application
            Dim app = PublicClientApplicationBuilder.Create(OAUTH2_ClientID).WithTenantId(OAUTH2_TenantID).WithRedirectUri("https://login.microsoftonline.com/common/oauth2/nativeclient").Build()

            ' Enable serialization using MSAL token cache
            TokenCache.EnableSerialization(app.UserTokenCache)

            Dim scopes As String() = New String() {"offline_access", "email", "https://outlook.office.com/IMAP.AccessAsUser.All", "https://outlook.office.com/POP.AccessAsUser.All", "https://outlook.office.com/SMTP.Send"}

            ' Attempt to get an account from the cache
            Dim accounts As IEnumerable(Of IAccount) = Await app.GetAccountsAsync
            ' Unlike Login, this method checks neither the cache file nor the shared token list
            ' and always asks MSAL for a token.
            Dim Account As IAccount = (Await app.GetAccountsAsync).FirstOrDefault


            Dim mJa As Boolean = False
            Try
                If Account IsNot Nothing Then

                    ' Attempt to acquire token silently
                    Dim result As AuthenticationResult = Await app.AcquireTokenSilent(scopes, Account).ExecuteAsync

                    Anmeldung.Posteingang.Benutzer = result.Account.Username
                    Anmeldung.Posteingang.Passwort = result.AccessToken

                    Anmeldung.Postausgang.Benutzer = result.Account.Username
                    Anmeldung.Postausgang.Passwort = result.AccessToken

                    ' mJa marks a successful silent acquisition and decides below whether an
                    ' interactive sign-in is still needed.
                    mJa = True


                End If
            Catch ex As MsalUiRequiredException
                ' Handle the exception accordingly
                SYRINEXLog.Write(ex, Me)

            End Try

            ' With onlyRefresh True a failed silent attempt ends here and the mailbox is returned
            ' unchanged; otherwise the user is prompted to sign in and the new account's token is
            ' stored.
            If Not mJa And Not onlyRefresh Then

                Dim result As AuthenticationResult = Await app.AcquireTokenInteractive(scopes).ExecuteAsync

                Anmeldung.Posteingang.Benutzer = result.Account.Username
                Anmeldung.Posteingang.Passwort = result.AccessToken

                Anmeldung.Postausgang.Benutzer = result.Account.Username
                Anmeldung.Postausgang.Passwort = result.AccessToken

            End If


        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)

            ' Same convention as Login: the error text takes the place of the incoming user name.
            Anmeldung.Posteingang.Benutzer = ex.Message

        End Try

        Return anmeldung

    End Function

    Async Function LoginAsync2(anmeldung As cl_Mail_Postfach, onlyRefresh As Boolean) As Task(Of cl_Mail_Postfach)

        Try

            Dim Options As PublicClientApplicationOptions

            Options = New PublicClientApplicationOptions()
            Options.ClientId = Anmeldung.OAUTH2_ClientID
            Options.TenantId = Anmeldung.OAUTH2_TenantID
            Options.RedirectUri = "https://login.microsoftonline.com/common/oauth2/nativeclient"

            ' No token cache is attached on this path, so each call prompts the user to sign in.
            Dim publicClientApplication As IPublicClientApplication = PublicClientApplicationBuilder.CreateWithApplicationOptions(Options).Build()

            ' Define the authority and scopes
            Dim scopes As String() = New String() {"email", "offline_access", "https://outlook.office.com/IMAP.AccessAsUser.All", "https://outlook.office.com/POP.AccessAsUser.All", "https://outlook.office.com/SMTP.Send"}

            ' Obtain the authentication result
            Dim result As AuthenticationResult = Await publicClientApplication.AcquireTokenInteractive(scopes).ExecuteAsync



            ' The token is wrapped as a SASL OAuth2 mechanism so MailKit can authenticate the IMAP
            ' session with it instead of a password.
            Dim oauth2 = New SaslMechanismOAuth2(result.Account.Username, result.AccessToken)


            Dim ConnectError As Boolean = False


            'IMAP

            Using client = New ImapClient()
                ' Connects to the Office365 IMAP host on port 993 with TLS from the start; a
                ' failure at connect or authentication skips the credential assignments below and
                ' is handled by the catch.
                Await client.ConnectAsync("outlook.office365.com", 993, SecureSocketOptions.SslOnConnect)

                ' Authentifizierung mit OAuth 2.0
                Await client.AuthenticateAsync(oauth2)

                Await client.DisconnectAsync(True)

                ' Credentials are stored only after the server accepted the token and the session
                ' was closed.
                Anmeldung.Posteingang.Benutzer = result.Account.Username
                Anmeldung.Posteingang.Passwort = result.AccessToken

                Anmeldung.Postausgang.Benutzer = result.Account.Username
                Anmeldung.Postausgang.Passwort = result.AccessToken

                ConnectError = True

            End Using


        Catch ex As Exception
            SYRINEXLog.Write(ex.Message, Me, True)
            ' Unlike the other methods, this one also raises Fehler, so a subscriber receives the
            ' message as well as the log.
            RaiseEvent Fehler(ex.Message)
            Anmeldung.Posteingang.Benutzer = ex.Message
        End Try

        Return anmeldung

    End Function

End Class

''' <summary>
''' Holds one remembered token per user name for Login; CreateDate is set to the token's expiry less
''' one hour, not to a creation time.
''' </summary>
Public Class MicrosoftTokenSafe
    Public Property Anmeldename As String
    Public Property AccessToken As String
    Public Property CreateDate As DateTime
End Class
