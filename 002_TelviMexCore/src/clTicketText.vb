''' <summary>
''' Über den TextFilter kann zb. gefiltert werden ob alle, nur von einer Adresse, nur mit angefügten Dateien, nur eigene Notizen oder Emails angeszeigt werden sollen 
''' </summary>
Public Enum TextFilter
    ''' <summary>
    ''' The numeric values may be stored or passed around. Keep them stable when adding members.
    ''' </summary>
    Keiner = 0
    EigeneEinträge = 1
    Notizen = 2
    VonAdresse = 3
    Emails = 4
End Enum


''' <summary>
''' Values start at 3. A default stru_TicketText therefore has Art 0, which matches no member.
''' </summary>
Public Enum TicketTextArt
    Normal = 3
    Intern = 4
    Extern = 5
End Enum


''' <summary>
''' A value type: assigning or passing it copies all fields, so changes to a copy do not reach the
''' original.
''' </summary>
Public Structure stru_TicketText
    ''' <summary>
    ''' Ersteller des Eintrages
    ''' </summary>
    Dim Mitarbeiter As Integer
    ''' <summary>
    ''' Datum des Eintrages
    ''' </summary>
    Dim Datum As Date
    ''' <summary>
    ''' Eintrags-Text (Gereinigt, ohne Formatierung, komprimiert)
    ''' </summary>
    Dim PlainText As String
    ''' <summary>
    ''' Originaltext im HTML Format, im Editor zu bearbeiten
    ''' </summary>
    Dim HTMLText As String
    ''' <summary>
    ''' Stammt vom Entsprechenden Adressensachbearbeiter?
    ''' </summary>
    Dim VonAdresse As Integer

    Dim Von_Header As String
    Dim TicketID As Integer
    ''' <summary>
    ''' Eigene Ticket Text-ID, solange im Ticket existent
    ''' </summary>
    Dim TicketsID As Integer
    ''' <summary>
    ''' Eintrag extern vom Business-Line Team übernommen
    ''' </summary>
    Dim Uebernommen As Integer
    ''' <summary>
    ''' Lässt sich löschen, keine weiteren Abhängigkeiten
    ''' </summary>
    Dim ID As Integer
    ''' <summary>
    ''' Gibt es Anhänge
    ''' </summary>
    Dim AnhangID As Integer
    Dim Mail As Boolean
    ''' <summary>
    ''' Arbeitseinheiten pro Text erstellen. Artikel mitgeben
    ''' </summary>
    Dim Art As TicketTextArt
    Dim Taetigkeit As Integer
    Dim MailID As Integer
End Structure
