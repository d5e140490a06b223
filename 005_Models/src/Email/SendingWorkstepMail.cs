using System.Collections.Generic;
using System.Linq;
using System.Net;
using Models.Super;
using Swashbuckle.AspNetCore.Annotations;

namespace Models.Email
{
    /// <summary>
    /// A mail sent from a workstep; the recipient lists must be non-null before GetWorkstepContent
    /// is called.
    /// </summary>
    public class SendingWorkstepMail
    {
        /// <summary>
        /// Left empty so the request body can be bound property by property.
        /// </summary>
        public SendingWorkstepMail()
        {

        }
        /// <summary>
        /// Postfach was genutzt werden soll
        /// </summary>
        [SwaggerSchema("Id des Postfachs")]
        public int MailboxId { get; set; }
        /// <summary>
        /// Liste der Empfänger
        /// </summary>
        [SwaggerSchema("Liste der Empfänger")]
        public List<string> To { get; set; }
        /// <summary>
        /// Liste der CC Empfänger
        /// </summary>
        [SwaggerSchema("Liste der CC Empfänger")]
        public List<string> Cc { get; set; }
        /// <summary>
        /// Liste der BCC Empfänger
        /// </summary>
        [SwaggerSchema("Liste der BCC Empfänger")]
        public List<string> Bcc { get; set; }
        /// <summary>
        /// Betreff der Mail
        /// </summary>
        [SwaggerSchema("Betreff der E-Mail")]
        public string Subject { get; set; }
        /// <summary>
        /// Html inhalt der Mail ohne Signatur
        /// </summary>
        [SwaggerSchema("HTML Inhalt der E-Mail")]
        public string Html { get; set; }
        /// <summary>
        /// PlainText der Mail ohne Signatur
        /// </summary>
        [SwaggerSchema("Plain Text Inhalt der E-Mail")]
        public string PlainText { get; set; }
        /// <summary>
        /// Anhänge die mitgesendet werden sollen
        /// </summary>
        [SwaggerSchema("Liste der Datei-Ids")]
        public List<int> FileIds { get; set; }
        /// <summary>
        /// User der die E-Mail sendet
        /// </summary>
        [SwaggerSchema("Benutzer der die Mail sendet")]
        public Person User { get; set; }
        /// <summary>
        /// Ticketid
        /// </summary>
        [SwaggerSchema("Id des Tickets")]
        public int TicketId { get; set; }
        /// <summary>
        /// Arbeitsschrittid
        /// </summary>
        [SwaggerSchema("Id des Arbeitsschrittes")]
        public int WorkstepId { get; set; }

        /// <summary>
        /// WorkstepContent aus gesendeter Mail
        /// </summary>
        /// <param name="mailFrom">Von wem die Mail gesendet wurde</param>
        /// <returns>WorkstepContent</returns>
        public WorkstepContent GetWorkstepContent(string mailFrom)
        {
            // Addresses are HTML-encoded before going into the header, so a name like "<a>" shows
            // as text, not markup.
            string To = WebUtility.HtmlEncode(string.Join(", ", this.To));
            // The Cc and Bcc lines are left out when empty; Cc ends with a line break so that Bcc
            // starts on its own line.
            string Ccs = this.Cc.Count > 0 ? "Cc: " + WebUtility.HtmlEncode(string.Join(", ", this.Cc)) + "<br />" : "";
            string Bccs = this.Bcc.Count > 0 ? "Bcc: " + WebUtility.HtmlEncode(string.Join(", ", this.Bcc)) : "";

            // Prepends a faded header block to the mail body; Html itself is inserted without
            // encoding.
            string newHtml = $"<div style='opacity: 0.5; margin-bottom: 30px'>Von: {WebUtility.HtmlEncode(mailFrom)} <br>Betreff: {WebUtility.HtmlEncode(Subject)}<br><br>An: {To}<br>{Ccs}{Bccs}</div>{Html}";
            // The entry is always stored as kind 3 "Mail" with the sender's full name, and its Id
            // and date are left at their defaults.
            return new WorkstepContent
            {
                HtmlText = newHtml,
                plainText = PlainText,
                ticketId = TicketId,
                workstepId = WorkstepId,
                art = new Art(3, "Mail"),
                IsMail = true,
                from = new Art(0, this.User.firstName + " " + this.User.lastName),
            };
        }
    }
}
