''' <summary>
''' Collects license settings through chainable Add methods, each returning the same builder, and
''' turns them into a License with Build. Calls may come in any order and may repeat, with the last
''' value winning; fields never set reach License as Nothing.
''' </summary>
Public Class LicenseBuilder


    Private _licenseCode As String
    Private _programmCode As String
    Private _programmVersion As String
    ''' <summary>
    ''' Stays False unless IsShareable is called, and no method resets it.
    ''' </summary>
    Private _isShareable As Boolean = False
    Private _userName As String
    Private _hostName As String
    Private _userId As String
    Public Function AddLicenseCode(LicenseCode As String) As LicenseBuilder
        _licenseCode = LicenseCode
        Return Me
    End Function

    Public Function AddProgrammCode(ProgrammCode As String) As LicenseBuilder
        _programmCode = ProgrammCode
        Return Me
    End Function
    Public Function AddProgrammVersion(ProgrammVersion As String) As LicenseBuilder
        _programmVersion = ProgrammVersion
        Return Me
    End Function
    Public Function IsShareable() As LicenseBuilder
        _isShareable = True
        Return Me
    End Function
    ''' <summary>
    ''' A blank or omitted argument stores the current user name at this call rather than at Build.
    ''' </summary>
    Public Function AddUserName(Optional UserName As String = Nothing) As LicenseBuilder
        If String.IsNullOrWhiteSpace(UserName) Then
            _userName = Environment.UserName
        Else
            _userName = UserName
        End If
        Return Me
    End Function
    Public Function AddHostName(Optional HostName As String = Nothing) As LicenseBuilder
        If String.IsNullOrWhiteSpace(HostName) Then
            _hostName = Environment.MachineName
        Else
            _hostName = HostName
        End If
        Return Me
    End Function
    ''' <summary>
    ''' Like AddHostName, a blank argument falls back to the machine name, not to a user value.
    ''' </summary>
    Public Function AddUserId(Optional UserId As String = Nothing) As LicenseBuilder
        If String.IsNullOrWhiteSpace(UserId) Then
            _userId = Environment.MachineName
        Else
            _userId = UserId
        End If
        Return Me
    End Function
    Public Function [Build]() As License
        Dim _l = New License(_licenseCode, _programmCode, _programmVersion, _isShareable) With {.UserName = _userName, .HostName = _hostName, .UserId = _userId}
        ' Runs after the With initializer, so it only patches identity fields whose Add method was
        ' never called or got a blank value. For example, a builder given only AddLicenseCode
        ' still yields UserName = Environment.UserName.
        _l.TryFill()
        Return _l
    End Function
End Class
