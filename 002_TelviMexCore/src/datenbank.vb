' Runs SQL against either SQL Server or MySQL/MariaDB through one class, choosing the provider
' from art ("ms" or "my"). The public entry points SQLausführen, get_Dataset, update_Dataset and
' save_Dataset hand each call to SQLausführen_ms or SQLausführen_my (or their save counterparts).
' Each of these opens a fresh connection, decides from the command's first keyword between a
' reading fill and ExecuteNonQuery, then closes the connection again. Parameters travel through
' the private par field: the ParamArray overload stores them and the provider method consumes and
' clears them, so all calls on one instance share that field. Errors go through SqlLog to the
' eError event and SYRINEXLog. A lost connection sets KeineConnectionZumServer, after which
' SQLausführen waits about ten seconds and retries.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Threading
Imports MySqlConnector

Public Class datenbank

    ''' <summary>
    ''' Provider selector: "ms" routes to SqlClient, "my" to MySqlConnector; any other value makes
    ''' the dispatching methods skip the database and return their starting value, e.g. an empty
    ''' DataTable from SQLausführen or False from save_Dataset.
    ''' </summary>
    Public art As String = ""
    ''' <summary>
    ''' Connection string used by every dispatching method; for "my" the constructor may append a
    ''' charset setting to it.
    ''' </summary>
    Public connstr As String = ""
    ''' <summary>
    ''' Read only by insert_rtf and conn_schließen; the provider methods declare local variables
    ''' with this name that shadow it, so their connections are never stored here.
    ''' </summary>
    Public sql_conn As Object
    Public Kennung As String = ""
    ''' <summary>
    ''' Raised by SqlLog with the message followed by " Befehl:" and the command text.
    ''' </summary>
    Public Event eError(Fehler As String)
    ''' <summary>
    ''' Raised with False before each ten-second wait and with True once a retry after a wait
    ''' reached the server.
    ''' </summary>
    Public Event TimeoutToServer(ServerErreicht As Boolean)
    ''' <summary>
    ''' Set by the constructor when the server version text contains "maria" in any casing.
    ''' </summary>
    Private IstMaria As Boolean = False
    ''' <summary>
    ''' Set True by the provider methods only on a connection-level failure; reset at the start of
    ''' each SQLausführen call, and while True it silences SqlLog.
    ''' </summary>
    Public KeineConnectionZumServer As Boolean = False
    ''' <summary>
    ''' Parameters for the next provider call; set by the ParamArray overload and cleared by
    ''' whichever provider branch copies them into a command.
    ''' </summary>
    Private par() As SqlParameter

    ''' <summary>
    ''' For "my" without "charset" in the connection string, asks the server for its version once;
    ''' the answer decides whether utf8mb4 is appended and whether IstMaria is set.
    ''' </summary>
    Friend Sub New(my_art As String, my_connstr As String)
        art = my_art
        connstr = my_connstr

        If art = "my" Then
            If connstr.Contains("charset") = False Then
                ' Called directly rather than through SQLausführen, so a failure only logs, leaves
                ' my_db Nothing and keeps the connection string unchanged, with no wait or retry.
                Dim my_db As DataTable = SQLausführen_my("select version()", connstr, False)
                If my_db IsNot Nothing Then
                    Dim version As String = GetSafe.ToStr(my_db.Rows(0)(0))
                    ' Any version text without "5.1" gets the charset, e.g. "8.0.36" gains
                    ' charset=utf8mb4 while "5.1.73" does not; "10.5.1" also contains "5.1" and
                    ' keeps the string as it is. The setting is appended straight to my_connstr,
                    ' so that string needs a trailing semicolon.
                    If version.Contains("5.1") = False Then
                        connstr = my_connstr & "charset=utf8mb4;"
                    End If
                    If version.ToLower.Contains("maria") Then
                        IstMaria = True
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Nothing is raised or written while KeineConnectionZumServer is True, which is why the
    ''' provider methods set that flag before logging a connection failure.
    ''' </summary>
    Private Sub SqlLog(Fehler As String, Optional befehl As String = "")
        If KeineConnectionZumServer = False Then
            RaiseEvent eError(Fehler & " Befehl:" & befehl)
            TelviMex.Core.SYRINEXLog.Write(Fehler & " Befehl:" & befehl, Me, True)
        End If
    End Sub

    ''' <summary>
    ''' Runs a command without parameters and returns the result rows for reads, the identity or
    ''' insert-id row for writes, or Nothing after a logged error; sql_boost is only passed on to
    ''' the retry.
    ''' </summary>
    Public Function SQLausführen(befehl As String, Optional sql_boost As Boolean = False) As DataTable
        Dim start As Date = Date.Now
        Dim dt As New DataTable
        ' Reset so that a flag left over from an earlier call does not cause a wait; the provider
        ' call below may set it again.
        KeineConnectionZumServer = False

        If art = "ms" Then
            dt = SQLausführen_ms(befehl, connstr)
        ElseIf art = "my" Then
            dt = SQLausführen_my(befehl, connstr)
        End If
        ' Each lost connection leads to another wait and recursive call, so the method returns
        ' only once a call gets through; as the recursion unwinds, every waiting level raises
        ' TimeoutToServer(True), so two outages in a row give two True events.
        If KeineConnectionZumServer Then
            'Wir haben keine Connection zum Server
            'Jetzt müssen wir den Benutzer informieren und entweder warten bis wir wieder eine Connection haben
            'oder wir ein Backup fahren
            WaitForServerConnection()
            dt = SQLausführen(befehl, sql_boost)
            If Not KeineConnectionZumServer Then
                RaiseEvent TimeoutToServer(True)
            End If
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Same flow as the overload above, but the parameters reach the provider method through the
    ''' par field.
    ''' </summary>
    Public Function SQLausführen(befehl As String, ParamArray para() As SqlParameter) As DataTable
        KeineConnectionZumServer = False
        Dim dt As New DataTable
        par = para
        If par IsNot Nothing Then
            'Sonderfall DBNull.Value.. das mag er nicht, dann muss man eine andere lösung finden
            For x As Integer = 0 To par.Length - 1
                ' A parameter whose Value is Nothing counts as not supplied in ADO.NET, while
                ' DBNull.Value sends SQL NULL; the caller's SqlParameter objects are changed in
                ' place.
                If par(x).Value Is Nothing Then
                    par(x).Value = DBNull.Value
                End If
            Next
        End If


        If art = "ms" Then
            dt = SQLausführen_ms(befehl, connstr)
        ElseIf art = "my" Then
            dt = SQLausführen_my(befehl, connstr)
        End If
        If KeineConnectionZumServer Then
            'Wir haben keine Connection zum Server
            'Jetzt müssen wir den Benutzer informieren und entweder warten bis wir wieder eine Connection haben
            'oder wir ein Backup fahren
            WaitForServerConnection()
            ' para is passed again because the provider method cleared par; the DBNull replacement
            ' made above already lives in those same objects.
            dt = SQLausführen(befehl, para)
            If Not KeineConnectionZumServer Then
                RaiseEvent TimeoutToServer(True)
            End If
        End If
        ' Cleared here as well, because a provider call that fails before its parameter loop, for
        ' example on Open, leaves par set.
        par = Nothing
        Return dt
    End Function

    ''' <summary>
    ''' Blocks the calling thread in one-second sleeps until TryConnectionAt, about ten seconds; the
    ''' deadline is checked only between sleeps.
    ''' </summary>
    Private Sub WaitForServerConnection()
        RaiseEvent TimeoutToServer(False)
        TryConnectionAt = Date.Now.AddSeconds(10)
        While Date.Now < TryConnectionAt
            Thread.Sleep(1000)
        End While
    End Sub
    ''' <summary>
    ''' Deadline of the current wait; Nothing until the first wait.
    ''' </summary>
    Public TryConnectionAt As Date?
    ''' <summary>
    ''' Fills table tbl_Name of the caller's DataSet through the provider's read branch and returns
    ''' it; unlike SQLausführen there is no wait or retry, and a failure returns Nothing instead of
    ''' ds.
    ''' </summary>
    Public Function get_Dataset(befehl As String, ds As DataSet, tbl_Name As String) As DataSet

        If art = "ms" Then
            ds = SQLausführen_ms(befehl, connstr, True, ds, tbl_Name)
        ElseIf art = "my" Then
            ds = SQLausführen_my(befehl, connstr, True, ds, tbl_Name)
        End If

        Return ds
    End Function
    ''' <summary>
    ''' Same dispatch as get_Dataset with soll_updaten set, so the provider's read branch calls the
    ''' adapter's Update for tbl_Name instead of Fill.
    ''' </summary>
    Public Function update_Dataset(befehl As String, ds As DataSet, tbl_Name As String) As DataSet

        If art = "ms" Then
            ds = SQLausführen_ms(befehl, connstr, True, ds, tbl_Name, True)
        ElseIf art = "my" Then
            ds = SQLausführen_my(befehl, connstr, True, ds, tbl_Name, True)
        End If

        Return ds
    End Function

    ''' <summary>
    ''' Returns the lower-cased text after the last "where", cut before "order", with everything up
    ''' to each comma dropped. For example, "select * from t where a=1, b=2 order by a" yields " b=2
    ''' ".
    ''' </summary>
    Private Function get_spalten(befehl As String) As String
        If befehl.ToLower.Contains("where") Then
            Dim Where As String = befehl.ToLower.Remove(0, befehl.LastIndexOf("where") + 5)
            If Where.ToLower.Contains("order") Then
                Where = Where.Remove(Where.ToLower.IndexOf("order"))
            End If
            Dim spalten_vergleiche As New List(Of String)

            Do While Where.Contains(",")
                Dim spalte() As String = Where.Split("=")

                spalten_vergleiche.Add(spalte(0).Trim)
                Where = Where.Remove(0, Where.IndexOf(",") + 1)
            Loop

            Return Where.ToString
        Else
            Return ""
        End If


    End Function
    ''' <summary>
    ''' Uses its own SqlConnection and returns tb or, with ds_erstellen, the caller's DataSet; every
    ''' failure caught by the outer handlers returns Nothing. No return type is declared, so callers
    ''' receive Object.
    ''' </summary>
    Public Function SQLausführen_ms(befehl As String, connstr As String, Optional ds_erstellen As Boolean = False, Optional ds As DataSet = Nothing, Optional tbl_name As String = "", Optional soll_updaten As Boolean = False)
        Dim sql_conn As SqlClient.SqlConnection = Nothing
        Dim tb As New DataTable
        Try
            sql_conn = New SqlClient.SqlConnection(connstr)

            sql_conn.Open()
            Dim b_upper As String = befehl.ToUpper
            ' The lowercase words "true" and "false" become 1 and 0 outside string literals;
            ' literals, longer names and other casings stay as they are.
            befehl = Text.RegularExpressions.Regex.Replace(befehl, "'(?:[^']|'')*'|\btrue\b", Function(m) If(m.Value = "true", "1", m.Value))
            befehl = Text.RegularExpressions.Regex.Replace(befehl, "'(?:[^']|'')*'|\bfalse\b", Function(m) If(m.Value = "false", "0", m.Value))

            ' Trimmed so leading whitespace does not hide the first keyword from the StartsWith
            ' tests below.
            b_upper = b_upper.Trim()

            'Fehlerüberprüfung und Connectiontest
            'aktuell kein Connectiontest!!!!
            Dim stoppuhr As Stopwatch = Stopwatch.StartNew()
            stoppuhr.Start()

            ' In VB, And binds tighter than Or. A SELECT therefore counts as a read only if "INTO"
            ' appears nowhere in its upper-cased text, including inside names such as PRINTORDER.
            ' Everything else takes the ExecuteNonQuery branch. b_upper is the upper-cased text
            ' from before the true/false replacement.
            If b_upper.StartsWith("SELECT") And b_upper.IndexOf("INTO") < 0 Or b_upper.StartsWith("TRANSFORM") Or b_upper.StartsWith("SHAPE") Or b_upper.StartsWith("EXECUTE") Or
                    b_upper.StartsWith("EXEC SYS.SP_HELPINDEX") Then
                Try
                    tb = New DataTable
                    Dim da As SqlClient.SqlDataAdapter

                    ' With parameters, fresh ones are built by AddWithValue from name and value
                    ' only, so type, size and direction set on the caller's SqlParameter objects
                    ' are not carried over; par is cleared right after the copy.
                    If par Is Nothing Then
                        da = New SqlClient.SqlDataAdapter(befehl, sql_conn)
                    Else
                        da = New SqlClient.SqlDataAdapter("", sql_conn)

                        Dim cmd As New SqlCommand(befehl, sql_conn)
                        For Each p In par
                            cmd.Parameters.AddWithValue(p.ParameterName, p.Value)
                        Next

                        da = New SqlClient.SqlDataAdapter()
                        da.SelectCommand = cmd
                        par = Nothing
                    End If

                    ' ds_erstellen False fills the new table tb; otherwise tbl_name in the
                    ' caller's DataSet is filled, or its pending changes are sent with Update when
                    ' soll_updaten is set.
                    If ds_erstellen = False Then
                        da.Fill(tb)
                    Else
                        If soll_updaten = False Then
                            da.Fill(ds, tbl_name)
                        Else
                            da.Update(ds, tbl_name)
                        End If
                    End If

                    da.Dispose()
                Catch ex As Exception
                    ' Errors inside the read branch stay here: they are logged,
                    ' KeineConnectionZumServer stays False, and the method still returns tb (then
                    ' empty) or the DataSet.
                    SqlLog(ex.Message, befehl)
                End Try
            Else
                'nicht lesende Befehle
                Dim cmd As New SqlCommand(befehl, sql_conn)
                ' Same parameter copy as in the read branch, cleared straight afterwards.
                If par IsNot Nothing Then
                    For Each p In par
                        cmd.Parameters.AddWithValue(p.ParameterName, p.Value)
                    Next

                    par = Nothing
                End If

                Try
                    ' After the write, SELECT @@IDENTITY fills tb with the last identity value
                    ' created on this connection, so an INSERT returns its new key in row 0,
                    ' column 0; a command that created none yields DBNull there.
                    Dim Ergebnis As String = "Betroffene Datensätze: " & cmd.ExecuteNonQuery.ToString
                    Dim it As New SqlClient.SqlDataAdapter("SELECT @@IDENTITY", sql_conn)
                    it.Fill(tb)
                Catch ex As Exception
                    SqlLog(ex.Message, befehl)

                End Try
            End If
            sql_conn.Close()
            stoppuhr.Stop()
            ' The stopwatch starts after Open, so only commands whose run and close take over a
            ' second are printed with their time.
            If stoppuhr.ElapsedMilliseconds > 1000 Then
                Console.WriteLine(stoppuhr.ToString & " _ " & befehl)
            End If
            If ds_erstellen = False Then
                Return tb
            Else
                Return ds
            End If
        Catch ex As SqlClient.SqlException

            ' Only a connection failure (severity 20 and above) marks the server as unreachable.
            ' The flag is set before SqlLog, so this error is not logged, and SQLausführen waits
            ' and retries. Other SQL errors, such as a failed login, return Nothing to the caller.
            If ex.Class >= 20 Then
                KeineConnectionZumServer = True
                SqlLog(ex.Message, befehl)
                Return Nothing
            Else
                SqlLog(ex.Message, befehl)
                sql_conn.Close()
                Return Nothing
            End If

        Catch ex As System.IO.DirectoryNotFoundException

        Catch ex As Exception
            ' Any other error is logged and returns Nothing without setting the server flag, so
            ' SQLausführen does not retry.
            SqlLog(ex.Message, befehl)
            sql_conn.Close()

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Rewrites SQL Server syntax into MySQL form, then runs the same read/write split as
    ''' SQLausführen_ms on a MySqlConnection.
    ''' </summary>
    Public Function SQLausführen_my(befehl As String, connstr As String, Optional ds_erstellen As Boolean = False, Optional ds As DataSet = Nothing, Optional tbl_name As String = "", Optional soll_updaten As Boolean = False)
        'Ticket:22401
        befehl = befehl.Replace("[", "`")
        ' Bracket quoting becomes backtick quoting, e.g. "[Kunden Nr]" becomes "`Kunden Nr`".
        befehl = befehl.Replace("]", "`")
        ' Case-sensitive and keeps the parentheses, so "GETDATE()" becomes "CURRENT_DATE()" while
        ' "getdate()" stays unchanged.
        befehl = befehl.Replace("GETDATE", "CURRENT_DATE")

        ' All spaces are removed and the text lower-cased, so "SELECT  TOP 5" and "select top 5"
        ' both match; the match may sit anywhere, also inside a subquery.
        Dim pruefstring = befehl.Replace(" ", "")
        pruefstring = pruefstring.Trim()
        pruefstring = pruefstring.ToLower()
        ' Only a " top " in any casing followed by digits is rewritten. For example, "select top
        ' 10 * from t order by a" becomes "select  * from t order by a LIMIT 10". LIMIT is appended
        ' at the very end, so the command must not already end with a semicolon or its own LIMIT.
        If Text.RegularExpressions.Regex.IsMatch(pruefstring, "selecttop\d") Then
            'Ticket#2024072240000766 – Top durch Limit ersetzen
            Dim index As Integer = befehl.IndexOf(" top ", StringComparison.OrdinalIgnoreCase)
            ' index now points at the "p" of the first " top "; the loop skips characters until it
            ' sees a digit, then collects digits until the first non-digit.
            index = index + 3

            Dim abbrechen As Boolean = False
            Dim gefundeneZahl As Boolean = False
            Dim textZahl As String = ""

            Do Until abbrechen = True
                Dim letzterBuchstabe As String = befehl(index)
                Dim numericValue As Integer

                If Integer.TryParse(letzterBuchstabe, numericValue) Then
                    gefundeneZahl = True
                    textZahl = textZahl & befehl(index)
                Else

                    If gefundeneZahl = True Then
                        abbrechen = True
                    End If

                End If
                index += 1
            Loop
            Dim Topstr = "top " & textZahl
            Dim TOPstr2 = "Top " & textZahl
            befehl = befehl.Replace(Topstr, "", StringComparison.OrdinalIgnoreCase)
            befehl = befehl.Replace(TOPstr2, "")

            befehl = befehl & " LIMIT " & textZahl

        End If


        Dim sql_conn As MySqlConnection = Nothing
        Dim tb As New DataTable
        Try
            sql_conn = New MySqlConnection(connstr)
            sql_conn.Open()
            Dim b_upper As String = befehl.ToUpper

            b_upper = b_upper.Trim()

            'Fehlerüberprüfung und Connectiontest
            'aktuell kein Connectiontest!!!!
            If b_upper.StartsWith("SELECT") And b_upper.IndexOf("INTO") < 0 Or b_upper.StartsWith("TRANSFORM") Or b_upper.StartsWith("SHAPE") Or b_upper.StartsWith("CALL SYRINEX_") Or b_upper.StartsWith("SHOW INDEX FROM") Or b_upper.StartsWith("SHOW PROCEDURE ") Then
                Try
                    Dim da As New MySqlDataAdapter
                    If par Is Nothing Then
                        da = New MySqlDataAdapter(befehl, sql_conn)
                        da.SelectCommand = New MySqlCommand(befehl, sql_conn)
                    Else
                        da = New MySqlDataAdapter("", sql_conn)

                        Dim cmd As New MySqlCommand(befehl, sql_conn)
                        For Each p In par
                            ' A missing "@" is added, e.g. "id" becomes "@id"; this renames the
                            ' caller's SqlParameter itself, so a retry or later reuse sees the
                            ' prefixed name.
                            If p.ParameterName.StartsWith("@") = False Then
                                p.ParameterName = "@" & p.ParameterName
                            End If
                            cmd.Parameters.AddWithValue(p.ParameterName, p.Value)
                        Next

                        da = New MySqlDataAdapter()
                        da.SelectCommand = cmd
                        par = Nothing
                    End If
                    tb = New DataTable

                    If ds_erstellen = False Then
                        da.Fill(tb)
                    Else
                        If soll_updaten = False Then
                            da.Fill(ds, tbl_name)
                        Else
                            da.Update(ds, tbl_name)
                        End If
                    End If

                    da.Dispose()
                Catch ex As MySqlException
                    SqlLog(ex.Message, befehl)

                    Console.WriteLine("Error: " & ex.ToString)
                Finally
                    ' Closes the connection on every path out of the read branch, before the Close
                    ' further down.
                    sql_conn.Close()
                End Try

            Else
                'nicht lesende Befehle
                Dim cmd As New MySqlCommand(befehl, sql_conn)
                If par IsNot Nothing Then
                    For Each p In par
                        If p.ParameterName.StartsWith("@") = False Then
                            p.ParameterName = "@" & p.ParameterName
                        End If
                        cmd.Parameters.AddWithValue(p.ParameterName, p.Value)
                    Next

                    par = Nothing
                End If
                Try
                    Dim Ergebnis As String = "Betroffene Datensätze: " & cmd.ExecuteNonQuery.ToString

                    ' LAST_INSERT_ID() gives the first auto-increment value from the most recent
                    ' insert on this connection, or 0 if there has been none.
                    Dim it As New MySqlDataAdapter("SELECT LAST_INSERT_ID()", sql_conn)
                    it.Fill(tb)
                Catch ex As Exception
                    SqlLog(ex.Message, befehl)

                End Try
            End If

            sql_conn.Close()

            If ds_erstellen = False Then
                Return tb
            Else
                Return ds
            End If
        Catch ex As MySqlException

            ' Connection-level failures are told apart by this ErrorCode alone; as in the SQL
            ' Server path, the flag is set before SqlLog, so the message is not logged and
            ' SQLausführen retries.
            If ex.ErrorCode = -2147467259 Then
                KeineConnectionZumServer = True
                SqlLog(ex.Message, befehl)
                Return Nothing
            Else
                SqlLog(ex.Message, befehl)
                sql_conn.Close()
                Return Nothing
            End If
        Catch ex As Exception
            SqlLog(ex.Message, befehl)
            sql_conn.Close()
            Return Nothing
        End Try
    End Function

    Public Function ClearText(strIn As String) As String
        Return (strIn)
    End Function
    ''' <summary>
    ''' Writes back each table of ds, pairing table x with the select text befehl(x), so befehl
    ''' needs at least as many entries as ds has tables; returns True only after every table was
    ''' written.
    ''' </summary>
    Public Function save_Dataset(befehl As String(), ds As DataSet) As Boolean
        Dim erg As Boolean
        If art = "ms" Then
            erg = save_dataset_ms(ds, befehl, connstr)
        ElseIf art = "my" Then
            erg = save_dataset_my(ds, befehl, connstr)
        End If
        Return erg
    End Function


    Private Function save_dataset_ms(ds As DataSet, befehl As String(), connstr As String) As Boolean
        Dim erg As Boolean = False

        ' Opened outside the Try, so a failing Open throws to the caller instead of returning
        ' False.
        Dim sql_conn As New SqlClient.SqlConnection(connstr)
        sql_conn.Open()

        Try
            For x As Integer = 0 To ds.Tables.Count - 1
                Dim da As New SqlClient.SqlDataAdapter(befehl(x), sql_conn)
                ' SetAllValues False makes generated UPDATEs set only changed columns;
                ' OverwriteChanges matches rows on the primary key alone, so the select text must
                ' return that key and concurrent edits are overwritten rather than reported.
                Dim sql_build As New SqlClient.SqlCommandBuilder
                sql_build.DataAdapter = da
                sql_build.SetAllValues = False
                sql_build.ConflictOption = ConflictOption.OverwriteChanges
                sql_build.GetUpdateCommand()

                ' Nothing spans the loop as a transaction, so tables written before a failing one
                ' stay written while the method returns False.
                da.Update(ds.Tables(x))
                da.Dispose()
            Next
            sql_conn.Close()
            erg = True
        Catch ex As Exception
            SqlLog(ex.Message, befehl(0))
            sql_conn.Close()
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Same steps as save_dataset_ms with MySqlConnector types.
    ''' </summary>
    Private Function save_dataset_my(ds As DataSet, befehl As String(), connstr As String) As Boolean
        Dim erg As Boolean = False

        Dim sql_conn As New MySqlConnection(connstr)
        sql_conn.Open()

        Try
            For x As Integer = 0 To ds.Tables.Count - 1
                Dim strbefehl As String = befehl(x)

                Dim da As New MySqlDataAdapter(strbefehl, sql_conn)
                Dim sql_build As New MySqlCommandBuilder
                sql_build.DataAdapter = da
                sql_build.SetAllValues = False
                sql_build.ConflictOption = ConflictOption.OverwriteChanges
                sql_build.GetUpdateCommand()

                da.Update(ds.Tables(x))
                da.Dispose()
            Next
            sql_conn.Close()
            erg = True
        Catch ex As Exception
            SqlLog(ex.Message, befehl(0))
            sql_conn.Close()
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Returns True when the connection opens and, if sql_befehl is given, that query fills without
    ''' error; failures are not logged, only reported as False.
    ''' </summary>
    Public Function ms_test(connstr As String, Optional sql_befehl As String = "") As Boolean

        'Als sub testet er nur die Connection zur DB, mit function kann man auch
        'Beschränken welche Datenbanken man will.
        Dim sql_conn As New SqlClient.SqlConnection(connstr)
        Dim da As SqlClient.SqlDataAdapter
        Dim table1 As DataTable
        Dim erg As Boolean = False
        Try
            sql_conn.Open()


            If sql_befehl <> "" Then
                Dim sql_do As String = sql_befehl
                da = New SqlClient.SqlDataAdapter(sql_do, sql_conn)
                table1 = New DataTable
                da.Fill(table1)
            End If

            sql_conn.Close()
            erg = True
        Catch ex As Exception
            sql_conn.Close()
        End Try

        Return erg
    End Function
    ''' <summary>
    ''' MySQL counterpart of ms_test with the same True/False rule.
    ''' </summary>
    Public Function my_test(connstr As String, Optional sql_befehl As String = "") As Boolean

        'Als sub testet er nur die Connection zur DB, mit function kann man auch
        'Beschränken welche Datenbanken man will.
        Dim sql_conn As New MySqlConnection(connstr)
        Dim da As MySqlDataAdapter
        Dim table1 As DataTable
        Dim erg As Boolean = False
        Try
            sql_conn.Open()


            If sql_befehl <> "" Then
                Dim sql_do As String = sql_befehl
                da = New MySqlDataAdapter(sql_do, sql_conn)
                table1 = New DataTable
                da.Fill(table1)
            End If

            sql_conn.Close()
            erg = True
        Catch ex As Exception
            sql_conn.Close()
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Lists names from sysdatabases with dbid above 4; on failure the error is logged and the
    ''' empty table is returned.
    ''' </summary>
    Public Function ms_databases(connstr As String) As DataTable
        Dim table1 As New DataTable
        Dim erg As Boolean = False
        Try
            Dim sql_conn As New SqlClient.SqlConnection(connstr)

            sql_conn.Open()

            Dim da As New SqlClient.SqlDataAdapter("select name from sysdatabases where dbid > 4", sql_conn)
            table1 = New DataTable
            da.Fill(table1)
            erg = True

        Catch ex As Exception
            SqlLog(ex.Message)
        End Try
        Return table1

    End Function
    ''' <summary>
    ''' One row per database visible to the login; on failure logs and returns an empty table.
    ''' </summary>
    Public Function my_databases(connstr As String) As DataTable
        Dim table1 As New DataTable
        Dim erg As Boolean = False

        Dim sql_conn As New MySqlConnection(connstr)
        Try
            sql_conn.Open()
            Dim da As New MySqlDataAdapter("show databases", sql_conn)
            table1 = New DataTable
            da.Fill(table1)

            sql_conn.Close()
            erg = True
        Catch ex As Exception
            SqlLog(ex.Message)
            sql_conn.Close()

        End Try
        Return table1

    End Function


    ''' <summary>
    ''' Inserts when sql_where is empty, otherwise updates the rows it selects. For "my" every
    ''' branch of the type and state checks calls SQLausführen_my_rtf with the same arguments. The
    ''' returned table is the empty one created here.
    ''' </summary>
    Public Function insert_rtf(tabelle As String, sql_where As String, felder As String(), rtf_texte() As Object) As DataTable
        Dim table1 As New DataTable

        'Dieser Funktion kann man die einzelnen Felder mit rtf_texte übergeben.
        'Er checkt ob er updaten oder einen neuen Datensatz anlegen soll, basis ist das Feld sql_where
        'Das muss im Format "where soundso = '1234'" sein.
        If art = "ms" Then
            SQLausführen_ms_rtf(tabelle, sql_where, felder, rtf_texte, connstr)
        ElseIf art = "my" Then
            Dim db_art As String = sql_conn.GetType.ToString
            If db_art <> "System.Object" Then
                Dim my_sql_conn As MySqlConnection
                my_sql_conn = TryCast(sql_conn, MySqlConnection)
                If my_sql_conn.State = ConnectionState.Open Then
                    SQLausführen_my_rtf(tabelle, sql_where, felder, rtf_texte, connstr)
                Else
                    SQLausführen_my_rtf(tabelle, sql_where, felder, rtf_texte, connstr)
                End If
            Else
                SQLausführen_my_rtf(tabelle, sql_where, felder, rtf_texte, connstr)
            End If
        End If

        Try
            ' Errors while closing the shared field are dropped.
            conn_schließen()
        Catch ex As Exception

        End Try
        Return table1
    End Function
    Public Sub SQLausführen_ms_rtf(tabelle As String, sql_where As String, felder As String(), rtf_texte() As Object, connstr As String)
        'Diese Routine ist die Operative, hier wird die Query zusammengebaut
        Dim sql_conn As New SqlClient.SqlConnection(connstr)

        Try
            sql_conn = New SqlClient.SqlConnection(connstr)
            sql_conn.Open()

            If sql_where = "" Then
                'Kein Where, wir gehen also davon aus das es ein Insert into werden soll
                Dim sql_befehl As String = "Insert Into " & tabelle & " ("
                For x = 0 To felder.Length - 1
                    sql_befehl = sql_befehl & felder(x) & ","
                Next
                sql_befehl = sql_befehl.Remove(sql_befehl.Length - 1)
                sql_befehl = sql_befehl & ") VALUES ("
                For x = 0 To felder.Length - 1
                    sql_befehl = sql_befehl & "@" & felder(x) & ","
                Next
                sql_befehl = sql_befehl.Remove(sql_befehl.Length - 1)
                sql_befehl = sql_befehl & ")"

                Dim sql_insert As New SqlClient.SqlCommand(sql_befehl, sql_conn)

                With sql_insert
                    For x = 0 To felder.Length - 1
                        .Parameters.AddWithValue("@" & felder(x), rtf_texte(x))
                    Next
                    .ExecuteNonQuery()
                End With

            Else
                'Ein Where wurde übergeben, wir gehen davon aus das es ein Update wird
                Dim sql_befehl As String = "Update " & tabelle & " set "
                For x = 0 To felder.Length - 1
                    sql_befehl = sql_befehl & felder(x) & "=@" & felder(x) & ","
                Next
                sql_befehl = sql_befehl.Remove(sql_befehl.Length - 1)
                sql_befehl = sql_befehl & " " & sql_where
                Dim sql_update As New SqlClient.SqlCommand(sql_befehl, sql_conn)
                ' An update runs only when the first value is not Nothing, and that value's type
                ' decides for all fields: System.Drawing values are all treated as images and
                ' stored as bytes.
                If rtf_texte(0) IsNot Nothing Then
                    Dim art As String = rtf_texte(0).GetType.ToString
                    If art.StartsWith("System.Drawing") Then
                        'Bei Image hat man das Problem das es Datentypabhängig ist, check ich grad nicht, also
                        'halt per Try Catch
                        With sql_update

                            For x = 0 To felder.Length - 1
                                Dim image1 As System.Drawing.Image = rtf_texte(x)

                                Dim stream As New System.IO.MemoryStream
                                ' RawFormat keeps each image's own encoding, so the bytes match
                                ' the format it was loaded from.
                                image1.Save(stream, image1.RawFormat)
                                Dim myByteArray As Byte() = stream.ToArray
                                .Parameters.AddWithValue("@" & felder(x), myByteArray)
                            Next
                            .ExecuteNonQuery()
                        End With

                    Else
                        With sql_update
                            For x = 0 To felder.Length - 1
                                .Parameters.AddWithValue("@" & felder(x), rtf_texte(x))
                            Next
                            .ExecuteNonQuery()
                        End With

                    End If

                End If
            End If

        Catch ex As Exception
        Finally
            ' Reached after the empty Catch as well, so callers cannot tell whether the write
            ' happened; the connection is closed and disposed in every case.
            sql_conn.Close()
            sql_conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Same statement building as SQLausführen_ms_rtf, but with no Nothing check, no image
    ''' conversion and no Catch, so errors reach the caller after Finally closes the connection.
    ''' </summary>
    Public Sub SQLausführen_my_rtf(tabelle As String, sql_where As String, felder As String(), rtf_texte() As Object, connstr As String)
        'Diese Routine ist die Operative, hier wird die Query zusammengebaut
        Dim sql_conn As New MySqlConnection(connstr)

        Try
            sql_conn = New MySqlConnection(connstr)
            sql_conn.Open()

            If sql_where = "" Then
                'Kein Where, wir gehen also davon aus das es ein Insert into werden soll
                Dim sql_befehl As String = "Insert Into " & tabelle & " ("
                For x = 0 To felder.Length - 1
                    sql_befehl = sql_befehl & felder(x) & ","
                Next
                sql_befehl = sql_befehl.Remove(sql_befehl.Length - 1)
                sql_befehl = sql_befehl & ") VALUES ("
                For x = 0 To felder.Length - 1
                    sql_befehl = sql_befehl & "@" & felder(x) & ","
                Next
                sql_befehl = sql_befehl.Remove(sql_befehl.Length - 1)
                sql_befehl = sql_befehl & ")"

                Dim sql_insert As New MySqlCommand(sql_befehl, sql_conn)

                With sql_insert
                    For x = 0 To felder.Length - 1
                        .Parameters.AddWithValue("@" & felder(x), rtf_texte(x))
                    Next
                    .ExecuteNonQuery()
                End With

            Else
                'Ein Where wurde übergeben, wir gehen davon aus das es ein Update wird
                Dim sql_befehl As String = "Update " & tabelle & " set "
                For x = 0 To felder.Length - 1
                    sql_befehl = sql_befehl & felder(x) & "=@" & felder(x) & ","
                Next
                sql_befehl = sql_befehl.Remove(sql_befehl.Length - 1)
                sql_befehl = sql_befehl & " " & sql_where
                Dim sql_update As New MySqlCommand(sql_befehl, sql_conn)
                With sql_update
                    For x = 0 To felder.Length - 1
                        .Parameters.AddWithValue("@" & felder(x), rtf_texte(x))
                    Next
                    .ExecuteNonQuery()
                End With

            End If


        Finally
            sql_conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Closes the sql_conn field when it holds an open connection; a field whose type does not
    ''' match art fails the conversion, and the empty Catch drops that error.
    ''' </summary>
    Public Sub conn_schließen()
        If sql_conn IsNot Nothing Then
            Try
                If art = "ms" Then
                    Dim c As SqlClient.SqlConnection = sql_conn

                    If c.State = ConnectionState.Open Then
                        c.Close()
                    End If
                ElseIf art = "my" Then
                    Dim c As MySqlConnection = sql_conn

                    If c.State = ConnectionState.Open Then
                        c.Close()
                    End If

                End If
            Catch ex As Exception

            End Try

        End If
    End Sub
End Class
