using System;

namespace Models.Payment
{
    /// <summary>
    /// Stripe invoice summary; AmountDue is an integer amount.
    /// </summary>
    public struct StripeInvoice
    {
        /// <summary>
        /// Invoices Id from Stripe
        /// </summary>
        public string Id { get; set; }
        /// <summary>
        /// Price of invoice
        /// </summary>
        public int AmountDue { get; set; }
        /// <summary>
        /// URL of the hosted invoice
        /// </summary>
        public string HostedInvoiceUrl { get; set; }
        /// <summary>
        /// Date of invoice creation
        /// </summary>
        public DateTime Created { get; set; }
    }
}
