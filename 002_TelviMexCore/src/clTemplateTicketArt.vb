''' <summary>
''' Holds one ticket-type record as plain auto-properties with no logic, so nothing here checks
''' ranges, references or defaults.
''' </summary>
Public Class clTemplateTicketArt
    Property ID As Integer
    Property Bezeichnung As String
    Property Berechnen As Integer
    Property Preis As Double
    Property Parent As Integer
    Property Sort As Integer
    Property ArtikelID As Integer
    Property ArtikelBezeichnung As String
    Property Intervall As Integer
    Property Einheit As Integer

End Class
