Imports System.ComponentModel
Imports DevExpress.DataAccess.ObjectBinding

Namespace Models
    ''' <summary>
    ''' Address data for ticket templates. It is Serializable, so every field added here must be
    ''' serializable too.
    ''' </summary>
    <Serializable>
    Public Class clTemplateAdresse
        Inherits ModelBase

#Region "Adressliste"

        ''' <summary>
        ''' Every string field starts as Nothing. The setters compare with VB's =, which treats
        ''' Nothing as equal to "", so assigning "" to an unset field leaves it Nothing and raises
        ''' no notification.
        ''' </summary>
        Private _anrede As String
        Private _internet As String
        Private _eMail As String
        Private _telefax As String
        Private _telefon2 As String
        Private _handy As String
        Private _art As String
        Private _telefon As String
        Private _ort As String
        Private _plz As String
        Private _strasse As String
        Private _vorname As String
        Private _name As String
        Private _nummer As String
        ''' <summary>
        ''' Starts at 0 and stays there until an ID is assigned through the property.
        ''' </summary>
        Private _iD As Integer
        Private _firma1 As String
        ''' <summary>
        ''' Kept apart from _firma1. The Suchbegriff getter falls back to _firma1 only while this
        ''' field is Nothing, so assigning even "" here ends the fallback.
        ''' </summary>
        Private _suchbegriff As String

        ''' <summary>
        ''' The setter returns early on an unchanged value, so assigning the current ID again raises
        ''' no notification through RaisePropertyChanged.
        ''' </summary>
        Public Property ID() As Integer
            Get
                Return _iD
            End Get
            Set(ByVal value As Integer)
                If _iD = value Then Return
                _iD = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Suchbegriff As String
            Get
                ' Falls back to Firma1 only while no search term was ever assigned; an empty
                ' string is returned as it is.
                If _suchbegriff Is Nothing Then Return _firma1
                Return _suchbegriff
            End Get
            Set(ByVal value As String)
                ' Compared with String.Equals, so an empty search term replaces Nothing.
                If String.Equals(_suchbegriff, value) Then Return
                _suchbegriff = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Stored as text rather than a number, so a value such as "007" keeps its leading zeros
        ''' and is compared as a string.
        ''' </summary>
        Public Property Nummer() As String
            Get
                Return _nummer
            End Get
            Set(ByVal value As String)
                ' Because = treats Nothing and "" alike, setting "" on an unset number returns
                ' early. The getter then still returns Nothing, not "".
                If _nummer = value Then Return
                _nummer = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Also read by the Suchbegriff getter while _suchbegriff is Nothing. For example, with
        ''' Firma1 "X" and no search term set, Suchbegriff returns "X".
        ''' </summary>
        Public Property Firma1 As String
            Get
                Return _firma1
            End Get
            Set(value As String)
                If _firma1 = value Then Return
                _firma1 = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Anrede() As String
            Get
                Return _anrede
            End Get
            Set(ByVal value As String)
                If _anrede = value Then Return
                _anrede = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Holds the last name part. NameKomplett reads the backing field directly rather than
        ''' going through this property.
        ''' </summary>
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                If _name = value Then Return
                _name = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Vorname() As String
            Get
                Return _vorname
            End Get
            Set(ByVal value As String)
                If _vorname = value Then Return
                _vorname = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Has no backing field and is computed from the two name fields on every read, so it
        ''' reflects their current values. For example, Vorname "A" with Name "B" gives "A B".
        ''' </summary>
        Public ReadOnly Property NameKomplett As String
            Get
                ' Always joins with a space, and VB & treats Nothing as "", so with only Name "B"
                ' set the result is " B".
                Return _vorname & " " & _name
            End Get
        End Property
        Public Property Strasse() As String
            Get
                Return _strasse
            End Get
            Set(ByVal value As String)
                If _strasse = value Then Return
                _strasse = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Kept as text, so a postal code such as "01234" keeps its leading zero.
        ''' </summary>
        Public Property Plz() As String
            Get
                Return _plz
            End Get
            Set(ByVal value As String)
                If _plz = value Then Return
                _plz = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Ort() As String
            Get
                Return _ort
            End Get
            Set(ByVal value As String)
                If _ort = value Then Return
                _ort = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Like the other contact fields, assigning an equal string, or "" to Nothing, is ignored
        ''' by the early return.
        ''' </summary>
        Public Property Telefon() As String
            Get
                Return _telefon
            End Get
            Set(ByVal value As String)
                If _telefon = value Then Return
                _telefon = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Art() As String
            Get
                Return _art
            End Get
            Set(ByVal value As String)
                If _art = value Then Return
                _art = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Handy() As String
            Get
                Return _handy
            End Get
            Set(ByVal value As String)
                If _handy = value Then Return
                _handy = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Telefon2() As String
            Get
                Return _telefon2
            End Get
            Set(ByVal value As String)
                If _telefon2 = value Then Return
                _telefon2 = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Telefax() As String
            Get
                Return _telefax
            End Get
            Set(ByVal value As String)
                If _telefax = value Then Return
                _telefax = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Stored as given. The setter compares text only and does not check the address format.
        ''' </summary>
        Public Property EMail() As String
            Get
                Return _eMail
            End Get
            Set(ByVal value As String)
                If _eMail = value Then Return
                _eMail = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Internet() As String
            Get
                Return _internet
            End Get
            Set(ByVal value As String)
                If _internet = value Then Return
                _internet = value
                RaisePropertyChanged()
            End Set
        End Property

#End Region

    End Class
    ''' <summary>
    ''' Contact person for a ticket template.
    ''' </summary>
    <Serializable>
    Public Class clTemplateAnsprechpartner
        Inherits ModelBase

        ''' <summary>
        ''' VB drops the implicit parameterless constructor once another constructor is declared, so
        ''' this one is written out. It leaves ID at 0 and both names Nothing, so FullName returns
        ''' "".
        ''' </summary>
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Sets the fields directly, so nothing is recorded in Changes.
        ''' </summary>
        Public Sub New(ByVal ID As Integer, ByVal Vorname As String, ByVal Name As String)
            ' Writing the backing fields bypasses the property setters, their equality checks and
            ' their notifications.
            _iD = ID
            _vorname = Vorname
            _name = Name
        End Sub
#Region "Ansprechpartner"

        Private _vorname As String
        Private _name As String
        Private _iD As Integer
        Public Property ID() As Integer
            Get
                Return _iD
            End Get
            Set(ByVal value As Integer)
                If _iD = value Then Return
                _iD = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Only Name itself is notified here. FullName has no field and is rebuilt from _vorname
        ''' and _name whenever it is read.
        ''' </summary>
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                If _name = value Then Return
                _name = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Vorname() As String
            Get
                Return _vorname
            End Get
            Set(ByVal value As String)
                If _vorname = value Then Return
                _vorname = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Delegates to BuildFullName, so the result follows the current fields on every read.
        ''' </summary>
        Public ReadOnly Property FullName As String
            Get
                Return BuildFullName()
            End Get
        End Property
        ''' <summary>
        ''' VB compares Nothing equal to "", so unset parts count as empty. "A" and "B" give "A B",
        ''' "" and "B" give "B", and both empty give "".
        ''' </summary>
        Private Function BuildFullName() As String
            Dim NewName As String = ""
            ' Uses And rather than AndAlso, so both string comparisons always run. Neither has a
            ' side effect, so the outcome is the same.
            If _vorname = "" And _name <> "" Then
                NewName = _name
            ElseIf _vorname <> "" And _name = "" Then
                NewName = _vorname
            ElseIf _vorname = "" And _name = "" Then
                NewName = ""
            ElseIf _vorname <> "" And _name <> "" Then
                NewName = _vorname & " " & _name
            End If
            ' For Vorname "A" and Name Nothing, the second branch is taken and the result is "A".
            Return NewName
        End Function

#End Region

    End Class
    ''' <summary>
    ''' Tenant company data printed on the ticket.
    ''' </summary>
    <Serializable>
    Public Class clTemplateMandant
        Inherits ModelBase

        ''' <summary>
        ''' Every field starts as Nothing and is only filled through the property setters below.
        ''' </summary>
        Private _uRL As String
        Private _email As String
        Private _telefon As String
        Private _bild As String
        Private _land As String
        Private _ort As String
        Private _pLZ As String
        Private _strasse As String
        Private _firma As String

        ''' <summary>
        ''' Every setter in this class follows the same pattern: compare with VB's =, return early
        ''' when equal, otherwise store the value and notify.
        ''' </summary>
        Public Property Firma As String
            Get
                Return _firma
            End Get
            Set(value As String)
                ' Returns early on an unchanged value, so Changes only records real edits.
                If _firma = value Then Return
                _firma = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property Strasse As String
            Get
                Return _strasse
            End Get
            Set(value As String)
                If _strasse = value Then Return
                _strasse = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Postal code as text, so leading zeros stay and the comparison is a string comparison.
        ''' </summary>
        Public Property PLZ As String
            Get
                Return _pLZ
            End Get
            Set(value As String)
                If _pLZ = value Then Return
                _pLZ = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property Ort As String
            Get
                Return _ort
            End Get
            Set(value As String)
                If _ort = value Then Return
                _ort = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property Land As String
            Get
                Return _land
            End Get
            Set(value As String)
                If _land = value Then Return
                _land = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Stored as a plain string, and only the text is compared on assignment.
        ''' </summary>
        Public Property Bild As String
            Get
                Return _bild
            End Get
            Set(value As String)
                If _bild = value Then Return
                _bild = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property Telefon As String
            Get
                Return _telefon
            End Get
            Set(value As String)
                If _telefon = value Then Return
                _telefon = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property Email As String
            Get
                Return _email
            End Get
            Set(value As String)
                If _email = value Then Return
                _email = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Kept as plain text. The setter checks only whether the string is equal, not whether it
        ''' is well formed.
        ''' </summary>
        Public Property URL As String
            Get
                Return _uRL
            End Get
            Set(value As String)
                If _uRL = value Then Return
                _uRL = value
                RaisePropertyChanged()
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Staff member for ticket templates.
    ''' </summary>
    <Serializable>
    Public Class clTemplateMitarbeiter
        Inherits ModelBase
        ''' <summary>
        ''' Declared explicitly because the DataRow constructor below would otherwise remove VB's
        ''' implicit parameterless one. It leaves ID 0 and both names Nothing.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads only the columns the row has. Missing ones leave ID at 0 and the names at Nothing,
        ''' so a query with fewer columns still builds an object.
        ''' </summary>
        Public Sub New(dr As DataRow)
            ' Each column is checked on its own by name. A row with MitarbeiterID 7 and Vorname
            ' "A" but no Name column gives ID 7, Vorname "A", Name Nothing and FullName "A".
            If dr.Table.Columns.Contains("MitarbeiterID") Then
                ' The row value is read only after its column is known to exist. The conversion to
                ' Integer goes through GetSafe.ToInt rather than a direct cast.
                _iD = GetSafe.ToInt(dr("MitarbeiterID"))
            End If
            If dr.Table.Columns.Contains("Vorname") Then
                ' Assigned to the field, not the property, so no notification is raised while the
                ' object is being built from the row.
                _vorname = GetSafe.ToStr(dr("Vorname"))
            End If
            If dr.Table.Columns.Contains("Name") Then
                _name = GetSafe.ToStr(dr("Name"))
            End If
        End Sub

#Region "Mitarbeiter"

        ''' <summary>
        ''' Backing fields. ID is 0 and the names are Nothing until the row constructor or a setter
        ''' fills them.
        ''' </summary>
        Private _iD As Integer
        Private _vorname As String
        Private _name As String

        Public Property ID() As Integer
            Get
                Return _iD
            End Get
            Set(ByVal value As Integer)
                If _iD = value Then Return
                _iD = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Vorname() As String
            Get
                Return _vorname
            End Get
            Set(ByVal value As String)
                If _vorname = value Then Return
                _vorname = value
                RaisePropertyChanged()
                ' FullName has no setter of its own to announce a change, so it is notified here
                ' after Vorname, because its value is built from _vorname.
                RaisePropertyChanged(NameOf(FullName))
            End Set
        End Property
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                If _name = value Then Return
                _name = value
                RaisePropertyChanged()
                ' Same reason as in Vorname: FullName depends on _name, so a changed last name
                ' also announces FullName.
                RaisePropertyChanged(NameOf(FullName))
            End Set
        End Property
        ''' <summary>
        ''' Recomputed on each read by BuildFullName, so it matches the two notifications raised by
        ''' the name setters.
        ''' </summary>
        Public ReadOnly Property FullName As String
            Get
                Return BuildFullName()
            End Get
        End Property
        ''' <summary>
        ''' Same rules as the contact's name: "A" and "B" give "A B", and one empty part gives the
        ''' other part alone.
        ''' </summary>
        Private Function BuildFullName() As String
            Dim NewName As String = ""
            ' For Vorname Nothing and Name "B", the first branch applies because Nothing = "" is
            ' True in VB, so the result is "B" with no leading space.
            If _vorname = "" And _name <> "" Then
                NewName = _name
            ElseIf _vorname <> "" And _name = "" Then
                NewName = _vorname
            ElseIf _vorname = "" And _name = "" Then
                NewName = ""
            ElseIf _vorname <> "" And _name <> "" Then
                ' Reached only when both parts are non-empty. It is the only case that inserts the
                ' separating space.
                NewName = _vorname & " " & _name
            End If
            Return NewName
        End Function

#End Region

        ''' <summary>
        ''' Defaults to False until a value is assigned.
        ''' </summary>
        Private _anmeldungErfolgreich As Boolean
        Public Property AnmeldungErfolgreich As Boolean
            Get
                Return _anmeldungErfolgreich
            End Get
            Set(value As Boolean)
                ' The early return on an equal Boolean means only real changes between True and
                ' False are notified.
                If _anmeldungErfolgreich = value Then Return
                _anmeldungErfolgreich = value
                RaisePropertyChanged()
            End Set
        End Property
    End Class
    ''' <summary>
    ''' One activity of a ticket with its time entries.
    ''' </summary>
    <Serializable>
    <DisplayName("Taetigkeiten")>
    Public Class clTemplateTaetigkeiten
        Inherits ModelBase

        ''' <summary>
        ''' ID and Sort start at 0, Bezeichnung at Nothing and Abgeschlossen at False.
        ''' </summary>
        Private _iD As Integer
        Private _sort As Integer
        Private _bezeichnung As String
        Private _abgeschlossen As Boolean
        ''' <summary>
        ''' Must be assigned, even as an empty array, before any total below is read, because For
        ''' Each over Nothing throws.
        ''' </summary>
        Private _zeiten() As clTemplateTicketsZeiten

#Region "Tätigkeit"

        Public Property ID() As Integer
            Get
                Return _iD
            End Get
            Set(ByVal value As Integer)
                If _iD = value Then Return
                _iD = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Sort() As Integer
            Get
                Return _sort
            End Get
            Set(ByVal value As Integer)
                If _sort = value Then Return
                _sort = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Bezeichnung As String
            Get
                Return _bezeichnung
            End Get
            Set(value As String)
                If _bezeichnung = value Then Return
                _bezeichnung = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Abgeschlossen As Boolean
            Get
                Return _abgeschlossen
            End Get
            Set(value As Boolean)
                If _abgeschlossen = value Then Return
                _abgeschlossen = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Exposes the array itself. Changing an element inside it raises no notification, and the
        ''' totals below simply read the array again.
        ''' </summary>
        Public Property Zeiten() As clTemplateTicketsZeiten()
            Get
                Return _zeiten
            End Get
            Set(ByVal value As clTemplateTicketsZeiten())
                ' Has no equality check, so assigning the same array, or Nothing, raises a
                ' notification every time.
                _zeiten = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Sums DauerIntervall over the entries marked ZuBerechnen.
        ''' </summary>
        Public ReadOnly Property ZeitenZuBerechnen As TimeSpan
            Get
                Dim gesamt As TimeSpan
                ' Passes the to-be-billed state to GesamtZeit. Only entries whose Berechnen equals
                ' that state count toward the sum.
                gesamt = GesamtZeit(clTemplateTicketsZeiten.ZeitZuBerechnen.ZuBerechnen)
                Return gesamt
            End Get
        End Property

        Public ReadOnly Property ZeitenNichtZuBerechnen As TimeSpan
            Get
                ' Same summation as ZeitenZuBerechnen, filtered on the non-billable state instead.
                Return GesamtZeit(clTemplateTicketsZeiten.ZeitZuBerechnen.NichtBerechnen)
            End Get
        End Property
        Public ReadOnly Property ZeitenBereitsBerechnet As TimeSpan
            Get
                ' Sums only the entries whose state marks them as already billed.
                Return GesamtZeit(clTemplateTicketsZeiten.ZeitZuBerechnen.Berechnet)
            End Get
        End Property
        ''' <summary>
        ''' Sums all entries whatever their billing state. For 1:00 marked ZuBerechnen and 0:30
        ''' marked NichtBerechnen this gives 1:30, while ZeitenZuBerechnen gives 1:00 and
        ''' ZeitenNichtZuBerechnen gives 0:30.
        ''' </summary>
        Public ReadOnly Property ZeitenGesamt As TimeSpan
            Get
                ' Starts at a zero TimeSpan. TimeSpan.Add throws OverflowException if the running
                ' sum passes TimeSpan.MaxValue.
                Dim gesamt As New TimeSpan
                ' No state filter is applied here. Each element must be non-Nothing, because
                ' DauerIntervall is read from every one.
                For Each d In _zeiten
                    gesamt = gesamt.Add(d.DauerIntervall)
                Next
                Return gesamt
            End Get
        End Property

        ''' <summary>
        ''' Adds Einheiten only from entries marked ZuBerechnen; billed and non-billable entries add
        ''' nothing.
        ''' </summary>
        Public ReadOnly Property EinheitenZuBerechnen As Double
            Get
                ' 0R is a Double literal. Summing Doubles can carry small rounding effects, for
                ' example 0.1 plus 0.2 is not exactly 0.3.
                Dim gesamt As Double = 0R
                For Each d In _zeiten
                    ' With one entry of 1.5 units marked ZuBerechnen and one of 2 units already
                    ' billed, only the 1.5 is added and the result is 1.5.
                    If d.Berechnen = clTemplateTicketsZeiten.ZeitZuBerechnen.ZuBerechnen Then
                        gesamt += d.Einheiten
                    End If
                Next
                Return gesamt
            End Get
        End Property

        ''' <summary>
        ''' Shared by the per-state totals; an empty array gives a zero TimeSpan.
        ''' </summary>
        Private Function GesamtZeit(Art As clTemplateTicketsZeiten.ZeitZuBerechnen) As TimeSpan
            ' A new TimeSpan is zero, so an empty array, or one with no entry in the requested
            ' state, returns 0:00.
            Dim gesamt As New TimeSpan
            For Each d In _zeiten
                ' An exact match on the state, so each entry counts toward at most one per-state
                ' total. The three totals add up to ZeitenGesamt only when every entry holds one
                ' of those three states.
                If d.Berechnen = Art Then
                    ' TimeSpan's + operator behaves like Add, including the OverflowException
                    ' beyond TimeSpan.MaxValue.
                    gesamt += d.DauerIntervall
                End If
            Next
            Return gesamt
        End Function
#End Region
    End Class
    ''' <summary>
    ''' Root object of the ticket print template. HighlightedClass and HighlightedMember mark the
    ''' class and its constructor for the DevExpress object data source wizard.
    ''' </summary>
    <Serializable>
    <DisplayName("Ticket")>
    <HighlightedClass>
    Public Class clTemplateTicket
        Inherits ModelBase
        ''' <summary>
        ''' Takes no parameters, so the ticket to load is passed in through the shared IDs in
        ''' clTicketDruckID.
        ''' </summary>
        <HighlightedMember>
        Public Sub New()
            ' Created first, so a new ticket starts with default print settings even when nothing
            ' is loaded.
            _druckEinstellungen = New clTemplateTicketDruck
            ' Only a positive shared ID triggers loading. Zero, which is the value left after a
            ' load, and negative values skip it, so the object keeps only its default print
            ' settings.
            If clTicketDruckID.TicketDruckID > 0 Then
                ' A fresh loader for each construction. LoadTicket receives Me while the
                ' constructor is still running, so the load runs after _druckEinstellungen has
                ' been created.
                Dim tl As New clTicketLaden
                ' Both shared IDs are passed on, but only TicketDruckID decides whether loading
                ' happens at all.
                tl.LoadTicket(clTicketDruckID.TicketDruckID, clTicketDruckID.TicketsDruckID, Me, False)
                ' Cleared after loading, so only the first ticket created after the IDs were set
                ' is filled and later ones stay empty. If LoadTicket throws, the IDs stay set and
                ' the next instance tries again.
                clTicketDruckID.TicketDruckID = 0
                ' Both IDs are reset together, so the next constructed ticket finds no pending
                ' request.
                clTicketDruckID.TicketsDruckID = 0
            End If
        End Sub

        ''' <summary>
        ''' Not created in the constructor, so Mandant is Nothing until it is assigned or set during
        ''' loading.
        ''' </summary>
        Private _mandant As clTemplateMandant
        Private _druckEinstellungen As clTemplateTicketDruck

#Region "Ticket"

        ''' <summary>
        ''' Starts as Nothing. The setter below ignores assigning "" to it because VB's = treats the
        ''' two as equal.
        ''' </summary>
        Private _prioritaet As String
        ''' <summary>
        ''' Subtickets; they receive the ticket's print settings whenever DruckEinstellungen is
        ''' assigned.
        ''' </summary>
        Private _unterticket() As clTemplateUnterticket

        Public Property Prioritaet() As String
            Get
                Return _prioritaet
            End Get
            Set(ByVal value As String)
                If _prioritaet = value Then Return
                _prioritaet = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' To give subtickets the ticket's print settings, assign Unterticket before
        ''' DruckEinstellungen. This setter does not push the current settings onto the new array.
        ''' </summary>
        Public Property Unterticket() As clTemplateUnterticket()
            Get
                Return _unterticket
            End Get
            Set(ByVal value As clTemplateUnterticket())
                ' Has no equality check, so reassigning the same array still notifies.
                _unterticket = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _iD As Integer

        Private _status As Integer
        Private _abgeschlossen As Boolean
        Private _bezeichnung As String
        ''' <summary>
        ''' AdresseID and Adresse are set independently; neither setter updates the other.
        ''' </summary>
        Private _adresseID As Integer
        ''' <summary>
        ''' Starts as DateTime.MinValue until a date is assigned.
        ''' </summary>
        Private _datum As DateTime

        Private _adresse As clTemplateAdresse
        Private _ticketNr As String
        Private _letzterBearbeiter As Integer

        ''' <summary>
        ''' DateTime = compares ticks and ignores Kind. Assigning the same instant with a different
        ''' Kind is treated as unchanged, and the stored Kind stays.
        ''' </summary>
        Public Property Datum As DateTime
            Get
                Return _datum
            End Get
            Set(value As DateTime)
                If _datum = value Then Return
                _datum = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Only the integer is stored here. Adresse keeps whatever object it was given, whatever
        ''' this ID says.
        ''' </summary>
        Public Property AdresseID As Integer
            Get
                Return _adresseID
            End Get
            Set(value As Integer)
                If _adresseID = value Then Return
                _adresseID = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Has no comparison at all, so assigning the same address object again still raises a
        ''' notification.
        ''' </summary>
        Public Property Adresse As clTemplateAdresse
            Get
                Return _adresse
            End Get
            Set(value As clTemplateAdresse)
                _adresse = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' As with the other string setters, "" and Nothing count as equal, so switching between
        ''' them raises nothing.
        ''' </summary>
        Public Property TicketNr As String
            Get
                Return _ticketNr
            End Get
            Set(value As String)
                If _ticketNr = value Then Return
                _ticketNr = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Bezeichnung() As String
            Get
                Return _bezeichnung
            End Get
            Set(ByVal value As String)
                If _bezeichnung = value Then Return
                _bezeichnung = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Abgeschlossen() As Boolean
            Get
                Return _abgeschlossen
            End Get
            Set(ByVal value As Boolean)
                If _abgeschlossen = value Then Return
                _abgeschlossen = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' A plain Integer. The setter notifies only when the number actually changes.
        ''' </summary>
        Public Property Status() As Integer
            Get
                Return _status
            End Get
            Set(ByVal value As Integer)
                If _status = value Then Return
                _status = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property ID() As Integer
            Get
                Return _iD
            End Get
            Set(ByVal value As Integer)
                If _iD = value Then Return
                _iD = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Stores a plain Integer and follows the same early-return pattern as ID.
        ''' </summary>
        Public Property LetzterBearbeiter As Integer
            Get
                Return _letzterBearbeiter
            End Get
            Set(value As Integer)
                If _letzterBearbeiter = value Then Return
                _letzterBearbeiter = value
                RaisePropertyChanged()
            End Set
        End Property
        Public Property DruckEinstellungen As clTemplateTicketDruck
            Get
                Return _druckEinstellungen
            End Get
            Set(value As clTemplateTicketDruck)
                ' The field is updated before the subtickets. Assigning Nothing stores Nothing and
                ' passes Nothing on to each subticket as well.
                _druckEinstellungen = value
                ' Passes the same instance to every subticket; without subtickets there is
                ' nothing to pass on, and subtickets assigned afterwards keep their own settings.
                For Each ut In If(Unterticket, Array.Empty(Of clTemplateUnterticket)())
                    ' Every subticket receives the same instance, not a copy, so a change made
                    ' through one of them is seen by all of them and by the ticket.
                    ut.DruckEinstellungen = value
                Next
                ' Raised only after the loop has finished, so a handler that reads the subtickets
                ' already sees the new settings on each of them.
                RaisePropertyChanged()
            End Set
        End Property
        Public Property Mandant As clTemplateMandant
            Get
                Return _mandant
            End Get
            Set(value As clTemplateMandant)
                ' Compares by reference, so a different object with equal values still counts as a
                ' change.
                If _mandant Is value Then Return
                ' Only reached when a different object, or Nothing after an object, is assigned.
                _mandant = value
                RaisePropertyChanged()
            End Set
        End Property

#End Region

    End Class
End Namespace
