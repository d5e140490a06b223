Namespace Models
    ''' <summary>
    ''' One subticket (row of tickets) of a ticket with its assignees, texts, times, activities and attachments.
    ''' </summary>
    <Serializable>
    Public Class clTemplateUnterticket
        Inherits ModelBase

        Private _iD As Integer
        ''' <summary>
        ''' ID and Nummer are separate integers. This class does not derive one from the other or
        ''' check that either is unique.
        ''' </summary>
        Public Property ID As Integer
            Get
                Return _iD
            End Get
            Set(value As Integer)
                _iD = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _nummer As Integer
        Public Property Nummer As Integer
            Get
                Return _nummer
            End Get
            Set(value As Integer)
                _nummer = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _bezeichnung As String
        Public Property Bezeichnung As String
            Get
                Return _bezeichnung
            End Get
            Set(value As String)
                _bezeichnung = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _kontaktart As Integer
        ''' <summary>
        ''' Kontaktart and KontaktartBezeichnung are set separately, and no setter updates the
        ''' matching label, so the caller keeps code and label consistent.
        ''' </summary>
        Public Property Kontaktart As Integer
            Get
                Return _kontaktart
            End Get
            Set(value As Integer)
                _kontaktart = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _kontaktartBezeichnung As String
        Public Property KontaktartBezeichnung As String
            Get
                Return _kontaktartBezeichnung
            End Get
            Set(value As String)
                _kontaktartBezeichnung = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _art As Integer
        ''' <summary>
        ''' Art and ArtBezeichnung follow the same rule as the Kontaktart pair: changing Art leaves
        ''' the label unchanged.
        ''' </summary>
        Public Property Art As Integer
            Get
                Return _art
            End Get
            Set(value As Integer)
                _art = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _artBezeichnung As String
        Public Property ArtBezeichnung As String
            Get
                Return _artBezeichnung
            End Get
            Set(value As String)
                _artBezeichnung = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _status As Integer
        ''' <summary>
        ''' A plain Integer, not typed with clTemplateTicketStatus.StatusText, so any integer is
        ''' accepted and no conversion or range check happens here.
        ''' </summary>
        Public Property Status As Integer
            Get
                Return _status
            End Get
            Set(value As Integer)
                _status = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _berechnen As Integer
        ''' <summary>
        ''' Also a plain Integer rather than the ZeitZuBerechnen enum of clTemplateTicketsZeiten.
        ''' Values are not checked against that enum.
        ''' </summary>
        Public Property Berechnen As Integer
            Get
                Return _berechnen
            End Get
            Set(value As Integer)
                _berechnen = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _berechnenProzent As Integer
        ''' <summary>
        ''' No range check, so values below 0 or above 100 are stored as given.
        ''' </summary>
        Public Property BerechnenProzent As Integer
            Get
                Return _berechnenProzent
            End Get
            Set(value As Integer)
                _berechnenProzent = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _adresse As Integer
        Public Property Adresse As Integer
            Get
                Return _adresse
            End Get
            Set(value As Integer)
                _adresse = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _ansprechpartner As Integer
        ''' <summary>
        ''' Ansprechpartner holds an ID and AnsprechpartnerFull holds an object. Neither setter
        ''' updates the other, so the caller must keep them consistent.
        ''' </summary>
        Public Property Ansprechpartner As Integer
            Get
                Return _ansprechpartner
            End Get
            Set(value As Integer)
                _ansprechpartner = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _ansprechpartnerFull As clTemplateAnsprechpartner
        Public Property AnsprechpartnerFull As clTemplateAnsprechpartner
            Get
                Return _ansprechpartnerFull
            End Get
            Set(value As clTemplateAnsprechpartner)
                _ansprechpartnerFull = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _emailEmpfaenger As String
        ''' <summary>
        ''' Recipients and CC are held as one string each. This class neither splits nor validates
        ''' the addresses.
        ''' </summary>
        Public Property EmailEmpfaenger As String
            Get
                Return _emailEmpfaenger
            End Get
            Set(value As String)
                _emailEmpfaenger = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _emailCC As String
        Public Property EmailCC As String
            Get
                Return _emailCC
            End Get
            Set(value As String)
                _emailCC = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _mitarbeiter As Integer()
        ''' <summary>
        ''' Mitarbeiter and Gruppen are ID arrays that stay Nothing until assigned, so readers must
        ''' handle Nothing as well as an empty array. Changing elements in place raises no
        ''' notification.
        ''' </summary>
        Public Property Mitarbeiter As Integer()
            Get
                Return _mitarbeiter
            End Get
            Set(value As Integer())
                _mitarbeiter = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _gruppen As Integer()
        Public Property Gruppen As Integer()
            Get
                Return _gruppen
            End Get
            Set(value As Integer())
                _gruppen = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _lastUpdate As Date
        ''' <summary>
        ''' LastUpdate and Termin are not nullable. An unset value reads as Date.MinValue, so "no
        ''' date" cannot be told apart from that date.
        ''' </summary>
        Public Property LastUpdate As Date
            Get
                Return _lastUpdate
            End Get
            Set(value As Date)
                _lastUpdate = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _termin As Date
        Public Property Termin As Date
            Get
                Return _termin
            End Get
            Set(value As Date)
                _termin = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _zeiten As clTemplateTicketsZeiten()
        ''' <summary>
        ''' Each child collection is a plain array that is Nothing until set. Replace the whole
        ''' array to raise change notification; changes to items or elements do not reach this
        ''' object.
        ''' </summary>
        Public Property Zeiten As clTemplateTicketsZeiten()
            Get
                Return _zeiten
            End Get
            Set(value As clTemplateTicketsZeiten())
                _zeiten = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _texte As clTemplateTicketText()
        Public Property Texte As clTemplateTicketText()
            Get
                Return _texte
            End Get
            Set(value As clTemplateTicketText())
                _texte = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _taetigkeiten As clTemplateTaetigkeiten()
        Public Property Taetigkeiten As clTemplateTaetigkeiten()
            Get
                Return _taetigkeiten
            End Get
            Set(value As clTemplateTaetigkeiten())
                _taetigkeiten = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _anhaenge As clTemplateTicketsAnhang()
        Public Property Anhaenge As clTemplateTicketsAnhang()
            Get
                Return _anhaenge
            End Get
            Set(value As clTemplateTicketsAnhang())
                _anhaenge = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _druckEinstellungen As clTemplateTicketDruck
        ''' <summary>
        ''' Nothing until assigned. The setter keeps the given object reference rather than a copy.
        ''' </summary>
        Public Property DruckEinstellungen As clTemplateTicketDruck
            Get
                Return _druckEinstellungen
            End Get
            Set(value As clTemplateTicketDruck)
                _druckEinstellungen = value
                RaisePropertyChanged()
            End Set
        End Property
    End Class
End Namespace
