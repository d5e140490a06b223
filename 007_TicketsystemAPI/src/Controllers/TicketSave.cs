/*
 * Exposes the write endpoints for tickets and their worksteps under api/ticket/save, each mapping
 * one request onto one TicketSaveManager call. Several workstep endpoints share
 * updateSingleWorkstepField and differ only in the field name string and the request property that
 * holds the new value, while ticket-level changes go through updateSingleTicketField or dedicated
 * manager methods. Every result passes through handleQueryResponse, so HTTP status and body shape
 * are decided there. Ids arrive from the route, the query string or the body depending on the
 * endpoint, so clients must match each signature exactly.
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
/// The class-level Authorize limits every action below to the employee role, including the actions
/// that repeat it.
/// </summary>
[Route("api/ticket/save")]
[ApiVersion("1.0")]
[ApiController]
[Authorize(Roles ="employee")]
public class TicketSave : ControllerBase
{
    /// <summary>
    /// Injected by the container; every action delegates its write to this manager.
    /// </summary>
    public TicketSaveManager TsManager { get; }

    public TicketSave(TicketSaveManager tsManager)
    {
        TsManager = tsManager;
    }

    /// <summary>
    /// Ändert die Art des Arbeitsschrittes
    /// </summary>
    [SwaggerResponse(200)]
    [SwaggerOperation(Summary = "Ändert die Art des Arbeitsschrittes", Tags = new[] { "Arbeitsschritte" })]
    [HttpPut("ticketart")]
    public async Task<IActionResult> saveTicketArt([FromBody, SwaggerRequestBody("Wert und Metadaten der Art", Required = true)] WorkstepArtRequest values)
    {
        // The field name "Typ", the whole request object and its artId are handed over together;
        // the request also carries the metadata described in its Swagger text, and changing the
        // string changes which field the manager writes.
        var response = await TsManager.updateSingleWorkstepField("Typ",values,values.artId);

        return response.handleQueryResponse();
    }
    /// <summary>
    /// Ändert ob Arbeitsschritt berechnet werden soll
    /// </summary>
    [SwaggerResponse(200)]
    [SwaggerOperation(Summary = "Ändert ob Arbeitsschritt berechnet werden soll", Tags = new[] { "Arbeitsschritte" })]
    [HttpPut("calculate")]
    public async Task<IActionResult> saveToCalculate([FromBody, SwaggerRequestBody("Wert und Metadaten der Art", Required = true)] WorkstepCalculateRequest values)
    {
        // Same shared path as saveTicketArt, with the field name "Berechnen" and toCalculateState
        // as the new value.
        var response = await TsManager.updateSingleWorkstepField("Berechnen", values, values.toCalculateState);

        return response.handleQueryResponse();
    }
    /// <summary>
    /// Ändert Kontaktart des Arbeitsschrittes
    /// </summary>
    [SwaggerResponse(200)]
    [SwaggerOperation(Summary = "Ändert Kontaktart des Arbeitsschrittes", Tags = new[] { "Arbeitsschritte" })]
    [HttpPut("contactart")]
    public async Task<IActionResult> saveContactArt([FromBody, SwaggerRequestBody("Wert und Metadaten der Art", Required = true)] WorkstepContactArtRequest values)
    {
        // Same shared path again, with the field name "Kontaktart" and contactArt as the value.
        var response = await TsManager.updateSingleWorkstepField("Kontaktart", values, values.contactArt);

        return response.handleQueryResponse();
    }
    /// <summary>
    /// Ändert Priorität des Tickets
    /// </summary>
    /// <param name="values"></param>
    [SwaggerResponse(200)]
    [SwaggerOperation(Summary = "Ändert Priorität des Tickets", Tags = new[] { "Tickets" })]
    [HttpPut("priority")]
    public async Task<IActionResult> savePriority([FromBody, SwaggerRequestBody("Priorität als Zahl; 1 = Niedrig, 2 = Mittel, 3 = Hoch", Required = true)] TicketPriorityRequest values)
    {
        // The numeric priority goes through Helper.getPriorityText first, and its result, not the
        // raw number, is what updateSingleTicketField receives together with the field name
        // "Prioritaet" and the ticket id. The body description lists 1, 2 and 3 as the accepted
        // values. Unlike the workstep updates, only the ticket id is passed, not the whole
        // request.
        var response = await TsManager.updateSingleTicketField("Prioritaet",Helper.getPriorityText(values.priority), values.ticketId);

        return response.handleQueryResponse();
    }
    /// <summary>
    /// Ändert Fortschritt des Arbeitsschrittes
    /// </summary>
    [SwaggerResponse(200)]
    [SwaggerOperation(Summary = "Ändert Fortschritt des Arbeitsschrittes", Tags = new[] { "Arbeitsschritte" })]
    [HttpPut("process")]
    public async Task<IActionResult> saveProcess([FromBody, SwaggerRequestBody("Wert und Metadaten", Required = true)] WorkstepProcessRequest values)
    {
        // Writes the workstep's "Status" field from process; the ticket's own state is changed
        // through saveTicketState instead.
        var response = await TsManager.updateSingleWorkstepField("Status", values, values.process);

        return response.handleQueryResponse();
    }
    /// <summary>
    /// Fügt oder entfernt einen Mitarbeiter/Gruppe vom Arbeitsschritt
    /// </summary>
    [SwaggerResponse(200)]
    [SwaggerOperation(Summary = "Fügt oder entfernt einen Mitarbeiter/Gruppe vom Arbeitsschritt", Tags = new[] { "Arbeitsschritte" })]
    [HttpPut("employee")]
    public async Task<IActionResult> changeEmployeeList([FromBody, SwaggerRequestBody("Mitarbeiter oder Gruppe", Required = true)] ChangeEditor values)
    {
        // The ChangeEditor body is passed on unchanged; whether an employee or group is added or
        // removed is not decided in this action.
        var response = await TsManager.updateEmployeeList(values);

        return response.handleQueryResponse();
    }
    /// <summary>
    /// Legt beim Ticket eine Adresse fest
    /// </summary>
    [SwaggerResponse(200, "Id der Adresse von Ticketsystem Datenbank", typeof(SwaggerDataResponse<int>))]
    [SwaggerResponse(400, "Arbeitsschritt nicht vorhanden", typeof(SwaggerErrorResponse))]
    [SwaggerOperation(Summary = "Legt beim Ticket eine Adresse fest", Tags = new[] { "Tickets", "Adressen" })]
    [HttpPut("address")]
    public async Task<IActionResult> saveAddress([FromBody, SwaggerRequestBody("Id der Adresse und Metadaten", Required = true)] TicketAddressRequest values)
    {
        // Address, ticket and workstep ids all come from the body; the documented 400 for a
        // missing workstep and the address id in the success payload both come from the manager's
        // response.
        var response = await TsManager.updateTicketAddress(values.addressId, values.ticketId, values.workstepId);

        return response.handleQueryResponse();
    }

    /// <summary>
    /// Legt fest ob ein Ticket auch von Kunden angesehen werden kann
    /// </summary>
    [SwaggerResponse(200, "", typeof(SwaggerDataResponse<int>))]
    [SwaggerResponse(400, "Keine E-Mail Daten hinterlegt", typeof(SwaggerErrorResponse))]
    [SwaggerOperation(Summary = "Legt fest ob ein Ticket auch von Kunden angesehen werden kann", Tags = new[] { "Tickets", "Adressen" })]
    [HttpPut("onlineRelease")]
    public async Task<IActionResult> saveOnlineRelease([FromBody, SwaggerRequestBody("Id des Tickets und den Status", Required = true)] OnlineReleaseRequest body)
    {
        // All five body fields are forwarded directly, including SendMailToContactPerson,
        // ContactPersonId and serverURL; the documented 400 for missing e-mail data comes out of
        // this call, not from a check here.
        var response = await TsManager.updateOnlineRelease(body.ticketId, body.state, body.SendMailToContactPerson, body.ContactPersonId, body.serverURL);

        return response.handleQueryResponse();
    }
    /// <summary>
    /// Setzt bei einem Arbeitsschritt einen neuen Ansprechpartner
    /// </summary>
    [SwaggerResponse(200, "Id der Kontaktperson aus Ticketsystem", typeof(SwaggerDataResponse<int>))]
    [SwaggerOperation(Summary = "Setzt bei einem Arbeitsschritt einen neuen Ansprechpartner", Tags = new[] { "Arbeitsschritte" })]
    [HttpPut("worksteps/{workstepid}/contactperson")]
    public async Task<IActionResult> saveContactPerson([FromBody, SwaggerRequestBody("Ids", Required = true)] WorkstepContactPersonRequest values, [FromRoute, SwaggerParameter("Id des Arbeitsschrittes", Required = true)] int workstepid)
    {
        // The workstep id comes from the route, while the manager and address ids come from the
        // body; a route segment that is not an integer is rejected with 400 by ApiController
        // validation before this runs.
        var response = await TsManager.updateTicketContactPerson(workstepid, values.managerId, values.addressId);

        return response.handleQueryResponse();
    }
    /// <summary>
    /// Ändern des Ticketstatus
    /// </summary>
    [SwaggerResponse(200)]
    [SwaggerResponse(404, "Ticketstatus nicht gefunden", typeof(SwaggerErrorResponse))]
    [SwaggerOperation(Summary = "Ändern des Ticketstatus", Tags = new[] { "Tickets" })]
    [HttpPut("ticketState")]
    public async Task<IActionResult> saveTicketState([FromBody, SwaggerRequestBody("", Required = true)] TicketStateRequest values)
    {
        // The controller does not check stateId; the documented 404 for an unknown state reaches
        // the client through the manager's response.
        var response = await TsManager.updateTicketState(values.ticketId, values.stateId);
        return response.handleQueryResponse();
    }
    /// <summary>
    /// Updatet einen Termin eines Arbeitsschrittes
    /// </summary>
    [SwaggerResponse(201)]
    [SwaggerOperation(Summary = "Updatet einen Termin eines Arbeitsschrittes", Tags = new[] { "Arbeitsschritte", "Termine" })]
    [HttpPut("worksteps/{workstepid}/appointment")]
    public async Task<IActionResult> saveAppointment([FromRoute, SwaggerParameter("Id des Arbeitsschrittes", Required = true)] int workstepId, [FromBody, SwaggerRequestBody("Neuer Termin", Required = true)] Appointment appointment)
    {

        // The route template names the segment workstepid while the parameter is workstepId;
        // ASP.NET Core matches route values case-insensitively, so binding still works. Keep both
        // spellings equal apart from case when renaming either one, or the parameter no longer
        // receives the route value.
        var response = await TsManager.updateAppointment(workstepId, appointment);

        return response.handleQueryResponse();
    }
    /// <summary>
    /// Bezeichnung eines Arbeitsschrittes ändern
    /// </summary>
    [SwaggerResponse(200)]
    [SwaggerOperation(Summary = "Bezeichnung eines Arbeitsschrittes ändern", Tags = new[] { "Arbeitsschritte" })]
    [HttpPut("worksteps/description/{id}")]
    public async Task<IActionResult> changeWorkstepName([FromRoute, SwaggerParameter("Id des Arbeitsschrittes", Required = true)] int id, [FromBody, SwaggerRequestBody("Neue Bezeichnung des Arbeitsschrittes", Required = true)] WorkstepDescriptionRequest data)
    {
        // Reads the new text from WorkstepDescriptionRequest.name; here the route id identifies a
        // workstep.
        var response = await TsManager.updateWorkstepName(id, data.name);

        return response.handleQueryResponse();
    }
    /// <summary>
    /// Bezeichnung des Tickets ändern
    /// </summary>
    [SwaggerResponse(200)]
    [SwaggerOperation(Summary = "Bezeichnung des Tickets ändern", Tags = new[] { "Tickets" })]
    [HttpPut("name/{id}")]
    public async Task<IActionResult> changeTicketName([FromRoute, SwaggerParameter("Id des Ticktes", Required = true)] int id, [FromBody, SwaggerRequestBody("Neue Bezeichnung des Ticekts", Required = true)] WorkstepDescriptionRequest data)
    {
        // Uses the same request type as changeWorkstepName, but the route id is a ticket id and
        // the call renames the ticket.
        var response = await TsManager.updateTicketName(id, data.name);

        return response.handleQueryResponse();
    }
    /// <summary>
    /// Ändert die Sollzeit eines Arbeitsschrittes
    /// </summary>
    [SwaggerResponse(200)]
    [SwaggerResponse(500)]
    [SwaggerOperation(Summary = "Ändert die Sollzeit eines Arbeitsschrittes", Tags = new[] { "Arbeitsschritte" })]
    [HttpPut("worksteps/{id}/targettime")]
    public async Task<IActionResult> saveTargetTime([FromRoute, SwaggerParameter("Id des Arbeitsschrittes", Required = true)] int id, [FromBody, SwaggerRequestBody("Neue Anzahl der Sollzeitz in Sekunden", Required = true)] int targetTime)
    {
        // Because the int parameter is bound from the body directly, the body is a bare JSON
        // number rather than an object; per its description it counts seconds, for example 5400
        // for 90 minutes. No range check happens here.
        var response = await TsManager.updateTargetTime(id, targetTime);
        return response.handleQueryResponse();
    }
    /// <summary>
    /// Fügt einen neuen tag zu eine, Arbeitsschritt hinzu
    /// </summary>
    /// <param name="workstepId">Id des Arbeitsschrittes</param>
    /// <param name="tagid">Id des Tags</param>
    [SwaggerResponse(200, "Tag wurde erfolgreich hinzugefügt", typeof(SwaggerDataResponse<Object>))]
    [SwaggerResponse(400, "Falsche oder keine Parameter übergeben", typeof(SwaggerDataResponse<Object>))]
    [SwaggerOperation(Summary = "Fügt einen neuen tag zu eine, Arbeitsschritt hinzu", Tags = new[] { "Ticket-Tag" })]
    [HttpPost("worksteps/{workstepid}/tag"), Authorize(Roles = "employee")]
    public async Task<IActionResult> addTagToTicket([FromRoute, SwaggerParameter("Id des Arbeitsschrittes", Required = true)] int workstepId, [FromQuery, SwaggerParameter("Id des Tags der hinzugefügt werden soll", Required = true)] int tagid)
    {
        // The workstep id comes from the route, matched case-insensitively as in saveAppointment,
        // and tagid from the query string, for example POST
        // api/ticket/save/worksteps/12/tag?tagid=3. The repeated employee role adds no restriction
        // beyond the class attribute.
        var response = await TsManager.addTicketTag(workstepId, tagid);

        return response.handleQueryResponse();
    }

    /// <summary>
    /// Löscht ein Tag eintrage eines Tickets
    /// </summary>
    /// <param name="workstepId">Id des Arbeitsschrittes</param>
    /// <param name="tagid">Id des Tags</param>
    [SwaggerResponse(200, "Tag wurde erfolgreich gelöscht", typeof(SwaggerDataResponse<Object>))]
    [SwaggerResponse(400, "Falsche oder keine Parameter übergeben", typeof(SwaggerDataResponse<Object>))]
    [SwaggerOperation(Summary = "Löscht ein Tag eintrage eines Tickets", Tags = new[] { "Ticket-Tag" })]
    [HttpDelete("worksteps/{workstepid}/tag"), Authorize(Roles = "employee")]
    public async Task<IActionResult> deleteTagFromTicket([FromRoute, SwaggerParameter("Id des Arbeitsschrittes", Required = true)] int workstepId, [FromQuery, SwaggerParameter("Id des Tags der gelöscht werden soll", Required = true)] int tagid)
    {
        // Mirrors addTagToTicket with DELETE on the same route and query shape; removeTicketTag
        // receives the same pair of ids to find the tag entry.
        var response = await TsManager.removeTicketTag(workstepId, tagid);

        return response.handleQueryResponse();
    }
}
