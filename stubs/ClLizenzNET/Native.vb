' Stand-in for the native licence library (and the licence server behind it) that ClLizenzNET's
' NativeMethods32/NativeMethods64 call as Native.N32 / Native.N64. The library can't be had here.
' It always refuses: booking, freeing, info and revenue calls return a non-zero code with a text in
' the error buffer, GetLizenz2 yields an empty list, BitGesetzt is False. Nothing makes it accept.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Native

    Public Class RefusingLicenseLibrary
        Private Const Refused As UInteger = 1
        Private Const RefusalText As String = "Lizenzserver nicht erreichbar: Lizenz verweigert"
        Private Const ErrorBufferSize As Integer = 510

        Public Shared Sub Init()
        End Sub

        Public Shared Sub DeInit()
        End Sub

        Public Shared Sub SetLogPath(Path As String)
        End Sub

        Public Shared Sub SetTokenPath(Path As String)
        End Sub

        Public Shared Function GetLizenz2(LicenseCode As String, ProgramCode As String, a As Object, b As Object, c As Object, Result As IntPtr, Size As UInteger, ErrorText As IntPtr, d As Object) As UInteger
            Const EmptyList As String = "[]"
            If Result = IntPtr.Zero Then Return CUInt(EmptyList.Length + 1)
            WriteText(Result, EmptyList, CInt(Size) * 2)
            Return 0
        End Function

        Public Shared Function SetLizenz(LicenseCode As String, ProgramCode As String, Version As String, UserName As String, HostName As String, UserId As String, Shareable As Integer, ErrorText As IntPtr) As UInteger
            Return Refuse(ErrorText)
        End Function

        Public Shared Function FreeLizenz(LicenseCode As String, ProgramCode As String, UserName As String, HostName As String, UserId As String, ErrorText As IntPtr) As UInteger
            Return Refuse(ErrorText)
        End Function

        Public Shared Function GetLizInfo(Eintrag As String, ErrorText As IntPtr) As UInteger
            Return Refuse(ErrorText)
        End Function

        Public Shared Function SetLizenzUmsatz(LicenseCode As String, ProgramCode As String, Month As Integer, Year As Integer, Revenue As Double, ErrorText As IntPtr) As UInteger
            Return Refuse(ErrorText)
        End Function

        Public Shared Function BitGesetzt(Value As Long, Index As Integer) As Boolean
            Return False
        End Function

        Private Shared Function Refuse(ErrorText As IntPtr) As UInteger
            WriteText(ErrorText, RefusalText, ErrorBufferSize)
            Return Refused
        End Function

        ''' <summary>Writes a NUL-terminated text in the encoding Marshal.PtrToStringAuto reads: UTF-16 on Windows, UTF-8 elsewhere.</summary>
        Private Shared Sub WriteText(Buffer As IntPtr, Text As String, BufferSize As Integer)
            Dim encoding As Encoding = If(OperatingSystem.IsWindows(), Encoding.Unicode, Encoding.UTF8)
            Dim bytes As Byte() = encoding.GetBytes(Text & ChrW(0))
            Marshal.Copy(bytes, 0, Buffer, Math.Min(bytes.Length, BufferSize))
        End Sub
    End Class

    Public Class N32
        Inherits RefusingLicenseLibrary
    End Class

    Public Class N64
        Inherits RefusingLicenseLibrary
    End Class

End Namespace
