' Wraps the Native.N32 entry points behind INativeMethods and turns their raw return codes and
' unmanaged text buffers into managed results. Each call that returns text allocates an unmanaged
' buffer, passes it to the native function, copies the text into a .NET string, and then frees the
' buffer through FreeMemory before returning.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json

Public Class NativeMethods32
    Inherits NativeMethodsBase
    Implements INativeMethods

    Public Sub Init() Implements INativeMethods.Init
        Native.N32.Init()
    End Sub

    Public Sub DeInit() Implements INativeMethods.DeInit
        Native.N32.DeInit()
    End Sub

    ''' <summary>
    ''' Dispose and DeInit are the same call here, so calling DeInit and then disposing reaches
    ''' Native.N32.DeInit twice.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DeInit()
    End Sub

    Public Function GetLicense2(LicenseCode As String, ProgramCode As String) As List(Of GetLicenseResult) Implements INativeMethods.GetLicense2
        ' This is 510 bytes, which holds 255 two-byte characters; the same error buffer goes to
        ' both native calls.
        Dim ptrError As IntPtr = Marshal.AllocHGlobal(MaxCharCount * 2)
        ' This is a size query: no result buffer is passed, and the return value becomes the
        ' number of two-byte characters to allocate next.
        Dim size1 As UInt32 = Native.N32.GetLizenz2(LicenseCode, ProgramCode, Nothing, Nothing, Nothing, Nothing, Nothing, ptrError, Nothing)
        ' For example, a returned size of 100 gives a 200-byte buffer, and size1 is passed back as
        ' that buffer's capacity.
        Dim ptrResult As IntPtr = Marshal.AllocHGlobal(CInt(size1) * 2)
        Native.N32.GetLizenz2(LicenseCode, ProgramCode, Nothing, Nothing, Nothing, ptrResult, size1, ptrError, Nothing)
        ' The text must be copied into a managed string before FreeMemory runs; Ignore leaves a
        ' property at its default wherever the JSON holds null.
        Dim jsonResult As List(Of GetLicenseResult) = JsonConvert.DeserializeObject(Of List(Of GetLicenseResult))(Marshal.PtrToStringAuto(ptrResult), New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
        FreeMemory(ptrError, ptrResult)
        Return jsonResult
    End Function

    Public Function SetLicense(LicenseCode As String, ProgramCode As String, Version As String, UserName As String, HostName As String, UserId As String, Shareable As Boolean) As LicenseResult Implements INativeMethods.SetLicense
        Dim hString As IntPtr = Marshal.AllocHGlobal(MaxCharCount * 2)
        ' The flag is inverted: Shareable True is sent as 0 and False as 1.
        Dim code As UInt32 = Native.N32.SetLizenz(LicenseCode, ProgramCode, Version, UserName, HostName, UserId, If(Shareable, 0, 1), hString)
        Dim error1 As String = Marshal.PtrToStringAuto(hString)
        FreeMemory(hString)
        ' VB reads .Success = code = 0 as a comparison, so code 0 gives Success True, while code 3
        ' gives Success False with ErrorCode 3.
        Return New LicenseResult With {
            .Errortext = error1,
            .Success = code = 0,
            .ErrorCode = code
        }
    End Function

    Public Function FreeLicense(LicenseCode As String, ProgramCode As String, UserName As String, HostName As String, UserId As String) As LicenseResult Implements INativeMethods.FreeLicense
        Dim hstring As IntPtr = Marshal.AllocHGlobal(MaxCharCount * 2)
        Dim code As UInt32 = Native.N32.FreeLizenz(LicenseCode, ProgramCode, UserName, HostName, UserId, hstring)
        Dim error1 As String = Marshal.PtrToStringAuto(hstring)
        FreeMemory(hstring)
        Return New LicenseResult With {
            .Errortext = error1,
            .Success = code = 0,
            .ErrorCode = code
        }
    End Function

    Public Sub SetLogPath(Path As String) Implements INativeMethods.SetLogPath
        Native.N32.SetLogPath(Path)
    End Sub

    Public Sub SetTokenPath(Path As String) Implements INativeMethods.SetTokenPath
        Native.N32.SetTokenPath(Path)
    End Sub

    Public Function GetLicenseInfo(Eintrag As String, Inhalt As String) As LicenseResult Implements INativeMethods.GetLicenseInfo
        Dim hstring As IntPtr = Marshal.AllocHGlobal(MaxCharCount * 2)
        Dim code As UInt32 = Native.N32.GetLizInfo(Eintrag, hstring)
        Dim error1 As String = Marshal.PtrToStringAuto(hstring)
        FreeMemory(hstring)
        Return New LicenseResult With {
            .Errortext = error1,
            .Success = code = 0,
            .ErrorCode = code
        }
    End Function

    Public Function SetLicenseRevenue(LicenseCode As String, ProgramCode As String, Month As Integer, Year As Integer, Revenue As Double) As LicenseResult Implements INativeMethods.SetLicenseRevenue
        Dim hstring As IntPtr = Marshal.AllocHGlobal(MaxCharCount * 2)
        Dim code As UInt32 = Native.N32.SetLizenzUmsatz(LicenseCode, ProgramCode, Month, Year, Revenue, hstring)
        Dim error1 As String = Marshal.PtrToStringAuto(hstring)
        FreeMemory(hstring)
        Return New LicenseResult With {
            .Errortext = error1,
            .Success = code = 0,
            .ErrorCode = code
        }
    End Function

    ''' <summary>
    ''' Long and Int64 are the same type, so this matches the interface's Int64 signature.
    ''' </summary>
    Public Function IsBitSet(Value As Long, Index As Integer) As Boolean Implements INativeMethods.IsBitSet
        Return Native.N32.BitGesetzt(Value, Index)
    End Function

End Class
