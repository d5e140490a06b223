using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Models;
using Models.Interfaces;
using System;

namespace Services
{
    public class LicenseStripe : LicenseBase, ILicense
    {
        public IConfiguration Configuration { get; }
        public ISQL Sql { get; }
        public Helper Helper { get; }
        public PaymentService Payment { get; }

        public LicenseStripe(IConfiguration configuration, ISQL sql, Helper helper, PaymentService payment) : base(configuration, sql, helper)
        {
            Configuration = configuration;
            Sql = sql;
            Helper = helper;
            Payment = payment;
        }

        public QueryResponse<object> AddUser(int userId, string userName)
        {
            switch (Payment.GetSubscription().Status)
            {
                case "past_due":
                    return new QueryResponse<object>(false, "Ihr Lizenz ist leider auf Grund einer überfälligen Zahlung abgelaufen. Bitte gehen Sie ins Kundenportal oder wenden Sie sich an den Support.");
                case "incomplete_expired":
                    return new QueryResponse<object>(false, "Keine Lizenz. Das Abo wurde in den letzten 24 Stunden nicht bezahlt. Bitte gehen Sie ins Kundenportal oder wenden Sie sich an den Support.");
                case "unpaid":
                    return new QueryResponse<object>(false, "Ihr Lizenz ist leider auf Grund einer überfälligen Zahlung abgelaufen. Bitte gehen Sie ins Kundenportal oder wenden Sie sich an den Support.");
                case "paused":
                    return new QueryResponse<object>(false, "Ihre Lizenz ist zur Zeit Pausiert. Bitte gehen Sie ins Kundenportal oder wenden Sie sich an den Support um diese wieder zu aktivieren.");
                case "canceled":
                    return new QueryResponse<object>(false, "Ihre Lizenz ist leider abgelaufen. Bitte gehen Sie ins Kundenportal oder wenden Sie sich an den Support um diese wieder zu aktivieren.");
                case "incomplete":
                    return new QueryResponse<object>(false, "Ihr Zahlungsmethode is leider nicht Vollständig. Bitte gehen Sie ins Kundenportal oder wenden Sie sich an den Support um diese wieder zu aktivieren.");
                default:
                    return new QueryResponse<object>(true, "");
            }
        }

        public bool isFeatureActive(Features feature)
        {
            Payment.getProductBySubscription().Metadata.TryGetValue(Enum.GetName(typeof(Features), feature), out string availableString);
            return !String.IsNullOrEmpty(availableString) && availableString.ToLower() == "true";
        }

        public override bool releaseLicense(int userId) => true;
    }
}
