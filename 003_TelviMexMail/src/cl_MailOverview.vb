''' <summary>
''' Summary of one mail for list views: identifiers, subject, sender, recipients, attachment names,
''' receive time and which folder kind it came from.
''' </summary>
Public Class cl_MailOverview

    ''' <summary>
    ''' Values count from zero in the order they are declared.
    ''' </summary>
    Enum MailArt
        Posteingang
        Postausgang
        Spam
    End Enum

    Public Property UID As String

    Public Property Bezeichnung As String

    Public Property absender As String

    Public Property Empfaenger As String


    Public Property Anhaenge As String()

    Public Property AnhaengeNichtVerfuegbar As String()

    Public Property HatAnhaenge As Boolean

    Public Property EmpfangenAm As Date

    Public Property Art As MailArt

    Public Property DBID As Integer

    Public Property AntwortAufMailID As Integer

End Class
