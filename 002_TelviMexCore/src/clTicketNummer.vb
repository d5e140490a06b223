' Helpers around ticket numbers. One caches whether the configured ticket-number template is a
' default, one builds a ticket's number through TicketNumberManager, one fetches the next counter
' value from a stored procedure, and two zero-pad an ID to a width taken from an "}xN" suffix in a
' template.
Imports System.Configuration.ConfigurationManager
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports TelviMex.Basic.MySQL
Imports System.ComponentModel.Design

Imports TelviMex.Basic
Imports TelviMex.Basic.Logic
Imports TelviMex.Basic.Enumerations
Public Class clTicketNummer
    Private Shared _StandardNummer As Boolean?

    Public Shared ReadOnly Property StandardNummern() As Boolean
        Get
            ' The setting is read only on first access; later changes to it are not seen for the
            ' rest of the process.
            If _StandardNummer Is Nothing Then
                Select Case PublicSettings.Instance.Allgemein.TicketNr
                    Case ""
                        _StandardNummer = True
                    Case "{Nummer}"
                        _StandardNummer = True
                    Case Else
                        _StandardNummer = False
                End Select
            End If
            Return _StandardNummer.Value
        End Get
    End Property

    Public Shared Function SetNextTicketNummer(ByVal TicketID As Integer) As String
        Dim TicketNumberManager As New Logic.Ticket.TicketNumberManager
        Return TicketNumberManager.CreateTicketNumber(TicketID)
    End Function
    Private Shared Function GetNextTicketNumber(Optional Jahr As Integer = 0) As Integer
        Dim strJahr As String = ""
        ' Without a year the procedure receives SQL NULL; otherwise it receives the year number as
        ' a literal.
        If Jahr = 0 Then strJahr = "Null" Else strJahr = Jahr.ToString
        Dim dt As DataTable
        ' art "my" selects MySQL CALL syntax; any other value uses the SQL Server EXECUTE form.
        If db.Ticket.art = "my" Then
            dt = db.Ticket.SQLausführen($"Call SYRINEX_GetNextNumber({strJahr})")

        Else
            dt = db.Ticket.SQLausführen($"execute	[SYRINEX_GetNextNumber] {strJahr}")

        End If
        If dt.Rows.Count > 0 Then
            ' The first column of the first row holds the next number; an empty result gives 0.
            Return dt.Rows(0)(0)
        End If
        Return 0
    End Function

    Private Shared Function NullenAuffuellen(ByRef Template As String, ByVal NaechsteID As String) As String
        ' Reads one digit right after "}x". For example, template "{Nummer}x5" with ID "42"
        ' removes every "x5" from the template (ByRef, so the caller sees it) and returns "00042".
        ' Because only one digit is read, widths above 9 cannot be expressed.
        If Template.Contains("}x") AndAlso Template.IndexOf("}x") + 2 < Template.Length Then
            Dim e As Integer = 0
            Dim Zaehl As Char = Template(Template.IndexOf("}x") + 2)
            If Integer.TryParse(Zaehl, e) Then
                Template = Template.Replace("x" & Zaehl, "")
                NaechsteID = DirektNullenAuffuellen(NaechsteID, e)
            End If
        End If
        Return NaechsteID
    End Function
    Private Shared Function DirektNullenAuffuellen(ByVal NaechsteID As String, ByVal AnzahlNullen As Integer) As String
        ' IDs already at or above the width come back unchanged.
        If NaechsteID.Length < AnzahlNullen Then
            For i As Integer = 1 To AnzahlNullen - NaechsteID.Length
                NaechsteID = "0" & NaechsteID
            Next
        End If
        Return NaechsteID
    End Function

End Class
