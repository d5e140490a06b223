/*
 * Reads and changes the Stripe subscription of one customer through a StripeClient built from
 * configuration. GetSubscription is the starting point: the product, the employee limit and every
 * change work on that subscription's first item. Changes go through changeSubscription, which
 * first checks the caller's password in the mitarbeiter table using the id from the JWT. Prices
 * and invoices are fetched from Stripe and mapped to small result types.
 */
using System.Data;
using System.Data.SqlClient;
using Models;
using Models.Interfaces;
using Models.Payment;
using Models.Swagger;
using Stripe;

namespace Services
{
    /// <summary>
    /// The Stripe subscription of a standalone server: the customer is Standalone:Stripe:customer,
    /// the API key Standalone:Stripe:apiKey and the API address Standalone:Stripe:apiBase.
    /// </summary>
    public class PaymentService
    {
        private readonly StripeClient client;
        private readonly string? customer;
        private readonly ISQL sql;
        private readonly Helper helper;

        public PaymentService(IConfiguration configuration, ISQL sql, Helper helper)
        {
            // A missing apiKey becomes an empty string; a null apiBase leaves the library's
            // default address.
            client = new StripeClient(configuration["Standalone:Stripe:apiKey"] ?? "", apiBase: configuration["Standalone:Stripe:apiBase"]);
            customer = configuration["Standalone:Stripe:customer"];
            this.sql = sql;
            this.helper = helper;
        }

        /// <summary>The customer's newest subscription, whatever its status.</summary>
        public Subscription GetSubscription()
        {
            // Stripe lists subscriptions newest first, so Limit 1 gives the newest one. First
            // throws when the customer has none.
            return new SubscriptionService(client).List(new SubscriptionListOptions { Customer = customer, Status = "all", Limit = 1 }).First();
        }

        public Product getProductBySubscription()
        {
            // The product of the first item's price; any further items are not looked at.
            return new ProductService(client).Get(GetSubscription().Items.Data[0].Price.ProductId);
        }

        /// <summary>Whether the booked quantity leaves room for one more employee besides the given one (-1: a new one).</summary>
        public async Task<bool> canCreateNewEmployee(int employeeId)
        {
            Subscription subscription = GetSubscription();
            // Any other status, such as canceled or past_due, allows no new employee.
            if (subscription.Status != "active" && subscription.Status != "trialing")
            {
                return false;
            }
            // Counts employees whose Art is not 255, with NULL read as 0 and so counted, leaving
            // out the given id. An id of -1 matches no row, so everyone is counted.
            DataTable dt = await sql.Select("select count(*) from mitarbeiter where COALESCE(Art, 0) <> 255 and ID <> @id", [new SqlParameter("@id", employeeId)]);
            // Example: quantity 5 with 4 counted employees gives 4 < 5, true; with 5 counted the
            // answer is false.
            return Convert.ToInt64(dt.Rows[0][0]) < subscription.Items.Data[0].Quantity;
        }

        public async Task<QueryResponse<PriceResult[]>> GetPrices(PriceResult[] prices)
        {
            var service = new PriceService(client);
            var result = new List<PriceResult>();
            foreach (PriceResult price in prices)
            {
                Price stripePrice = await service.GetAsync(price.PriceId);
                // UnitAmount is in the currency's smallest unit, e.g. 1990 for 19.90. A price
                // without one maps to 0. There is one Stripe request per price.
                result.Add(new PriceResult { PriceId = price.PriceId, Price = (int)(stripePrice.UnitAmount ?? 0) });
            }
            return new QueryResponse<PriceResult[]>(ResponseType.OK, result.ToArray());
        }

        public Task<QueryResponse<object>> ChangeAmount(SubscriptionChange<int> request)
        {
            // Only Quantity is set, so the item keeps its price.
            return changeSubscription(request.password, new SubscriptionItemOptions { Quantity = request.Data });
        }

        public Task<QueryResponse<object>> ChangeModell(SubscriptionChange<string> request)
        {
            // Only Price is set, so the item keeps its quantity.
            return changeSubscription(request.password, new SubscriptionItemOptions { Price = request.Data });
        }

        public async Task<QueryResponse<StripeInvoice[]>> GetInvoices()
        {
            // Only the page that this single list call returns is mapped.
            StripeList<Invoice> invoices = await new InvoiceService(client).ListAsync(new InvoiceListOptions { Customer = customer });
            return new QueryResponse<StripeInvoice[]>(ResponseType.OK, invoices.Data.Select(i => new StripeInvoice
            {
                Id = i.Id,
                AmountDue = (int)i.AmountDue,
                HostedInvoiceUrl = i.HostedInvoiceUrl,
                Created = i.Created
            }).ToArray());
        }

        /// <summary>Changes the subscription's item after the calling employee confirmed with the password.</summary>
        private async Task<QueryResponse<object>> changeSubscription(string password, SubscriptionItemOptions item)
        {
            // The password is hashed the same way as the stored one and compared in SQL; a null
            // password is hashed as an empty string.
            DataTable dt = await sql.Select("select ID from mitarbeiter where ID = @id and Passwort = @password",
                [new SqlParameter("@id", helper.getIdFromJWT()), new SqlParameter("@password", Helper.createMD5Hash(password ?? "", true))]);
            if (dt.Rows.Count == 0)
            {
                return new QueryResponse<object>(false, ResponseType.Forbidden, "Das Passwort ist falsch.");
            }
            Subscription subscription = GetSubscription();
            // Setting the existing item's Id makes Stripe change that item instead of adding a
            // second one.
            item.Id = subscription.Items.Data[0].Id;
            await new SubscriptionService(client).UpdateAsync(subscription.Id, new SubscriptionUpdateOptions { Items = [item] });
            return new QueryResponse<object>(ResponseType.OK);
        }
    }
}
