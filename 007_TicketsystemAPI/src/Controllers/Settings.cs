/*
 * Exposes the ticket system's admin settings as an HTTP API under api/Settings. It covers ticket
 * kinds (Art), ticket states, the ticket-number template, employees and employee groups, mail
 * settings, customer login, the ticket report, task templates, ticket tags and OpenAI data. Every
 * action is a one-line pass-through: it forwards the bound body or route id to the injected
 * TicketEditInfoManager and turns that manager's result into the HTTP response with
 * handleQueryResponse. The controller keeps no state beyond that manager reference, so the actions
 * need no call order among themselves. Access is gated by two layers of role attributes.
 */
using TelviMex.Basic.DTO.Settings;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Models;
using Models.Swagger;
using Models.User;
using Services;
using Swashbuckle.AspNetCore.Annotations;

namespace TicketsystemAPI.Controllers
{
    /// <summary>
    /// The [controller] token resolves to Settings from the class name, so every path below starts
    /// with api/Settings. The class-level role access_settings applies to every action. Actions
    /// that also carry Authorize(Roles = "employee") need the user to hold both roles, because
    /// ASP.NET Core enforces each Authorize attribute separately. Actions without it need only
    /// access_settings.
    /// </summary>
    [Route("api/[controller]")]
    [ApiVersion("1.0")]
    [ApiController]
    [Authorize(Roles = "access_settings")]
    public class Settings : ControllerBase
    {
        /// <summary>
        /// The single dependency every endpoint delegates to. It is a get-only auto-property, so it
        /// can be assigned only in the constructor and cannot be replaced for the lifetime of the
        /// controller instance.
        /// </summary>
        public TicketEditInfoManager TicketEditInfoManager { get; }

        /// <summary>
        /// Called by ASP.NET Core's controller activation, which resolves TicketEditInfoManager
        /// from the service container. If that type is not registered, every request to this
        /// controller fails before any action runs.
        /// </summary>
        public Settings(TicketEditInfoManager ticketEditInfoManager)
        {
            TicketEditInfoManager = ticketEditInfoManager;
        }

        /// <summary>
        /// erstellt eine neue Art zu einem Ticket Type
        /// </summary>
        /// <param name="art"></param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Erstellt eine neue Ticketart", Tags = ["Ticket-Einstellungen"])]
        [SwaggerResponse(201, "Die erstellte Ticketart", typeof(SwaggerDataResponse<Art>))]
        [HttpPost("art")]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> createArt([FromBody] Art art)
        {
            // The manager call is awaited inside parentheses so that handleQueryResponse runs on
            // the completed result. Without them the call would bind to the Task itself. The same
            // pattern repeats in every async action below.
            return (await TicketEditInfoManager.createArt(art)).handleQueryResponse();
        }

        /// <summary>
        /// updatet eine Ticket Art
        /// </summary>
        /// <param name="art"></param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Updatet eine Ticketart", Tags = ["Ticket-Einstellungen"])]
        [SwaggerResponse(201, "Die geupdatetet Ticketart", typeof(SwaggerDataResponse<Art>))]
        [HttpPut("art")]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> updateTicketArt([FromBody] Art art)
        {
            // Shares the art path with createArt. Only the verb, PUT instead of POST, selects
            // update over create, and the whole Art body is forwarded unchanged.
            return (await TicketEditInfoManager.updateArt(art)).handleQueryResponse();
        }

        /// <summary>
        /// löscht eine Ticket Art
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Löscht eine Ticketart", Tags = ["Ticket-Einstellungen"])]
        [SwaggerResponse(200, "", typeof(SwaggerDataResponse<Art>))]
        [HttpDelete("art/{id}")]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> deleteArt([FromRoute] int id)
        {
            // The id comes from the URL segment, so DELETE api/Settings/art/7 passes 7. A
            // non-integer segment still matches the unconstrained {id} template but fails binding
            // to int. The ApiController model-state check then answers 400 before the manager is
            // called.
            return (await TicketEditInfoManager.deleteArt(id)).handleQueryResponse();
        }

        /// <summary>
        /// ERstellt einen neuen Ticketstatus
        /// </summary>
        /// <param name="state"></param>
        /// <returns></returns>

        [SwaggerOperation(Summary = "Erstellt einen neuen Ticketstatus", Tags = ["Ticket-Einstellungen"])]
        [SwaggerResponse(201, "Erstellter Status", typeof(SwaggerDataResponse<TicketState[]>))]
        [HttpPost("ticketstates")]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> createTicketState([FromBody] TicketState state)
        {
            // Create and update for states share the single path ticketstates and differ only by
            // verb, as the Art endpoints do.
            return (await TicketEditInfoManager.createTicketState(state)).handleQueryResponse();
        }

        /// <summary>
        /// ändert einen Ticketstatus
        /// </summary>
        /// <param name="state"></param>
        /// <returns></returns>

        [SwaggerOperation(Summary = "Ändert einen Ticketstatus", Tags = ["Ticket-Einstellungen"])]
        [SwaggerResponse(200, "Erstellter Status", typeof(SwaggerDataResponse<TicketState[]>))]
        [HttpPut("ticketstates")]
        [Authorize(Roles = "employee")]

        public async Task<IActionResult> changeTicketState([FromBody] TicketState state)
        {
            // The action is named changeTicketState while the manager method is updateTicketState.
            // Routing uses only the HttpPut template, so the action name has no effect on the URL.
            return (await TicketEditInfoManager.updateTicketState(state)).handleQueryResponse();
        }

        /// <summary>
        /// löscht einen Ticketstatus
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>

        [SwaggerOperation(Summary = "Setzt ein Ticekt Status auf gelöscht", Tags = ["Ticket-Einstellungen"])]
        [SwaggerResponse(200, "Erfolgreich gelöscht", typeof(SwaggerDataResponse<TicketState[]>))]
        [HttpDelete("ticketstates/{id}")]
        [Authorize(Roles = "employee")]

        public async Task<IActionResult> deleteTicketState([FromRoute] int id)
        {
            // Binds the state id from the route exactly as deleteArt does, and the same 400 path
            // applies to a non-integer segment.
            return (await TicketEditInfoManager.deleteTicketState(id)).handleQueryResponse();
        }



        /// <summary>
        /// updatet das template für die Ticketnummer
        /// </summary>
        /// <param name="ticketNumber"></param>
        /// <returns></returns>

        [SwaggerOperation(Summary = "Updatet das Template für Ticketnummerierung", Tags = ["Ticket-Einstellungen"])]
        [SwaggerResponse(200, "Template wurde geändert")]
        [HttpPut("ticketnumbers")]
        [Authorize(Roles = "employee")]
        public IActionResult updateTicketNumber([FromBody] TicketNumberUpdate ticketNumber)
        {
            // The manager method here is synchronous, so there is no await and the action returns
            // IActionResult directly. handleQueryResponse is applied to the plain return value.
            return TicketEditInfoManager.updateTicketNumber(ticketNumber).handleQueryResponse();
        }

        /// <summary>
        /// Gibt das Nummerierungstemplate zurück
        /// </summary>
        /// <returns></returns>

        [SwaggerOperation(Summary = "Gibt das Template für die Ticketnummerierung zurück", Tags = ["Ticket-Einstellungen"])]
        [SwaggerResponse(200, "das Template", typeof(SwaggerDataResponse<Models.Swagger.TicketNumberUpdate>))]
        [HttpGet("ticketnumbers")]
        [Authorize(Roles = "employee")]
        public IActionResult getNumberTemplate()
        {
            // GET counterpart to updateTicketNumber on the same ticketnumbers path. It takes no
            // input and returns whatever the manager reports as the current template.
            return TicketEditInfoManager.getTicketNumberTemplate().handleQueryResponse();
        }

        /// <summary>
        /// erstellt einen neuen Mitarbeiter
        /// </summary>
        /// <returns></returns>
        [SwaggerOperation(Summary = "erstellt einen neuen Mitarbeiter", Tags = ["Mitarbeiterverwaltung"])]
        [SwaggerResponse(201, "Mitarbeiter erfolgreich erstelle", typeof(SwaggerDataResponse<Models.Employee>))]
        [HttpPost("employee")]
        public async Task<IActionResult> createEmployee([FromBody] Models.Employee employee)
        {
            // From here to the end of the class, no action carries a method-level role attribute.
            // These need only the class-level access_settings role, not employee as well.
            return (await TicketEditInfoManager.createEmployee(employee)).handleQueryResponse();
        }

        /// <summary>
        /// updatet einen Mitarbeiter
        /// </summary>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Updatet einen bestehenden Mitarbeiter", Tags = ["Mitarbeiterverwaltung"])]
        [SwaggerResponse(201, "Mitarbeiter erfolgreich geupdatet", typeof(SwaggerDataResponse<Models.Employee>))]
        [HttpPut("employee")]
        public async Task<IActionResult> updateEmployee([FromBody] Models.Employee employee)
        {
            // Same path as createEmployee with PUT. The full Employee body is passed on, and the
            // manager decides which record it affects.
            return (await TicketEditInfoManager.updateEmployee(employee)).handleQueryResponse();
        }

        /// <summary>
        /// löscht einen Mitarbeiter
        /// </summary>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Löscht einen Mitarbeiter", Tags = ["Mitarbeiterverwaltung"])]
        [SwaggerResponse(200, "Mitarbeiter erfolgreich gelöscht", typeof(SwaggerDataResponse<Models.Employee>))]
        [HttpDelete("employee/{id}")]
        public async Task<IActionResult> deleteEmployee([FromRoute] int id)
        {
            // Deletes by the integer route id, so DELETE api/Settings/employee/12 forwards 12.
            return (await TicketEditInfoManager.deleteEmployee(id)).handleQueryResponse();
        }

        /// <summary>
        /// Erstellt eine neue Benutzergruppe
        /// </summary>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Erstellt eine neue Benutzergruppe ", Tags = ["Mitarbeiterverwaltung"])]

        [SwaggerResponse(201, "Benutzergruppe", typeof(SwaggerDataResponse<Models.Employee>))]
        [HttpPost("employeegroup")]
        public async Task<IActionResult> createEmployeeGroup([FromBody] EmployeeGroupe group)
        {
            // The body type is EmployeeGroupe as named in the models. It is bound from JSON and
            // passed on without checks in this layer.
            return (await TicketEditInfoManager.createEmployeeGroup(group)).handleQueryResponse();
        }

        /// <summary>
        /// Updatet eine Benutzergruppe
        /// </summary>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Updatet eine bestehende Benutzergruppe ", Tags = ["Mitarbeiterverwaltung"])]
        [SwaggerResponse(200, "Benutzergruppe", typeof(SwaggerDataResponse<Models.Employee>))]
        [HttpPut("employeegroup")]
        public async Task<IActionResult> updateEmployeeGroup([FromBody] EmployeeGroupe group)
        {
            // PUT on the same employeegroup path used by the create action. Only the verb tells
            // the two apart.
            return (await TicketEditInfoManager.updateEmployeeGroup(group)).handleQueryResponse();

        }

        /// <summary>
        /// Löscht eine Benutzergruppe
        /// </summary>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Löscht eine bestehende Benutzergruppe ", Tags = ["Mitarbeiterverwaltung"])]
        [SwaggerResponse(200, "Benutzergruppe", typeof(SwaggerDataResponse<Models.Employee>))]
        [HttpDelete("employeegroup/{id}")]
        public async Task<IActionResult> deleteEmployeeGroup([FromRoute] int id)
        {

            // The route id is forwarded as is; nothing here checks whether employees still belong
            // to the group.
            return (await TicketEditInfoManager.deleteEmployeeGroup(id)).handleQueryResponse();

        }

        /// <summary>
        /// Updatet die mail config
        /// </summary>
        /// <param name="mail"></param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Updatet die E-Mail Einstellungen.", Tags = ["Mail-Einstellungen"])]
        [SwaggerResponse(200, "Erfolgreich geupdatet", typeof(SwaggerDataResponse<Models.Employee>))]
        [HttpPut("mail")]
        public IActionResult updateMailSettings([FromBody] EmailSettings mail)
        {
            // Synchronous like the ticket-number endpoints. The bound EmailSettings body goes
            // straight to the manager's update.
            return TicketEditInfoManager.updateEmailSettings(mail).handleQueryResponse();
        }

        /// <summary>
        /// gibt die mail Einstellungen zurück
        /// </summary>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Gibt die Mail Einstellungen zurück", Tags = ["Mail-Einstellungen"])]
        [SwaggerResponse(200, "Mail Einstellungen", typeof(SwaggerDataResponse<Models.Employee>))]
        [HttpGet("mail")]
        public IActionResult getMailSettings()
        {
            // Read counterpart to updateMailSettings on the same mail path; it takes no input.
            return TicketEditInfoManager.getEmailSettings().handleQueryResponse();
        }

        /// <summary>
        /// Sendet eine Testmail mit den übergebenen Einstellungen
        /// </summary>
        /// <param name="settings"></param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Sendet eine Testmail", Tags = ["Mail-Einstellungen"])]
        [SwaggerResponse(200, "Testmail erfolgreich gesendet", typeof(SwaggerDataResponse<Models.Employee>))]
        [HttpPost("mail/testmail")]
        public async Task<IActionResult> sendTestMail([FromBody] EmailSettings settings)
        {
            // Forwards the EmailSettings from the request body. Nothing in this action reads the
            // settings returned by getMailSettings or stores the posted ones, so what is tested is
            // exactly what the caller sends.
            return (await TicketEditInfoManager.sendTestMail(settings)).handleQueryResponse();
        }

        /// <summary>
        /// gibt die einstellung für den kunden Login zurück
        /// </summary>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Gibt die Einstellungen für Kundenanmeldung zurück", Tags = ["CustomerLogin"])]
        [SwaggerResponse(200, "Einstellungen für Kunden-Login", typeof(SwaggerDataResponse<CustomerLogin>))]
        [HttpGet("customerlogin")]
        public IActionResult getCustomerLoginSettings()
        {
            // Synchronous read. Note the manager method uses PascalCase
            // (GetCustomerLoginSettings), unlike the camelCase manager calls above.
            return TicketEditInfoManager.GetCustomerLoginSettings().handleQueryResponse();
        }

        /// <summary>
        /// speichert die einstellung für den kunden Login
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Speichert die Einstellungen für Kundenanmeldung ", Tags = ["CustomerLogin"])]
        [SwaggerResponse(201, "Einstellungen für Kundenlogin", typeof(SwaggerDataResponse<CustomerLogin>))]
        [HttpPut("customerlogin")]
        public IActionResult updateCustomerLoginSettings([FromBody] CustomerLogin data)
        {
            // Replaces the customer-login settings with the bound CustomerLogin body through the
            // synchronous manager call.
            return TicketEditInfoManager.UpdateCustomerLogin(data).handleQueryResponse();
        }

        /// <summary>
        /// Updatet die einstellung für den Ticket Report
        /// </summary>
        /// <param name="body"></param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Updatet das Template für Ticketreport", Tags = ["Ticket-Report"])]
        [SwaggerResponse(200, "Erfolgreich geupdatet", typeof(SwaggerDataResponse<CustomerLogin>))]
        [HttpPut("ticketreport")]
        public async Task<IActionResult> updateTicketReport([FromBody] SubscriptionChange<string> body)
        {
            // The body is a SubscriptionChange with string as its type argument. The controller
            // does not inspect it and awaits the manager's update.
            return (await TicketEditInfoManager.UpdateTicketReport(body)).handleQueryResponse();
        }

        /// <summary>
        /// erstellt ein neues Template
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Erstellt ein Template für Tasks", Tags = ["Tasks-Template"])]
        [SwaggerResponse(201, "Erstelltes Template", typeof(SwaggerDataResponse<TaskTemplateBase>))]
        [HttpPost("tasktemplate")]
        public async Task<IActionResult> createTaskTemplate([FromBody] TaskTemplateBase data)
        {
            // POST on tasktemplate creates the template header only. Its items go through
            // updateTaskItems, which needs the template's id.
            return (await TicketEditInfoManager.CreateTaskTemplate(data)).handleQueryResponse();
        }

        /// <summary>
        /// updatet ein Template
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Updatet ein Template für Tasks", Tags = ["Tasks-Template"])]
        [SwaggerResponse(200, "Erfolgreich", typeof(SwaggerDataResponse<TaskTemplateBase>))]
        [HttpPut("tasktemplate")]
        public async Task<IActionResult> updateTaskTemplate([FromBody] TaskTemplateBase data)
        {
            // Same tasktemplate path with PUT. The whole TaskTemplateBase body is forwarded.
            return (await TicketEditInfoManager.updateTaskTemplate(data)).handleQueryResponse();
        }

        /// <summary>
        /// Updatet die Template Items
        /// </summary>
        /// <param name="items"></param>
        /// <param name="templateId"></param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Erstellt oder updatet die Template Items", Tags = ["Tasks-Template"])]
        [SwaggerResponse(200, "Erfolgreich", typeof(SwaggerDataResponse<TaskTemplateBase>))]
        [HttpPut("tasktemplate/tasks/{templateId}")]
        public async Task<IActionResult> updateTaskItems([FromBody] TaskTemplateItem[] items, [FromRoute] int templateId)
        {
            // Combines two binding sources: the item array from the JSON body and the owning
            // template id from the URL. For example, PUT api/Settings/tasktemplate/tasks/3 with a
            // two-element array passes both items and 3. The manager receives them in that order,
            // items first and then id.
            return (await TicketEditInfoManager.UpdateTaskTemplateItems(items, templateId)).handleQueryResponse();
        }

        /// <summary>
        /// Löscht ein Task-Template
        /// </summary>
        /// <param name="templateId"></param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Löscht ein Task-Template", Tags = ["Tasks-Template"])]
        [SwaggerResponse(200, "Erfolgreich gelöscht", typeof(SwaggerDataResponse<object>))]
        [HttpDelete("tasktemplate/{templateId}")]
        public async Task<IActionResult> deleteTaskTemplate([FromRoute] int templateId)
        {
            // Deletes by the templateId route segment. This path differs from the items path,
            // which has the extra tasks segment, so the two never collide.
            return (await TicketEditInfoManager.DeleteTaskTemplate(templateId)).handleQueryResponse();
        }

        /// <summary>
        /// Erstellt einen neuen Ticket-Tag
        /// </summary>
        /// <param name="tag"></param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Erstellt eine neuen Ticket-Tag", Tags = ["Ticket-Tags"])]
        [SwaggerResponse(201, "Erfolgreich erstellt", typeof(SwaggerDataResponse<TicketTag>))]
        [HttpPost("tag")]
        public async Task<IActionResult> createTicketTag([FromBody] TicketTag tag)
        {
            // POST on tag creates a ticket tag from the bound TicketTag body.
            return (await TicketEditInfoManager.CreateTicketTag(tag)).handleQueryResponse();
        }

        /// <summary>
        /// Löscht einen TicketTag
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Löscht eine Ticket-Tag", Tags = ["Ticket-Tags"])]
        [SwaggerResponse(200, "Erfolgreich gelöscht", typeof(SwaggerDataResponse<object>))]
        [HttpDelete("tag/{id}")]
        public async Task<IActionResult> deleteTicketTag([FromRoute] int id)
        {
            // Deletes the tag whose integer id is in the URL, e.g. DELETE api/Settings/tag/5
            // forwards 5.
            return (await TicketEditInfoManager.DeleteTicketTag(id)).handleQueryResponse();
        }

        /// <summary>
        /// Updatet einen TicketTag
        /// </summary>
        /// <param name="tag"></param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Updatet eine Ticket-Tag", Tags = ["Ticket-Tags"])]
        [SwaggerResponse(200, "Erfolgreich geupdatet", typeof(SwaggerDataResponse<object>))]
        [HttpPut("tag")]
        public async Task<IActionResult> updateTicketTag([FromBody] TicketTag tag)
        {
            // PUT on the same tag path updates an existing tag. Only the verb separates it from
            // createTicketTag.
            return (await TicketEditInfoManager.UpdateTicketTag(tag)).handleQueryResponse();
        }

        /// <summary>
        /// Updatet die OpenAI daten
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Updatet die daten für OpenAI", Tags = ["OpenAI"])]
        [SwaggerResponse(200, "Erfolgreich geupdatet", typeof(SwaggerDataResponse<object>))]
        [HttpPut("openai")]
        public IActionResult updateTicketTag([FromBody] OpenAI data)
        {
            // Shares the name updateTicketTag with the tag endpoint above. C# accepts this as an
            // overload because the parameter types differ (OpenAI vs TicketTag). Attribute routing
            // picks this one by the openai template, not by its name, so renaming either method
            // leaves both URLs unchanged.
            return TicketEditInfoManager.UpdateOpenAI(data).handleQueryResponse();
        }
    }
}
