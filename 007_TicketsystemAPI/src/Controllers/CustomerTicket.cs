/*
 * Serves customers their tickets, address, attachments and workstep details over HTTP. Each action
 * hands off to the injected TicketManager and converts its result with handleQueryResponse. The
 * customer role check on the class applies to every action. Actions about a specific workstep or
 * the ticket's attachments also require the CanCustomerAccess policy. Every action except
 * addNewTicket takes a ticketId header that its parameter description names as authorization
 * input, and only the attachment lookup forwards that id to the manager.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Models;
using Models.Super;
using Models.Swagger;
using Services;
using Swashbuckle.AspNetCore.Annotations;
using static Models.TicketBoard;

namespace TicketsystemAPI.Controllers
{
    /// <summary>
    /// The Authorize attributes on the class and on each method are combined, so every action
    /// requires the customer role even where the method repeats it. Because there is no
    /// [controller] token, the route is fixed at api/ticket/customer.
    /// </summary>
    [Route("api/ticket/customer")]
    [ApiController]
    [Authorize(Roles = "customer")]
    public class CustomerTicket:ControllerBase
    {
        /// <summary>
        /// Assigned only in the constructor from dependency injection, and shared by all actions of
        /// this controller instance.
        /// </summary>
        private readonly TicketManager ticketManager;
        public CustomerTicket(TicketManager ticketManager) 
        {
            this.ticketManager = ticketManager;
        }


        /// <summary>
        /// ticketId is bound from a request header, not the query string, and the manager call
        /// takes no arguments.
        /// </summary>
        [HttpGet("address")]
        [SwaggerOperation(Summary = "Gibt die Adresse zurück dem der anfragene Ansprechpartner zugeordnet ist", Tags = new[] { "Kunde" })]
        [SwaggerResponse(200, "Adresse des Ansprechpartners", typeof(SwaggerDataResponse<Models.Address.AddressBase>))]
        [SwaggerResponse(403, "Keine Zugriffsrechte auf die Recource")]
        [Authorize(Roles = "customer")]
        public async Task<IActionResult> getCurrentAddress(
            [FromHeader][SwaggerParameter("Id des Tickets für die Authorisierung", Required = true)] int ticketId)
        {
            var queryResult= await ticketManager.getCurrentAddressForCustomer();

            return queryResult.handleQueryResponse();
        }

        /// <summary>
        /// Bound to GET api/ticket/customer. The manager receives only the query-string searchText,
        /// which is empty by default.
        /// </summary>
        [HttpGet]
        [SwaggerOperation(Summary = "Gibt alle Tickets anhand der Ansprechparter ID im JWT zurück", Tags = new[] { "Kunde" })]
        [SwaggerResponse(200, "Alle Tickets der Adresse des Ansprechpartners", typeof(SwaggerDataResponse<TicketBase[]>))]
        [SwaggerResponse(403, "Keine Zugriffsrechte auf die Recource")]
        [Authorize(Roles = "customer")]
        public async Task<IActionResult> getAllTicketsByCustomer(
            [FromRoute][SwaggerParameter("Text nach dem gesucht werden soll", Required = true)] string searchtext,
            [FromHeader][SwaggerParameter("Id des Tickets für die Authorisierung", Required = true)] int ticketId,
            [FromQuery][SwaggerParameter("Suchtext für Bezeichnung oder Ticketnummer", Required = false)] string searchText = "")
        {
            var queryResult = await ticketManager.getTicketsByCustomerId(searchText);

            return queryResult.handleQueryResponse();
        }

        /// <summary>
        /// workstepid comes from the path, for example GET api/ticket/customer/12/employees. The
        /// CanCustomerAccess policy must pass in addition to the customer role.
        /// </summary>
        [HttpGet("{workstepid}/employees")]
        [SwaggerOperation(Summary = "Gibt alle Bearbeiter eines Arbeitsschrittes zurück", Tags = new[] { "Kunde" })]
        [SwaggerResponse(200, "Alle Berabeiter eines Arbeitsschrittes", typeof(SwaggerDataResponse<Person[]>))]
        [SwaggerResponse(403, "Keine Zugriffsrechte auf die Recource")]
        [Authorize(Roles = "customer", Policy = "CanCustomerAccess")]
        public async Task<IActionResult> getWorkstepEmployees(
            [FromRoute][SwaggerParameter("id des Arbeitsschrittes", Required = true)] int workstepid,
            [FromHeader][SwaggerParameter("Id des Tickets für die Authorisierung", Required = true)] int ticketId)
        {
            var queryResult = await ticketManager.getEmployeesForCustomer(workstepid);

            return queryResult.handleQueryResponse();
        }

        /// <summary>
        /// Here the ticketId header is also the lookup key. The ticket whose attachments are
        /// returned is therefore the same one named for authorization.
        /// </summary>
        [HttpGet("attachments")]
        [SwaggerOperation(Summary = "Gibt alle Anhänge eines Tickets zurück", Tags = new[] { "Kunde" })]
        [SwaggerResponse(200, "Alle Anhänge eines Tickets", typeof(SwaggerDataResponse<Attachment[]>))]
        [SwaggerResponse(403, "Keine Zugriffsrechte auf die Recource")]
        [Authorize(Roles = "customer", Policy = "CanCustomerAccess")]
        public async Task<IActionResult> getAttachmentsEmployees(
            [FromHeader][SwaggerParameter("Id des Tickets für die Authorisierung", Required = true)] int ticketId)
        {
            var queryResult = await ticketManager.getAttachmentsForCustomer(ticketId);

            return queryResult.handleQueryResponse();
        }

        /// <summary>
        /// Uses the same path binding and policy as the employees lookup, and the response payload
        /// is documented as an int.
        /// </summary>
        [HttpGet("{workstepid}/targettime")]
        [SwaggerOperation(Summary = "Gibt die Sollzeit eines Arbeitsschrittes zurück", Tags = new[] { "Kunde" })]
        [SwaggerResponse(200, "Sollzeit eines Arbeitsschrittes", typeof(SwaggerDataResponse<int>))]
        [SwaggerResponse(403, "Keine Zugriffsrechte auf die Recource")]
        [Authorize(Roles = "customer", Policy = "CanCustomerAccess")]
        public async Task<IActionResult> getTargetWorkstepTime(
            [FromRoute][SwaggerParameter("id des Arbeitsschrittes", Required = true)] int workstepid,
            [FromHeader][SwaggerParameter("Id des Tickets für die Authorisierung", Required = true)] int ticketId)
        {
            var queryResult = await ticketManager.getWorkstepTargetTime(workstepid);

            return queryResult.handleQueryResponse();
        }

        /// <summary>
        /// Creates a ticket from the JSON body. Unlike the other actions, it takes no ticketId
        /// header and names no CanCustomerAccess policy, so it relies on the customer role alone.
        /// </summary>
        [HttpPost]
        [SwaggerOperation(Summary = "Legt ein Neues Ticket für den Kunden an", Tags = new[] { "Kunde" })]
        [SwaggerResponse(200, "Angelegtes Ticket in Basisvariante", typeof(SwaggerDataResponse<TicketBase>))]
        [SwaggerResponse(403, "Keine Zugriffsrechte auf die Recource")]
        [Authorize(Roles = "customer")]
        public async Task<IActionResult> addNewTicket(
            [FromBody][SwaggerParameter("Neues Tickets weleches angelegt werden soll", Required = true)] NewTicket ticket)
        {
            var queryResult = await ticketManager.createNewTicketByCustomer(ticket);

            return queryResult.handleQueryResponse();
        }
    }
}
