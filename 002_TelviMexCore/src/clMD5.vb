Imports System.Security.Cryptography
Imports System.Text

Public Class clMD5
    ''' <summary>
    ''' Encodes the input as UTF-8 and writes each of the 16 MD5 bytes as two lowercase hex digits,
    ''' giving 32 characters. For example, the byte 10 becomes "0a". A Nothing input makes GetBytes
    ''' throw.
    ''' </summary>
    Public Shared Function GetMd5Hash(input As String) As String
        Dim hash As String = ""
        Using md5Algorithmus As MD5 = MD5.Create()
            Dim data As Byte() = md5Algorithmus.ComputeHash(Encoding.UTF8.GetBytes(input))
            Dim sBuilder As New StringBuilder()
            Dim i As Integer
            For i = 0 To data.Length - 1
                sBuilder.Append(data(i).ToString("x2"))
            Next
            hash = sBuilder.ToString()
        End Using
        ' Return the hexadecimal string.
        Return hash
    End Function
End Class
