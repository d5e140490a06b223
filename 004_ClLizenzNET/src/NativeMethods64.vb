' Wraps the Native.N64 entry points behind INativeMethods and mirrors NativeMethods32 call for
' call, differing only in the native class it targets. Each call that returns text allocates an
' unmanaged buffer, hands it to the native function, copies the text into a .NET string, and frees
' the buffer through FreeMemory before returning.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json

Public Class NativeMethods64
    Inherits NativeMethodsBase
    Implements INativeMethods

    Public Sub Init() Implements INativeMethods.Init
        Native.N64.Init()
    End Sub

    Public Sub DeInit() Implements INativeMethods.DeInit
        Native.N64.DeInit()
    End Sub

    ''' <summary>
    ''' Dispose only forwards to DeInit, so an explicit DeInit followed by disposal reaches
    ''' Native.N64.DeInit twice.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DeInit()
    End Sub

    Public Function GetLicense2(LicenseCode As String, ProgramCode As String) As List(Of GetLicenseResult) Implements INativeMethods.GetLicense2
        ' MaxCharCount * 2 gives 510 bytes, which holds 255 two-byte characters; both native calls
        ' share this error buffer.
        Dim ptrError As IntPtr = Marshal.AllocHGlobal(MaxCharCount * 2)
        ' The first call passes no result buffer, and its return value is used as the character
        ' count of the result buffer allocated below.
        Dim size1 As UInt32 = Native.N64.GetLizenz2(LicenseCode, ProgramCode, Nothing, Nothing, Nothing, Nothing, Nothing, ptrError, Nothing)
        ' The count is doubled into bytes, so a returned size of 100 gives a 200-byte buffer, and
        ' that size is passed back as its capacity.
        Dim ptrResult As IntPtr = Marshal.AllocHGlobal(CInt(size1) * 2)
        Native.N64.GetLizenz2(LicenseCode, ProgramCode, Nothing, Nothing, Nothing, ptrResult, size1, ptrError, Nothing)
        ' The text is read into a managed string before both buffers are released; with Ignore,
        ' any null value in the JSON leaves the property at its default.
        Dim jsonResult As List(Of GetLicenseResult) = JsonConvert.DeserializeObject(Of List(Of GetLicenseResult))(Marshal.PtrToStringAuto(ptrResult), New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
        FreeMemory(ptrError, ptrResult)
        Return jsonResult
    End Function

    Public Function SetLicense(LicenseCode As String, ProgramCode As String, Version As String, UserName As String, HostName As String, UserId As String, Shareable As Boolean) As LicenseResult Implements INativeMethods.SetLicense
        Dim hString As IntPtr = Marshal.AllocHGlobal(MaxCharCount * 2)
        ' Shareable is sent inverted: True becomes 0 and False becomes 1.
        Dim code As UInt32 = Native.N64.SetLizenz(LicenseCode, ProgramCode, Version, UserName, HostName, UserId, If(Shareable, 0, 1), hString)
        Dim error1 As String = Marshal.PtrToStringAuto(hString)
        FreeMemory(hString)
        ' .Success = code = 0 compares code with 0, so code 0 means Success True, and code 7 gives
        ' Success False with ErrorCode 7.
        Return New LicenseResult With {
            .Errortext = error1,
            .Success = code = 0,
            .ErrorCode = code
        }
    End Function

    Public Function FreeLicense(LicenseCode As String, ProgramCode As String, UserName As String, HostName As String, UserId As String) As LicenseResult Implements INativeMethods.FreeLicense
        Dim hstring As IntPtr = Marshal.AllocHGlobal(MaxCharCount * 2)
        Dim code As UInt32 = Native.N64.FreeLizenz(LicenseCode, ProgramCode, UserName, HostName, UserId, hstring)
        Dim error1 As String = Marshal.PtrToStringAuto(hstring)
        FreeMemory(hstring)
        Return New LicenseResult With {
            .Errortext = error1,
            .Success = code = 0,
            .ErrorCode = code
        }
    End Function

    Public Sub SetLogPath(Path As String) Implements INativeMethods.SetLogPath
        Native.N64.SetLogPath(Path)
    End Sub

    Public Sub SetTokenPath(Path As String) Implements INativeMethods.SetTokenPath
        Native.N64.SetTokenPath(Path)
    End Sub

    Public Function GetLicenseInfo(Eintrag As String, Inhalt As String) As LicenseResult Implements INativeMethods.GetLicenseInfo
        Dim hstring As IntPtr = Marshal.AllocHGlobal(MaxCharCount * 2)
        Dim code As UInt32 = Native.N64.GetLizInfo(Eintrag, hstring)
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
        Dim code As UInt32 = Native.N64.SetLizenzUmsatz(LicenseCode, ProgramCode, Month, Year, Revenue, hstring)
        Dim error1 As String = Marshal.PtrToStringAuto(hstring)
        FreeMemory(hstring)
        Return New LicenseResult With {
            .Errortext = error1,
            .Success = code = 0,
            .ErrorCode = code
        }
    End Function

    ''' <summary>
    ''' Long is Int64 in VB, so this satisfies the interface signature.
    ''' </summary>
    Public Function IsBitSet(Value As Long, Index As Integer) As Boolean Implements INativeMethods.IsBitSet
        Return Native.N64.BitGesetzt(Value, Index)
    End Function

End Class
