''' <summary>
''' Wraps a native licensing layer chosen by process bitness and drives license lookup, booking,
''' release and revenue reporting for one stored License. Create builds the instance and runs the
''' native Init. SetLicense must store a License before the other operations can work, and Close or
''' Dispose runs DeInit. GetLicense, BookLicense, FreeLicense and AddRevenue turn native exceptions
''' into a failed LicenseResult and raise OnResult once per call, so subscribers see error text that
''' the Boolean or list return value hides.
''' </summary>
Public Class LicenseManager
    Implements IDisposable
    Public Event OnResult As EventHandler(Of LicenseResult)

    Private _license As License
    Private _nativeMethods As INativeMethods
    ''' <summary>
    ''' Private so that Create is the only way to build an instance; Init runs here, before any
    ''' other native call.
    ''' </summary>
    Private Sub New(NativeMethods As INativeMethods)
        _nativeMethods = NativeMethods
        _nativeMethods.Init()
    End Sub

    Public Shared Function Create() As LicenseManager
        ' IntPtr.Size is 8 in a 64-bit process, so 8 * 8 = 64 selects NativeMethods64; a 4-byte
        ' pointer gives 32 and NativeMethods32.
        Dim _is64Bit As Boolean = (IntPtr.Size * 8) = 64
        Dim _nativeMethods As INativeMethods = Nothing
        If _is64Bit Then _nativeMethods = New NativeMethods64() Else _nativeMethods = New NativeMethods32()
        Return New LicenseManager(_nativeMethods)
    End Function

    ''' <summary>
    ''' Stores the license only when it, its LicenseCode and its UserId are present, and otherwise
    ''' returns False without raising OnResult. ProgramCode and the other fields are checked later
    ''' by each operation.
    ''' </summary>
    Public Function SetLicense(License As License) As Boolean
        If License Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(License.LicenseCode) Then Return False
        If String.IsNullOrWhiteSpace(License.UserId) Then Return False
        _license = License
        Return True
    End Function

    Public Function GetLicense() As List(Of GetLicenseResult)
        If _license Is Nothing OrElse
        String.IsNullOrWhiteSpace(_license.LicenseCode) OrElse
            String.IsNullOrWhiteSpace(_license.ProgramCode) Then
            RaiseEvent OnResult(Me, New LicenseResult With {
                .Success = False,
                .Errortext = "Problem beim Abrufen der Lizenzdetails. Möglicherweise sind nicht alle Felder gesetzt"
            })
            ' Returns a new empty list rather than Nothing, so callers can iterate without a null
            ' check.
            Return Enumerable.Empty(Of GetLicenseResult).ToList()
        End If

        Dim _result As List(Of GetLicenseResult)
        Dim _success As LicenseResult
        Try
            _result = _nativeMethods.GetLicense2(_license.LicenseCode, _license.ProgramCode)
            _success = New LicenseResult() With {.Success = True}
        Catch ex As Exception
            _result = Enumerable.Empty(Of GetLicenseResult).ToList()
            _success = New LicenseResult() With {.Success = False, .Errortext = ex.Message}
        End Try
        RaiseEvent OnResult(Me, _success)
        Return _result
    End Function

    Public Function BookLicense() As Boolean
        ' Booking needs every string field of the license; Shareable is a Boolean and is passed as
        ' it stands.
        If _license Is Nothing OrElse
            String.IsNullOrWhiteSpace(_license.LicenseCode) OrElse
            String.IsNullOrWhiteSpace(_license.ProgramCode) OrElse
            String.IsNullOrWhiteSpace(_license.ProgramVersion) OrElse
            String.IsNullOrWhiteSpace(_license.UserName) OrElse
            String.IsNullOrWhiteSpace(_license.HostName) OrElse
            String.IsNullOrWhiteSpace(_license.UserId) Then
            RaiseEvent OnResult(Me, New LicenseResult With {
                .Success = False,
                .Errortext = "Problem beim buchen der Lizenz. Möglicherweise sind nicht alle Felder gesetzt"
            })
            Return False
        End If

        Dim _result As LicenseResult
        Try
            _result = _nativeMethods.SetLicense(_license.LicenseCode, _license.ProgramCode, _license.ProgramVersion, _license.UserName, _license.HostName, _license.UserId, _license.Shareable)
        Catch ex As Exception
            _result = New LicenseResult() With {.Success = False, .Errortext = ex.Message}
        End Try
        RaiseEvent OnResult(Me, _result)
        ' The native result goes to OnResult unchanged, so any ErrorCode it holds reaches
        ' subscribers, while the caller gets only Success.
        Return _result.Success
    End Function

    Public Function FreeLicense() As Boolean
        ' Same checks as BookLicense except ProgramVersion, which the native release call does not
        ' take.
        If _license Is Nothing OrElse
           String.IsNullOrWhiteSpace(_license.LicenseCode) OrElse
           String.IsNullOrWhiteSpace(_license.ProgramCode) OrElse
           String.IsNullOrWhiteSpace(_license.UserName) OrElse
           String.IsNullOrWhiteSpace(_license.HostName) OrElse
           String.IsNullOrWhiteSpace(_license.UserId) Then
            RaiseEvent OnResult(Me, New LicenseResult With {
                .Success = False,
                .Errortext = "Problem beim freigeben der Lizenz. Möglicherweise sind nicht alle Felder gesetzt"
            })
            Return False
        End If

        Dim _result As LicenseResult
        Try
            _result = _nativeMethods.FreeLicense(_license.LicenseCode, _license.ProgramCode, _license.UserName, _license.HostName, _license.UserId)
        Catch ex As Exception
            _result = New LicenseResult() With {.Success = False, .Errortext = ex.Message}
        End Try
        RaiseEvent OnResult(Me, _result)
        Return _result.Success
    End Function

    Public Function AddRevenue(Amount As Double) As Boolean
        Return AddRevenue(Amount, 100)
    End Function

    Public Function AddRevenue(Amount As Double, Percent As Double) As Boolean
        Return AddRevenue(Amount, Percent, Date.Now.Month, Date.Now.Year)
    End Function

    Public Function AddRevenue(Amount As Double, Percent As Double, Month As Integer, Year As Integer) As Boolean
        Dim _result As LicenseResult
        Try
            ' Reports only the given share of the amount: Amount 200 with Percent 15 gives 200 *
            ' 0.15 = 30.
            Dim PercentCalculated = Amount * (Percent / 100)
            _result = _nativeMethods.SetLicenseRevenue(_license.LicenseCode, _license.ProgramCode, Month, Year, PercentCalculated)
        Catch ex As Exception
            _result = New LicenseResult() With {.Success = False, .Errortext = ex.Message}
        End Try
        RaiseEvent OnResult(Me, _result)
        Return _result.Success
    End Function

    Public Function CheckBitSet(FeatureMap As Integer, BitIndex As Integer) As Boolean
        Return _nativeMethods.IsBitSet(FeatureMap, BitIndex)
    End Function

    ''' <summary>
    ''' Tests one bit without the native layer. FeatureMap 6 (binary 110) with BitIndex 1 gives
    ''' bitFlag 2, and 6 And 2 = 2, so True; BitIndex 0 gives 6 And 1 = 0, so False.
    ''' </summary>
    Public Function CheckBitSetManuell(FeatureMap As Integer, BitIndex As Integer) As Boolean
        Dim bitFlag As Integer = 1 << BitIndex
        Return (FeatureMap And bitFlag) = bitFlag
    End Function

    ''' <summary>
    ''' True only when every bit in Flags is also set in FeatureMap: FeatureMap 13 (1101) with Flags
    ''' 5 (0101) gives 13 And 5 = 5, so True, while Flags 2 gives 0 and False.
    ''' </summary>
    Public Function FeatureMapContains(FeatureMap As Integer, Flags As Integer) As Boolean
        If Flags < 1 Then
            ' Success keeps its default False, so subscribers see the rejected Flags value as an
            ' error.
            RaiseEvent OnResult(Me, New LicenseResult With {
                .Errortext = "Flags darf nicht kleiner als 1 sein!"
            })
            Return False
        End If
        Return (FeatureMap And Flags) = Flags
    End Function

    Public Sub SetLogPath(Path As String)
        _nativeMethods.SetLogPath(Path)
    End Sub

    Public Sub SetTokenPath(Path As String)
        _nativeMethods.SetTokenPath(Path)
    End Sub

    Public Sub Close()
        ' Dispose calls this, so a Using block releases the native layer on exit.
        _nativeMethods.DeInit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

End Class
