Namespace Models
    ''' <summary>
    ''' A ticket state (row of Ticket_Status).
    ''' </summary>
    <Serializable>
    Public Class clTemplateTicketStatus
        Inherits ModelBase

        ''' <summary>
        ''' Kind of a state, as stored in Ticket_Status.Status (see Ticket_StatusDefinition).
        ''' </summary>
        Public Enum StatusText
            ''' <summary>
            ''' These numbers are what the Status column holds, so renumbering or reordering the
            ''' members changes how rows already saved are read. A new instance starts as Offen (0).
            ''' </summary>
            Offen = 0
            InBearbeitung = 1
            Abgeschlossen = 2
        End Enum

        ''' <summary>
        ''' Every setter in these models stores the new value first and then calls
        ''' RaisePropertyChanged, so a listener reads the new value. It also raises the event when
        ''' the same value is assigned again.
        ''' </summary>
        Private _iD As Integer
        Public Property ID As Integer
            Get
                Return _iD
            End Get
            Set(value As Integer)
                _iD = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _sort As Integer
        ''' <summary>
        ''' Sort is a plain integer. This class does not check for duplicate or negative values.
        ''' </summary>
        Public Property Sort As Integer
            Get
                Return _sort
            End Get
            Set(value As Integer)
                _sort = value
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
        Private _status As StatusText
        Public Property Status As StatusText
            Get
                Return _status
            End Get
            Set(value As StatusText)
                _status = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Nothing means no value is set, which is distinct from TimeSpan.Zero. Code reading this
        ''' property must handle both cases.
        ''' </summary>
        Private _automatischAbschliessen As TimeSpan?
        Public Property AutomatischAbschliessen As TimeSpan?
            Get
                Return _automatischAbschliessen
            End Get
            Set(value As TimeSpan?)
                _automatischAbschliessen = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _reaktionszeit As TimeSpan?
        ''' <summary>
        ''' Nullable like AutomatischAbschliessen, so an unset value stays Nothing rather than
        ''' turning into a zero duration.
        ''' </summary>
        Public Property Reaktionszeit As TimeSpan?
            Get
                Return _reaktionszeit
            End Get
            Set(value As TimeSpan?)
                _reaktionszeit = value
                RaisePropertyChanged()
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A kind of state (row of Ticket_StatusDefinition).
    ''' </summary>
    <Serializable>
    Public Class clTemplateTicketStatusDefinition
        Inherits ModelBase

        Private _iD As Integer
        ''' <summary>
        ''' Identifies one kind of state. The Status values of clTemplateTicketStatus are the enum
        ''' numbers above, and this class does not map between them and this ID.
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
    End Class
End Namespace
