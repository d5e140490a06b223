/*
 * Handles employee and customer login, token renewal, password recovery and customer credential
 * changes against the ticket database through ISQL. When a manager database is configured,
 * employee password changes are also written there. Login paths hash the given password with
 * Helper.createMD5Hash and match it against mitarbeiter, or against OnlineAccounts joined with
 * ansprechpartner. Employees must pass license.AddUser and then license.addUserLoginToDataBase
 * before Helper.generateToken issues their access and refresh tokens. Recovery runs in two calls:
 * sendPasswordRecoveryMail mails a recovery token, and recoverPassword or
 * updateCustomerCredentials later read that token through Helper. After success they record it in
 * invalidTokens, which is held in memory for the life of the instance.
 */
using Microsoft.Extensions.Configuration;
using Models.Extentions;
using Newtonsoft.Json.Linq;
using System.Data;
using System.Data.SqlClient;

namespace Services;

/// <summary>
/// A class for handling related to the users including login. Handles login, renew tokens, password recovery and more
/// </summary>
public class UserManager
{
	/// <summary>
	/// Gives seat and device checks for employee login and renewal, and the CustomerLogin feature
	/// flag.
	/// </summary>
	private readonly Models.Interfaces.ILicense license;
	private readonly Mail mail;
	private readonly IConfiguration Configuration;
	/// <summary>
	/// Set to true only when ManagerDBTypes is configured, and in that case managerSQL is also set;
	/// recoverPassword relies on this pairing when it dereferences managerSQL with the
	/// null-forgiving operator.
	/// </summary>
	private readonly bool hasManagerConnection = false;
	/// <summary>
	/// Token strings already used for a password or credential change; a token in this list is
	/// refused by recoverPassword and updateCustomerCredentials.
	/// </summary>
	private List<string> invalidTokens = [];
	private List<Models.User.LoginSpam> loginTries = [];
	public Models.Interfaces.ISQL Sql { get; }
	public Helper Helper { get; }
	private Models.Interfaces.ISQL? managerSQL = null;

	public CustomerLoginService CustomerLoginService { get; }

	public AppSettingsHelper AppSettingsHelper { get; }

	/// <summary>
	/// Creates a new UserManager
	/// </summary>
	/// <param name="sql">A Class with implements ISQL (base class for the sql interface or MYSQL and MSSQL )</param>
	/// <param name="helper">the helper class</param>
	/// <param name="license">A class that implements ILicense</param>
	/// <param name="mail">the mail helper to send password recovery mails</param>
	/// <param name="configuration">Access the appsettings.json</param>
	/// <param name="serviceProvider">the serviceprovider for creating additional ISQL</param>
	public UserManager(Models.Interfaces.ISQL sql, Helper helper, Models.Interfaces.ILicense license, Mail mail, IConfiguration configuration, IServiceProvider serviceProvider, CustomerLoginService customerLoginService, AppSettingsHelper appSettingsHelper)
	{
		Sql = sql;
		Helper = helper;
		this.license = license;
		this.mail = mail;
		Configuration = configuration;
		CustomerLoginService = customerLoginService;
		AppSettingsHelper = appSettingsHelper;

		// A missing or empty ManagerDBTypes ends construction here, leaving hasManagerConnection
		// false and managerSQL null.
		string? MYSQLType = Configuration.GetSection("ManagerDBTypes").Value;
		if (MYSQLType is null || MYSQLType == "")
		{
			return;
		}
		hasManagerConnection = true;
		string connectionString = AppSettingsHelper.ReadAppSetting<string>("ConnectionStrings:manager", null);
		// The manager connection string is decrypted only when the Encrypted setting is true;
		// otherwise it is used as read.
		if(AppSettingsHelper.ReadAppSetting<bool>("Encrypted", false))
		{
			connectionString = AppSettingsHelper.GetDecryptedAppSetting(connectionString);
		}
		// Only the exact value "MYSQL" selects MYSQL; any other non-empty value, for example
		// "MSSQL", selects MSSQL.
		managerSQL = MYSQLType == "MYSQL" ? new MYSQL(connectionString, serviceProvider) : new MSSQL(connectionString, serviceProvider);
	}
	
	/// <summary>
	/// Handle user login. Also checks for a valid license
	/// </summary>
	/// <returns>A login response with token and renew token</returns>
	public async Task<QueryResponse<dynamic?>> Login(Models.User.LoginRequest loginData)
	{
		// Username TicketsystemDesktop with the decrypted Desktop_Api_Password bypasses the
		// database and license checks entirely; the token is built with id -1 and returned under
		// desktopToken instead of saToken.
		if (loginData.username == "TicketsystemDesktop" && loginData.password == AppSettingsHelper.GetDecryptedAppSetting(Configuration.GetSection("Desktop_Api_Password").Value))
		{
			string sessionToken = await Helper.generateToken(-1, "Ticketsystem", "Desktop", "TicketsystemDesktop", "TicketsystemDesktop", "TicketsystemDesktop", false, false, true);

			return new QueryResponse<dynamic?>(ResponseType.OK, new { desktopToken = sessionToken });
		}

		List<SqlParameter> paramList = [];
		paramList.Add(new SqlParameter($"@username", loginData.username));
		// The stored password is compared as a hash, so the input is hashed the same way before
		// the query.
		paramList.Add(new SqlParameter($"@password", Helper.createMD5Hash(loginData.password, true)));

		// Rows whose Art is 255 cannot log in; COALESCE maps a null Art to 0, so those rows are
		// allowed.
		DataTable dt = await Sql.Select("Select ID, Vorname, Name, Anmeldename from mitarbeiter where E_Mail = @username and Passwort = @password and COALESCE(Art, 0) <> 255", paramList);
		// Exactly one match is required; zero rows or duplicate rows for the same mail and hash
		// both end in the NotFound response below.
		if (dt.Rows.Count == 1)
		{
			DataRow row = dt.Rows[0];
			int userId = row.DBValue<int>("ID", 0);
			string? firstName = row.DBValue<string>("Vorname");
			string? lastName = row.DBValue<string>("Name");
			string? userNameWithDomain = row.DBValue<string?>("Anmeldename");

			// The license seat is keyed by Anmeldename, falling back to the entered login name
			// when Anmeldename is null or empty.
			QueryResponse<object> userLicense = license.AddUser(userId, string.IsNullOrEmpty(userNameWithDomain) ? loginData.username : userNameWithDomain);
			if (!userLicense.Success)
			{
				// The failed license response is reused and marked Forbidden with data login =
				// "license", so a client can tell a license refusal from wrong credentials.
				userLicense.ResponseType = ResponseType.Forbidden;
				userLicense.Data = new { login = "license" };
				return userLicense;
			}
			string deviceDescription = loginData.deviceDescription;
			// A fresh uid per login identifies the device; it is embedded in both tokens, and
			// renewToken reads it back from the JWT to re-register the same device.
			string uid = Guid.NewGuid().ToString();
			QueryResponse<Models.Licence.LicenseLogin[]> deviceLicense = await license.addUserLoginToDataBase(userId, deviceDescription, uid);
			// On a device-limit refusal the registered logins from deviceLicense.Data are returned
			// under devices.
			if (!deviceLicense.Success)
			{
				return new QueryResponse<dynamic?>
				{
					Success = false,
					ResponseType = deviceLicense.ResponseType,
					Message = deviceLicense.Message,
					Data = new
					{
						devices = deviceLicense.Data
					}
				};
			}

			string accessToken = await Helper.generateToken(userId, firstName, lastName, loginData.username, deviceDescription, uid, false, false, false);
			// Same claims as the access token; only the seventh argument differs, which marks this
			// one as the refresh token.
			string refreshToken = await Helper.generateToken(userId, firstName, lastName, loginData.username, deviceDescription, uid, true, false, false);
			return new QueryResponse<dynamic?>(ResponseType.OK, new
			{
				saToken = accessToken,
				refreshToken
			});

		}
		return new QueryResponse<dynamic?>(false, ResponseType.NotFound, "Anmeldename oder Passwort falsch. Bitter versuchen Sie es erneut.");
	}

	/// <summary>
	/// Re generates a access token, if the renew-token is valid
	/// </summary>
	/// <returns></returns>
	/// <remarks>only employee are allowed to renew the token</remarks>
	public async Task<QueryResponse<string>> renewToken()
	{
		// The id comes from the caller's JWT and is used by both the employee and the customer
		// branch.
		int userId = Helper.getIdFromJWT();
		

		// Employees are re-checked on every renewal: the row must still exist and not have Art
		// 255, and both license steps must pass again, using the device uid and description from
		// the JWT.
		if (Helper.userIsInRole("employee"))
		{
			string firstName = Helper.getFirstNameFromJWT();
			string lastName = Helper.getLastNameFromJWT();
			string userName = Helper.getUserNameFromJWT();
			string deviceUID = Helper.getDeviceUIDFromJWT();
			string deviceDescription = Helper.getDeviceDescriptionFromJWT();
			DataTable dt = await Sql.Select("Select ID, Anmeldename from Mitarbeiter where ID = @userid and COALESCE(Art, 0) <> 255", [new SqlParameter("@userid", userId)]);
			if (dt.Rows.Count != 1)
			{
				return new QueryResponse<string>(false, ResponseType.Forbidden, "Sie besitzen leider keine Berechtigung mehr um auf diesen Inhalt zuzugreifen.");
			}
			// Unlike Login, there is no fallback here; Anmeldename is passed to AddUser as read
			// from the row.
			QueryResponse<object> userLicense = license.AddUser(userId, dt.Rows[0].DBValue<string>("Anmeldename"));
			if (!userLicense.Success)
			{
				return new QueryResponse<string>(false, ResponseType.Forbidden, userLicense.Message);
			}
			QueryResponse<Models.Licence.LicenseLogin[]> deviceLicense = await license.addUserLoginToDataBase(userId, deviceDescription, deviceUID);
			if (!deviceLicense.Success)
			{
				return new QueryResponse<string>(false, deviceLicense.ResponseType, deviceLicense.Message);
			}

			// The new token is built with the refresh flag false, so renewal yields an access
			// token.
			string renewToken = await Helper.generateToken(userId, firstName, lastName, userName, deviceDescription, deviceUID, false, false, false);
			return new QueryResponse<string>(ResponseType.OK, renewToken);
		}
		//else don't write to the user-logins-table. Make employee logouts not count for the limit
		DataTable check = await Sql.Select("select ID from OnlineAccounts where AnsprechpartnerID = @userId and Aktiv = 1", [new SqlParameter("@userid", userId)]);
		// Customers need exactly one active OnlineAccounts row; no license step applies to them.
		if(check.Rows.Count != 1)
		{
			return new QueryResponse<string>(false, ResponseType.Forbidden, "Sie besitzen leider keine Berechtigung mehr um Auf diesen Inhalt zuzugreifen.");
		}
		return new QueryResponse<string>(ResponseType.OK, Helper.generateCustomerToken(userId, Helper.getUserNameFromJWT(), Helper.getFirstNameFromJWT(), Helper.getLastNameFromJWT(), false, false, false));
	}

	/// <summary>
	/// Sends an password recovery mail with a temporary access token to the Email-Adresse of an user. Can be used to send a recovery mail to customers.
	/// </summary>
	/// <param name="mail">The mail where a new password should be send to</param>
	/// <param name="url">the url fot the app which have implemented the password recovery frontend</param>
	/// <returns></returns>
	public async Task<QueryResponse<dynamic?>> sendPasswordRecoveryMail(string mail, string url)
	{
		// The same parameter list serves both the employee and the customer lookup.
		List<SqlParameter> paramList = [new SqlParameter("@mail", mail)];
		Models.Super.Person person;
		string recoverToken = "";
		// Employees are searched first; if the mail matches an employee, no customer account is
		// considered.
		DataTable dt = await Sql.Select("SELECT id, Name, Vorname from mitarbeiter where E_Mail = @mail", paramList);
		if (dt.Rows.Count == 0)
		{
			// Only customers with an active online account can receive a recovery mail.
			DataTable customerDt = await Sql.Select("select a.id,a.Vorname,a.Name from ansprechpartner a join OnlineAccounts oa on oa.AnsprechpartnerID=a.ID where a.EMail=@mail and oa.Aktiv=1;", paramList);
			if (customerDt.Rows.Count == 0)
			{
				return new QueryResponse<dynamic?>(false, ResponseType.NotFound, $"Die angegeben E-Mail-Adresse konnte leider nicht gefunden werden. Bitte versuchen Sie eine andere.");
			}
			person = new Models.Super.Person(customerDt.Rows[0].DBValue<int>("id", 0), customerDt.Rows[0].DBValue<string?>("Vorname"), customerDt.Rows[0].DBValue<string?>("Name"));
			// The last argument true marks this as a customer recovery token, and the mail address
			// is passed as its username.
			recoverToken = Helper.generateCustomerToken(person.id, mail, person.firstName, person.lastName, false, false, true);
		}
		else
		{
			person = new Models.Super.Person(dt.Rows[0].DBValue<int>("id", 0), dt.Rows[0].DBValue<string?>("Vorname"), dt.Rows[0].DBValue<string?>("Name"));
			// The eighth argument true marks a recovery token; username and device fields are left
			// empty because this token is only used for setting a password.
			recoverToken = await Helper.generateToken(person.id, person.firstName, person.lastName, "", "", "", false, true, false);
		}
		// A failed send is returned as the mail helper produced it.
		var sendResult = await this.mail.sendPasswordRecoveryMail(url, recoverToken,mail);
		if(!sendResult.Success){
			return sendResult;
		}

		return new QueryResponse<dynamic?>(ResponseType.OK,"");

	}

	/// <summary>
	/// Set a new password for an user, used in the password recovery process
	/// </summary>
	/// <param name="newPassword">The new password for the user.</param>
	/// <returns></returns>
	public async Task<QueryResponse<dynamic?>> recoverPassword(string newPassword)
	{
		// The token must carry the recovery claim as the string "true" and must not be in
		// invalidTokens.
		if (Helper.getIsPasswordRecoveryFromJWT() != "true" || invalidTokens.Find(it => it == Helper.getTokenString()) != null)
		{
			return new QueryResponse<dynamic?>(false, ResponseType.Unauthorized, "Der übergeben Token ist nicht gültig für das Zurücksetzen eines Passworts.");
		}
		string passwordMd5 = Helper.createMD5Hash(newPassword, true);
		List<SqlParameter> paramList = [new SqlParameter("@userid", Helper.getIdFromJWT()), new SqlParameter("@password", passwordMd5)];

		// The JWT role decides the target: customer recovery tokens update OnlineAccounts, all
		// others update mitarbeiter.
		if (Helper.userIsInRole("passwordRecoveryCustomer"))
		{
			if (!(await Sql.UpdateOrDelete("update OnlineAccounts set Passwort = @password where AnsprechpartnerID = @userid", paramList)))
			{
				return new QueryResponse<dynamic?>(false, ResponseType.ServerError, "Unbekannter Fehler beim setzen des Passworts im AFS-Ticketsytem");
			}
		}
		else
		{
			if (!(await Sql.UpdateOrDelete("update mitarbeiter set Passwort = @password where ID = @userid", paramList)))
			{
				return new QueryResponse<dynamic?>(false, ResponseType.ServerError, "Unbekannter Fehler beim setzen des Passworts im AFS-Ticketsytem");
			}
			if (hasManagerConnection)
			{
				// The manager database is matched on its Mitarbeiter column with the same id; if
				// this update fails, the ticket-database change made just before is not undone
				// here.
				if (!(await managerSQL!.UpdateOrDelete("update mitarbeiter set Passwort = @password where Mitarbeiter = @userid", paramList)))
				{
					return new QueryResponse<dynamic?>(false, ResponseType.ServerError, "Unbekannter Fehler beim setzen des Passworts im AFS-Manager");
				}
			}
		}
		// The token is recorded only after all updates succeed, so a failed attempt can be retried
		// with the same token.
		invalidTokens.Add(Helper.getTokenString());
		return new QueryResponse<dynamic?>(ResponseType.Created, "");
	}

	/// <summary>
	/// Handels login for customers and partners.
	/// </summary>
	/// <param name="loginData">the login-data usernane and password (Models.User.LoginRequest)</param>
	public async Task<QueryResponse<dynamic?>> loginCustomer(Models.User.LoginRequest loginData)
	{
		// With the feature inactive the response is the same as for wrong credentials.
		if (!license.isFeatureActive(Features.CustomerLogin))
		{
			return new QueryResponse<dynamic?>(false, ResponseType.NotFound, "Anmeldename oder Passwort falsch. Bitter versuchen Sie es erneut.");
		}
		List<SqlParameter> paramList =
		[
			new SqlParameter($"@username", loginData.username),
			new SqlParameter($"@password", Helper.createMD5Hash(loginData.password, true))
		];
		DataTable ds = await Sql.Select("SELECT oa.ID,oa.AnsprechpartnerID,a.Vorname,a.Name FROM OnlineAccounts oa JOIN ansprechpartner a on a.ID=oa.AnsprechpartnerID WHERE oa.Anmeldename=@username AND oa.Passwort=@password AND oa.Aktiv=1;", paramList);
		// Credentials are checked before the WithLogin setting, so the disabled message is only
		// shown to callers whose credentials matched.
		if (ds.Rows.Count == 1)
		{
			if(!CustomerLoginService.CustomerLoginSettings.WithLogin)
			{
				return new QueryResponse<dynamic?>(false, ResponseType.BadRequest, $"Der Betreiber der Seite hat die Anmeldung für Kunden deaktiviert. Bitte wenden Sie sich an den Betreiber der Seite.");
			}
			var dataRow = ds.Rows[0];
			// Tokens carry AnsprechpartnerID rather than the OnlineAccounts ID, which is what
			// renewToken and recoverPassword later query by.
			string accessToken = Helper.generateCustomerToken(dataRow.DBValue<int>("AnsprechpartnerID", 0), loginData.username, dataRow.DBValue<string?>("Vorname"), dataRow.DBValue<string?>("Name"), false, false, false);
			string renewToken = Helper.generateCustomerToken(ds.Rows[0].DBValue<int>("AnsprechpartnerID", 0), loginData.username, dataRow.DBValue<string?>("Vorname"), dataRow.DBValue<string?>("Name"), true, false, false);

			return new QueryResponse<dynamic?>(ResponseType.OK, new
			{
				saToken = accessToken,
				refreshToken = renewToken
			});
		}
		return new QueryResponse<dynamic?>(false, ResponseType.NotFound, $"Anmeldename oder Passwort falsch. Bitter versuchen Sie es erneut.");
	}

	/// <summary>
	/// Update username and password of a customer-account. It has to be a manual password recovery befor this method can be called.
	/// </summary>
	/// <param name="user">The new username and password (Models.User.LoginRequest)</param>
	public async Task<QueryResponse<dynamic?>> updateCustomerCredentials(Models.User.LoginRequest user)
	{
		// Only the used-token list is checked here; the account to change is taken from the id in
		// the caller's JWT.
		if (invalidTokens.Find(it => it == Helper.getTokenString()) != null)
		{
			return new QueryResponse<dynamic?>(false, ResponseType.Unauthorized, "Der übergeben Token ist nicht gültig für das Setzen eines Passworts.");
		}
		List<SqlParameter> paramList = [new SqlParameter($"@id", Helper.getIdFromJWT()),
			new SqlParameter($"@username", user.username),
			new SqlParameter($"@password", Helper.createMD5Hash(user.password, true))];

		// The update also sets Aktiv to 1, so an inactive account becomes active again, and it
		// applies to every OnlineAccounts row with that AnsprechpartnerID.
		if (!(await Sql.UpdateOrDelete("UPDATE OnlineAccounts set Anmeldename = @username, Passwort = @password, Aktiv = 1 where AnsprechpartnerID = @id", paramList)))
		{
			return new QueryResponse<dynamic?>(false, ResponseType.ServerError, "Beim Speichern der Daten ist leider ein Fehler aufgetreten. Bitte versuchen Sie es später noch einmal.");
		}
		// Recording the token after success means it cannot be used again to change these
		// credentials on this instance.
		invalidTokens.Add(Helper.getTokenString());
		return new QueryResponse<dynamic?>(ResponseType.OK, null);
	}
}
