/*
 * Lets signed-in employees and customers use OpenAiManager. One endpoint sends text to be
 * rewritten and another returns the configured settings. Both pass the manager's QueryResponse to
 * handleQueryResponse to build the HTTP result.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Http.HttpResults;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Models.Payment;
using Stripe;
using Http = Microsoft.AspNetCore.Http;
using Services;

namespace TicketsystemAPI.Controllers
{
    [Route("api/openai")]
    [ApiController]
    [Authorize(Roles = "employee, customer")]
    [ApiVersion("1.0")]
    public class OpenAi : ControllerBase
    {
        public OpenAiManager OpenAiManager { get; }

        public OpenAi(OpenAiManager openAiManager)
        {
            OpenAiManager = openAiManager;
        }

        /// <summary>
        /// Only the pair's Value is forwarded and its Key is ignored. connectionId is not marked
        /// FromBody and no route segment names it, so it binds from the query string.
        /// </summary>
        [HttpPost]
        public async Task<IActionResult> GetOptimizedText([FromBody] KeyValuePair<string,string> data, string connectionId)
        {
            QueryResponse<string> response = await OpenAiManager.ConvertProfessional(data.Value, connectionId);
            return response.handleQueryResponse();
        }

        [HttpGet("settings")]
        public IActionResult GetSettings()
        {
            return OpenAiManager.GetOpenAISettings().handleQueryResponse();
        }
    }
}
