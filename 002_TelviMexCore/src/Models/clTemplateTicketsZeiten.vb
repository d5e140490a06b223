Namespace Models
    ''' <summary>
    ''' One booked time (row of ticket_zeiten).
    ''' </summary>
    <Serializable>
    Public Class clTemplateTicketsZeiten
        Inherits ModelBase

        ''' <summary>
        ''' Billing state as stored in ticket_zeiten.Berechnet.
        ''' </summary>
        Public Enum ZeitZuBerechnen
            ''' <summary>
            ''' These numbers are what the Berechnet column holds. ZuBerechnen (0) is also the value
            ''' of a new instance before anything is set.
            ''' </summary>
            ZuBerechnen = 0
            NichtBerechnen = 1
            Berechnet = 2
        End Enum

        ''' <summary>
        ''' Duration from Start to Ende, rounded up to whole intervals of Intervall minutes where one is set.
        ''' </summary>
        Public ReadOnly Property DauerIntervall As TimeSpan
            Get
                ' Negative spans are clamped to zero, so Ende before Start, or both left at
                ' Date.MinValue, gives 0. Example: 10:00 to 10:07 with Intervall 15 gives
                ' ceiling(7 / 15) × 15 = 15 minutes. With Intervall 0 or below, the exact minutes
                ' are kept, fractions included, such as 7.5.
                Dim minuten As Double = Math.Max(0, (Ende - Start).TotalMinutes)
                If Intervall > 0 Then minuten = Math.Ceiling(minuten / Intervall) * Intervall
                Return TimeSpan.FromMinutes(minuten)
            End Get
        End Property

        ''' <summary>
        ''' Billing units: DauerIntervall in units of IntervallArt minutes, or in minutes where none is set.
        ''' </summary>
        Public ReadOnly Property Einheiten As Double
            Get
                ' Example: a DauerIntervall of 15 minutes with IntervallArt 60 gives 0.25 units.
                ' With IntervallArt 0 or below the divisor is 1, so the result is 15. This
                ' property has no setter and is recomputed on every read.
                Return DauerIntervall.TotalMinutes / If(IntervallArt > 0, IntervallArt, 1)
            End Get
        End Property

        Private _iD As Integer
        ''' <summary>
        ''' The model carries ID, TicketID, TicketsID and TelLogID as separate plain integers.
        ''' Nothing enforces which of them are set or how they relate.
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
        Private _ticketID As Integer
        Public Property TicketID As Integer
            Get
                Return _ticketID
            End Get
            Set(value As Integer)
                _ticketID = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _ticketsID As Integer
        Public Property TicketsID As Integer
            Get
                Return _ticketsID
            End Get
            Set(value As Integer)
                _ticketsID = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _telLogID As Integer
        Public Property TelLogID As Integer
            Get
                Return _telLogID
            End Get
            Set(value As Integer)
                _telLogID = value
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
        Private _art As Integer
        Public Property Art As Integer
            Get
                Return _art
            End Get
            Set(value As Integer)
                _art = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _start As Date
        Public Property Start As Date
            Get
                Return _start
            End Get
            Set(value As Date)
                _start = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _ende As Date
        Public Property Ende As Date
            Get
                Return _ende
            End Get
            Set(value As Date)
                _ende = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _intervall As Integer
        ''' <summary>
        ''' Rounding step in whole minutes, used by DauerIntervall. A value of 0 or below turns
        ''' rounding off.
        ''' </summary>
        Public Property Intervall As Integer
            Get
                Return _intervall
            End Get
            Set(value As Integer)
                _intervall = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _intervallArt As Double
        ''' <summary>
        ''' Unit size in minutes, used by Einheiten as the divisor. It is a Double, so units can be
        ''' fractional, such as 7.5 minutes.
        ''' </summary>
        Public Property IntervallArt As Double
            Get
                Return _intervallArt
            End Get
            Set(value As Double)
                _intervallArt = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _berechnen As ZeitZuBerechnen
        Public Property Berechnen As ZeitZuBerechnen
            Get
                Return _berechnen
            End Get
            Set(value As ZeitZuBerechnen)
                _berechnen = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _mitarbeiter As clTemplateMitarbeiter
        ''' <summary>
        ''' Here the employee is an object, whereas clTemplateTicketText stores an ID. It is Nothing
        ''' until set.
        ''' </summary>
        Public Property Mitarbeiter As clTemplateMitarbeiter
            Get
                Return _mitarbeiter
            End Get
            Set(value As clTemplateMitarbeiter)
                _mitarbeiter = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _notiz As String
        Public Property Notiz As String
            Get
                Return _notiz
            End Get
            Set(value As String)
                _notiz = value
                RaisePropertyChanged()
            End Set
        End Property
    End Class
End Namespace
