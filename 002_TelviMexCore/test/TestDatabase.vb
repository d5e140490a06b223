Imports TelviMex.Basic

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Points PublicSettings (SQL art "my") and both db classes at the test database.</summary>
Public Module TestDatabase
    ''' <summary>
    ''' TICKETSYSTEM_TEST_DB replaces the local default connection string, and a ";" is appended in
    ''' both cases.
    ''' </summary>
    Public ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("TICKETSYSTEM_TEST_DB"), "Server=localhost;Database=ticketsystem_test;User ID=ticketsystem;Password=ticketsystem") & ";"

    ''' <summary>
    ''' Each call gets a fresh temporary folder for the settings and the attachment path, points
    ''' PublicSettings and db.Ticket at the same MySQL database, then calls db.Reset; the folder is
    ''' returned.
    ''' </summary>
    Public Function Use() As String
        Dim folder = IO.Directory.CreateTempSubdirectory("ticketsystem-core").FullName
        PublicSettings.Initialize(folder)
        PublicSettings.Instance.SQL.db_art = "my"
        PublicSettings.Instance.SQL.db_connstr = ConnectionString
        PublicSettings.Instance.AnhaengePfad.Pfad = IO.Path.Combine(folder, "Anhaenge")
        TelviMex.Basic.Daten.db.Ticket.ConnectionType = TelviMex.Basic.Daten.Database.ConnectionTypes.MySQL
        TelviMex.Basic.Daten.db.Ticket.ConnectionString = ConnectionString
        db.Reset()
        Return folder
    End Function
End Module
