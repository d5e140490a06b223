/*
 * Exposes the ticket system's email functions over HTTP under api/ticket/email, and only callers
 * in the employee role can reach them because the role check sits on the class. Each action does
 * no work of its own: it passes its route, query or body values to the injected EmailManager and
 * awaits the QueryResponse that comes back. That response is then turned into the HTTP result by
 * the handleQueryResponse extension, so status codes and payloads are decided by the manager's
 * response, not by this controller.
 */
using Microsoft.AspNetCore.Mvc;
using Models.Email;
using Services;
using Swashbuckle.AspNetCore.Annotations;
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;

namespace TicketsystemAPI.Controllers
{
    /// <summary>
    /// Class-level attributes apply to every action below, so the base route and the employee role
    /// requirement are shared by all five endpoints.
    /// </summary>
    [ApiController]
    [ApiVersion("1.0")]
    [Route("api/ticket/email")]
    [Authorize(Roles = "employee")]
    public class Email : ControllerBase
    {

        /// <summary>
        /// Every action delegates to this manager, which the DI container supplies through the
        /// constructor.
        /// </summary>
        public EmailManager EmailManager { get; }

        public Files Files { get; }

        public Email(EmailManager emailManager, Files files)
        {
            this.EmailManager = emailManager;
            Files = files;
        }

        /**
        * Gibt die Liste an nutzbare Mailboxen des Benutzers zurück
        * 
        * Route: api/ticket/email/mailboxes
        */
        [SwaggerOperation(Summary = "Gibt alle Postfächer zurück die der Benutzer verwenden darf", Tags = new[] { "E-Mail" })]
        [SwaggerResponse(200, "Postfächer", typeof(List<Models.Email.Mailbox>))]
        [SwaggerResponse(400, "Falsche oder keine Einstellungen gesetzt")]
        [HttpGet("mailboxes")]
        public IActionResult getMailboxes()
        {
            // Unlike the other actions, GetMailboxes is called synchronously and its response is
            // converted directly.
            return EmailManager.GetMailboxes().handleQueryResponse();
        }

        /**
        * Gibt die Liste an nutzbare Mail-Templates des Benutzers zurück
        * 
        * Route: api/ticket/email/templates
        */
        [SwaggerOperation(Summary = "Gibt alle Mail-Vorlagen zurück die der Benutzer verwenden darf", Tags = new[] { "E-Mail" })]
        [SwaggerResponse(200, "Templates", typeof(List<Models.Email.MailTemplate>))]
        [SwaggerResponse(400, "Falsche oder keine Einstellungen gesetzt")]
        [HttpGet("templates")]
        public async Task<IActionResult> getTemplates()
        {
            QueryResponse<List<MailTemplate>> result = await EmailManager.GetMailTemplates();

            return result.handleQueryResponse();
        }

        /**
        * Gibt das HTML eines Mail-Templates anhand der ID zurück
        * 
        * Route: api/ticket/email/templates/{id}
        */
        [SwaggerOperation(Summary = "Gibt ein Template-HTML anhand einer ID zurück", Tags = new[] { "E-Mail" })]
        [SwaggerResponse(200, "Template als HTML", typeof(string))]
        [SwaggerResponse(404, "Template wurde nicht gefunden")]
        [HttpGet("templates/{id}")]
        public async Task<IActionResult> getTemplate(int id, [FromQuery] int workstepId)
        {
            // The id comes from the route and workstepId from the query string; if the query value
            // is left out, the int binds to its default of 0 and is still passed on.
            QueryResponse<string> result = await EmailManager.GetTemplate(id, workstepId);

            return result.handleQueryResponse();
        }

        /**
        * Sucht E-Mail-Adressen anhand des übergebenen Suchtextes
        * 
        * Route: api/ticket/email/addresses
        */
        [SwaggerOperation(Summary = "Sucht nach E-Mail-Adressen anhand des Suchtextes", Tags = new[] { "E-Mail" })]
        [SwaggerResponse(200, "Mail Adressen", typeof(List<Models.Email.UserMailAdress>))]
        [HttpGet("addresses")]
        public async Task<IActionResult> getAddresses([FromQuery] string searchtext)
        {
            // The search text is forwarded unchanged, so any filtering or matching rules are
            // applied inside EmailManager.
            QueryResponse<List<UserMailAdress>> result = await EmailManager.getUserMailAdresses(searchtext);

            return result.handleQueryResponse();
        }

        /**
        * Sendet den übergebenen Mail-Inhalt aus dem entsprechenden Mail-Account
        * 
        * Route: api/ticket/email/send
        */
        [SwaggerOperation(Summary = "Sendet eine E-Mail", Tags = new[] { "E-Mail" })]
        [SwaggerResponse(200, "Mail Adressen", typeof(Models.WorkstepContent))]
        [SwaggerResponse(400, "Falsche oder keine Einstellungen gesetzt")]
        [SwaggerResponse(404, "Postfach wurde nicht gefunden")]
        [HttpPost("send")]
        public async Task<IActionResult> sendMail([FromBody][SwaggerRequestBody("Mail Objekt zum Senden einer Mail")] SendingWorkstepMail mail)
        {
            // ApiController answers with 400 before this line if the body cannot be bound to
            // SendingWorkstepMail; otherwise prepareMailSend yields the resulting workstep
            // content.
            QueryResponse<Models.WorkstepContent> result = await EmailManager.prepareMailSend(mail);

            return result.handleQueryResponse();
        }

    }
}
