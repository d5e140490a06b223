Imports MailKit.Net.Imap
Imports MailKit.Search
Imports TelviMex.Basic

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test database as in TelviMex.Core's tests, a mailbox row for the local user "ticket"
''' (tools/mail.sh: SMTP localhost:25, IMAP localhost:143) and a look into that inbox.
''' </summary>
Public Module TestMailbox
    ''' <summary>
    ''' TICKETSYSTEM_TEST_DB overrides the default MySQL test connection; a semicolon is appended in
    ''' either case.
    ''' </summary>
    Public ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("TICKETSYSTEM_TEST_DB"), "Server=localhost;Database=ticketsystem_test;User ID=ticketsystem;Password=ticketsystem") & ";"

    ''' <summary>
    ''' Points both the Basic and the Core settings at the MySQL test database and resets Core's
    ''' connection, then returns a fresh temp folder for test files.
    ''' </summary>
    Public Function Use() As String
        Dim folder = IO.Directory.CreateTempSubdirectory("ticketsystem-mail").FullName
        PublicSettings.Initialize(folder)
        PublicSettings.Instance.SQL.db_art = "my"
        PublicSettings.Instance.SQL.db_connstr = ConnectionString
        TelviMex.Basic.Daten.db.Ticket.ConnectionType = TelviMex.Basic.Daten.Database.ConnectionTypes.MySQL
        TelviMex.Basic.Daten.db.Ticket.ConnectionString = ConnectionString
        TelviMex.Core.db.Reset()
        Return folder
    End Function

    ''' <summary>
    ''' Each (name, value) pair becomes one SQL parameter; the returned Integer is what tests use as
    ''' the new row's id.
    ''' </summary>
    Public Function Insert(sql As String, ParamArray values() As (String, Object)) As Integer
        Return TelviMex.Basic.Daten.db.Ticket.Insert(sql, values.Select(Function(v) New System.Data.SqlClient.SqlParameter(v.Item1, v.Item2)).ToArray())
    End Function

    ''' <summary>A mailbox of employee 0 (global) on the local servers, archiving into a new folder.</summary>
    Public Function NewPostfach(Optional regeln As String = "") As Integer
        ' Each call makes a new archive folder, so archived and queued files of different tests
        ' never mix.
        Return Insert("Insert into Postfaecher (Bezeichnung, Emailadresse, MailArchiv, AutoImport, Regeln, Posteingang_Server, Posteingang_Port, Posteingang_Benutzer, Posteingang_Passwort, Postausgang_Server, Postausgang_Port) " &
                      "values ('Support', 'ticket@localhost', @archiv, 1, @regeln, 'localhost', 143, 'ticket', 'ticket', 'localhost', 25)",
                      ("@archiv", IO.Directory.CreateTempSubdirectory("mailarchiv").FullName), ("@regeln", regeln))
    End Function

    ''' <summary>
    ''' Opens a new IMAP session per call, opens INBOX read-only and counts messages whose subject
    ''' contains the text, so substrings of other subjects also count.
    ''' </summary>
    Public Function Count(subject As String) As Integer
        Using imap As New ImapClient()
            imap.Connect("localhost", 143, MailKit.Security.SecureSocketOptions.None)
            imap.Authenticate("ticket", "ticket")
            imap.Inbox.Open(MailKit.FolderAccess.ReadOnly)
            Return imap.Inbox.Search(SearchQuery.SubjectContains(subject)).Count
        End Using
    End Function
End Module
