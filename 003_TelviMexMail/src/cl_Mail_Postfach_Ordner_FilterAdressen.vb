''' <summary>
''' One folder filter entry that holds an e-mail address, a subject, or both.
''' </summary>
Public Class cl_Mail_Postfach_Ordner_FilterAdressen

    Public Property ID As Integer

    Public Property Emailadresse As String

    Public Property Betreff As String

    ''' <summary>
    ''' The address takes precedence. An entry with both an address and a subject shows only
    ''' "E-Mail: …". In VB, Nothing &lt;&gt; "" is False, so an unset field counts as empty.
    ''' </summary>
    Public ReadOnly Property List As String
        Get
            If _emailadresse <> "" Then Return "E-Mail: " & _emailadresse
            If _betreff <> "" Then Return "Betreff: " & _betreff
            Return ""
        End Get
    End Property

End Class
