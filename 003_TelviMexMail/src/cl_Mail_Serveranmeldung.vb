''' <summary>
''' Connection and login data for one mail server: host, user, password, port and encryption
''' switches.
''' </summary>
Public Class cl_Mail_Serveranmeldung

    Public Property Server As String
    Public Property Benutzer As String

    Public Property Passwort As String
    Public Property SSL As Boolean

    Public Property Port As Integer

    Public Property STARTTLS As Boolean
End Class
