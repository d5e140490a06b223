/*
 * Handles user and customer sign-in, token renewal, device removal, password recovery and customer
 * access settings under api/user, for API versions 1.0 and 1.1. Each action reads its input from
 * the body, route or query and hands it to one of three injected services: UserManager for login
 * and passwords, ILicense for devices, and AddressManager for contact access. The QueryResponse
 * each service returns is converted to the HTTP result by handleQueryResponse. The class has no
 * role check of its own, so access is set per action. Several actions, such as renewal, device
 * removal by UID and password update, take no identifying argument at all, so the service must
 * find out who the caller is.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Models.Interfaces;
using Models.Swagger;
using Models.User;
using Services;
using Swashbuckle.AspNetCore.Annotations;
using System.Threading.Tasks;

namespace TicketsystemAPI.Controllers
{
    /// <summary>
    /// Both version attributes put the same actions in versions 1.0 and 1.1, so changing an action
    /// changes it for both versions.
    /// </summary>
    [ApiVersion("1.1")]
    [ApiVersion("1.0")]
    [ApiController]
    [Route("api/user")]
    public class User : ControllerBase
    {
        /// <summary>
        /// The three services are set once in the constructor by the DI container and are only read
        /// afterwards.
        /// </summary>
        public UserManager UserManager { get; }
        public ILicense License { get; }
        public AddressManager AddressManager { get; }

        /**
         * UserController Konstruktor
         */
        public User(UserManager userManager, ILicense license, AddressManager addressManager)
        {
            UserManager = userManager;
            License = license;
            AddressManager = addressManager;
        }


        /**
         * Bereitet Login eines Benutzers Vor (Lizenzen+ Passwort überprüfung)
         * 
         * Gibt von der UserManager implementierten Queryresponse einen Accesstoken,Refreshtoken oder eine Fehlermeldung (Zu viele angemeldete Geräte, Fehler in der lizensierung,Benutzername/passwort falsch ect.) zurück
         * 
         * Route: api/user/login
         */
        [SwaggerOperation(Summary = "Anmdelden eines Benutzers", Tags = new[] { "Authentifizierung" })]
        [SwaggerResponse(200, "Access und Refreshtoken", typeof(SwaggerDataResponse<LoginResponse>))]
        [SwaggerResponse(403, "type -> devices = Zu viele Geräte mit dem Benutzer verknüft; license = Fehler bei der Lizensierung", typeof(LoginLicenceResponse))]
        [SwaggerResponse(404, "Passwort oder Benutzer falsch", typeof(SwaggerErrorResponse))]
        [SwaggerResponse(400, "Fehlende Body attribute", typeof(SwaggerErrorResponse))]
        [HttpPost("login")]
        public async Task<IActionResult> Login([FromBody][SwaggerRequestBody("Anmeldedaten", Required = true)] LoginRequest loginData)
        {
            // The result is typed as object because, going by the Swagger attributes, it can carry
            // either the token pair or a device or license error payload with a 403.
            QueryResponse<object> result = await UserManager.Login(loginData);

            return result.handleQueryResponse();
        }

        /**
         * Bereitet Login eines Kunden Vor 
         * 
         * Gibt von der UserManager implementierten Queryresponse einen Accesstoken,Refreshtoken oder eine Fehlermeldung (Benutzername/passwort falsch ect.) zurück
         * 
         * Route: api/user/login/customer
         */
        [SwaggerOperation(Summary = "Anmdelden eines Kunden", Tags = new[] { "Kunde" })]
        [SwaggerResponse(200, "Access und Refreshtoken", typeof(SwaggerDataResponse<LoginResponse>))]
        [SwaggerResponse(404, "Passwort oder Benutzer falsch", typeof(SwaggerErrorResponse))]
        [SwaggerResponse(400, "Fehlende Body attribute", typeof(SwaggerErrorResponse))]
        [HttpPost("login/customer")]
        public async Task<IActionResult> LoginCustomer([FromBody][SwaggerRequestBody("Anmeldedaten", Required = true)] LoginRequest loginData)
        {
            // Customer login goes through a separate UserManager method, and no license or device
            // 403 is documented for it.
            QueryResponse<object> result = await UserManager.loginCustomer(loginData);

            return result.handleQueryResponse();
        }

        /**
         * Sendet bei Vorliegen eines Refreshtokens einen neuen Accesstoken zurück 
         * 
         * Gibt von der UserManager implementierten Queryresponse einen Accesstoken oder eine Fehlermeldung (Zu viele angemeldete Geräte, Fehler in der lizensierung ect.) zurück
         * 
         * Route: api/user/login/renew
         */
        [SwaggerOperation(Summary = "Neuen Accesstoken mit Refreshtoken holen", Tags = new[] { "Authentifizierung" })]
        [SwaggerResponse(200, "Neuer Accesstoken", typeof(SwaggerDataResponse<string>))]
        [SwaggerResponse(403, "type -> devices = Zu viele Geräte mit dem Benutzer verknüft; license = Fehler bei der Lizensierung", typeof(LoginLicenceResponse))]
        [HttpGet("login/renew")]
        [Authorize(Roles = "employee,customer")]
        public async Task<IActionResult> renewLogin()
        {
            // No arguments are passed, so UserManager has to find the caller and the token to
            // renew by itself; the Authorize attribute only lets employee or customer tokens
            // through.
            QueryResponse<string> result = await UserManager.renewToken();

            return result.handleQueryResponse();
        }

        /**
         * Löscht ein gerät anhand der Geräte ID
         * 
         * Route: api/user/license/devices/{id}
         */
        [SwaggerOperation(Summary = "Geräte und Benutzerverbindung löschen", Tags = new[] { "Authentifizierung" })]
        [SwaggerResponse(200)]
        [HttpDelete("license/devices/{id}")]
        public async Task<IActionResult> deleteDevice([FromRoute][SwaggerParameter("Id des Gerätes welches gelöscht werden soll", Required = true)] int id)
        {
            // The route id is forwarded as the device key to the license service, which removes
            // the device from the database.
            QueryResponse<object> result = await License.removeDeviceFromDB(id);

            return result.handleQueryResponse();
        }

        /**
         * Löscht ein Gerät aus der Datenbank anhand der GeräteUID (UID kommt aus übergebene Token)
         * 
         * Route: api/user/licenses/devices
         */
        [SwaggerOperation(Summary = "Löscht ein Gerät aus der Datenbank anhand der GeräteUID (UID kommt aus übergebene Token)", Tags = new[] { "Authentifizierung" })]
        [SwaggerResponse(200)]
        [HttpDelete("licenses/devices")]
        [Authorize(Roles = "employee")]
        public async Task<IActionResult> deleteDeviceByUID()
        {
            // No id is passed in, so the license service has to work out the device UID from the
            // caller's token, as the doc comment states; only employee tokens are accepted.
            QueryResponse<object> result = await License.removeDeviceFromDbByUid();

            return result.handleQueryResponse();
        }

        /**
         * Sendet Mail zur Wiederherstellung des Benutzerpassworts an den übergebenen Parameter "mail"
         * 
         * Route: api/user/passwordrecovery/sendmail
         */
        [SwaggerOperation(Summary = "Sendet Mail anhand einer Email adresse", Tags = new[] { "Passwort Wiederherstellen" })]
        [SwaggerResponse(200)]
        [SwaggerResponse(404)]
        [HttpPost("passwordrecovery/sendmail")]
        public async Task<IActionResult> SendPasswordRecoveryMail([FromQuery][SwaggerParameter("Mail des Accounts dessen Passwort zurückgesetzt werden soll")] string mail, [FromQuery][SwaggerParameter("Url des Servers auf die Link in Email verweisen soll")] string url)
        {
            // This is the first step of password recovery: both query strings go to UserManager
            // unchanged, and the mail it sends leads to the update endpoint below.
            QueryResponse<object> result = await UserManager.sendPasswordRecoveryMail(mail, url);

            return result.handleQueryResponse();
        }

        /**
         * Validiert Zurücksetzungstoken und updatet Benutzerpasswort in Datenbank 
         * 
         * Route: api/user/passwordrecovery/update
         */
        [SwaggerOperation(Summary = "Updatet Passwort des Benutzers in Datenbank", Tags = new[] { "Passwort Wiederherstellen" })]
        [SwaggerResponse(200)]
        [SwaggerResponse(401)]
        [HttpPut("passwordrecovery/update")]
        [Authorize(Roles = "passwordRecovery,passwordRecoveryCustomer")]
        public async Task<IActionResult> updatePassword([FromBody][SwaggerParameter("Passwort welches geupdatet werden soll")] LoginRequest user)
        {
            // Only the password field of the body is used, so the account being changed is not
            // taken from the request body; the caller must hold a passwordRecovery or
            // passwordRecoveryCustomer role.
            QueryResponse<object> result = await UserManager.recoverPassword(user.password);

            return result.handleQueryResponse();
        }


        /**
         * Updatet online Permission einer Kontaktperson  anhand der onlineAccess.mail/contactID in Datenbank
         * 
         * Route: api/user/customer/onlineAccess
         */
        [SwaggerOperation(Summary = "Setzt oder entfernt den Zugang einer Kontaktperson", Tags = new[] { "Kunde" })]
        [SwaggerResponse(200)]
        [SwaggerResponse(404, "Der angegeben Ansprechpartner wurde nicht gefunden")]
        [SwaggerResponse(403, "Nicht alle erforderlichen angeben in Datenbank (Beispiel keine E-Mail hinterlegt)")]
        [SwaggerResponse(400)]
        [HttpPost("customer/onlineAccess")]
        [Authorize(Roles = "TicketsystemDesktop,employee")]
        public async Task<IActionResult> setCustomerOnlineAccess([FromBody][SwaggerParameter("Passwort welches geupdatet werden soll")] OnlineAccessRequest  onlineAccess)
        {
            // The whole OnlineAccessRequest is forwarded; AddressManager decides whether to grant
            // or remove access and reports a missing contact or missing stored data as 404 or 403.
            QueryResponse<object> result = await AddressManager.updateOnlinePermissionByRoute(onlineAccess);

            return result.handleQueryResponse();
        }

        
        /**
         * Setzt die Zugangsdaten eines Kunden in Datenbank
         * 
         * Route: api/user/customer/credantials
         */
        [SwaggerOperation(Summary = "Setzt das Passwort eines Kunden", Tags = new[] { "Kunde" })]
        [SwaggerResponse(200)]
        [SwaggerResponse(401)]
        [HttpPut("customer/credantials")]
        [Authorize(Roles = "passwordCustomer")]
        public async Task<IActionResult> setCustomerPassword([FromBody][SwaggerParameter("Passwort welches geupdatet werden soll")] LoginRequest  user)
        {
            // Unlike updatePassword, the whole LoginRequest is forwarded here, and only tokens
            // with the passwordCustomer role are let in.
            QueryResponse<object> result = await UserManager.updateCustomerCredentials(user);

            return result.handleQueryResponse();
        }

    }

}
