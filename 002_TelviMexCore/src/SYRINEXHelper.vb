Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text


Public Class SYRINEXHelper


    ''' <summary>
    ''' Copies the values of row DataRowID of dt onto the properties of my_class whose name equals a
    ''' column name, and returns the same object. Columns with no matching property are ignored. A
    ''' DBNull cell leaves its property as it was. If one column fails, for example because its
    ''' value can't be converted to the property's type, the exception is swallowed and the loop
    ''' goes on with the next column.
    ''' </summary>
    Public Shared Function FillClass(ByVal my_class As Object, ByVal dt As DataTable, Optional ByVal DataRowID As Integer = 0)
        For i As Integer = 0 To dt.Columns.Count - 1

            If dt.Rows(DataRowID).Item(i) Is DBNull.Value Then
                Continue For
            End If


            Try
                Dim SpaltenName = dt.Columns(i).ColumnName
                Dim sp_dtype As String = dt.Columns(i).DataType.ToString
                Dim d_wert = dt.Rows(DataRowID).Item(i)
                Dim d As DateTime
                Dim datstr As String
                ' Any column whose .NET type name contains "date" (such as System.DateTime) is
                ' turned into a string formatted as year-month-day hours:minutes:seconds on a
                ' 24-hour clock. The target property therefore receives text, not a DateTime.
                If sp_dtype.ToLower.Contains("date") Then
                    d = d_wert
                    datstr = d.ToString("yyyy-MM-dd HH:mm:ss")
                    d_wert = datstr
                End If
                ' The property list is read again by reflection for every column. The match
                ' compares names only, not types.
                Dim properties() As PropertyInfo = my_class.GetType().GetProperties()
                Dim found As Boolean = False
                For Each [property] As PropertyInfo In properties

                    If [property].Name = SpaltenName Then
                        found = True
                        Exit For
                    End If

                Next
                If found = True Then
                    ' CallByName sets the property late-bound, so the Visual Basic runtime does
                    ' the type conversion. A failed conversion ends in the Catch below.
                    CallByName(my_class, SpaltenName, CallType.Set, d_wert)

                End If
            Catch ex As Exception
            End Try
        Next


        Return my_class


    End Function


    ''' <summary>
    ''' Encodes the input as ASCII, so any non-ASCII character turns into "?" before hashing. It
    ''' then builds 32 uppercase hex characters from the 16 MD5 bytes. For the same ASCII input this
    ''' gives the same digits as clMD5.GetMd5Hash, but in a different case.
    ''' </summary>
    Public Shared Function MD5StringHash(ByVal strString As String) As String


        Dim objMD5CryptoServiceProvider As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim arrByteSource, arrByteDestination As Byte()
        Dim strMD5 As String = ""
        Dim strHex As String = ""

        arrByteSource = Encoding.ASCII.GetBytes(strString)
        arrByteDestination = objMD5CryptoServiceProvider.ComputeHash(arrByteSource)

        For c As Integer = 0 To arrByteDestination.Length - 1
            strHex = Hex(arrByteDestination(c))
            ' Hex drops leading zeros, so the byte 10 gives "A", which is padded to "0A" to keep
            ' two characters per byte.
            If Len(strHex) = 1 Then strHex = "0" & strHex
            strMD5 &= strHex
        Next

        Return strMD5

    End Function

    ''' <summary>
    ''' An empty datum gives an empty string. Any other value is parsed with the current culture,
    ''' and DateTime.Parse throws if it can't read it. When art is "ms" the date part has no dashes;
    ''' any other art gives the dashed form.
    ''' </summary>
    Public Shared Function GetDateForSQL(ByVal datum As String, ByVal art As String) As String


        If datum = "" Then
            Return ""
        End If
        Dim d As DateTime = DateTime.Parse(datum)

        If art = "ms" Then
            Return d.ToString("yyyyMMdd HH:mm:ss")
        End If

        Return d.ToString("yyyy-MM-dd HH:mm:ss")


    End Function


End Class
