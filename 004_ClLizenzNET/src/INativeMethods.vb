''' <summary>
''' Defines the operations a native licensing wrapper offers: setup and teardown, querying, taking
''' and releasing licenses, reporting revenue, setting log and token paths, and a bit test.
''' NativeMethods32 and NativeMethods64 implement it over Native.N32 and Native.N64, and in both
''' Dispose calls DeInit.
''' </summary>
Public Interface INativeMethods
    Inherits IDisposable

    Sub Init()

    Sub DeInit()

    Function GetLicense2(LicenseCode As String, ProgramCode As String) As List(Of GetLicenseResult)

    Function SetLicense(LicenseCode As String, ProgramCode As String, Version As String, UserName As String, HostName As String, UserId As String, Shareable As Boolean) As LicenseResult

    Function FreeLicense(LicenseCode As String, ProgramCode As String, UserName As String, HostName As String, UserId As String) As LicenseResult

    Sub SetLogPath(Path As String)

    Sub SetTokenPath(Path As String)

    Function GetLicenseInfo(Eintrag As String, Inhalt As String) As LicenseResult

    Function SetLicenseRevenue(LicenseCode As String, ProgramCode As String, Month As Integer, Year As Integer, Revenue As Double) As LicenseResult

    Function IsBitSet(Value As Int64, Index As Integer) As Boolean

End Interface
