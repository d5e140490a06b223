/*
 * Applies setup choices to the stored application settings held in _settings. Each setter
 * overwrites one section of that object and then saves the settings. setConnectionString first
 * tests the database connection, and for the ticket system also checks the installation folder,
 * before it stores anything. checkPermissionToAppsettings loads and then saves the settings to
 * find out whether the settings file can be read and written. Failures come back as QueryResponse
 * values with a message for the user instead of being thrown.
 */
using System;
using System.Threading.Tasks;
using Microsoft.AspNetCore.SignalR;
using Models;
using Models.Interfaces;
using System.Data.SqlTypes;
using Microsoft.AspNetCore.Http.HttpResults;
using System.Linq.Expressions;
using System.IO;
using System.Security.Policy;
using Microsoft.IdentityModel.Tokens;
using Microsoft.Extensions.Configuration;
using MailKit;
using Stripe;
using System.Security.Principal;
using System.Data.SqlClient;





namespace Services
{
    public class ServerConfigManager
    {


        public ILogger<ServerConfigManager> Logger { get; }
        public IServiceProvider ServiceProvider { get; }

        /// <summary>
        /// Every method here reads or writes through this field, so it must hold a Settings
        /// instance before any of them is called.
        /// </summary>
        private Models.Settings.Settings _settings;



        public ServerConfigManager(ILogger<ServerConfigManager> logger, IServiceProvider serviceProvider)
        {

            Logger = logger;
            ServiceProvider = serviceProvider;

        }

        /// <summary>
        /// The load is checked first and a failure is reported as missing read rights. A save is
        /// tried only after a successful load and a failure is reported as missing write rights, so
        /// a read problem is never reported as a write problem.
        /// </summary>
        public async Task<QueryResponse<object>> checkPermissionToAppsettings() {

            try
            {
                _settings.loadSettings();
            }
            catch(Exception ex)
            {
                Logger.LogError("Fehler beim Laden von appsettings", ex);
                return new QueryResponse<object>(false, ResponseType.ServerError, "Leider konnte die \"appsettings.json\" nicht geladen werden. Dies kann daran liegen, dass der Benutzer keine Leserechte auf diese Datei hat. ");
            }

            try
            {
                await _settings.saveSettings();
            }
            catch (Exception ex)
            {

                Logger.LogError("Fehler beim Schreiben von appsettings", ex);
                return new QueryResponse<object>(false, ResponseType.ServerError, "Leider kann die \"appsettings.json\" nicht beschrieben werden. Dies kann daran liegen, dass der Benutzer keine Schreibrechte auf diese Datei hat. ");

            }

            return new QueryResponse<object>(true, ResponseType.OK);

        }


        /// <summary>
        /// The key is stored as given; no check happens here.
        /// </summary>
        public async Task setLicense(string licenseKey) {

            _settings.LicenseKey = licenseKey;

            await _settings.saveSettings();
        }

        /// <summary>
        /// sqlType "MYSQL" selects the MySQL client; any other value, including lowercase "mysql"
        /// or null, falls back to SQL Server. The value is stored exactly as passed.
        /// </summary>
        public async Task<QueryResponse<object>> setConnectionString(bool isTicketsystem, string connectionString, string sqlType, string ticketDirectoryPath = "") {

            ISQL sql;


            if (sqlType == "MYSQL")
            {
                sql = new Services.MYSQL(connectionString, ServiceProvider);
            }
            else
            {
                sql = new Services.MSSQL(connectionString, ServiceProvider);
            }

            // Nothing is written when the connection test fails, so an unreachable connection
            // string never replaces the stored one.
            if (!await sql.CheckConnection())
            {
                return new QueryResponse<object>(false, ResponseType.Conflict, "Es Konnte leider keine Verbindung mit der Datenbank hergestellt werden. Bitte versuchen Sie andere Einstellungen.");
            }

            // Überprüfung von Ticketsystem Path 
            if (isTicketsystem)
            {
                // With the default empty ticketDirectoryPath, Path.Combine returns just the file
                // name, so the check looks in the process's current working directory.
                string path = System.IO.Path.Combine(ticketDirectoryPath, "TelviMex.exe");
                if (!System.IO.File.Exists(path))
                {
                    return new QueryResponse<object>(false, ResponseType.Conflict, "Der von Ihnen eingegeben Pfad zum AFS-Ticketsystem schein falsch zu sein. Bitte stellen Sie sicher, dass Sie den Pfad zum Ordner angeben, wo sich die EXE befindet.");
                }
            }

            if (isTicketsystem)
            {
                _settings.TicketsystemDBTypes = sqlType;

                // Reading the connection strings, changing one field and assigning them back
                // leaves the other database's connection string as it was.
                var oldConnectionStrings = _settings.ConnectionStrings;
                oldConnectionStrings.ticketsystem = connectionString;
                _settings.ConnectionStrings = oldConnectionStrings;
                _settings.TicketsystemDesktopPath = ticketDirectoryPath;

            }
            else
            {
                _settings.ManagerDBTypes = sqlType;

                var oldConnectionStrings = _settings.ConnectionStrings;
                oldConnectionStrings.manager = connectionString;
                _settings.ConnectionStrings = oldConnectionStrings;
            }

            await _settings.saveSettings();

            return new QueryResponse<object>(ResponseType.OK);
        }


        /// <summary>
        /// Changes the caller's object. Automatic finding is forced on and lowercase umlauts are
        /// transliterated; for example, "Büro" becomes "Buero". Uppercase umlauts and other
        /// characters stay as they are, and a null ServerName or DomainName throws.
        /// </summary>
        public async Task setServerFinding(Models.Settings.ServerFinding serverFinding) {

            serverFinding.FindAutomatically = true;
            serverFinding.ServerName = serverFinding.ServerName.Replace("ä", "ae").Replace("ö", "oe").Replace("ü", "ue");
            serverFinding.DomainName = serverFinding.DomainName.Replace("ä", "ae").Replace("ö", "oe").Replace("ü", "ue");


            _settings.ServerFinding = serverFinding;

            await _settings.saveSettings();
        
        }


        /// <summary>
        /// Replaces the stored web configuration as a whole; fields of the old value are not merged
        /// in.
        /// </summary>
        public async Task setUrls(Models.WebConfig webConfig)
        {


            _settings.Webconfig = webConfig;

            await _settings.saveSettings();

        }



        /// <summary>
        /// Replaces the stored JWT settings as a whole, with no check of the values.
        /// </summary>
        public async Task setJwt(Models.Settings.JwtConfig jwtConfig)
        {

            _settings.JwtConfig = jwtConfig;

            await _settings.saveSettings();

        }
    }




    /// <summary>
    /// The @ prefix lets the keyword-like name async be used as a class name.
    /// </summary>
    public class @async
    {
    }




}
