using Swashbuckle.AspNetCore.Annotations;

namespace Models
{
    /// <summary>
    /// Klasse für Schnellsuche -> alle Inhalte der Arbeitsschritte
    /// </summary>
    public struct ContentQuickSearch
    {
        /// <summary>
        /// Id des Arbeitsschrittes wo dieser Inhlt sind
        /// </summary>
        [SwaggerSchema("Id des Arbeitsschrittes")]
        public int WorkstepId { get; set; }
        /// <summary>
        /// Ticket welches hinter den Inhalten liegt
        /// </summary>
        [SwaggerSchema("Basisinformationen eines Tickets")]
        public TicketBase Ticket { get; set; }
        /// <summary>
        /// Inhalt zu dem der Suchtext passt
        /// </summary>
        [SwaggerSchema("Inhalt auf den der Suchtext zutrifft")]
        public string Content { get; set; }
    }
}
