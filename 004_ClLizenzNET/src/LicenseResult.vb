''' <summary>
''' Reports an operation's outcome; Errortext explains failures to OnResult subscribers.
''' </summary>
Public Class LicenseResult
    Public Property Success As Boolean
    Public Property ErrorCode As UInteger
    Public Property Errortext As String
End Class
