Namespace Models
    ''' <summary>
    ''' One text entry (row of TicketTexteHTML) of a subticket.
    ''' </summary>
    <Serializable>
    Public Class clTemplateTicketText
        Inherits ModelBase

        ''' <summary>
        ''' Like the other models, this class only holds values. Each setter stores the value and
        ''' raises change notification; none of them validates input.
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
        Private _datum As Date
        ''' <summary>
        ''' A Date that has never been set stays at Date.MinValue, not Nothing.
        ''' </summary>
        Public Property Datum As Date
            Get
                Return _datum
            End Get
            Set(value As Date)
                _datum = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _vonHeader As String
        Public Property VonHeader As String
            Get
                Return _vonHeader
            End Get
            Set(value As String)
                _vonHeader = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' HTMLText and PlainText are independent fields. Setting one does not derive or clear the
        ''' other, so a caller that changes the text must set both.
        ''' </summary>
        Private _hTMLText As String
        Public Property HTMLText As String
            Get
                Return _hTMLText
            End Get
            Set(value As String)
                _hTMLText = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _plainText As String
        Public Property PlainText As String
            Get
                Return _plainText
            End Get
            Set(value As String)
                _plainText = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _mitarbeiter As Integer
        ''' <summary>
        ''' Mitarbeiter holds an ID and MitarbeiterOb holds an object. Neither setter updates the
        ''' other, so the two can disagree unless the caller sets both.
        ''' </summary>
        Public Property Mitarbeiter As Integer
            Get
                Return _mitarbeiter
            End Get
            Set(value As Integer)
                _mitarbeiter = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _mitarbeiterOb As clTemplateMitarbeiter
        Public Property MitarbeiterOb As clTemplateMitarbeiter
            Get
                Return _mitarbeiterOb
            End Get
            Set(value As clTemplateMitarbeiter)
                _mitarbeiterOb = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _mailID As Integer
        ''' <summary>
        ''' Stays 0 when no mail is linked, because Integer has no Nothing value here.
        ''' </summary>
        Public Property MailID As Integer
            Get
                Return _mailID
            End Get
            Set(value As Integer)
                _mailID = value
                RaisePropertyChanged()
            End Set
        End Property
    End Class
End Namespace
