''' <summary>
''' Carries the identity a license is booked, queried or freed under: license and program codes,
''' version, sharing flag, and the user, host and user ID. The constructor is Friend, so outside
''' this assembly instances come from LicenseBuilder.Build, which calls TryFill to default the
''' identity fields. LicenseManager.SetLicense then stores the object, and its operations read these
''' properties.
''' </summary>
Public Class License
    Private _shareable As Boolean

    Private _programVersion As String
    Private _programCode As String
    Private _userId As String
    Private _hostName As String
    Private _userName As String
    Private _licenseCode As String

    Property LicenseCode As String
        Get
            Return _licenseCode
        End Get
        Set(value As String)
            _licenseCode = value
        End Set
    End Property
    Property UserName As String
        Get
            Return _userName
        End Get
        Set(value As String)
            _userName = value
        End Set
    End Property
    Property HostName As String
        Get
            Return _hostName
        End Get
        Set(value As String)
            _hostName = value
        End Set
    End Property
    Property UserId As String
        Get
            Return _userId
        End Get
        Set(value As String)
            _userId = value
        End Set
    End Property
    Property ProgramCode As String
        Get
            Return _programCode
        End Get
        Set(value As String)
            _programCode = value
        End Set
    End Property
    Property ProgramVersion As String
        Get
            Return _programVersion
        End Get
        Set(value As String)
            _programVersion = value
        End Set
    End Property
    Property Shareable As Boolean
        Get
            Return _shareable
        End Get
        Set(value As Boolean)
            _shareable = value
        End Set
    End Property

    ''' <summary>
    ''' Sets only the code, version and sharing values; UserName, HostName and UserId stay Nothing
    ''' until they are assigned or filled by TryFill.
    ''' </summary>
    Friend Sub New(LicenseCode As String, ProgramCode As String, ProgramVersion As String, Shareable As Boolean)
        Me.LicenseCode = LicenseCode
        Me.ProgramCode = ProgramCode
        Me.ProgramVersion = ProgramVersion
        Me.Shareable = Shareable
    End Sub

    ''' <summary>
    ''' Replaces only fields that are null or whitespace, so explicit values survive. UserId and
    ''' HostName both fall back to the machine name, so a default-filled license holds the same
    ''' value in each.
    ''' </summary>
    Public Sub TryFill()
        If String.IsNullOrWhiteSpace(Me.UserName) Then Me.UserName = Environment.UserName
        If String.IsNullOrWhiteSpace(Me.UserId) Then Me.UserId = Environment.MachineName
        If String.IsNullOrWhiteSpace(Me.HostName) Then Me.HostName = Environment.MachineName
    End Sub

End Class
