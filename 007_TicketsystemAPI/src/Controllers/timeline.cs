using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Models;
using Services;
using Swashbuckle.AspNetCore.Annotations;

namespace TicketsystemAPI.Controllers;

/// <summary>
/// The class-level employee role applies to both actions.
/// </summary>
[Route("api/ticket/timeline")]
[ApiController, Authorize(Roles = "employee")]
public class timeline : Controller
{
    public TicketTimelineManager TtManager { get; }
    public Helper Helper { get; }

    public timeline(TicketTimelineManager ttManager, Helper helper)
    {
        Helper = helper;
        TtManager = ttManager;
    }

    /// <summary>
    /// Gibt die Ticketzeiten für einen tag zurück
    /// </summary>
    /// <param name="date">Datum eingeben in UNIX-Zeit</param>
    [SwaggerOperation(Summary = "Gibt die Ticketzeiten für einen tag zurück", Tags = new[] { "Ticketzeiten Timeline" })]
    [SwaggerResponse(200)]
    [HttpGet("")]
    public async Task<IActionResult> getTimeline(String date)
    {
        // The employee id is taken from the caller's JWT, so this endpoint only ever returns the
        // caller's own entries.
        int mitarbeiterId = Helper.getIdFromJWT();
        var timeinfo = await TtManager.getTimeItems(mitarbeiterId, date);

        return timeinfo.handleQueryResponse();
    }

    /// <summary>
    /// Gibt die Ticketzeiten für einen anderen Mitarbeiter für einen tag zurück
    /// </summary>
    /// <param name="date">Datum eingeben in UNIX-Zeit</param>
    /// <param name="userId">Id des Mitarbeiters</param>
    [SwaggerOperation(Summary = "Gibt die Ticketzeiten für einen anderen Mitarbeiter für einen tag zurück", Tags = new[] { "Ticketzeiten Timeline" })]
    [SwaggerResponse(200)]
    [HttpGet("{userId}"), Authorize(Roles = "see_other_worktimes")]
    public async Task<IActionResult> getTimelineByUser([FromRoute] int userId, String date)
    {
        // The requested employee's id comes from the route, not the token. That is why this action
        // needs the extra role.
        var timeinfo = await TtManager.getTimeItems(userId, date);

        return timeinfo.handleQueryResponse();
    }
}
