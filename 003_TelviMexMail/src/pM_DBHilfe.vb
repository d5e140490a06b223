''' <summary>
''' Converts raw database values to String, Boolean or Integer, falling back to the caller's
''' default. For Boolean, only "0"/"1" or "false"/"true" in any case are read, and anything else
''' gives the default. Integer parses the text with TryParse, so "12.5" also gives the default.
''' </summary>
Friend Module pM_DBHilfe
    Public Function GetValueString(value As Object, DefaultValue As String) As String
        If value Is DBNull.Value Then Return DefaultValue
        If value Is Nothing Then Return DefaultValue
        Return value.ToString
    End Function
    Public Function GetValueBoolean(value As Object, DefaultValue As Boolean) As Boolean
        If value Is DBNull.Value Then Return DefaultValue
        If value Is Nothing Then Return DefaultValue
        If value.ToString = "0" Or value.ToString.ToLower = "false" Then Return False
        If value.ToString = "1" Or value.ToString.ToLower = "true" Then Return True
        Return DefaultValue
    End Function
    Public Function GetValueInteger(value As Object, DefaultValue As Integer) As Integer
        Dim W As Integer
        If value Is DBNull.Value Then Return DefaultValue
        If Integer.TryParse(value.ToString, W) Then Return W
        Return DefaultValue
    End Function

End Module
