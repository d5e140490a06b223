/*
 * Serves lookup lists over GET that clients need when editing tickets: ticket and contact kinds,
 * ticket states, groups with employees, and task templates with their items. Each action awaits
 * one TicketEditInfoManager call and hands the result to handleQueryResponse, so status codes and
 * response shape are decided by that shared extension rather than by this controller. Routes sit
 * under api/ticket/editinfo; kinds and states are open to the employee and customer roles, while
 * employee lists and task templates require the employee role.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http.HttpResults;
using Microsoft.AspNetCore.Mvc;
using Models;
using Models.Swagger;
using Services;
using Swashbuckle.AspNetCore.Annotations;

namespace TicketsystemAPI.Controllers;

/// <summary>
/// Roles are set per action, not on the class: customers reach the kind and state lists, while
/// employee and template lists stay limited to employees.
/// </summary>
[Route("api/ticket/editinfo")]
[ApiVersion("1.0")]
[ApiController]
public class TicketEditInfo : ControllerBase
{
    /// <summary>
    /// Set once in the constructor from dependency injection and used by every action of this
    /// controller instance.
    /// </summary>
    public TicketEditInfoManager TicketEditInfoManager { get; }

    public TicketEditInfo(TicketEditInfoManager ticketEditInfoManager)
    {
        TicketEditInfoManager = ticketEditInfoManager;
    }

    /// <summary>
    /// Gibt alle verfügbaren Ticketarten und Kontaktarten zurück
    /// </summary>

    [SwaggerResponse(200, "Liste von allen verfügbaren Arten", typeof(SwaggerDataResponse<Art[]>))]
    [SwaggerOperation(Summary = "Gibt alle verfügbaren Ticketarten und Kontaktarten zurück", Tags = new[] { "Allgemeine Ticketinformationen" })]
    [HttpGet("art"), Authorize(Roles = "employee,customer")]
    public async Task<IActionResult> getArts()
    {
        // The action adds no status handling of its own; handleQueryResponse maps whatever the
        // manager returned to the HTTP result.
        var response = await TicketEditInfoManager.getAllArts();

        return response.handleQueryResponse();
    }

    /// <summary>
    /// Gibt alle hinterlegten Gruppen und Mitarbeite zurück
    /// </summary>

    [SwaggerResponse(200, "Gruppen und Mitarbeiter; Erstes Array sind alle Gruppen, Zweites Array sind alle Mitarbeiter")]
    [SwaggerOperation(Summary = "Gibt alle hinterlegten Gruppen und Mitarbeite zurück", Tags = new[] { "Allgemeine Ticketinformationen" })]
    [HttpGet("employees"), Authorize(Roles = "employee")]
    public async Task<IActionResult> getEmployees()
    {
        // Swagger documents the payload as two arrays, groups first and employees second; that
        // order comes from the manager's result, not from this action.
        var response = await TicketEditInfoManager.getAllEmployees();

        return response.handleQueryResponse();
    }

    /// <summary>
    /// Gibt jeden Ticketstatus zurück den ein Ticket haben kann
    /// </summary>

    [SwaggerResponse(200, "Liste aller Stati", typeof(SwaggerDataResponse<TicketState[]>))]
    [SwaggerOperation(Summary = "Gibt jeden Ticketstatus zurück den ein Ticket haben kann", Tags = new[] { "Allgemeine Ticketinformationen" })]
    [HttpGet("ticketstates"), Authorize(Roles = "employee,customer")]
    public async Task<IActionResult> getTicketStates()
    {
        // Returns every state a ticket can take, which clients can use as the choices for
        // saveTicketState in TicketSave.
        var response = await TicketEditInfoManager.getAllTicketStates();

        return response.handleQueryResponse();
    }

    /// <summary>
    /// Gibt die Templates für Tasks zurück
    /// </summary>
    [SwaggerResponse(200, "Liste der Task-Templates", typeof(SwaggerDataResponse<TaskTemplateBase[]>))]
    [SwaggerOperation(Summary = "Gibt die Templates für Tasks zurück", Tags = new[] { "Tasks-Template" })]
    [HttpGet("tasktemplates"), Authorize(Roles = "employee")]
    public async Task<IActionResult> getTaskTemplates()
    {
        // Returns only the template headers; the items of one template are fetched separately
        // through getTaskTemplateItems.
        var response = await TicketEditInfoManager.GetAllTaskTemplates();

        return response.handleQueryResponse();
    }

    /// <summary>
    /// Gibt die Items für ein Template zurück
    /// </summary>
    /// <param name="id">Id des Templates</param>

    [SwaggerResponse(200, "Liste der Items", typeof(SwaggerDataResponse<TaskTemplateItem[]>))]
    [SwaggerOperation(Summary = "Gibt die Items für ein Template zurück", Tags = new[] { "Tasks-Template" })]
    [HttpGet("tasktemplates/{id}"), Authorize(Roles = "employee")]
    public async Task<IActionResult> getTaskTemplateItems([FromRoute] int id)
    {
        // The id comes from the route segment; a segment that is not an integer fails model
        // binding, and because ApiController is applied, the request is answered with 400 before
        // this line runs.
        var response = await TicketEditInfoManager.GetAllTaskTemplateItems(id);

        return response.handleQueryResponse();
    }
}
