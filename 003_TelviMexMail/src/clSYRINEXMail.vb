Imports System.Runtime.InteropServices
Imports TelviMex.Core
Imports TelviMex.Core.Models
Imports MailKit
Imports TelviMex.Core.Models.Tickets
Imports Limilabs.Mail

''' <summary>
''' Front object for the mail module. Mailbox lookups, sending, receiving and mail-to-ticket
''' conversion are passed on to helper objects. Each instance keeps one mailbox manager, one
''' receiver and one sender for its lifetime, and the receiver's progress text is raised again as
''' this class's WorkEvents. The constructor writes a license file next to the application before
''' any other call can run.
''' </summary>
Public Class clSYRINEXMail
    Dim PostfachManager As New clPostfachManager
    ''' <summary>
    ''' WithEvents lets MailsEmpfangen_WorkEvents catch the receiver's progress messages.
    ''' </summary>
    Private WithEvents MailsEmpfangen As New clMailsEmpfangen
    Dim MailsSenden As New clMailsSenden
    Public Event WorkEvents(ByVal Info As String)

    Public Sub New()
        Try
            ' MailLicense.xml is written into the application base directory from the embedded
            ' resource each time an instance is built. Any old copy is deleted first. Any
            ' exception is caught and ignored, so construction never fails because of this step.
            Dim fileName As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MailLicense.xml")
            If System.IO.File.Exists(fileName) Then
                System.IO.File.Delete(fileName)
            End If

            System.IO.File.WriteAllText(fileName, My.Resources.ResourceManager.GetObject("MailLicense").ToString())
        Catch ex As Exception

        End Try
    End Sub

    Public Sub sSchnellBeenden()
        ' Only sets the flag and returns at once; nothing here waits for running work to stop.
        mDatenbankPublic.SchnellBeenden = True
    End Sub


    Public Function GetPostfach(ID As Integer) As cl_Mail_Postfach
        Return PostfachManager.GetPostfach(ID)
    End Function

    Public Function GetAllAccounts(Mitarbeiter As Integer, Optional AuchGlobale As Boolean = False, Optional PostfachID As Integer = 0) As cl_Mail_Postfach()
        Return PostfachManager.GetAllAccounts(Mitarbeiter, AuchGlobale, PostfachID)
    End Function

    Public Function GetRegelXML(Regeln As clRegel()) As String
        Return PostfachManager.GetRegelnAsXML(Regeln)
    End Function


    Public Function VerbindungTesten(Anmeldung As cl_Mail_Postfach) As Boolean
        Return PostfachManager.VerbindungTesten(Anmeldung)
    End Function

    ''' <summary>
    ''' Each call uses a new clMailzuTicket, so no state carries over between conversions. The
    ''' one-argument overload below returns an Integer instead of a ticket.
    ''' </summary>
    Public Function MailZuTicket(ByRef Ticket As clTemplateTicket, Mail As cl_SYRINEXMail_Inhalt, Optional Postfach As cl_Mail_Postfach = Nothing) As clTemplateTicket
        Dim o As New clMailzuTicket

        Return o.MailZuTicket(Ticket, Mail, Postfach)

    End Function

    Public Function MailZuTicket(Ticket As clTemplateTicket) As Integer
        Dim o As New clMailzuTicket

        Return o.MailZuTicket(Ticket)

    End Function


    ''' <summary>
    ''' A Startdatum left out arrives as Nothing, which VB turns into Date.MinValue. The receiver
    ''' gets it unchanged.
    ''' </summary>
    Public Sub LoadNewMailsV2(Anmeldung As cl_Mail_Postfach, Optional Startdatum As Date = Nothing, Optional ManuelleAuswahl As Boolean = False)

        MailsEmpfangen.LoadNewMails(Anmeldung, Startdatum, ManuelleAuswahl)


    End Sub

    Public Function GetMailByFile(pfad As String) As IMail
        Dim c As New clMailFromFile
        Return c.GetMailByFile(pfad)

    End Function

    Public Function SendMail(Anmeldung As cl_Mail_Postfach, Mail As cl_SYRINEXMail_Inhalt) As String


        Return MailsSenden.SendMail(Anmeldung, Mail)

    End Function


    Public Sub SendMailFromServer(Anmeldung As cl_Mail_Postfach)
        MailsSenden.SendMailFromServer(Anmeldung)
    End Sub

    Public Function TestPostfaecher(Postfach As cl_Mail_Postfach) As String
        Dim f As New clOrdnerVerwaltung
        f.GetFolders(Postfach)

    End Function

    ''' <summary>
    ''' Passes the receiver's progress text through unchanged to this class's own subscribers.
    ''' </summary>
    Private Sub MailsEmpfangen_WorkEvents(Info As String) Handles MailsEmpfangen.WorkEvents
        RaiseEvent WorkEvents(Info)
    End Sub
End Class
