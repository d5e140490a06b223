Imports System.Text.RegularExpressions
Imports TelviMex.Core
Imports TelviMex.Core.Models

''' <summary>
''' Turns a received mail into a ticket entry. A subject with "[TicketNr.&lt;number&gt;-&lt;Nr&gt;]", as
''' clTicketzuMail writes it, adds the mail to that sub-ticket; otherwise a mailbox with AutoImport
''' gets a new ticket.
''' </summary>
Public Class clMailzuTicket

    ''' <summary>Returns the ID of the ticket the mail went to, or 0 when it went to none.</summary>
    Public Function PrüfeMail(Postfach As cl_Mail_Postfach, Mail As cl_SYRINEXMail_Inhalt) As Integer
        Dim Ticket As New clTemplateTicket
        Dim m As Match = Regex.Match(If(Mail.Bezeichnung, ""), "\[TicketNr\.(.+?)-(\d+)\]")
        If m.Success And Not Postfach.Regel(cl_Mail_Postfach.RegelNamen.JedeEmailAlsNeuesTicket) Then
            Dim dt As DataTable = db.Ticket.SQLausführen("Select t.ID as TicketID, ts.ID as TicketsID from ticket t inner join tickets ts on ts.TICKETID = t.ID where t.TicketNR=@TicketNR and ts.Nr=@Nr",
                                                         {New SqlClient.SqlParameter("@TicketNR", m.Groups(1).Value), New SqlClient.SqlParameter("@Nr", CInt(m.Groups(2).Value))})
            If dt.Rows.Count > 0 Then
                Ticket.ID = GetSafe.ToInt(dt.Rows(0).Item("TicketID"))
                Ticket.Unterticket = {New clTemplateUnterticket With {.ID = GetSafe.ToInt(dt.Rows(0).Item("TicketsID"))}}
            End If
        End If
        If Ticket.ID = 0 And Not Postfach.AutoImport Then Return 0
        MailZuTicket(Ticket, Mail, Postfach)
        Return MailZuTicket(Ticket)
    End Function

    ''' <summary>
    ''' Adds the mail as a text to the ticket's first sub-ticket. A ticket without ID becomes a new
    ''' ticket named after the subject, for the address whose e-mail is the sender, with the
    ''' mailbox's default type and auto-import employees and groups.
    ''' </summary>
    Public Function MailZuTicket(ByRef Ticket As clTemplateTicket, Mail As cl_SYRINEXMail_Inhalt, Postfach As cl_Mail_Postfach) As clTemplateTicket
        If Ticket Is Nothing Then Ticket = New clTemplateTicket
        If Ticket.Unterticket Is Nothing OrElse Ticket.Unterticket.Length = 0 Then Ticket.Unterticket = {New clTemplateUnterticket}
        Dim ut As clTemplateUnterticket = Ticket.Unterticket(0)
        If Ticket.ID = 0 Then
            Ticket.Bezeichnung = Mail.Bezeichnung
            Ticket.Datum = If(Mail.EmpfangenAm.Ticks > 0, Mail.EmpfangenAm, Now)
            Dim dt As DataTable = db.Ticket.SQLausführen("Select ID from adressen where EMail=@EMail", {New SqlClient.SqlParameter("@EMail", If(Mail.absender, ""))})
            If dt.Rows.Count > 0 Then Ticket.AdresseID = GetSafe.ToInt(dt.Rows(0).Item(0))
            ut.EmailEmpfaenger = Mail.absender
            If Postfach IsNot Nothing Then
                ut.Art = Postfach.TicketDefaultArt
                ut.Mitarbeiter = Postfach.AutoImport_Mitarbeiter
                ut.Gruppen = Postfach.AutoImport_Gruppen
            End If
        End If
        Dim Text As New clTemplateTicketText With {
            .Datum = If(Mail.EmpfangenAm.Ticks > 0, Mail.EmpfangenAm, Now),
            .VonHeader = "Von: " & Mail.absender,
            .HTMLText = If(Mail.HTMLInhalt, Mail.GesamteEmail?.GetBodyAsHtml(True)),
            .PlainText = If(Mail.PlainText, Mail.GesamteEmail?.GetBodyAsText(False)),
            .MailID = Mail.DBID}
        ut.Texte = If(ut.Texte, {}).Concat({Text}).ToArray
        Return Ticket
    End Function

    Public Function MailZuTicket(Ticket As clTemplateTicket) As Integer
        Return New clTicketSpeichern().TicketSpeichern(Ticket)
    End Function
End Class
