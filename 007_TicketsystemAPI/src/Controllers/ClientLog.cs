/*
 * Accepts client error reports by POST, overwrites the fields the server owns and saves each
 * report through its own Save call.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Models.Swagger;
using System.Threading.Tasks;
using Swashbuckle.AspNetCore.Annotations;
using Services;

namespace TicketsystemAPI.Controllers
{
    [Route("api/[controller]")]
    [ApiController]

    public class ClientLog : ControllerBase
    {
        [SwaggerOperation(Summary = "Fügt einen log zum Logverzeichnis hinzu", Tags = new[] { "Logging" })]
        [SwaggerResponse(StatusCodes.Status201Created, "Log wurde hinzugefügt", typeof(SwaggerDataResponse<int>))]
        [HttpPost("")]
        public async Task<IActionResult> handleClientError([FromBody] ClientError error)
        {
            // Whatever the client sent for time, id, type and IP is replaced here. The IP is null
            // when the connection reports no remote address.
            error.Time = System.DateTime.Now;
            error.Uid = System.Guid.NewGuid().ToString();
            error.Type = "Client";
            error.IP = Request.HttpContext.Connection.RemoteIpAddress?.ToString();
            await error.Save();

            return Ok("");
        }
    }
}
