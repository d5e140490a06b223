/*
 * Exposes mailbox, mail template and address lookups and sends ticket workstep mails through an
 * external mail library, recording each sent mail as new workstep content. The constructor sets
 * the external library's static ticket database connection type and connection string from app
 * settings, and the mailbox and sending paths read that static state afterwards. GetMailboxes,
 * GetMailTemplates and sendMail first require either a configured desktop path or standalone mode,
 * plus a non-empty connection string. Otherwise they return BadRequest. prepareMailSend calls
 * sendMail and creates workstep content only after a successful send.
 */
namespace Services;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Models;
using Models.Email;
using Models.Extentions;
using Models.Interfaces;

public class EmailManager
{
	public ISQL SQL { get; }
	public TicketManager TicketManager { get; }
	public Mail Mail { get; }
	public AppSettingsHelper AppSettingsHelper { get; }
	public Helper Helper { get; }
	/// <summary>
	/// Unlike the other dependencies, this one is created by the constructor rather than injected,
	/// and it has a setter so it can be replaced afterwards.
	/// </summary>
	public TelviMex.Mail.clPostfachManager MailboxManager { get; set; }
	public ILogger<EmailManager> Logger { get; }

	public EmailManager(ISQL sQL, TicketManager ticketManager, Mail mail, AppSettingsHelper appSettingsHelper, Helper helper, ILogger<EmailManager> logger)
	{
		Logger = logger;
		SQL = sQL;
		TicketManager = ticketManager;
		Mail = mail;
		AppSettingsHelper = appSettingsHelper;
		Helper = helper;
		MailboxManager = new();
		// Only the exact, case-sensitive value "MSSQL" selects SQL Server. Any other value selects
		// MySQL, including the default "MYSQL" and a lowercase "mssql".
		TelviMex.Basic.Daten.db.Ticket.ConnectionType = AppSettingsHelper.ReadAppSetting<string>("TicketsystemDBTypes", "MYSQL") == "MSSQL" ? TelviMex.Basic.Daten.Database.ConnectionTypes.MSSQL : TelviMex.Basic.Daten.Database.ConnectionTypes.MySQL;
		// This setting is read without a default, so it can be empty. The methods below test the
		// static value and answer BadRequest when it is empty, rather than failing inside the
		// library.
		TelviMex.Basic.Daten.db.Ticket.ConnectionString = AppSettingsHelper.ReadAppSetting<string>("ConnectionStrings:ticketsystem"); 
	}

	public QueryResponse<List<Mailbox>> GetMailboxes()
	{
		// BadRequest is returned only when the desktop path is empty and standalone mode is also
		// off. For example, standalone true with an empty path passes this check.
		if (string.IsNullOrEmpty(AppSettingsHelper.ReadAppSetting<string>("TicketsystemDesktopPath", "")) && !AppSettingsHelper.ReadAppSetting<bool>("Standalone:isStandalone", false))
		{
			return new QueryResponse<List<Mailbox>>(false, ResponseType.BadRequest, "Bitte geben Sie im Setup den Pfad zum Ticketsystem Desktop an.");
		}

		if (string.IsNullOrEmpty(TelviMex.Basic.Daten.db.Ticket.ConnectionString))
		{
			return new QueryResponse<List<Mailbox>>(false, ResponseType.BadRequest, "Bitte geben Sie in der Desktop-Variente die Verbindungsdaten zur Ticketsystem Datenbank an.");
		}

		// Accounts are fetched for the employee id taken from the caller's JWT. If that user has
		// no accounts, the result is an empty list with OK.
		var accounts = MailboxManager.GetAllAccounts(Helper.getIdFromJWT());
		var mailboxes = new List<Mailbox>();

		foreach (var account in accounts)
		{
			mailboxes.Add(new Mailbox { Id = account.ID, Description = account.Bezeichnung, TemplateId = account.StandardEmailvorlage });
		}

		return new QueryResponse<List<Mailbox>>(ResponseType.OK, mailboxes);
	}

    /// <summary>
    /// Templates are read through ISQL ordered by Nr, yet the same setup checks as the mailbox
    /// lookup guard this method.
    /// </summary>
    public async Task<QueryResponse<List<MailTemplate>>> GetMailTemplates()
	{

        if (string.IsNullOrEmpty(AppSettingsHelper.ReadAppSetting<string>("TicketsystemDesktopPath", "")) && !AppSettingsHelper.ReadAppSetting<bool>("Standalone:isStandalone", false))
        {
            return new QueryResponse<List<MailTemplate>>(false, ResponseType.BadRequest, "Bitte geben Sie im Setup den Pfad zum Ticketsystem Desktop an.");
        }

        if (string.IsNullOrEmpty(TelviMex.Basic.Daten.db.Ticket.ConnectionString))
        {
            return new QueryResponse<List<MailTemplate>>(false, ResponseType.BadRequest, "Bitte geben Sie in der Desktop-Variente die Verbindungsdaten zur Ticketsystem Datenbank an.");
        }

        var templateTable = await SQL.Select("select ID, Bezeichnung, Betreff from Mail_Vorlagen order by Nr asc", new List<System.Data.SqlClient.SqlParameter>());
		var templates = new List<Models.Email.MailTemplate>();

		foreach (System.Data.DataRow row in templateTable.Rows)
		{
			templates.Add(new Models.Email.MailTemplate
			{
				Id = row.DBValue<int>("ID"),
				Description = row.DBValue<string>("Bezeichnung"),
				Subject = row.DBValue<string>("Betreff")
			});
		}

		return new QueryResponse<List<MailTemplate>>(ResponseType.OK, templates);
    }

	/// <summary>
	/// No setup checks run here. When no template row has this id, the result is NotFound.
	/// Otherwise the stored HTML and workstepId go to the library's buildMailBody with flags false
	/// and true, and its string is returned unchanged.
	/// </summary>
	public async Task<QueryResponse<string>> GetTemplate(int id, int workstepId)
	{
		var templateTable = await SQL.Select("select InhaltHTML from Mail_Vorlagen where ID = @id",new List<System.Data.SqlClient.SqlParameter>() { new System.Data.SqlClient.SqlParameter("@id", id) });
		if(templateTable.Rows.Count == 0)
		{
			return new QueryResponse<string>(false, ResponseType.NotFound, "Die angegebene Vorlage wurde nicht gefunden.");
        }

		var ticket = new TelviMex.Mail.clTicketzuMail();
		var replacedHtml = ticket.buildMailBody(workstepId, templateTable.Rows[0].DBValue<string>("InhaltHTML"), false, true);

		return new QueryResponse<string>(ResponseType.OK, replacedHtml);
	}

    /// <summary>
    /// Searches employees, contacts and addresses in that order, each capped at 5 rows, so at most
    /// 15 entries come back. Duplicates across tables are kept. The search text is wrapped in % so
    /// it matches anywhere; for example "mey" becomes "%mey%". An empty search becomes "%%", which
    /// matches every row with a non-empty address.
    /// </summary>
    public async Task<QueryResponse<List<UserMailAdress>>> getUserMailAdresses(string searchText)
    {
        var offset = 0;

        var parameters = new List<System.Data.SqlClient.SqlParameter>()
        {
            new System.Data.SqlClient.SqlParameter("@searchText", "%" + searchText + "%"),
            new System.Data.SqlClient.SqlParameter("@limit", 5),
            new System.Data.SqlClient.SqlParameter("@offset", offset)
        };

        // All three queries share the same parameter list. Each query matches either the mail
        // column or "first last" built with CONCAT, skips rows whose mail is null or empty, and
        // pages with OFFSET/FETCH at offset 0.
        var userMailAdresses = new List<UserMailAdress>();

        //mitarbeiter
        var mitarbeiterTable = await SQL.Select("Select ID, Vorname, Name, E_Mail from mitarbeiter where (E_Mail like @searchText or CONCAT(Vorname, ' ', Name) like @searchText) and COALESCE(E_Mail, '') <> '' order by E_Mail OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY", parameters);
		foreach(System.Data.DataRow row in mitarbeiterTable.Rows)
		{
			userMailAdresses.Add(new UserMailAdress
			{
				id = row.DBValue<int>("ID"),
				firstName = row.DBValue<string>("Vorname"),
				lastName = row.DBValue<string>("Name"),
				Email = row.DBValue<string>("E_Mail")
			});
		}

        //ansprechpartner
        var ansprechpartnerTable = await SQL.Select("Select ID, Vorname, Name, EMail from ansprechpartner where (EMail like @searchText or CONCAT(Vorname, ' ', Name) like @searchText) and COALESCE(EMail, '') <> '' order by EMail OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY", parameters);
        // The contacts and addresses tables name their mail column EMail rather than E_Mail, hence
        // the different column in both the query and the mapping.
        foreach (System.Data.DataRow row in ansprechpartnerTable.Rows)
        {
            userMailAdresses.Add(new UserMailAdress
            {
                id = row.DBValue<int>("ID"),
                firstName = row.DBValue<string>("Vorname"),
                lastName = row.DBValue<string>("Name"),
                Email = row.DBValue<string>("EMail")
            });
        }

        //adressen
        var adressenTable = await SQL.Select("Select ID, Vorname, Name, EMail from adressen where (EMail like @searchText or CONCAT(Vorname, ' ', Name) like @searchText)  and COALESCE(EMail, '') <> '' order by EMail OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY", parameters);
        foreach (System.Data.DataRow row in adressenTable.Rows)
        {
            userMailAdresses.Add(new UserMailAdress
            {
                id = row.DBValue<int>("ID"),
                firstName = row.DBValue<string>("Vorname"),
                lastName = row.DBValue<string>("Name"),
                Email = row.DBValue<string>("EMail")
            });
        }

        return new QueryResponse<List<UserMailAdress>>(ResponseType.OK, userMailAdresses);
    }

	/// <summary>
	/// On failure the response type and message from sendMail are passed through unchanged. On
	/// success the sending mailbox's Emailadresse is handed to GetWorkstepContent, and the result
	/// of createNewWorkstepContent is returned as is.
	/// </summary>
	public async Task<QueryResponse<WorkstepContent>> prepareMailSend(SendingWorkstepMail email)
	{
		var mailSend = await sendMail(email);
		if(!mailSend.Success)
		{
			return new QueryResponse<WorkstepContent>(false, mailSend.ResponseType, mailSend.Message);
		}

		return await TicketManager.createNewWorkstepContent(email.GetWorkstepContent(mailSend.Data.Emailadresse));
    }

	/// <summary>
	/// Runs the setup checks, resolves the mailbox, collects attachment paths, builds the library
	/// mail object and sends it. On success the response carries the mailbox so the caller can read
	/// its address.
	/// </summary>
	private async Task<QueryResponse<TelviMex.Mail.cl_Mail_Postfach>> sendMail(SendingWorkstepMail email)
	{
        if (string.IsNullOrEmpty(AppSettingsHelper.ReadAppSetting<string>("TicketsystemDesktopPath", "")) && !AppSettingsHelper.ReadAppSetting<bool>("Standalone:isStandalone", false))
        {
            return new QueryResponse<TelviMex.Mail.cl_Mail_Postfach>(false, ResponseType.BadRequest, "Bitte geben Sie im Setup den Pfad zum Ticketsystem Desktop an.");
        }

        if (string.IsNullOrEmpty(TelviMex.Basic.Daten.db.Ticket.ConnectionString))
        {
            return new QueryResponse<TelviMex.Mail.cl_Mail_Postfach>(false, ResponseType.BadRequest, "Bitte geben Sie in der Desktop-Variente die Verbindungsdaten zur Ticketsystem Datenbank an.");
        }

        // An unknown MailboxId yields null here and ends in NotFound before any attachment lookup.
        var mailbox = MailboxManager.GetPostfach(email.MailboxId);
		if(mailbox is null)
		{
			return new QueryResponse<TelviMex.Mail.cl_Mail_Postfach>(false, ResponseType.NotFound, $"Das angegebene Postfach wurde nicht gefunden.");
        }

        var filePaths = new List<string>();
        // The ids are joined into the IN list, so ids 3 and 7 give "in (3,7)". Only rows typed
        // 'Datei' count, which excludes article rows. Ids with no matching row are simply missing
        // from the attachments.
        if (email.FileIds.Count > 0)
        {
            var ids = string.Join(",", email.FileIds);
			var filesTable = await SQL.Select($"select Identifikation from ticket_anhaenge where Bezeichnung = 'Datei' and ID in (" + ids + ")", new List<System.Data.SqlClient.SqlParameter>());

			foreach(System.Data.DataRow row in filesTable.Rows)
			{
				filePaths.Add(row.DBValue<string>("Identifikation"));
			}
        }

        // Each recipient list is joined with ";", so To ["a@x", "b@y"] becomes "a@x;b@y" and an
        // empty list becomes "". The sender employee comes from the JWT, and HatAnhaenge is true
        // only when at least one path was found.
        var mailToSend = new TelviMex.Mail.cl_SYRINEXMail_Inhalt
		{
			Empfaenger = string.Join(";", email.To),
			CC = string.Join(";", email.Cc),
			BCC = string.Join(";", email.Bcc),
			Bezeichnung = email.Subject,
			MitarbeiterID = Helper.getIdFromJWT(),
			HTMLInhalt = email.Html,
			PlainText = email.PlainText,
			Anhaenge = filePaths.ToArray(),
			HatAnhaenge = filePaths.Count > 0
		};

		var clAFSMail = new TelviMex.Mail.clSYRINEXMail();
		try
		{
			// Success is recognised only when the returned string is exactly "Gesendet". Any other
			// string becomes the ServerError message.
			var result = clAFSMail.SendMail(mailbox, mailToSend);
			if (result == "Gesendet")
			{
				return new QueryResponse<TelviMex.Mail.cl_Mail_Postfach>(ResponseType.OK, mailbox);
			}

			return new QueryResponse<TelviMex.Mail.cl_Mail_Postfach>(false, ResponseType.ServerError, result);
		}
		catch (Exception ex)
		{
			// Exceptions from sending are logged and their message is returned as ServerError, so
			// none propagate to the caller.
			Logger.LogError(ex, ex.Message);
			return new QueryResponse<TelviMex.Mail.cl_Mail_Postfach>(false, ResponseType.ServerError, ex.Message);
		}
	}
}
