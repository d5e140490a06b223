/*
 * Exposes the ticket board over HTTP. Each action binds its query or body parameters, passes them
 * unchanged to the injected BoardManager, and turns the manager's result into the response through
 * handleQueryResponse. No action checks or reshapes its inputs itself, so the meaning of values
 * such as selectedDate, tags and userIds is settled by the manager. getAllBoards and
 * getBoardTicketsWithOffset accept the same date, tag, user and search filters.
 * getBoardTicketsWithOffset adds a boardId and an offset for loading further tickets of one status
 * after the first load.
 */
using TelviMex.Basic.Helper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.IdentityModel.Tokens;
using Microsoft.OpenApi.Models;
using Models;
using Models.Swagger;
using Services;
using Stripe;
using Swashbuckle.AspNetCore.Annotations;
using System.Collections.Generic;
using System.Security.Claims;
using static Models.TicketBoard;

namespace TicketsystemAPI.Controllers
{
    /// <summary>
    /// The [controller] token resolves to the class name, so these actions live under
    /// api/ticket/Board, for example GET api/ticket/Board/offset. [ApiController] answers with 400
    /// before the action runs when binding fails, such as for offset=abc.
    /// </summary>
    [ApiController]
    [Route("api/ticket/[controller]")]
    public class Board: ControllerBase
    {
        /// <summary>
        /// Set once by the constructor from dependency injection, and every action below delegates
        /// to it.
        /// </summary>
        public BoardManager BoardManager { get; set; }

        public Board(BoardManager boardManager) 
        {
            BoardManager = boardManager;
        }

        /// <summary>
        /// Only the employee role may call this. editfilter is accepted only here, because the
        /// offset endpoint takes no such parameter.
        /// </summary>
        [HttpGet]
        [SwaggerOperation(Summary = "Gibt alle Boards und deren Tickets zurück. Maximal 10 Tickets in einem Status!", Tags = new[] { "Board" })]
        [SwaggerResponse(200, "Adresse des Ansprechpartners", typeof(SwaggerDataResponse<TicketBoard[]>))]
        [SwaggerResponse(400, "Falsche oder keine Queryparamerter übergeben")]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> getAllBoards(
            [FromQuery][SwaggerParameter("Angegebener Zeitraum: all, today,7Days, 30Days, 3Monath, 6Month, 12Month, custom", Required = true)] string selectedDate,
            [FromQuery][SwaggerParameter("Tags, die den verschiedenen Arbeitsschritten zugeordent werden: 1,3,7...", Required = false)] string tags = "",
            [FromQuery][SwaggerParameter("BenutzerIds von denen die Tickets geholt werden sollen: 1,5,8... Wenn nichts angegeben Id aus Token.", Required = false)] string userIds = "",
            [FromQuery][SwaggerParameter("Suchtext nachdem gefiltert werden kannn", Required = false)] string searchText = "",
            [FromQuery][SwaggerParameter("Ob alle, nur beobachter oder nur nach bearbeiter: all, onlyEditor, onlyViewer", Required = false)] string editfilter = "all")
        {
            var queryResult = await BoardManager.getBoards(selectedDate, tags, userIds, searchText, editfilter);

            return queryResult.handleQueryResponse();
        }

        /// <summary>
        /// offset defaults to 10, the same figure as the per-status cap named in the getAllBoards
        /// summary, so the first follow-up call for a status can leave it out.
        /// </summary>
        [HttpGet("offset")]
        [SwaggerOperation(Summary = "Die nächsten 10 Tickets eines Boards", Tags = new[] { "Board" })]
        [SwaggerResponse(200, "Weitere Tickets für ein Boards", typeof(SwaggerDataResponse<BoardTicket[]>))]
        [SwaggerResponse(400, "Falsche oder keine Queryparamerter übergeben")]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> getBoardTicketsWithOffset(
            [FromQuery][SwaggerParameter("Id des Status von dem weitere Tickets geholt werden sollen", Required = true)] int boardId,
            [FromQuery][SwaggerParameter("Angegebener Zeitraum: all, today,7Days, 30Days, 3Monath, 6Month, 12Month, custom", Required = true)] string selectedDate,
            [FromQuery][SwaggerParameter("Wie viele Tickets überspruchen werden sollen", Required = true)] int offset = 10,
            [FromQuery][SwaggerParameter("Tags, die den verschiedenen Arbeitsschritten zugeordent werden: 1,3,7...", Required = false)] string tags = "",
            [FromQuery][SwaggerParameter("BenutzerIds von denen die Tickets geholt werden sollen: 1,5,8... Wenn nichts angegeben Id aus Token.", Required = false)] string userIds = "",
            [FromQuery][SwaggerParameter("Suchtext nachdem gefiltert werden kannn", Required = false)] string searchText = "")
        {
            var queryResult = await BoardManager.getTicketsWithOffset(boardId, selectedDate, offset, tags, userIds, searchText);

            return queryResult.handleQueryResponse();
        }


        /// <summary>
        /// All four values are required query parameters and go to the manager in a single call, so
        /// the new status, the new sort position and the closed flag always arrive together.
        /// </summary>
        [HttpPut("item/position")]
        [SwaggerOperation(Summary = "Updatet die Position/Status eines Tickets", Tags = new[] { "Board" })]
        [SwaggerResponse(200, "Erfolgreich geupdatet")]
        [SwaggerResponse(400, "Falsche oder keine Queryparamerter übergeben")]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> updateItemPosition(
            [FromQuery][SwaggerParameter("Id des Tickets welches geändert werden soll", Required = true)] int ticketId,
            [FromQuery][SwaggerParameter("Neue Sort-Position", Required = true)] int newPosition,
            [FromQuery][SwaggerParameter("Der neue Status des Tickets", Required = true)] int status,
            [FromQuery][SwaggerParameter("Ob der Status abgeschlossen ist", Required = true)] bool closed)
        {
            var queryResult = await BoardManager.updateTicketPosition(ticketId, newPosition, status, closed);

            return queryResult.handleQueryResponse();
        }

        /// <summary>
        /// This is the only Board action open to customers as well. The comma-separated Roles
        /// string lets a caller with either the employee or the customer role pass.
        /// </summary>
        [HttpGet("tags")]
        [SwaggerOperation(Summary = "Gibt alle möglichen Tags zurück, die einem Ticket zugeordnet werden können.", Tags = new[] { "Board" })]
        [SwaggerResponse(200, "Erfolgreich geupdatet", typeof(SwaggerDataResponse<TicketTag[]>))]
        [Authorize(Roles = "employee, customer")]
        public async Task<IActionResult> getTags()
        {
            var queryResult = await BoardManager.getTags();

            return queryResult.handleQueryResponse();
        }

        /// <summary>
        /// The body is a JSON object whose property names must parse as integers, for example
        /// {"4":1,"7":2}. A non-numeric key fails binding, and [ApiController] then returns 400.
        /// </summary>
        [HttpPut("reorder")]
        [SwaggerOperation(Summary = "Passt die Position des Boards an", Tags = new[] { "Board" })]
        [SwaggerResponse(200, "Erfolgreich geupdatet")]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> reorderBoards(
            [FromBody] Dictionary<int, int> boardList)

        {
            var queryResult = await BoardManager.reorderBoards(boardList);

            return queryResult.handleQueryResponse();
        }
    }
}
