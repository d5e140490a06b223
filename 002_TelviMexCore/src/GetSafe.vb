' Converts raw database field values to .NET types and maps DBNull to a default value (0, empty
' string, False, Nothing) instead of throwing. ToIntArray applies the integer conversion to the
' first column of each row of a table.
Imports System.Data.SqlClient
Public Class GetSafe
    Public Shared Function ToInt(ByVal o As Object) As Integer

        If o IsNot DBNull.Value Then
            Dim h As Integer = 0
            ' TryParse sets h to 0 when the text is not an integer, so "12.5" or "abc" both give
            ' 0.
            Integer.TryParse(o.ToString, h)
            Return h
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Behaves exactly like ToInt, including 0 for DBNull.
    ''' </summary>
    Public Shared Function ToIntNull(ByVal o As Object) As Integer

        If o IsNot DBNull.Value Then
            Dim h As Integer = 0
            Integer.TryParse(o.ToString, h)
            Return h
        Else
            Return 0
        End If

    End Function

    Public Shared Function ToStr(ByVal o As Object) As String
        If o IsNot DBNull.Value Then
            Return Convert.ToString(o)
        Else
            Return ""
        End If

    End Function

    Public Shared Function ToBool(ByVal o As Object) As Boolean
        If o IsNot DBNull.Value Then
            ' Unlike ToInt, conversion errors propagate: Convert.ToBoolean raises FormatException
            ' for text other than True or False.
            Return Convert.ToBoolean(o)
        Else
            Return False
        End If

    End Function

    Public Shared Function ToDbl(ByVal o As Object) As Double
        If o IsNot DBNull.Value Then
            Return Convert.ToDouble(o)
        Else
            Return 0
        End If

    End Function

    Public Shared Function ToIntArray(ByVal dt As DataTable) As Integer()
        If dt.Rows.Count > 0 Then
            Dim l As New List(Of Integer)
            For Each row As DataRow In dt.Rows
                l.Add(ToInt(row(0)))
            Next
            Return l.ToArray
        Else
            Return {}
        End If

    End Function

    Public Shared Function ToDate(ByVal o As Object) As Date
        If o IsNot DBNull.Value AndAlso o IsNot Nothing Then
            ' Only values that already are Date are returned; a date held as text yields Nothing,
            ' the default Date value.
            If (o.GetType = GetType(Date)) Or (o.GetType = GetType(DateTime)) Then
                Return Convert.ToDateTime(o)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

End Class
