using ClLizenzNET;
using Microsoft.AspNetCore.SignalR;
using Microsoft.AspNetCore.Hosting;
using System;
using System.Collections.Generic;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Models.Interfaces;
using Models;
using System.Data.SqlClient;
using Models.Licence;
using System.Linq;

namespace Services
{
    public class License : LicenseBase, ILicense
    {
        public IConfiguration Configuration { get; }
        public ILogger<License> Logger { get; }
        public ISQL Sql { get; }
        public Helper Helper { get; }
        public IWebHostEnvironment Env { get; }


        private bool isMSSQL { get; set; }

        public License(IConfiguration configuration, ILogger<License> logger, ISQL sql, Helper helper, IWebHostEnvironment env) : base(configuration, sql, helper)
        {
            Configuration = configuration;
            Logger = logger;
            Sql = sql;
            Helper = helper;
            Env = env;

            isMSSQL = configuration.GetSection("TicketsystemDBTypes").Value == "MSSQL";
        }

        /// <summary>
        ///     Bucht eine Lizenz für den Benutzer.
        ///     </summary>
        /// <returns> Success als bool. Im Model erfolgreich oder nicht als Validation message</returns>
        public QueryResponse<object> AddUser(int userId, string userName)
        {
            try
            {
                using (LicenseManager m = LicenseManager.Create())
                {
                    string errorText = "";
                    m.OnResult += (object sender, LicenseResult e) =>
                    {
                        if (!string.IsNullOrEmpty(e.Errortext))
                        {
                            Logger.LogError(e.Errortext, e);
                            errorText = e.Errortext;
                        }
                    };
                    bool isSuccessful = m.SetLicense(buildLicense(userId, userName));
                    if (isSuccessful)
                        isSuccessful = m.BookLicense();
                    return new QueryResponse<object>(isSuccessful, errorText);
                }
            }
            catch (Exception e)
            {
                return new QueryResponse<object>(false, e.Message);
            }
        }


        private ClLizenzNET.License buildLicense(int userId = -1, string userName = "")
        {
            LicenseBuilder builder = new LicenseBuilder()
                .AddLicenseCode(Configuration.GetSection("LicenseKey").Value)
                .AddProgrammCode("6969")
                .AddProgrammVersion("1")
                .IsShareable();

            if (userId > 0)
                builder.AddUserId(userId.ToString());
            if (!string.IsNullOrWhiteSpace(userName))
                builder.AddUserName(userName);
            return builder.Build();
        }


        public override bool releaseLicense(int userId)
        {
            if (Env.IsDevelopment())
                return true;
            using (LicenseManager m = LicenseManager.Create())
            {
                m.SetLicense(buildLicense(userId));
                m.OnResult += (object sender, LicenseResult e) =>
                {
                    if (!string.IsNullOrEmpty(e.Errortext))
                        Logger.LogError(e.Errortext, e);
                };
                return m.FreeLicense();
            }
        }

        /// <summary>
        /// Checkt ob das angegebene Bit einer Lizens aktiv ist.
        /// </summary>
        /// <param name="feature">Feature, dessen Bit geprüft wird</param>
        /// <returns>True, wenn die Lizenz für dieses Bit aktiv ist. False auch bei einer Exception</returns>
        public bool isFeatureActive(Features feature)
        {
            try
            {
                int bitNo = Array.IndexOf(Enum.GetValues(feature.GetType()), feature);

                using (LicenseManager m = LicenseManager.Create())
                {
                    List<GetLicenseResult> listResult;
                    m.SetLicense(buildLicense());
                    listResult = m.GetLicense();
                    return (m.CheckBitSet(listResult.ElementAt(0).FeatureMAP1, bitNo));
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message, e);
                return false;
            }
        }
    }
}
