' Copies an address and its contact persons from an external database (db.Fremd) into the ticket
' database (db.Ticket), linking records through Fremd_ID. adresse_uebernehmen decides which
' external address to sync. adresse_aktualisieren finds or creates the internal address row and
' overwrites its matching columns. RefreshAnsprechpartner then inserts, updates and deletes
' contacts to mirror the external list. Each step appends a message to loStatus as a trace.
Imports TelviMex.Basic.MySQL


Public Class cl_AdressenSync
      ''' <summary>
      ''' Never cleared, so messages accumulate across calls on the same instance.
      ''' </summary>
      Public loStatus As New List(Of String)
      Function adresse_uebernehmen(ByVal adresse_fremd As String, Optional ByVal adresse_intern As String = "") As String
        loStatus.Add(String.Format("Start {0}  {1}", adresse_fremd, adresse_intern))

        ' An external ID of "0" skips all syncing and returns the internal ID as passed.
        If adresse_fremd = "0" Then Return adresse_intern


        ' Without an internal ID the external one is synced directly; with one, the Fremd_ID
        ' stored on that internal row replaces adresse_fremd.
        If adresse_intern = "" Then
            adresse_intern = adresse_aktualisieren(adresse_fremd)
        Else
            ' Non-numeric internal IDs are returned untouched before they would be concatenated
            ' into SQL.
            If Not IstZahl(adresse_intern) Then Return adresse_intern
            Dim dt As DataTable = db.Ticket.SQLausführen("Select Fremd_ID from adressen where ID =" & adresse_intern)
            If dt.Rows.Count > 0 Then
                adresse_fremd = dt(0)("Fremd_ID").ToString
                ' The first call only decides whether the sync applies: an empty result keeps the
                ' original internal ID, otherwise the sync runs again and its ID is used.
                Dim a As String = adresse_aktualisieren(adresse_fremd)
                If a = "" Then
                    Return adresse_intern
                Else
                    adresse_intern = adresse_aktualisieren(adresse_fremd)
                End If
            End If

        End If

        ' Contacts are refreshed only when an internal address ID exists.
        If adresse_intern <> "" Then
            RefreshAnsprechpartner(adresse_fremd, adresse_intern)
        End If

        Return adresse_intern
    End Function
    Private Function adresse_aktualisieren(ByVal adresse_fremd As String) As String
        loStatus.Add("adresse_aktualisieren")
        ' Aliases make the external column names equal the internal ones for the name-based copy
        ' below. WavMinuten sums inc_Min over non-cancelled, non-deactivated orders with Art 12
        ' for this address whose Start–Ende range contains the current time; a missing start or
        ' end counts as open.
        Dim strSQL As String = "Select Adresse as Fremd_ID, Mandant,Art,Nummer,Suchbegriff,Anrede,Firma1,Firma2,Name,Vorname,Titel, Strasse,Land,Plz,Ort,[Plz-Postfach] as Plz_Postfach, Postfach, Telefon,Telefon2,Telefax,Handy,Bild1, [E-Mail] as EMail,Internet,(Select Sum(inc_Min) from Auftrag where Art = 12 and storniert=0 and (Start < @Datum or start is null) and (ende > @Datum or ende is null) and (Deaktiviert = 0 or Deaktiviert is null) and Adresse1 = @Adresse)  as WavMinuten from adressen where Adresse=@Adresse"
        Dim dt_fremd_daten As DataTable = db.Fremd.SQLausführen(strSQL, {New SqlClient.SqlParameter With {.ParameterName = "@Datum", .Value = DateTime.Now}, New SqlClient.SqlParameter With {.ParameterName = "@Adresse", .Value = adresse_fremd}})
        loStatus.Add("adresse_aktualisieren:dt_fremd_daten" & dt_fremd_daten.Rows.Count.ToString)

        ' An empty result tells the caller that nothing was synced.
        If dt_fremd_daten.Rows.Count = 0 OrElse Not IstZahl(adresse_fremd) Then
            Return ""
        End If

        Dim Zielwert As String = ""
        ' Find-or-create: a missing internal row is inserted with only Fremd_ID, then re-read to
        ' obtain its generated ID.
        Dim dt As DataTable = db.Ticket.SQLausführen("Select * from adressen where Fremd_ID =" & adresse_fremd)
        If dt.Rows.Count > 0 Then
            Zielwert = dt.Rows(0)("ID")
        Else
            db.Ticket.SQLausführen("Insert into adressen (Fremd_ID) VALUES (" & adresse_fremd & ")")
            dt = db.Ticket.SQLausführen("Select * from adressen where Fremd_ID =" & adresse_fremd)
            Zielwert = dt.Rows(0)("ID")
        End If

        Dim strSQL_ziel As String = "Select ID,Fremd_ID, Mandant,Art,Nummer,Suchbegriff,Anrede,Firma1,Firma2,Name,Vorname,Titel, Strasse,Land,Plz,Ort, Plz_Postfach, Postfach, Telefon,Telefon2,Telefax,Handy,Bild1, EMail,Internet,WavMinuten from adressen where ID=" & Zielwert
        Dim ds As New DataSet
        db.Ticket.get_Dataset(strSQL_ziel, ds, "Adressen")
        ' Copies by column name: each target column takes the value of the external column with
        ' the same name. Target columns with no counterpart, such as ID, keep their value.
        For i4 = 0 To ds.Tables(0).Columns.Count - 1

            For i6 As Integer = 0 To dt_fremd_daten.Columns.Count - 1
                Dim spalte As String = ds.Tables(0).Columns(i4).ColumnName
                Dim spalte_fremd As String = dt_fremd_daten.Columns(i6).ColumnName
                If spalte = spalte_fremd Then
                    ds.Tables(0).Rows(0)(i4) = dt_fremd_daten.Rows(0)(i6)

                    Exit For
                End If
            Next
        Next
        loStatus.Add("adresse_aktualisieren startSave")
        ' The same select statement is passed so the changed row can be written back.
        db.Ticket.save_Dataset({strSQL_ziel}, ds)

        Return Zielwert
    End Function
    Private Shared Function IstZahl(ByVal wert As String) As Boolean
        Dim zahl As Long
        Return Long.TryParse(wert, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, zahl)
    End Function
    ''' <summary>
    ''' External Zaehler values map to internal Fremd_ID values.
    ''' </summary>
    Private Sub RefreshAnsprechpartner(ByVal adresse_extern As String, ByVal adresse_intern As String)
        Dim dt_fremd_kontakte As DataTable = db.Fremd.SQLausführen("Select * from Ansprechpartner where Adresse=@Adresse", {New SqlClient.SqlParameter With {.ParameterName = "@Adresse", .Value = adresse_extern}})
        Dim dt_intern_kontakte As DataTable = db.Ticket.SQLausführen("Select ID,Fremd_ID from Ansprechpartner where Adresse=" & adresse_intern)
        loStatus.Add("RefreshAnsprechpartner")

        For Each row As DataRow In dt_fremd_kontakte.Rows
            Dim Id As Integer = 0
            For Each row_intern As DataRow In dt_intern_kontakte.Rows
                ' Linear search for the internal contact whose Fremd_ID equals the external
                ' Zaehler; Id stays 0 when none exists yet.
                If CInt(row("Zaehler")) = CInt(row_intern("Fremd_ID")) Then
                    Id = CInt(row_intern("ID"))
                    Exit For
                End If
            Next
            If Id = 0 Then
                ' Single quotes in text values are doubled so they stay inside SQL string
                ' literals.
                db.Ticket.SQLausführen($"Insert Into ansprechpartner (Fremd_ID,adresse,Anrede,Vorname,Name,Telefon,Handy,EMail,Abteilung) VALUES ({row("Zaehler")},{adresse_intern},'{row("Anrede").ToString.Replace("'", "''")}','{row("Vorname").ToString.Replace("'", "''")}','{row("Name").ToString.Replace("'", "''")}','{row("Telefon").ToString.Replace("'", "''")}','{row("Handy").ToString.Replace("'", "''")}','{row("EMail").ToString.Replace("'", "''")}','{row("Abteilung").ToString.Replace("'", "''")}')")
            Else
                ' Matches on Fremd_ID alone and reassigns the contact to this internal address.
                db.Ticket.SQLausführen($"Update ansprechpartner set adresse={adresse_intern},Anrede='{row("Anrede").ToString.Replace("'", "''")}',Vorname='{row("Vorname").ToString.Replace("'", "''")}',Name='{row("Name").ToString.Replace("'", "''")}',Telefon='{row("Telefon").ToString.Replace("'", "''")}',Handy='{row("Handy").ToString.Replace("'", "''")}',EMail='{row("EMail").ToString.Replace("'", "''")}',Abteilung='{row("Abteilung").ToString.Replace("'", "''")}' Where Fremd_ID={row("Zaehler")}")
            End If
        Next

        ' Internal contacts of this address whose Fremd_ID is missing externally are deleted. With
        ' no external contacts at all, every internal contact of the address is removed.
        Dim dt As DataTable = db.Fremd.SQLausführen("Select Zaehler from Ansprechpartner where Adresse=@Adresse", {New SqlClient.SqlParameter With {.ParameterName = "@Adresse", .Value = adresse_extern}})
        If dt.Rows.Count = 0 Then
            db.Ticket.SQLausführen("Delete from Ansprechpartner where Adresse=" & adresse_intern)
        Else

            Dim strTrenner As String = ","
            ' Builds the NOT IN list; for example, Zaehler values 3 and 7 give "3,7".
            Dim strZahlen As String = String.Join(strTrenner, dt.AsEnumerable().Select(Function(row) row.Field(Of Integer)("Zaehler")).ToArray())
            db.Ticket.SQLausführen(
                 "Delete from Ansprechpartner where Fremd_ID Not In (" & strZahlen & ") and Adresse=" & adresse_intern)
        End If

    End Sub
End Class
