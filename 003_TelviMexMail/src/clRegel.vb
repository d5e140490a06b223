''' <summary>
''' One mailbox rule: its enum number stored as text in Name, an on/off flag and a display label.
''' </summary>
Public Class clRegel
    Public Property Name As String
    Public Property Checked As Boolean
    Public Property Bezeichnung As String

End Class
