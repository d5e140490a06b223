namespace Models.Swagger
{
    /// <summary>
    /// Carries the new template for the ticket number range.
    /// </summary>
    public struct TicketNumberUpdate
    {
        /// <summary>
        /// Das neue Template fürs Nummernkreis
        /// </summary>
        public string Template { get; set; }
    }
}
