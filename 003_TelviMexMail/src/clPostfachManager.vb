Imports System.Xml.Serialization
Imports TelviMex.Core

''' <summary>
''' Mailboxes from the table Postfaecher, with their folders (Emailordner) and folder filters
''' (Emailordner_Filter). The rules are stored as XML in the column Regeln. The receiver is chosen
''' by SetInterface.
''' </summary>
Public Class clPostfachManager

    ''' <summary>
    ''' This is set by SetInterface, which VerbindungTesten calls before each use.
    ''' </summary>
    Public Property SYRINEXMailReceiver As iSYRINEXMailReceiver

    ''' <summary>Returns Nothing when no mailbox has this ID.</summary>
    Public Function GetPostfach(ID As Integer) As cl_Mail_Postfach
        ' An unknown ID gives Nothing rather than an exception, and clOrdnerVerwaltung reads the
        ' result with ?. for that reason.
        Dim dt As DataTable = db.Ticket.SQLausführen("Select * from Postfaecher where ID=@ID", {New SqlClient.SqlParameter("@ID", ID)})
        If dt.Rows.Count = 0 Then Return Nothing
        Return ToPostfach(dt.Rows(0))
    End Function

    ''' <summary>
    ''' The mailboxes of an employee; with AuchGlobale also those of no employee. A PostfachID
    ''' above 0 limits the list to that mailbox.
    ''' </summary>
    Public Function GetAllAccounts(Mitarbeiter As Integer, Optional AuchGlobale As Boolean = False, Optional PostfachID As Integer = 0) As cl_Mail_Postfach()
        ' The parentheses keep the "or" inside, so a PostfachID also limits the global mailboxes.
        ' For example, AuchGlobale with PostfachID 2 gives "(Mitarbeiter=@Mitarbeiter or
        ' Mitarbeiter is null or Mitarbeiter=0) and ID=@ID".
        Dim strSQL As String = "Select * from Postfaecher where (Mitarbeiter=@Mitarbeiter"
        If AuchGlobale Then strSQL &= " or Mitarbeiter is null or Mitarbeiter=0"
        strSQL &= ")"
        If PostfachID > 0 Then strSQL &= " and ID=@ID"
        ' @ID is always passed, even when the SQL does not use it.
        Dim dt As DataTable = db.Ticket.SQLausführen(strSQL & " order by Bezeichnung", {New SqlClient.SqlParameter("@Mitarbeiter", Mitarbeiter), New SqlClient.SqlParameter("@ID", PostfachID)})
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) ToPostfach(r)).ToArray
    End Function

    ''' <summary>
    ''' Writes the whole array as XML, the same format ToPostfach reads back from Regeln.
    ''' </summary>
    Public Function GetRegelnAsXML(Regeln As clRegel()) As String
        Dim xs As New XmlSerializer(GetType(clRegel()))
        Using sw As New IO.StringWriter
            xs.Serialize(sw, Regeln)
            Return sw.ToString
        End Using
    End Function

    Public Function VerbindungTesten(Postfach As cl_Mail_Postfach) As Boolean
        SetInterface(Postfach)
        Return SYRINEXMailReceiver.VerbindungTesten(Postfach)
    End Function

    ''' <summary>Receiving runs through MailKit (cl_MailIMAPV2).</summary>
    Public Sub SetInterface(Postfach As cl_Mail_Postfach)
        ' Each call replaces the receiver with a new cl_MailIMAPV2, whatever the mailbox.
        SYRINEXMailReceiver = New cl_MailIMAPV2
    End Sub

    ''' <summary>
    ''' Builds the mailbox from one Postfaecher row, then fills in its server settings, rules and
    ''' folders; the folder and filter queries run on every call.
    ''' </summary>
    Private Function ToPostfach(r As DataRow) As cl_Mail_Postfach
        Dim p As New cl_Mail_Postfach With {
            .ID = GetValueInteger(r("ID"), 0),
            .Bezeichnung = GetValueString(r("Bezeichnung"), ""),
            .Emailadresse = GetValueString(r("Emailadresse"), ""),
            .StandardEmailvorlage = GetValueInteger(r("StandardEmailvorlage"), 0),
            .PosteingangProtokoll = CType(GetValueInteger(r("PosteingangProtokoll"), 0), cl_Mail_Postfach.MailVerbindungsProtokoll),
            .MailArchiv = GetValueString(r("MailArchiv"), ""),
            .AutoImport = GetValueBoolean(r("AutoImport"), False),
            .AutoImport_Gruppen = ToIntegers(r("AutoImport_Gruppen")),
            .AutoImport_Mitarbeiter = ToIntegers(r("AutoImport_Mitarbeiter")),
            .AutoResponseSenden = GetValueBoolean(r("AutoResponseSenden"), False),
            .AutoResponseVorlageID = GetValueInteger(r("AutoResponseVorlageID"), 0),
            .TLS12 = GetValueBoolean(r("TLS12"), False),
            .TicketDefaultArt = GetValueInteger(r("TicketDefaultArt"), 0),
            .OAUTH2_ClientID = GetValueString(r("OAUTH2_ClientID"), ""),
            .OAUTH2_TenantID = GetValueString(r("OAUTH2_TenantID"), "")}
        ' The same six columns exist for each direction, named by prefix, e.g.
        ' "Posteingang_Server" and "Postausgang_Port".
        For Each s In {(p.Posteingang, "Posteingang_"), (p.Postausgang, "Postausgang_")}
            s.Item1.Server = GetValueString(r(s.Item2 & "Server"), "")
            s.Item1.Port = GetValueInteger(r(s.Item2 & "Port"), 0)
            s.Item1.Benutzer = GetValueString(r(s.Item2 & "Benutzer"), "")
            s.Item1.Passwort = GetValueString(r(s.Item2 & "Passwort"), "")
            s.Item1.SSL = GetValueBoolean(r(s.Item2 & "SSL"), False)
            s.Item1.STARTTLS = GetValueBoolean(r(s.Item2 & "STARTTLS"), False)
        Next

        ' Stored rules switch the matching default rules; unknown names are ignored.
        Dim xml As String = GetValueString(r("Regeln"), "")
        If xml <> "" Then
            Using sr As New IO.StringReader(xml)
                ' Each stored rule sets Checked on every default rule of the same name, so a rule
                ' stored twice ends with the later value.
                For Each gespeichert As clRegel In CType(New XmlSerializer(GetType(clRegel())).Deserialize(sr), clRegel())
                    For Each regel In p.Regeln.Where(Function(x) x.Name = gespeichert.Name)
                        regel.Checked = gespeichert.Checked
                    Next
                Next
            End Using
        End If

        ' Folders come in Sort order. The filters of each folder are loaded by a separate query,
        ' with the column Absender going into Emailadresse.
        Dim ordner As DataTable = db.Ticket.SQLausführen("Select * from Emailordner where PostfachID=@ID order by Sort", {New SqlClient.SqlParameter("@ID", p.ID)})
        p.Ordner = ordner.Rows.Cast(Of DataRow).Select(Function(o) New cl_Mail_Postfach_Ordner With {
            .ID = GetValueInteger(o("ID"), 0),
            .Bezeichnung = GetValueString(o("Bezeichnung"), ""),
            .Sort = GetValueInteger(o("Sort"), 0),
            .E_Mail_Filter = db.Ticket.SQLausführen("Select * from Emailordner_Filter where EmailordnerID=@ID", {New SqlClient.SqlParameter("@ID", o("ID"))}).Rows.Cast(Of DataRow).Select(Function(f) New cl_Mail_Postfach_Ordner_FilterAdressen With {
                .ID = GetValueInteger(f("ID"), 0),
                .Emailadresse = GetValueString(f("Absender"), ""),
                .Betreff = GetValueString(f("Betreff"), "")}).ToArray}).ToArray
        Return p
    End Function

    ''' <summary>A list of IDs stored as "1;2;3".</summary>
    Private Function ToIntegers(value As Object) As Integer()
        ' Both ";" and "," separate values and empty parts are dropped, so "1;2,,3" gives {1, 2,
        ' 3} and an empty string gives an empty array; a non-numeric part makes CInt throw.
        Return GetValueString(value, "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) CInt(s)).ToArray
    End Function
End Class
