Imports System.Web
Imports TelviMex.Basic

''' <summary>
''' Full content of one mail on top of the overview fields. It holds HTML and plain bodies, the
''' parsed message, the message it answers, CC, BCC, message ID and a storage path.
''' NachrichtenHeaderHTML builds an HTML table of the header fields from these values and
''' HTML-encodes each value.
''' </summary>
Public Class cl_SYRINEXMail_Inhalt
    Inherits cl_MailOverview

    Public Property HTMLInhalt As String


    Public Property PlainText As String


    Public Property GesamteEmail As Limilabs.Mail.IMail
    Public Property BeantworteteEmail As Limilabs.Mail.IMail

    Public Property Visuals As String()

    Public Property CC As String
    Public Property BCC As String
    Public Property MessageID As String

    Public Property MitarbeiterID As Integer

    Public Property Speicherpfad As String

    ReadOnly Property NachrichtenHeaderHTML As String
        Get
            Dim Anhang As String = ""
            ' Anhaenge must not be Nothing here. Only file names are listed, so a stored path such
            ' as "x\a.pdf" shows as "a.pdf".
            If Anhaenge.Length > 0 Then
                Anhang = $"
<tr><td colspan=""2"" style=""height: 10px;""></td></tr>
<tr>
    <td style=""width: 200px""><strong>{HttpUtility.HtmlEncode("Anhänge:")}</strong></td>
    <td>{HttpUtility.HtmlEncode(String.Join(", ", Anhaenge.Select(Function(a) IO.Path.GetFileName(a))))}</td>
</tr>"
            End If

            ' The CC row is added only when CC holds non-blank text.
            Dim cc As String = If(Not String.IsNullOrWhiteSpace(Me.CC), $"
<tr>
    <td style=""width: 200px""><strong>CC:</strong></td>
    <td>{HttpUtility.HtmlEncode(Me.CC)}</td>
</tr>", String.Empty)

            Dim bcc As String = ""
            Dim gesendertxt As String = ""
            ' The BCC and "Gesendet" rows appear only when the ParlamentMOD setting is on. The
            ' time shown is when the property is read, not when the mail was received.
            If PublicSettings.Instance.Allgemein.ParlamentMOD Then
                bcc = If(Not String.IsNullOrWhiteSpace(Me.BCC), $"
<tr>
    <td style=""width: 200px""><strong>BCC:</strong></td>
    <td>{HttpUtility.HtmlEncode(Me.BCC)}</td>
</tr>", String.Empty)
                gesendertxt = $"
<tr>
    <td style=""width: 200px""><strong>Gesendet:</strong></td>
    <td>{Date.Now()}</td>
</tr>"

            End If

            Dim absendertext As String = ""
            ' The sender row is left out when absender is empty or Nothing.
            If absender <> "" Then
                absendertext = $"    
<tr>
    <td style=""width: 200px""><strong>Von:</strong></td>
    <td>{HttpUtility.HtmlEncode(Me.absender)}</td>
</tr>"

            End If


            ' The An and Betreff rows are always written, even when empty. The table is followed
            ' by two line breaks.
            Dim emailtext = $"
<table>
{absendertext}
    <tr>
        <td style=""width: 200px""><strong>An:</strong></td>
        <td>{HttpUtility.HtmlEncode(Me.Empfaenger)}</td>
    </tr>
    {cc}
    {bcc}
    <tr>
        <td style=""width: 200px""><strong>Betreff:</strong></td>
        <td>{HttpUtility.HtmlEncode(Me.Bezeichnung)}</td>
    </tr>
{gesendertxt}
{Anhang}
</table><br/><br/>
"
            Return emailtext


        End Get
    End Property

End Class
