Namespace Models
    ''' <summary>
    ''' An attachment of a subticket, saved as a file under the attachment folder and a row of Ticket_Anhaenge.
    ''' </summary>
    <Serializable>
    Public Class clTemplateTicketsAnhang
        Inherits ModelBase

        Private _identifikation As String
        ''' <summary>
        ''' A string key for the attachment, separate from Bezeichnung. This class does not check
        ''' that it is unique.
        ''' </summary>
        Public Property Identifikation As String
            Get
                Return _identifikation
            End Get
            Set(value As String)
                _identifikation = value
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
        Private _data As Byte()
        ''' <summary>
        ''' The setter keeps the array reference it is given. Changing bytes inside that array
        ''' raises no change notification and also affects any other holder of the same array.
        ''' </summary>
        Public Property Data As Byte()
            Get
                Return _data
            End Get
            Set(value As Byte())
                _data = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _mail As Integer
        ''' <summary>
        ''' Mail is 0 when unset. AnhangInMail is a separate flag, and nothing here keeps the two
        ''' consistent.
        ''' </summary>
        Public Property Mail As Integer
            Get
                Return _mail
            End Get
            Set(value As Integer)
                _mail = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _anhangInMail As Boolean
        Public Property AnhangInMail As Boolean
            Get
                Return _anhangInMail
            End Get
            Set(value As Boolean)
                _anhangInMail = value
                RaisePropertyChanged()
            End Set
        End Property
    End Class
End Namespace
