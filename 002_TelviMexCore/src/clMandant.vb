''' <summary>
''' Klasse mit allen Funktionen für Mandanten
''' </summary>
Public Class clMandant
    ''' <summary>
    ''' Funktion zum Laden des Mandanten
    ''' </summary>
    ''' <returns></returns>
    Public Function LoadMandant() As Models.clTemplateMandant
        ' LoadMandant reads the whole Mandant table but uses only the first row, so the table is
        ' treated as holding a single company record.
        Dim dt As DataTable
        'Prüfen ob Mandant in der DB vorhanden ist
        dt = db.Ticket.SQLausführen($"Select * from Mandant")
        ' The object is created before the row check, so callers always get an instance back:
        ' either filled from the database or filled with placeholder values.
        Dim mandant As Models.clTemplateMandant = New Models.clTemplateMandant
        'Wenn Mandant vorhanden ist
        If dt.Rows.Count > 0 Then
            mandant.Firma = GetSafe.ToStr(dt.Rows(0)("Firma"))
            mandant.Strasse = GetSafe.ToStr(dt.Rows(0)("Strasse"))
            mandant.PLZ = GetSafe.ToStr(dt.Rows(0)("PLZ"))
            mandant.Ort = GetSafe.ToStr(dt.Rows(0)("Ort"))
            mandant.Land = GetSafe.ToStr(dt.Rows(0)("Land"))
            mandant.Bild = GetSafe.ToStr(dt.Rows(0)("Bild"))

            'Skypeelement
            mandant.Telefon = GetSafe.ToStr(dt.Rows(0)("Telefon"))
            mandant.Email = GetSafe.ToStr(dt.Rows(0)("Email"))
            mandant.URL = GetSafe.ToStr(dt.Rows(0)("URL"))
        Else 'setzen von Defaultwerten
            ' With an empty table, each text field gets its own column name as a placeholder and
            ' Bild stays empty, so a form has something to show before the first save.
            mandant.Firma = "Firma"
            mandant.Strasse = "Strasse"
            mandant.PLZ = "PLZ"
            mandant.Ort = "Ort"
            mandant.Land = "Land"
            mandant.Bild = ""
            'Skypeelement
            mandant.Telefon = "Telefon"
            mandant.Email = "Email"
            mandant.URL = "URL"
        End If
        Return mandant
    End Function

    ''' <summary>
    ''' SaveMandant writes the given values as the single company record, reading the table first to
    ''' choose between UPDATE and INSERT so that repeated saves keep one row instead of adding more.
    ''' </summary>
    Public Sub SaveMandant(mandant As Models.clTemplateMandant)
        Dim dt As DataTable
        'Prüfen ob Mandant in der DB vorhanden ist
        dt = db.Ticket.SQLausführen($"Select * from Mandant")
        Dim query = ""
        If dt.Rows.Count > 0 Then 'Update
            ' The UPDATE has no WHERE clause, so it sets every row of Mandant; with the one-row
            ' layout LoadMandant expects, that row is the single record.
            query = "UPDATE Mandant SET Firma=@Firma, Strasse=@Strasse, PLZ=@PLZ, Ort=@Ort, Land=@Land, Bild=@Bild, Telefon=@Telefon, Email=@Email, URL=@URL"
        Else
            query = "INSERT INTO Mandant (Firma, Strasse, PLZ, Ort, Land, Bild, Telefon, Email, URL) VALUES (@Firma, @Strasse, @PLZ, @Ort, @Land, @Bild, @Telefon, @Email, @URL)"
        End If
        ' Both statements use the same nine named parameters, so this one array serves whichever
        ' branch was chosen.
        Dim param() As SqlClient.SqlParameter = {New SqlClient.SqlParameter("@Firma", mandant.Firma),
                                                 New SqlClient.SqlParameter("@Strasse", mandant.Strasse),
                                                 New SqlClient.SqlParameter("@PLZ", mandant.PLZ),
                                                 New SqlClient.SqlParameter("@Ort", mandant.Ort),
                                                 New SqlClient.SqlParameter("@Land", mandant.Land),
                                                 New SqlClient.SqlParameter("@Bild", mandant.Bild),
                                                 New SqlClient.SqlParameter("@Telefon", mandant.Telefon),
                                                 New SqlClient.SqlParameter("@Email", mandant.Email),
                                                 New SqlClient.SqlParameter("@URL", mandant.URL)}
        db.Ticket.SQLausführen(query, param)

    End Sub


End Class
