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
        /// throw. An OFF mail setting is always switched to ALWAYS.
        /// </summary>
        public CustomerLoginService(IConfiguration configuration)
        {
            this.configuration = configuration;
            var customerLoginSettings = this.configuration.GetSection("CustomerLogin").Get<CustomerLogin>();
            if (customerLoginSettings.SendMail == CustomerLoginMailSendState.OFF)
                customerLoginSettings.SendMail = CustomerLoginMailSendState.ALWAYS;

            CustomerLoginSettings = customerLoginSettings;
        }
    }
}
