Namespace Models.Ticketberichte
    ''' <summary>
    ''' Ticket report of one address over a period.
    ''' </summary>
    <Serializable>
    Public Class clTemplateTicketbericht
        Inherits ModelBase

        Private _datum As String
        ''' <summary>
        ''' Datum is a string kept next to the typed DatumVon and DatumBis. It is not computed from
        ''' them, so changing the range does not update it.
        ''' </summary>
        Public Property Datum As String
            Get
                Return _datum
            End Get
            Set(value As String)
                _datum = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _datumVon As Date
        Public Property DatumVon As Date
            Get
                Return _datumVon
            End Get
            Set(value As Date)
                _datumVon = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _datumBis As Date
        ''' <summary>
        ''' Nothing checks that DatumBis is on or after DatumVon; callers must keep the order.
        ''' </summary>
        Public Property DatumBis As Date
            Get
                Return _datumBis
            End Get
            Set(value As Date)
                _datumBis = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _adresse As clTemplateAdresse
        ''' <summary>
        ''' Adresse is Nothing until assigned, so report code that reads it must handle a missing
        ''' address.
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
        Private _zeiten As clTemplateTicketberichtZeiten()
        ''' <summary>
        ''' The setter replaces the whole array reference. Changing an element in place raises no
        ''' change for Zeiten, so assign a new array to notify listeners.
        ''' </summary>
        Public Property Zeiten As clTemplateTicketberichtZeiten()
            Get
                Return _zeiten
            End Get
            Set(value As clTemplateTicketberichtZeiten())
                _zeiten = value
                RaisePropertyChanged()
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One booked time or phone call of a ticket report.
    ''' </summary>
    <Serializable>
    Public Class clTemplateTicketberichtZeiten
        Inherits ModelBase

        Private _ticketsID As Integer
        ''' <summary>
        ''' The subticket the booked time or call belongs to, stored as its plain ID.
        ''' </summary>
        Public Property TicketsID As Integer
            Get
                Return _ticketsID
            End Get
            Set(value As Integer)
                _ticketsID = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _datum As Date
        Public Property Datum As Date
            Get
                Return _datum
            End Get
            Set(value As Date)
                _datum = value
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
        Private _art As String
        ''' <summary>
        ''' Art is text here, whereas clTemplateTicketsZeiten.Art is an Integer. This class already
        ''' carries the resolved label and does no lookup.
        ''' </summary>
        Public Property Art As String
            Get
                Return _art
            End Get
            Set(value As String)
                _art = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _mitarbeiterName As String
        ''' <summary>
        ''' Holds the employee's name as text, so the report needs no employee object.
        ''' </summary>
        Public Property MitarbeiterName As String
            Get
                Return _mitarbeiterName
            End Get
            Set(value As String)
                _mitarbeiterName = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _dauer As TimeSpan
        ''' <summary>
        ''' Dauer is not nullable, so an entry without a duration reads as TimeSpan.Zero.
        ''' </summary>
        Public Property Dauer As TimeSpan
            Get
                Return _dauer
            End Get
            Set(value As TimeSpan)
                _dauer = value
                RaisePropertyChanged()
            End Set
        End Property
    End Class
End Namespace
