using Swashbuckle.AspNetCore.Annotations;

namespace Models
{
    /// <summary>
    /// Request body that switches the online release of a ticket on or off, and can also send a
    /// mail to a contact person.
    /// </summary>
    public class OnlineReleaseRequest : TicketSaveRequest
    {
        /// <summary>
        /// state is the release flag itself, even though its schema text describes an address
        /// identifier.
        /// </summary>
        [SwaggerSchema("Identifier der Adresse")]
        public bool state { get; set; }
        /// <summary>
        /// Gibt an ob etwas zum Schluss des API Calls ausgeführt werden soll.
        /// Hier wird eine Mail an die zugewiesene Kontaktperson gesendet,
        /// dass das Ticket/Arbeitsschritt auf online gesetzt wurde
        /// </summary>
        [SwaggerSchema("Gibt an ob eine E-Mail an die Kontaktperson gesendet werden soll, dass das Ticket freigegeben wurde")]
        public bool SendMailToContactPerson { get; set; }
        /// <summary>
        /// Ansprechpartner Id, welche soll die Email erhalten dass was freigegeben wurde
        /// </summary>
        [SwaggerSchema("Id des Ansprechpartners dem eine Bestätigungsmail geschickt werden soll (nur wenn 'SendMailToContactPerson' true ist )")]
        public int ContactPersonId { get; set; }

        /// <summary>
        /// The server URL is passed in the request because the model cannot find out which host was
        /// called.
        /// </summary>
        [SwaggerSchema("Url des Server mit der die Route aufgerufen wird")]
        public string serverURL { get; set; }
    }
    /// <summary>
    /// RequestKlasse für die Zuweisung der Adresse an einen Arbeitsschritt
    /// </summary>
    public class TicketAddressRequest : WorkstepSaveRequest
    {
        /// <summary>
        /// Identifier der Adresse
        /// </summary>
        [SwaggerSchema("Identifier der Adresse")]
        public int addressId { get; set; }
    }

    /// <summary>
    /// RequestKlasse für die Priorität des Arbeitsschrittes
    /// von 1 - 4
    /// 1 - unwichtig
    /// 2 - normal
    /// 3 - wichtig
    /// 4 - sehr wichtig
    /// </summary>
    public class TicketPriorityRequest : TicketSaveRequest
    {
        /// <summary>
        /// Expected range is 1 to 4, as listed in the class comment; no checks are done in this
        /// model.
        /// </summary>
        [SwaggerSchema("Wert der upgedatet werden soll")]
        public int priority { get; set; }
    }
    /// <summary>
    /// RequestKlasse für den Ticketbericht -> Hier wird Ticketbericht an IMAP Server gesendet wie eine E-Mail
    /// </summary>
    public class TicketReportRequest : WorkstepSaveRequest
    {
        /// <summary>
        /// Dateiname des Ticketberichts
        /// </summary>
        [SwaggerSchema("Dateiname des Ticketberechtes")]
        public string FileName { get; set; }
        /// <summary>
        /// HTML inhalt des Ticketberichts
        /// </summary>
        [SwaggerSchema("HTML inhalt des Ticketberichtes")]
        public string Html { get; set; }
    }
    /// <summary>
    /// RequestKlasse für den Ticketstatus
    /// </summary>
    public class TicketStateRequest : TicketSaveRequest
    {
        /// <summary>
        /// The id has to refer to an existing ticket state.
        /// </summary>
        [SwaggerSchema("Id vom Ticketstatus")]
        public int stateId { get; set; }
    }
    /// <summary>
    /// RequestKlasse für die ARt des Arbeitsschrittes
    /// </summary>
    public class WorkstepArtRequest : WorkstepSaveRequest
    {
        /// <summary>
        /// The id refers to an Art entry with Type 0.
        /// </summary>
        [SwaggerSchema("Wert der upgedatet werden soll")]
        public int artId { get; set; }
    }
    /// <summary>
    /// RequestKlasse für die Berechnung des Arbeitsschrittes
    /// </summary>
    public class WorkstepCalculateRequest : WorkstepSaveRequest
    {
        /// <summary>
        /// An int flag, written like NewTicket.ToCalculate, where 0 means false and 1 means true.
        /// </summary>
        [SwaggerSchema("Wert der upgedatet werden soll")]
        public int toCalculateState { get; set; }
    }

    /// <summary>
    /// RequestKlasse für Kontaktart des Arbeitsschrittes
    /// </summary>
    public class WorkstepContactArtRequest : WorkstepSaveRequest
    {
        /// <summary>
        /// The id refers to an Art entry with Type 1.
        /// </summary>
        [SwaggerSchema("Wert der upgedatet werden soll")]
        public int contactArt { get; set; }
    }
    /// <summary>
    /// RequestKlasse für die Kontaktperson des Arbeitsschrittes
    /// </summary>
    public class WorkstepContactPersonRequest
    {
        /// <summary>
        /// Identifier des Ansprechpartners in Manager
        /// </summary>
        [SwaggerSchema("Id der Kontaktperson in Manager")]
        public int managerId { get; set; }
        /// <summary>
        /// Identifier der Adresse in Ticketsystem
        /// </summary>
        [SwaggerSchema("Id der Adresse aus Ticketsystem")]
        public int addressId { get; set; }
    }
    /// <summary>
    /// RequestKlasse für die Bezeichnung des Arbeitsschrittes
    /// </summary>
    public class WorkstepDescriptionRequest 
    {
        /// <summary>
        /// This request has no ticket or work step id, so the target must come from elsewhere in
        /// the call.
        /// </summary>
        [SwaggerSchema("Neuer name für Arbeitsschritt")]
        public string name { get; set; }
    }
    /// <summary>
    /// RequestKlasse für die Bearbeitungsstatus des Arbeitsschrittes
    /// </summary>
    public class WorkstepProcessRequest : WorkstepSaveRequest
    {
        /// <summary>
        /// This is a processing state of the work step, sent as a number.
        /// </summary>
        [SwaggerSchema("Wert der upgedatet werden soll")]
        public int process { get; set; }
    }
}
