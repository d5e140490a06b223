using Microsoft.Extensions.Configuration;
using Models.User;

namespace Services
{
    public class CustomerLoginService
    {
        private readonly IConfiguration configuration;
        public CustomerLogin CustomerLoginSettings { get; set; }
        /// <summary>
        /// Get returns null when the CustomerLogin section is absent, so the next line would then
        /// throw. A Disabled mail setting is always switched to Enabled.
        /// </summary>
        public CustomerLoginService(IConfiguration configuration)
        {
            this.configuration = configuration;
            var customerLoginSettings = this.configuration.GetSection("CustomerLogin").Get<CustomerLogin>();
            if (customerLoginSettings.SendMail == CustomerLoginMailSendState.Disabled)
                customerLoginSettings.SendMail = CustomerLoginMailSendState.Enabled;

            CustomerLoginSettings = customerLoginSettings;
        }
    }
}
