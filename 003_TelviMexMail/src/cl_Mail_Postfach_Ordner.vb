''' <summary>
''' One mailbox folder with its ID, name, sort value and list of address or subject filters.
''' </summary>
Public Class cl_Mail_Postfach_Ordner

    Public Property ID As Integer

    Public Property Bezeichnung As String

    Public Property Sort As Integer

    Public Property E_Mail_Filter As cl_Mail_Postfach_Ordner_FilterAdressen()


End Class
