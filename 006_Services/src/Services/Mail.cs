/*
 * Builds HTML mails and sends each one over its own SMTP connection with MailKit. The public
 * methods only choose recipient, subject and body; send does the work. Any failure while building,
 * connecting, authenticating or sending comes back as a ServerError QueryResponse carrying the
 * exception message. MailSettings is read from configuration once, when the object is built.
 */
using MailKit.Net.Smtp;
using MailKit.Security;
using MimeKit;
using Models;

namespace Services
{
    /// <summary>
    /// The program's own mails (password links, ticket releases, test mail), sent over SMTP with
    /// the Mail:* settings of appsettings.json.
    /// </summary>
    public class Mail
    {
        public EmailSettings MailSettings { get; set; }

        public Mail(IConfiguration configuration)
        {
            // Get returns null when there is no Mail section; the methods using MailSettings then
            // fail inside send and answer ServerError.
            MailSettings = configuration.GetSection("Mail").Get<EmailSettings>();
        }

        public Task<QueryResponse<object>> sendTestMail(EmailSettings settings)
        {
            // Uses the settings passed in rather than MailSettings, and sends to the Mailaddress
            // of those same settings.
            return send(settings, settings.Mailaddress, "Test E-Mail", "<p>Diese E-Mail bestätigt, dass die E-Mail-Einstellungen des Ticketsystems funktionieren.</p>");
        }

        public Task<QueryResponse<object>> sendPasswordRecoveryMail(string url, string token, string mail)
        {
            return send(MailSettings, mail, "Passwort zurücksetzen",
                $"<p>Über den folgenden Link können Sie ein neues Passwort vergeben:</p><p><a href=\"{link(url, token)}\">Passwort zurücksetzen</a></p>");
        }

        public Task<QueryResponse<object>> sendContactpersonPasswordMail(string url, string token, string mail)
        {
            return send(MailSettings, mail, "Zugang zum Ticketsystem",
                $"<p>Für Sie wurde ein Zugang zum Ticketsystem angelegt. Über den folgenden Link vergeben Sie Ihr Passwort:</p><p><a href=\"{link(url, token)}\">Passwort vergeben</a></p>");
        }

        public Task<QueryResponse<object>> sendContactpersonTicketReleaseMail(string serverURL, string ticketName, string email)
        {
            // Only the HTML body gets the encoded name; the subject is a header, not HTML, and
            // keeps the raw text.
            string name = System.Net.WebUtility.HtmlEncode(ticketName);
            return send(MailSettings, email, $"Ticket freigegeben: {ticketName}",
                $"<p>Das Ticket \"{name}\" wurde für Sie freigegeben.</p><p><a href=\"{serverURL}\">Zum Ticketsystem</a></p>");
        }

        private static string link(string url, string token)
        {
            // Appends the token as a further query parameter. "/reset?lang=de" with token "a b"
            // gives "/reset?lang=de&token=a%20b", and "/reset" gives "/reset?token=a%20b". A null
            // url yields just "?token=...".
            return $"{url}{(url?.Contains('?') == true ? "&" : "?")}token={Uri.EscapeDataString(token)}";
        }

        private static async Task<QueryResponse<object>> send(EmailSettings settings, string to, string subject, string html)
        {
            try
            {
                var message = new MimeMessage();
                // Sender is only the display name, falling back to the address. The mailbox is
                // always Mailaddress, which is also the login name.
                message.From.Add(new MailboxAddress(settings.Sender ?? settings.Mailaddress, settings.Mailaddress));
                message.To.Add(MailboxAddress.Parse(to));
                message.Subject = subject;
                message.Body = new BodyBuilder { HtmlBody = html }.ToMessageBody();

                using var client = new SmtpClient();
                // SSL true means TLS from the first byte. Otherwise STARTTLS is used when the
                // server offers it, and the connection stays unencrypted when it does not.
                await client.ConnectAsync(settings.Server, settings.Port, settings.SSL ? SecureSocketOptions.SslOnConnect : SecureSocketOptions.StartTlsWhenAvailable);
                // Without a password no login is attempted.
                if (!string.IsNullOrEmpty(settings.Password))
                {
                    await client.AuthenticateAsync(settings.Mailaddress, settings.Password);
                }
                await client.SendAsync(message);
                // true sends QUIT to the server before closing the connection.
                await client.DisconnectAsync(true);
                return new QueryResponse<object>(ResponseType.OK);
            }
            catch (Exception ex)
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, $"Die E-Mail konnte nicht gesendet werden: {ex.Message}");
            }
        }
    }
}
