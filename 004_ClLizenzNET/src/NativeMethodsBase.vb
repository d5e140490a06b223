' Holds the buffer limit and release routine shared by the 32- and 64-bit wrappers.
Imports System.Runtime.InteropServices

Public MustInherit Class NativeMethodsBase
    Protected Const MaxCharCount As Integer = 255

    Public Sub FreeMemory(ParamArray memory() As IntPtr)
        For Each item In memory
            Marshal.FreeHGlobal(item)
        Next
    End Sub
End Class
