using System;
using Swashbuckle.AspNetCore.Annotations;

namespace Models
{
    /// <summary>
    /// One entry of a workstep, such as a comment or a mail, bound to a ticket and a workstep by
    /// id.
    /// </summary>
    public class WorkstepContent
    {
        /// <summary>
        /// Parameterless constructor lets object initializers and deserializers fill the entry
        /// field by field.
        /// </summary>
        public WorkstepContent()
        {
        }
        /// <summary>
        /// This constructor leaves plainText, ticketId, workstepId and taskId at their defaults, so
        /// callers must set them separately.
        /// </summary>
        public WorkstepContent(int id, string htmlText, string userText, Art art, Art from, bool isMail, DateTime date)
        {
            Id = id;
            HtmlText = htmlText;
            UserText = userText;
            this.art = art;
            this.from = from;
            IsMail = isMail;
            this.date = date;
        }

        /// <summary>
        /// Identifer des Inhalts
        /// </summary>
        [SwaggerSchema("Identifier des Inhalts", ReadOnly = true)]
        public int Id { get; set; }
        /// <summary>
        /// zb Kommentartext
        /// </summary>
        [SwaggerSchema("Text in HTML-Format")]
        public string HtmlText { get; set; }
        /// <summary>
        /// Wer diesen Inhalt erstellt hat
        /// </summary>
        [SwaggerSchema("Name von wem")]
        public string UserText { get; set; }
        /// <summary>
        /// html text ohne alle html tags damit man besser durchsuchen kann.
        /// </summary>
        [SwaggerSchema("Inhalt von HTML text ohne Tags")]
        public string plainText { get; set; }
        /// <summary>
        /// an welchem ticket der inhalt ran gebunden ist
        /// </summary>
        [SwaggerSchema("Id des Tickets")]
        public int ticketId { get; set; }
        /// <summary>
        /// an welchem arbeitsschritt der inhalt ran gebunden ist
        /// </summary>
        [SwaggerSchema("Id des Arbeitsschrittes")]
        public int workstepId { get; set; }
        /// <summary>
        /// Art des Inhalts zb Kommentar
        /// </summary>
        [SwaggerSchema("Art des Inhalts zb. Mail oder interne Notiz")]
        public Art art { get; set; }
        /// <summary>
        /// von wem der Beitrag ist kunde mitarbeiter
        /// </summary>
        [SwaggerSchema("Von wem der Inhalt kommt zb. Kunde oder Mitarbeiter")]
        public Art from { get; set; }
        /// <summary>
        /// IsMail
        /// </summary>
        [SwaggerSchema("Ob Inhalt ein Mail is. zb. In Ticketsystem Desktop von Outlook reingezogen")]
        public bool IsMail { get; set; }
        /// <summary>
        /// Holds the id of the task assigned to this entry; an int defaults to 0 when no task is
        /// set.
        /// </summary>
        [SwaggerSchema("Id der Tätigkeit wenn eine zugeordnet ist")]
        public int taskId { get; set; }
        /// <summary>
        /// datum des inhalts
        /// </summary>
        [SwaggerSchema("Datum wann Content erstellt wurde")]
        public DateTime date { get; set; }
    }
}
