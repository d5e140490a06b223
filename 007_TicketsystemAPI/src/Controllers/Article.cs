using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Swashbuckle.AspNetCore.Annotations;
using Models.Article;
using Models.Swagger;
using Services;

namespace TicketsystemAPI.Controllers;

/// <summary>
/// URLS für Artikel
/// </summary>
[Route("api/[controller]")]
[ApiVersion("1.0")]
[ApiController]
[Authorize(Roles = "employee")]
public class Article : ControllerBase
{
    public Article(ArticleManager articleManager)
    {
        this.ArticleManager = articleManager;
    }

    /// <summary>
    /// Set only in the constructor. Both endpoints forward to it and convert its QueryResponse with
    /// handleQueryResponse.
    /// </summary>
    public ArticleManager ArticleManager { get; }

    /// <summary>
    /// Gibt alle Artikel aus der Datenbank als basic model zurück
    /// </summary>
    /// <returns>Liste aller Artikel</returns>
    [SwaggerOperation(Summary = "Gibt Liste aller Artikel als Basisvariante zurück", Tags = ["Artikel"])]
    [SwaggerResponse(StatusCodes.Status200OK, "Liste der Artikel", typeof(SwaggerDataResponse<ArticleBase[]>))]
    [SwaggerResponse(StatusCodes.Status409Conflict, "Keine SYRINEX-Manager Anbindung", typeof(SwaggerErrorResponse))]
    [HttpGet]
    public async Task<IActionResult> getAllArticles(
        [FromQuery, SwaggerParameter("Suchtext für Artikel", Required = false)] string searchText = "",
        [FromQuery, SwaggerParameter("Maximale Anzahl an Artikel die zurückgegeben werden sollen; Standart = 20", Required = false)] int limit = 0,
        [FromQuery, SwaggerParameter("Anzahl von Artikel die übersprungen werden sollen; Standart = 0", Required = false)] int offset = 0)
    {
        // limit and offset arrive as 0 when omitted, so the page size of 20 named in the Swagger
        // text must come from the manager. The documented 409 covers installations without a
        // manager connection.
        var l = await this.ArticleManager.getAllArticles(searchText, limit, offset);
        return l.handleQueryResponse();
    }

    /// <summary>
    /// Setzt die als Basic-Model übergeben Artikel auf zu berechnen im Ticketsystem.
    /// Wird im Arbeitsschritt die Standart-Option ausgewählt, müssen hier trotzdem die Tickets hinzugefügt werden.
    /// </summary>
    /// <param name="article">Artikel die hinzugefügt werden sollen.</param>
    /// <param name="ticketId">ID des Tickets</param>
    /// <param name="workstepId">ID des Arbeitsschrittes</param>
    /// <returns>Datenbank Ticket-Artikel-ID</returns>
    [SwaggerOperation(Summary = "Artikel von bestehenden Anhängen auf zu berechnen setzen", Tags = ["Artikel"])]
    [SwaggerResponse(StatusCodes.Status201Created, "Erzeugte Id adresse der Artikel", typeof(SwaggerDataResponse<int>))]
    [SwaggerResponse(StatusCodes.Status404NotFound, "Artikel konnte nicht in Arbeitsschritt gefunden werden.", typeof(SwaggerErrorResponse))]
    [HttpPut("{ticketId}/{workstepid}")]
    public async Task<IActionResult> setArticlesToCalculate(
        [FromBody, SwaggerRequestBody("Artikel der auf zu berechnen gesetzt werden soll.", Required = true)] ArticleBase article,
        [FromRoute, SwaggerParameter("Id des Tickets", Required = true)] int ticketId,
        [FromRoute, SwaggerParameter("Id des Arbeitsschrittes", Required = true)] int workstepId)
    {
        // The route template spells the segment workstepid. ASP.NET Core matches route values
        // case-insensitively, so it still binds to workstepId. Each call sends a single article,
        // despite the plural method name.
        var l = await this.ArticleManager.setArticlesToCalculate(article, ticketId, workstepId);
        return l.handleQueryResponse();
    }
}
