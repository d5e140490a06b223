''' <summary>
''' Settings for one mail account. They cover incoming and outgoing server logins, rule switches,
''' folders, auto-import, auto-response and OAuth2 IDs. The constructor seeds six rules, all
''' switched off. Regel reads a rule's state by enum value, and the folder helpers search Ordner by
''' name or by ID.
''' </summary>
Public Class cl_Mail_Postfach

    ''' <summary>
    ''' Both login objects exist from construction and are exposed read-only. Callers edit their
    ''' fields but cannot replace them, so they are never Nothing.
    ''' </summary>
    Private _Posteingang As cl_Mail_Serveranmeldung = New cl_Mail_Serveranmeldung
    Private _Postausgang As cl_Mail_Serveranmeldung = New cl_Mail_Serveranmeldung
    Public ReadOnly Property Postausgang As cl_Mail_Serveranmeldung
        Get
            Return _Postausgang
        End Get

    End Property

    Public ReadOnly Property Posteingang As cl_Mail_Serveranmeldung
        Get
            Return _Posteingang
        End Get

    End Property
    Public Property Bezeichnung As String

    Public Property Emailadresse As String

    Public Property StandardEmailvorlage As Integer

    Dim _regeln As clRegel()

    Sub New()
        Dim lst As New List(Of clRegel)
        ' Name is a String, so the enum number is stored as digit text; for example, EmailsLöschen
        ' is stored as "0".
        lst.Add(New clRegel With {.Name = CInt(RegelNamen.EmailsLöschen), .Bezeichnung = "E-Mails nach Bearbeitung von Server löschen", .Checked = False})
        lst.Add(New clRegel With {.Name = CInt(RegelNamen.JedeEmailAlsNeuesTicket), .Bezeichnung = "Für jede E-Mail ein neues Ticket anlegen.", .Checked = False})
        lst.Add(New clRegel With {.Name = CInt(RegelNamen.AdressenAnlegen), .Bezeichnung = "Adresse anlegen wenn nicht gefunden (Vorsicht Duplikate)", .Checked = False})
        lst.Add(New clRegel With {.Name = CInt(RegelNamen.ExchangeMode), .Bezeichnung = "ExchangeMode (nur wenn E-Mails doppelt)", .Checked = False})
        lst.Add(New clRegel With {.Name = CInt(RegelNamen.BeimSendenInManagerKontakt), .Bezeichnung = "E-Mails beim Senden in Manager Kontakte eintragen", .Checked = False})
        lst.Add(New clRegel With {.Name = CInt(RegelNamen.EmailsNurVonServerSenden), .Bezeichnung = "E-Mails werden vom Server versendet, nicht von den Clients.", .Checked = False})
        ' The array follows enum order, but Regel matches by Name, not by position.
        _regeln = lst.ToArray

    End Sub

    Public Property Regeln As clRegel()

        Get
            Return _regeln
        End Get
        Set(value As clRegel())
            ' The setter replaces the whole array. A rule missing from the new array reads as off
            ' through Regel.
            _regeln = value
        End Set
    End Property


    Enum RegelNamen
        EmailsLöschen
        JedeEmailAlsNeuesTicket
        AdressenAnlegen
        ExchangeMode
        BeimSendenInManagerKontakt
        EmailsNurVonServerSenden
    End Enum


    ''' <summary>
    ''' GetSpecialFolderID matches these names as text against folder names.
    ''' </summary>
    Public Enum SpecialFolders
        Posteingang
        Postausgang
        Spam
        Gelöscht
    End Enum

    ''' <summary>
    ''' Each Name is converted back with CInt. Regel(ExchangeMode) matches the entry whose Name is
    ''' "3". The first match wins. If Regeln is Nothing, the loop throws. If a Name is not numeric,
    ''' CInt throws.
    ''' </summary>
    Public Function Regel(Name As RegelNamen) As Boolean
        For Each el In Regeln
            If CInt(el.Name) = Name Then
                Return el.Checked
            End If
        Next

        ' An unknown rule counts as inactive.
        Return False 'Standardmäßig Regel ist nicht aktiv

    End Function

    Public Enum MailVerbindungsProtokoll
        IMAP
        POP3
    End Enum


    ''' <summary>
    ''' Defaults to IMAP, because IMAP is the enum's zero value.
    ''' </summary>
    Public Property PosteingangProtokoll As MailVerbindungsProtokoll

    Public Property ID As Integer
    Public Property MailArchiv As String

    Public Property AutoImport As Boolean

    Public Property AutoImport_Gruppen As Integer()
    Public Property AutoImport_Mitarbeiter As Integer()

    Public Property AutoResponseSenden As Boolean

    Public Property AutoResponseVorlageID As Integer

    Public Property Ordner As cl_Mail_Postfach_Ordner()

    Public Function GetSpecialFolderID(Welchen As SpecialFolders) As Integer

        ' _ordner is the hidden backing field of the Ordner auto-property, since VB names ignore
        ' case. SpecialFolders.Spam matches a folder named "Spam".
        For Each Folder In _ordner
            If Folder.Bezeichnung = Welchen.ToString Then
                Return Folder.ID
            End If
        Next
        ' 0 means no folder has that name.
        Return 0
    End Function

    Public Function GetFolderCaption(ID As Integer) As String

        ' Returns the first folder with that ID, or "" when none matches.
        For Each Folder In _ordner
            If Folder.ID = ID Then
                Return Folder.Bezeichnung
            End If
        Next
        Return ""
    End Function


    Public Property TLS12 As Boolean


    Public Property TicketDefaultArt As Integer
    Public Property OAUTH2_ClientID As String

    Public Property OAUTH2_TenantID As String

End Class
