/*
 * Gives employees access to the subscription billing handled by PaymentService: price lookup, the
 * current subscription, changes to license count and model, and invoices. Every action except the
 * subscription read passes a QueryResponse through handleQueryResponse, so success and failure
 * reach the client in one shape. The two update actions check their input first and answer
 * BadRequest in that same shape without calling the service.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Http.HttpResults;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;
using System;
using System.Threading.Tasks;
using Models.Payment;
using Stripe;
using StripeModels = Stripe;
using Http = Microsoft.AspNetCore.Http;
using Services;
using Microsoft.Extensions.Configuration;
using Swashbuckle.AspNetCore.Annotations;
using Models.Swagger;

namespace TicketsystemAPI.Controllers
{
    [Route("api/[controller]")]
    [ApiVersion("1.0")]
    [ApiController]
    [Authorize(Roles = "employee")]
    public class Payment: ControllerBase
    {
        public PaymentService PaymentSrv { get; }

        public Payment(PaymentService payment)
        {
            PaymentSrv = payment;
        }


        [SwaggerOperation(Summary = "Gibt die Preise anhand der PriceIds zurück", Tags = new[] { "Stripe" })]
        [SwaggerResponse(200, "Preise", typeof(SwaggerDataResponse<object>))]
        [HttpPost("prices")]
        public async Task<IActionResult> getPrices([FromBody] PriceResult[] prices)
        {
            QueryResponse<PriceResult[]> response = await PaymentSrv.GetPrices(prices);
            return response.handleQueryResponse();
        }

        [SwaggerOperation(Summary = "Gibt die Subscription zurück", Tags = new[] { "Stripe" })]
        [SwaggerResponse(200, "Die Subscription", typeof(SwaggerDataResponse<object>))]
        [HttpGet("subscription")]
        public IActionResult getSubscription()
        {
            // The service result goes straight into Ok rather than through handleQueryResponse, so
            // this action answers 200 with whatever GetSubscription returns.
            return Ok(PaymentSrv.GetSubscription());
        }


        [SwaggerOperation(Summary = "Updatet die Anzahl der Lizenzen", Tags = new[] { "Stripe" })]
        [SwaggerResponse(200, "", typeof(SwaggerDataResponse<object>))]
        [HttpPut("subscription/amount")]
        public async Task<IActionResult> updateAmount([FromBody] SubscriptionChange<int> request)
        {
            // A count of zero or less is refused before the service is asked. For example, Data =
            // 0 returns BadRequest and the subscription is not changed.
            if (request.Data <= 0)
                return new QueryResponse<object>(false, ResponseType.BadRequest, "Falsche Angabe der Anzahl.").handleQueryResponse();

            QueryResponse<object> response = await PaymentSrv.ChangeAmount(request);
            return response.handleQueryResponse();
        }

        [SwaggerOperation(Summary = "Ändert das Modell des Benutzers", Tags = new[] { "Stripe" })]
        [SwaggerResponse(200, "", typeof(SwaggerDataResponse<object>))]
        [HttpPut("subscription/modell")]
        public async Task<IActionResult> updateModell([FromBody] SubscriptionChange<string> request)
        {
            // Null and empty model names are refused the same way. Names made only of whitespace
            // pass on to ChangeModell.
            if (String.IsNullOrEmpty(request.Data))
                return new QueryResponse<object>(false, ResponseType.BadRequest, "Falsche Angabe des Modells.").handleQueryResponse();

            QueryResponse<object> response = await PaymentSrv.ChangeModell(request);
            return response.handleQueryResponse();
        }

        [SwaggerOperation(Summary = "Gibt alle Rechnungen zurück", Tags = new[] { "Stripe" })]
        [SwaggerResponse(200, "Rechnungen", typeof(SwaggerDataResponse<object>))]
        [HttpGet("invoices")]
        public async Task<IActionResult> getInvoices()
        {
            QueryResponse<StripeInvoice[]> response = await PaymentSrv.GetInvoices();
            return response.handleQueryResponse();
        }
    }
}
