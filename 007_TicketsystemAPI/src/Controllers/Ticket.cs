using System.Globalization;
using System.IdentityModel.Tokens.Jwt;
using System.Linq;
using Microsoft.AspNetCore.Authentication.JwtBearer;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Options;
using Models;
using Models.Article;
using Models.Swagger;
using Services;
using Swashbuckle.AspNetCore.Annotations;

namespace TicketsystemAPI.Controllers
{
    [Route("api/ticket")]
    [ApiVersion("1.0")]
    [ApiController]
    public class Ticket : ControllerBase
    {
        private readonly TicketManager ticketManager;
        private readonly Files files;
        private readonly TicketSaveManager ticketSaveManager;
        private readonly Helper helper;

        public Ticket(TicketManager ticketManager, Files files, TicketSaveManager ticketSaveManager, Helper helper)
        {
            this.ticketManager = ticketManager;
            this.files = files;
            this.ticketSaveManager = ticketSaveManager;
            this.helper = helper;
        }


        #region Ticket
        /// <summary>
        /// Gibt alle Tickets zurück
        /// </summary>
        /// <param name="state">Status des Tickets all, open, finish, wait</param>
        /// <param name="searchText">Text nachdem die Tickets gefiltert werden sollen</param>
        /// <param name="filter">Filter ob alle oder nur meine Tickets zurückgegeben werden soll my, all</param>
        /// <param name="limit">Anzahl der Tickets die maximal zurückgegeben werden soll</param>
        /// <param name="offset">Anzahl der Tickets die übersprungen werden soll</param>
        /// <param name="sorted">Sortiert nach Heut, Gestern, vor eine Woche oder mehr als eine Woche</param>
        /// <param name="addressId">Angeben wenn alle Tickets einer Adresse zurückgegeben werden soll</param>
        /// <param name="sortfilter">Filter ob alle oder nur meine Tickets zurückgegeben werden soll my, all</param>
        ///<param name="observerFilter">Filter nur wenn bei filter my ist ob nur beobachter all, editor, observer</param>
        /// <returns>Liste von Tickets</returns>
        /// <response code="200">Anfrage war erfolgreich</response>
        /// <response code="404">Wenn alle Tickets einer Adresse geholt werden soll, aber die Adresse nicht existiert.</response>
        [HttpGet]
        [SwaggerOperation(Summary = "Gibt alle Tickets zurück", Tags = new[] { "Tickets" })]
        [SwaggerResponse(200, "Anfrage war erfolgreich", typeof(SwaggerDataResponse<TicketBase[]>))]
        [SwaggerResponse(404, "Wenn alle Tickets einer Adresse geholt werden soll, aber die Adresse nicht existiert.", typeof(SwaggerErrorResponse))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> getTickets(
            [FromQuery][SwaggerParameter("Status des Tickets all, open, finish, wait", Required = true)] string state = "",
            [FromQuery][SwaggerParameter("Text nachdem die Tickets gefiltert werden sollen", Required = true)] string searchText = "",
            [FromQuery][SwaggerParameter("Filter ob alle oder nur meine Tickets zurückgegeben werden soll my, all", Required = true)] string filter = "my",
            [FromQuery][SwaggerParameter("Filter ob alle oder nur meine Tickets zurückgegeben werden soll my, all", Required = true)] string sortfilter = "newest",
            [FromQuery][SwaggerParameter("Filter nur wenn bei filter my ist ob nur beobachter all, editor, observer", Required = true)] string observerFilter = "all",
            [FromQuery][SwaggerParameter("Sortiert nach Heut, Gestern, vor eine Woche oder mehr als eine Woche", Required = false)] bool sorted = true,
            [FromQuery][SwaggerParameter("Angeben wenn alle Tickets einer Adresse zurückgegeben werden soll", Required = false)] int addressId = 0,
            [FromQuery][SwaggerParameter("Anzahl der Tickets die maximal zurückgegeben werden soll", Required = false)] int limit = 0,
            [FromQuery][SwaggerParameter("Anzahl der Tickets die übersprungen werden soll", Required = false)] int offset = 0
        )
        {
            var response = await ticketManager.getTicketsByUserID(state, searchText, filter, limit, offset, sorted, addressId, sortfilter, observerFilter);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Gibt alle Daten eines Tickets zurück
        /// </summary>
        /// <param name="ticketid">Id des Tickets welches zurückgegeben werden soll</param>
        /// <returns>Gesamte Tickets mit allen Basisdaten</returns>
        /// <response code="200">Anfragte war erfolgreich</response>
        /// <response code="404">Angegebenes Ticket existiert nicht</response>
        [HttpGet("{ticketid}")]
        [SwaggerOperation(Summary = "Gibt alle Daten eines Tickets zurück", Tags = new[] { "Tickets" })]
        [SwaggerResponse(200, "Anfragte war erfolgreich", typeof(SwaggerDataResponse<Models.Ticket>))]
        [SwaggerResponse(404, "Angegebenes Ticket existiert nicht", typeof(SwaggerErrorResponse))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> getTicketByID
            ([FromRoute][SwaggerParameter("Id des Tickets welches zurückgegeben werden soll", Required = true)] int ticketid)
        {
            var response = await ticketManager.getTicketById(ticketid);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Erstellt ein neues Ticket
        /// </summary>
        /// <param name="body">Ticket was erstellt werden soll</param>
        /// <returns>Objekt des neuerstellten Tickets</returns>
        /// <response code="201">Neu erstelltes Ticket mit erzeugter Id</response>
        /// <response code="400">Nicht angegebener Parameter</response>
        [HttpPost]
        [SwaggerOperation(Summary = "Erstellt ein neues Ticket", Tags = new[] { "Tickets" })]
        [SwaggerResponse(201, "Neu erstelltes Ticket mit erzeugter Id", typeof(SwaggerDataResponse<Models.TicketBase>))]
        [SwaggerResponse(400, "Nicht angegebener Parameter", typeof(SwaggerErrorResponse))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> postNewTicket(
            [FromBody][SwaggerRequestBody("Ticket was erstellt werden soll", Required = true)] NewTicket body
        )
        {
            var response = await ticketManager.createNewTicket(body);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Löscht ein Ticket anhand der ID
        /// </summary>
        /// <param name="ticketid">Id des Tickets, welche gelöscht werden soll</param>
        /// <returns></returns>
        /// <response code="200">Löschen des Tickets war erfolgreich</response>
        /// <response code="400">Falsche Ticket-Id übergeben</response>
        [HttpDelete("{ticketid}")]
        [SwaggerOperation(Summary = "Löscht ein Ticket anhand der ID", Tags = new[] { "Tickets" })]
        [SwaggerResponse(200, "Löschen des Tickets war erfolgreich", typeof(SwaggerDataResponse<TicketBase>))]
        [SwaggerResponse(400, "Falsche Ticket-Id übergeben", typeof(SwaggerErrorResponse))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> deleteTicketById([FromRoute][SwaggerRequestBody("Id des Tickets, welches gelöscht werden soll", Required = true)] int ticketid)
        {
            var response = await ticketManager.deleteSingleTicket(ticketid);
            return response.handleQueryResponse();
        }
        #endregion


        #region Workstep

        /// <summary>
        /// Gibt alle Arbeitsschritte eines Tickets zurück
        /// </summary>
        /// <param name="ticketid">Id des Tickets von denen die Arbeitsschritte kommen sollen</param>
        /// <returns>Alle Arbeitsschritte</returns>
        /// <response code="200">Alle Basisinformationen der Arbeitsschritte</response>
        [HttpGet("{ticketid}/worksteps")]
        [SwaggerOperation(Summary = "Gibt alle Arbeitsschritte eines Tickets zurück", Tags = new[] { "Arbeitsschritte" })]
        [SwaggerResponse(200, "Alle Basisinformationen der Arbeitsschritte", typeof(SwaggerDataResponse<WorkStepBase[]>))]
        [Authorize(Roles = "employee,customer")]
        public async Task<IActionResult> getWorksteps([FromRoute][SwaggerParameter("Id des Tickets von denen die Arbeitsschritte kommen sollen.", Required = true)] int ticketid)
        {
            var response = await ticketManager.getAllWorkSteps(ticketid);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Gibt einen einen Kompletten Arbeitsschritt zurück.
        /// </summary>
        /// <param name="workstepid">Id des Arbeitsschrittes welcher zurückgegeben werden soll</param>
        /// <param name="excludedTimeIds">Ids der laufenden Zeiten, die nicht zurückgegeben werden sollen. Schema: id-id-id (1-5-9)</param>
        /// <returns>Gesamter Arbeitsschritt</returns>
        /// <response code="200">Alle Daten des Arbeitsschrittes</response>
        /// <response code="404">Der angegebene Arbeitsschritt konnte nicht gefunden werden</response>
        [HttpGet("worksteps/{workstepid}")]
        [SwaggerOperation(Summary = "Gibt einen einen Kompletten Arbeitsschritt zurück.", Tags = new[] { "Arbeitsschritte" })]
        [SwaggerResponse(200, "Alle Daten des Arbeitsschrittes", typeof(SwaggerDataResponse<Workstep>))]
        [SwaggerResponse(404, "Der angegebene Arbeitsschritt konnte nicht gefunden werden", typeof(SwaggerErrorResponse))]
        [Authorize(Roles = "employee,customer")]
        public async Task<IActionResult> getSingleWorkstep(
            [FromRoute][SwaggerParameter("Id des Arbeitsschrittes", Required = true)] int workstepid,
            [FromQuery][SwaggerParameter("Ids der laufenden Zeiten, die nicht zurückgegeben werden sollen. Schema: id-id-id (1-5-9)", Required = false)] string excludedTimeIds = null
            )
        {
            var response = await ticketManager.getSingleWorkstep(workstepid, excludedTimeIds);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Gibt alle eingetragenen Inhalte des Arbeitsschrittes zurück
        /// </summary>
        /// <param name="workstepid">Id des Arbeitsschrittes</param>
        /// <param name="offset">Wie viele EInträge übersprungen werden sollen</param>
        /// <param name="searchtext">Suchtext für Inhalt</param>
        /// <returns>Alle eingetragenen Inhalt. Dies sind genauso viele wie pro Seite angeben sind (Pageinate)</returns>
        /// <response code="200">Alle Eintrage des übergeben Arbeitsschrittes</response>
        [HttpGet("worksteps/{workstepid}/content")]
        [SwaggerOperation(Summary = "Gibt alle eingetragenen Inhalte des Arbeitsschrittes zurück", Tags = new[] { "Arbeitsschritte Einträge" })]
        [SwaggerResponse(200, "Alle Eintrage des übergeben Arbeitsschrittes", typeof(SwaggerDataResponse<WorkstepContent[]>))]
        [Authorize(Roles = "employee,customer")]
        public async Task<IActionResult> getWorkstepContent(
            [FromRoute][SwaggerParameter("Id des Arbeitsschrittes", Required = true)] int workstepid,
            [FromQuery][SwaggerParameter("Wie viele EInträge übersprungen werden sollen", Required = true)] int offset = 0,
            [FromQuery][SwaggerParameter("Suchtext für Inhalt", Required = false)] string searchtext = "",
            [FromQuery][SwaggerParameter("Id des Contents", Required = false)] int contentId = -1
            )
        {
            var response = await ticketManager.getWorkstepContent(searchtext, workstepid, -1, offset, contentId);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Updatet einen bestehenden Eintrag des Arbeitsschrittes
        /// </summary>
        /// <param name="contentid">Id des Inhaltes, welcher geändert werden soll</param>
        /// <param name="content">Neuer Inhalt des Eintrages</param>
        /// <returns></returns>
        /// <response code="200"></response>
        [HttpPut("worksteps/content/{contentid}")]
        [SwaggerOperation(Summary = "Updatet einen bestehenden Eintrag des Arbeitsschrittes", Tags = new[] { "Arbeitsschritte Einträge" })]
        [SwaggerResponse(200)]
        [Authorize(Roles = "employee,customer", Policy = "CanCustomerAccess")]
        public async Task<IActionResult> updateWorkstepContent(
            [FromRoute][SwaggerParameter("Id des Inhaltes", Required = true)] int contentid,
            [FromBody][SwaggerRequestBody("Neuer Inhalt", Required = true)] WorkstepContent content
        )
        {
            var response = await ticketSaveManager.updateWorkstepContent(content, contentid);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Fügt neuen Eintrag zum Arbeitsschritt hinzu
        /// </summary>
        /// <param name="content">Inhalt des Arbeitsschrittes</param>
        /// <param name="sendCustomerMail">Ob den Ansprechpartnern eine Mail gesendet werden soll dass neuer Eintrag gemacht wurde</param>
        /// <returns></returns>
        /// <response code="201">Erstellten Inhalt mit erzeugten ID</response>
        /// <response code="400">Daten wurden vergessen anzugeben</response>
        [HttpPost("worksteps/content")]
        [SwaggerOperation(Summary = "Fügt neuen Eintrag zum Arbeitsschritt hinzu", Tags = new[] { "Arbeitsschritte Einträge" })]
        [SwaggerResponse(201, "Erstellten Inhalt mit erzeugten ID", typeof(SwaggerDataResponse<WorkstepContent>))]
        [SwaggerResponse(400, "Daten wurden vergessen anzugeben", typeof(SwaggerErrorResponse))]
        [Authorize(Roles = "employee,customer", Policy = "CanCustomerAccess")]
        public async Task<IActionResult> createWorkstepContent(
            [FromBody][SwaggerRequestBody("Inhalt des Arbeitsschrittes", Required = true)] WorkstepContent content,
            [FromQuery][SwaggerParameter("Ob den Ansprechpartnern eine Mail gesendet werden soll dass neuer Eintrag gemacht wurde", Required = false)] bool sendCustomerMail = false
        )
        {
            var response = await ticketManager.createNewWorkstepContent(content, sendCustomerMail, HttpContext.Request.Headers["X-BaseURL"]);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Löschen eines Arbeitsschritt Eintrag
        /// </summary>
        /// <param name="id">Id des Inhalts welcher gelöscht werden soll</param>
        /// <returns></returns>
        /// <response code="200">Inhalt erfolgreich gelöscht</response>
        /// <response code="400">Keine richtige Id angegeben</response>
        [HttpDelete("worksteps/content/{id}")]
        [SwaggerOperation(Summary = "Löschen eines Arbeitsschritt Eintrag", Tags = new[] { "Arbeitsschritte Einträge" })]
        [SwaggerResponse(200, "Inhalt erfolgreich gelöscht", typeof(IActionResult))]
        [SwaggerResponse(400, "Keine richtige Id angegeben", typeof(SwaggerErrorResponse))]
        [Authorize(Roles = "employee,customer", Policy = "CanCustomerAccess")]
        public async Task<IActionResult> deleteWorkstepContent([FromRoute][SwaggerParameter("Id des Inhalts welcher gelöscht werden soll", Required = true)] int id)
        {
            var response = await ticketManager.deleteWorkstepContent(id);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Dem Arbeitsschritt zugeordnete Mitarbeiter
        /// </summary>
        /// <param name="workstepid">Id des zu untersuchenden Arbeitsschrittes</param>
        /// <returns>Liste von allen zugeordneten Mitarbeitern und/oder Gruppen</returns>
        /// <response code="200">Liste von zugeortneten Mitabeitern und Gruppen</response>
        [HttpGet("worksteps/{workstepid}/employees")]
        [SwaggerOperation(Summary = "Dem Arbeitsschritt zugeordnete Mitarbeiter", Tags = new[] { "Arbeitsschritte" })]
        [SwaggerResponse(200, "Liste von zugeortneten Mitabeitern und Gruppen", typeof(SwaggerDataResponse<EmployeeGroupTicket[]>))]
        [Authorize(Roles = "employee,customer")]
        public async Task<IActionResult> getWorkstepEmployees([FromRoute][SwaggerParameter("Id des Arbeitsschrittes", Required = true)] int workstepid)
        {
            var response = await ticketManager.getActiveEmployees(workstepid);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Liste der erfassten Zeites eines Arbeitsschrittes
        /// </summary>
        /// <param name="workstepid">Id des Arbeitsschrittes</param>
        /// <returns>Liste aller Zeiten</returns>
        /// <response code="200">Liste aller erfassten Zeiten</response>
        [HttpGet("worksteps/{workstepid}/times")]
        [SwaggerOperation(Summary = "Liste der erfassten Zeites eines Arbeitsschrittes", Tags = new[] { "Zeiten" })]
        [SwaggerResponse(200, "Liste aller erfassten Zeiten", typeof(SwaggerDataResponse<TicketTime[]>))]
        [Authorize(Roles = "employee,customer", Policy = "CanCustomerAccess")]
        public async Task<IActionResult> getWorkstepTimes([FromRoute][SwaggerParameter("Id des Arbeitsschrittes", Required = true)] int workstepid)
        {
            var response = await ticketManager.getAllWorkstepTimes(workstepid);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Gibt Termin eines Arbeitsschrittes zurück
        /// </summary>
        /// <param name="workstepid">Id des Arbeitsschrittes</param>
        /// <returns>Termin des Arbeitsschrittes</returns>
        /// <response code="200">Termin des Arbeitsschrittes</response>
        /// <response code="404">Übergeben Arbeitsschritt konnte nicht gefunden werden.</response>
        [HttpGet("worksteps/{workstepid}/appointment")]
        [SwaggerOperation(Summary = "Gibt Termin eines Arbeitsschrittes zurück", Tags = new[] { "Termine" })]
        [SwaggerResponse(200, "Termin des Arbeitsschrittes", typeof(SwaggerDataResponse<Appointment>))]
        [SwaggerResponse(404, "Übergeben Arbeitsschritt konnte nicht gefunden werden.", typeof(SwaggerErrorResponse))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> getWorkstepAppointment([FromRoute][SwaggerParameter("Id des Arbeitsschrittes", Required = true)] int workstepid)
        {
            var response = await ticketManager.getWorkstepAppointment(workstepid);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Gibt eine Liste der Tätigkeiten eines Arbeitsschrittes zurück
        /// </summary>
        /// <param name="workstepid">Id des Arbeitsschrittes</param>
        /// <returns>Liste alle Tätigkeiten</returns>
        /// <response code="200">Liste alle Tätigkeiten</response>
        [HttpGet("worksteps/{workstepid}/tasks")]
        [SwaggerOperation(Summary = "Gibt eine Liste der Tätigkeiten eines Arbeitsschrittes zurück", Tags = new[] { "Tätigkeiten" })]
        [SwaggerResponse(200, "Liste alle Tätigkeiten", typeof(SwaggerDataResponse<WTask[]>))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> getWorkstepTasks([FromRoute][SwaggerParameter("Id des Arbeitsschrittes", Required = true)] int workstepid)
        {
            var response = await ticketManager.getAllWorkstepTasks(workstepid);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Für eine neue Tätigkeit dem Arbeitsschritt hinzu
        /// </summary>
        /// <param name="workstepid">Id des Arbeitsschrittes</param>
        /// <param name="task">Neue Tätigkeit</param>
        /// <returns>Erstelle Arbeitsschritt mit Id</returns>
        ///<response code="201">Erstellte Tätigkeit mit generierter Id</response>
        [HttpPost("worksteps/{workstepid}/tasks")]
        [SwaggerOperation(Summary = "Für eine neue Tätigkeit dem Arbeitsschritt hinzu", Tags = new[] { "Tätigkeiten" })]
        [SwaggerResponse(201, "Erstellte Tätigkeit mit generierter Id", typeof(SwaggerDataResponse<WTask>))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> addNewTaskToWorkstep(
            [FromRoute][SwaggerParameter("Id des Arbeitsschrittes", Required = true)] int workstepid,
            [FromBody][SwaggerRequestBody("Neue Tätigkeit", Required = true)] WTask task
        )
        {
            var response = await ticketManager.addNewTask(workstepid, task);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// ordnet die Tätigkeiten neu
        /// </summary>
        /// <param name="task">Neu angeordnete Tätigkeit</param>
        /// <returns>Geupdatete Tätigkeit</returns>
        ///<response code="200">Geupdatete Tätigkeit</response>
        [HttpPut("worksteps/tasks")]
        [SwaggerOperation(Summary = "ordnet die Tätigkeiten neu", Tags = new[] { "Tätigkeiten" })]
        [SwaggerResponse(200, "Geupdatete Tätigkeit", typeof(SwaggerDataResponse<WTask>))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> updateWorkstepTask(
            [FromBody][SwaggerRequestBody("Komplette Tätigkeit die geupdatet werden soll")] WTask task
        )
        {
            var response = await ticketManager.updateTask(task);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Updatet eine vorhanden Tätigkeit
        /// </summary>
        /// <param name="task">Neue Version der Tätigkeit</param>
        /// <returns>Geupdatete Tätigkeit</returns>
        ///<response code="200">Geupdatete Tätigkeit</response>
        [HttpPut("worksteps/tasks/reorder")]
        [SwaggerOperation(Summary = "Updatet eine vorhanden Tätigkeit", Tags = new[] { "Tätigkeiten" })]
        [SwaggerResponse(200, "Geupdatete Tätigkeit", typeof(SwaggerDataResponse<WTask>))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> reorderWorkstepTask(
            [FromBody][SwaggerRequestBody("Komplette Tätigkeit die geupdatet werden soll")] List<KeyValuePair<int, int>> task
        )
        {
            var response = await ticketManager.reorderWorkstepTasks(task);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Löschen einer Tätigkeit
        /// </summary>
        /// <param name="id">Id der Tätigkeit die gelöscht werden soll</param>
        ///<response code="200"></response>
        [HttpDelete("worksteps/tasks/{id}")]
        [SwaggerOperation(Summary = "Löschen einer Tätigkeit", Tags = new[] { "Tätigkeiten" })]
        [SwaggerResponse(200)]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> deleteWorkstepTask(
            [FromRoute][SwaggerParameter("Id der Tätigkeit, die gelöscht werden soll", Required = true)] int id
        )
        {
            var response = await ticketManager.deleteTask(id);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Gibt alle Inhalte anhand einer Tätigkeit zurück
        /// </summary>
        /// <param name="id">Id der Tätigkeit</param>
        /// <returns>Liste der vollständigen Inhalte</returns>
        /// <response code="200">Liste der Inhalte</response>
        [HttpGet("worksteps/tasks/{id}/content")]
        [SwaggerOperation(Summary = "Gibt alle Inhalte anhand einer Tätigkeit zurück", Tags = new[] { "Tätigkeiten", "Arbeitsschritte Einträge" })]
        [SwaggerResponse(200, "Liste der Inhalte", typeof(SwaggerDataResponse<WorkstepContent[]>))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> getAllContentByTask(
            [FromRoute][SwaggerParameter("Id der Tätigkeit", Required = true)] int id
        )
        {
            var response = await ticketManager.getWorkstepContent("", -1, id);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Alle Zeiten, die gerade am Laufen sind
        /// </summary>
        /// <returns>Alle laufenden Zeiten von allen Mitarbeitern</returns>
        /// <response code="200">Alle laufenden Zeiten</response>
        [HttpGet("worksteps/activetimes")]
        [SwaggerOperation(Summary = "Alle Zeiten, die gerade am Laufen sind", Tags = new[] { "Zeiten" })]
        [SwaggerResponse(200, "Alle laufenden Zeiten", typeof(SwaggerDataResponse<ActiveTicketTime[]>))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> getAllActiveWorkTimes()
        {
            var response = await ticketManager.getAllActiveWorkTimes();
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Fügt einen neuen Arbeitsschritt hinzu 
        /// </summary>
        /// <param name="body">Neu zu erstellender Arbeitsschritt</param>
        /// <returns>Erstellte Arbeitsschritt</returns>
        /// <response code="201">Gibt des den Erzeugten Arbeitsschritt mit Basisinformattionen zurück</response>
        [HttpPost("workstep")]
        [SwaggerOperation(Summary = "Fügt einen neuen Arbeitsschritt hinzu ", Tags = new[] { "Arbeitsschritte" })]
        [SwaggerResponse(201, "Gibt des den Erzeugten Arbeitsschritt mit Basisinformattionen zurück", typeof(SwaggerDataResponse<WorkStepBase>))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> postNewWorkstep([FromBody][SwaggerRequestBody("Neu zu erstellender Arbeitsschritt", Required = true)] Workstep body)
        {
            var response = await ticketManager.createNewWorkstep(body);
            return response.handleQueryResponse();
        }

        /// <summary>
        ///  Fügt eine neue Zeit hinzu oder gestoppt eine bestehende
        /// </summary>
        /// <param name="time">Zeit die erstellt oder gestoppt werden soll</param>
        /// <returns>Neu eingetragene Zeit</returns>
        /// <response code="200">Neue Zeit wurde erfolgreich eingetragen</response>
        /// <response code="409">Die gestoppte Zeit ist mehr als 24 Stunden alt</response>
        [HttpPost("time")]
        [SwaggerOperation(Summary = "Fügt eine neue Zeit hinzu oder gestoppt eine bestehende", Tags = new[] { "Zeiten" })]
        [SwaggerResponse(200, "Neue Zeit wurde erfolgreich eingetragen", typeof(SwaggerDataResponse<TicketTime>))]
        [SwaggerResponse(409, "Die gestoppte Zeit ist mehr als 24 Stunden alt", typeof(SwaggerErrorResponse))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> postNewTime([FromBody][SwaggerRequestBody("Zeit die erstellt oder gestoppt werden soll; id ist 0 -> neu erstellen; id ist nicht 0 -> Zeit wird gestoppt", Required = true)] TicketTime time)
        {
            var response = await ticketManager.addNewTicketTime(time);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Angegeben Zeit wird gelöscht
        /// </summary>
        /// <param name="id">Id der Zeit die gelöscht werden sol</param>
        /// <returns></returns>
        /// <response code="200"></response>
        /// <response code="400">Falsche angabe einer Zeiten ID</response>
        [HttpDelete("time/{id}")]
        [SwaggerOperation(Summary = "Angegeben Zeit wird gelöscht", Tags = new[] { "Zeiten" })]
        [SwaggerResponse(200)]
        [SwaggerResponse(400, "Falsche angabe einer Zeiten ID", typeof(SwaggerErrorResponse))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> deleteTime([FromRoute][SwaggerParameter("Id der Zeit die gelöscht werden sol", Required = true)] int id)
        {
            var response = await ticketManager.deleteTicketTime(id);
            return response.handleQueryResponse();
        }

        #endregion

        #region Files

        /// <summary>
        /// Hochladen einer Datei
        /// </summary>
        /// <returns>Erzeugte Id der gespeicherten Datei</returns>
        /// <response code="201">Datei erfolgreich gespeichert mit Erzeugter Anhang Id</response>
        /// <response code="400">Keine Datei übergeben</response>
        /// <response code="409">Datei existiert bereits</response>
        [HttpPost("file")]
        [SwaggerOperation(Summary = "Hochladen einer Datei", Tags = new[] { "Anhänge" })]
        [SwaggerResponse(201, "Datei erfolgreich gespeichert mit Erzeugter Anhang Id", typeof(SwaggerDataResponse<int>))]
        [SwaggerResponse(400, "Keine Datei übergeben", typeof(SwaggerErrorResponse))]
        [SwaggerResponse(409, "Datei existiert bereits", typeof(SwaggerErrorResponse))]
        [Authorize(Roles = "employee,customer", Policy = "CanCustomerAccess")]
        [DisableRequestSizeLimit]
        [DisableFormValueModelBinding]
        public async Task<IActionResult> uploadFile()
        {
            var response = await files.saveFile(HttpContext);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Angegeben Zeit wird gelöscht
        /// </summary>
        /// <param name="report">Daten des Ticketberichts</param>
        /// <returns></returns>
        /// <response code="201"></response>
        /// <response code="500">Fehler beim Speichern</response>
        /// <response code="403">Datei existiert bereits</response>
        [HttpPost("file/ticketreport")]
        [SwaggerOperation(Summary = "Angegeben Zeit wird gelöscht", Tags = new[] { "Anhänge" })]
        [SwaggerResponse(201)]
        [SwaggerResponse(500, "Fehler beim Speichern", typeof(SwaggerErrorResponse))]
        [SwaggerResponse(403, "Datei existiert bereits", typeof(SwaggerErrorResponse))]
        public async Task<IActionResult> createPDF([FromBody] TicketReportRequest report)
        {
            var response = await files.createTicketReportOnWeb(report);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Löschen eines Anhangs
        /// </summary>
        /// <param name="id">Datei welcher gelöscht werden soll</param>
        /// <returns></returns>
        /// <response code="200">Anhang gelöscht</response>
        /// <response code="404">Anhang konnte nicht gefunden werden.</response>
        [HttpDelete("attachment/{id}/{ticketid}")]
        [SwaggerOperation(Summary = "Löschen eines Anhangs", Tags = new[] { "Anhänge" })]
        [SwaggerResponse(200)]
        [SwaggerResponse(404, "Angegebener Anhang konnte nicht gefunden werden", typeof(SwaggerErrorResponse))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> deleteAttachment([FromRoute][SwaggerParameter("Id des Anhangs, welcher gelöscht werden soll", Required = true)] int id)
        {
            var response = await files.deleteAttachment(id);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Herunterladen eines Anhangs
        /// </summary>
        /// <param name="id">Id des Anhangs, welcher heruntergeladen werden soll</param>
        /// <returns></returns>
        /// <response code="200"></response>
        /// <response code="401">kein token angeben oder token nicht gültig</response>
        /// <response code="404">Angegebener Anhang konnte nicht gefunden werden.</response>
        [HttpGet("attachment/{id}")]
        [SwaggerOperation(Summary = "Herunterladen eines Anhangs", Tags = new[] { "Anhänge" })]
        [SwaggerResponse(401, "kein token angeben oder token nicht gültig", typeof(SwaggerErrorResponse))]
        [SwaggerResponse(404, "Angegebener Anhang konnte nicht gefunden werden.", typeof(SwaggerErrorResponse))]
        [AllowAnonymous]
        public async Task<IActionResult> downloadAttachment([FromRoute] int id, string token)
        {
            if (token == null)
            {
                return Unauthorized();
            }

            var bearerOptions = HttpContext.RequestServices
                .GetRequiredService<IOptionsMonitor<JwtBearerOptions>>()
                .Get(JwtBearerDefaults.AuthenticationScheme);
            var validation = await new JwtSecurityTokenHandler().ValidateTokenAsync(token, bearerOptions.TokenValidationParameters);
            var requestToken = validation.IsValid ? validation.SecurityToken : null;
            if (requestToken == null || requestToken.ValidFrom > DateTime.UtcNow || requestToken.ValidTo < DateTime.UtcNow)
            {
                return Unauthorized();
            }

            var file = await files.downloadFile(id);
            if (!file.Success)
            {
                return file.handleQueryResponse();
            }
            else
            {
                return new FileStreamResult(file.Data.ElementAt(0).Value, "application/octet") { FileDownloadName = file.Data.ElementAt(0).Key };
            }
        }

        #endregion

        #region Article

        /// <summary>
        /// Fügt einen Artikel zu einem Arbeitsschritt hinzu
        /// </summary>
        /// <param name="article">Artikel, welcher hinzugefügt werden soll</param>
        /// <param name="ticketId">Id des Tickets, welcher beinhaltet, wo der Artikel hinzugefügt werden soll</param>
        /// <param name="workstepId">Id des Arbeitsschrittes wo der Artikel hinzugefügt werden soll</param>
        /// <returns></returns>
        /// <response code="201">Artikel erfolgreich hinzugefügt</response>
        [HttpPost("{ticketId}/worksteps/{workstepId}/attachment/article")]
        [SwaggerOperation(Summary = "Fügt einen Artikel zu einem Arbeitsschritt hinzu", Tags = new[] { "Artikel", "Arbeitsschritte" })]
        [SwaggerResponse(201, "Artikel erfolgreich hinzugefügt", typeof(SwaggerDataResponse<int>))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> addAttachments(
            [FromBody][SwaggerRequestBody("Artikel der hinzugefügt werden soll", Required = true)] ArticleBase article,
            [FromRoute][SwaggerParameter("Id des Tickets", Required = true)] int ticketId,
            [FromRoute][SwaggerParameter("Id des Arbeitsschrittes", Required = true)] int workstepId
        )
        {
            var response = await files.addArticle(article, ticketId, workstepId);
            return response.handleQueryResponse();
        }

        #endregion

        #region Calendar
        /// <summary>
        /// Gibt alle seine Termine für ein Datum zurück
        /// </summary>
        /// <param name="dateString">Datum für welches Termine zurückgegeben werden sollen</param>
        /// <returns></returns>
        /// <response code="200">Liste aller Termine</response>
        [HttpGet("appointment/{dateString}")]
        [SwaggerOperation(Summary = "Gibt alle seine Termine für ein Datum zurück", Tags = new[] { "Termine" })]
        [SwaggerResponse(200, "Liste aller Termine", typeof(SwaggerDataResponse<AppointmentItem[]>))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> getAllAppointmentsOfDate([FromRoute][SwaggerParameter("datum von wann Termine sein sollen -> DD-MM-YYYY", Required = true)] string dateString)
        {
            var date = DateTime.ParseExact(dateString, "d-M-yyyy", CultureInfo.InvariantCulture);

            var UserId = helper.getIdFromJWT();
            var response = await ticketManager.getAllAppointmentsByDate(date, UserId);
            return response.handleQueryResponse();
        }

        /// <summary>
        /// Gibt alle seine Termine für ein Datum und einen Mitarbeiter zurück (ab version 1.8.0)
        /// </summary>
        /// <param name="dateString">Datum für welches Termine zurückgegeben werden sollen</param>
        /// <param name="userId">Id des Mitarebeiters</param>
        /// <returns></returns>
        /// <response code="200">Liste aller Termine</response>
        [HttpGet("appointment/{dateString}/{userid}")]
        [SwaggerOperation(Summary = "Gibt alle seine Termine für ein Datum und einen Mitarbeiter zurück (ab version 1.8.0)", Tags = new[] { "Termine" })]
        [SwaggerResponse(200, "Liste aller Termine", typeof(SwaggerDataResponse<AppointmentItem[]>))]
        [Authorize(Roles = "see_other_worktimes")]
        public async Task<IActionResult> getAllAppointmentsOfDateByUserId([FromRoute][SwaggerParameter("datum von wann Termine sein sollen -> DD-MM-YYYY", Required = true)] string dateString,
        [FromRoute][SwaggerParameter("Id des Mitarebeiters", Required = true)] int userId)
        {
            var date = DateTime.ParseExact(dateString, "d-M-yyyy", CultureInfo.InvariantCulture);

            var response = await ticketManager.getAllAppointmentsByDate(date, userId);
            return response.handleQueryResponse();
        }

        #endregion

        #region QuickSearch
        /// <summary>
        /// Gibt alle Inhalte anhand eines Suchtextes zurück
        /// </summary>
        /// <param name="searchtext">Text nach dem gesucht werden soll</param>
        /// <returns></returns>
        /// <response code="200">Alle Inhalte von Quicksearch</response>
        [HttpGet("quicksearch/content/{searchtext}")]
        [SwaggerOperation(Summary = "Gibt alle Inhalte anhand eines Suchtextes zurück", Tags = new[] { "Quicksearch" })]
        [SwaggerResponse(200, "Alle Inhalte von Quicksearch", typeof(SwaggerDataResponse<ContentQuickSearch[]>))]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> getAllContentQuickSearch([FromRoute][SwaggerParameter("Text nach dem gesucht werden soll", Required = true)] string searchtext)
        {
            var response = await ticketManager.getAllTicketContent(searchtext);
            return response.handleQueryResponse();
        }

        #endregion

    }
}
