/*
 * Stores, deletes and serves ticket attachments on disk, together with their rows in
 * Ticket_Anhaenge, and adds article rows to the same table. It also renders HTML ticket reports to
 * PDF with a headless browser. The attachment root comes from the external library's public
 * settings, and replacePathByAppsettings maps paths through an optional old/new prefix swap before
 * disk access. saveFile and createTicketReportOnWeb write into a per-ticket folder under that root
 * and reject names that resolve outside it or already exist. Each then inserts a row via
 * addFileToDatabase and updates the ticket's last-update time. Rows keep the unreplaced path, so
 * the swap is applied again on delete and download.
 */
namespace Services;
using System.Data.SqlClient;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.SignalR;
using Microsoft.AspNetCore.WebUtilities;
using Microsoft.Net.Http.Headers;
using Models;
using Models.Article;
using Models.Interfaces;

public class Files
{
    public AppSettingsHelper AppSettingsHelper { get; }
    public ISQL Sql { get; }
    public TicketSaveManager TicketSaveManager { get; }

    public Files(AppSettingsHelper appSettingsHelper, ISQL sql, TicketSaveManager ticketSaveManager)
	{
        AppSettingsHelper = appSettingsHelper;
        Sql = sql;
        TicketSaveManager = ticketSaveManager;
    }

	/// <summary>
	/// Only the first multipart section is read. Its file name arrives Base64-encoded UTF-8 in the
	/// content disposition. The ticketid and workstepId query values go through int.Parse, which
	/// throws when either is missing or not a number.
	/// </summary>
	public async Task<QueryResponse<int>> saveFile(HttpContext httpContext)
	{
        var reader = new MultipartReader(GetBoundary(httpContext.Request.ContentType), httpContext.Request.Body);
        var section = await reader.ReadNextSectionAsync();
        if(section is null)
		{
			return new QueryResponse<int>(false, ResponseType.BadRequest, "Es wurde keine Datei übergeben.");
        }

        var contentDisposition = section.ContentDisposition;
        
        var base64FileName = GetFileName(contentDisposition); 
        var ticketId = int.Parse(httpContext.Request.Query["ticketid"]);
        var workstepId = int.Parse(httpContext.Request.Query["workstepId"]);

        // Get filename from content disposition header
        var fileName = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(base64FileName)); 

        // The upload is streamed in 8 KiB chunks, so the whole file is never held in memory.
        byte[] buffer = new byte[8 * 1024];
        var read = 0;

        var settingsPath = replacePathByAppsettings(TelviMex.Basic.PublicSettings.Instance.AnhaengePfad.Pfad);
        if (!Directory.Exists(settingsPath))
        {
            return new QueryResponse<int>(false, ResponseType.ServerError, "Falscher oder kein Pfad zur AFS-Ticketsystem-Desktopversion hinterlegt. Bitte wenden Sie sich an Ihren Systemadministrator. Pfad: " + settingsPath);
        }

        var ticketPath = Path.Combine(settingsPath, ticketId.ToString());

        // The check rejects names that climb out of the ticket folder. For ticket 12,
        // "..\13\x.pdf" resolves under folder 13 and gets BadRequest.
        if (!IsInsideFolder(ticketPath, Path.Combine(ticketPath, fileName)))
        {
            return new QueryResponse<int>(false, ResponseType.BadRequest, "Ungültiger Dateiname.");
        }

        // Existing files are never overwritten; a name that is already taken in the ticket folder
        // gets Conflict.
        if(System.IO.File.Exists(Path.Combine(ticketPath, fileName)))
		{
			return new QueryResponse<int>(false, ResponseType.Conflict, $"Die hochgeladene Datei existiert bereits ");
        }

        // The ticket folder may not exist yet; CreateDirectory does nothing when it already does.
        Directory.CreateDirectory(ticketPath);

        // The loop runs until ReadAsync returns 0, and that last pass writes zero bytes. The file
        // does not exist at this point, so Append simply creates it.
        using (var stream = new FileStream(Path.Combine(ticketPath, fileName), FileMode.Append))
        {
            do
            {
                read = await section.Body.ReadAsync(buffer, 0, buffer.Length);
                stream.Write(buffer, 0, read);
            }
            while (read > 0);
        }

        // Only -1 counts as a failed insert here. The file written above stays on disk in that
        // case.
        var insertedId = await addFileToDatabase(ticketId, workstepId, fileName);
		if(insertedId == -1)
		{
            return new QueryResponse<int>(false, ResponseType.ServerError, "Beim Speichern der Datei ist ein Fehler aufgetreten. Bitte versuchen Sie es erneut.");
        }

        await TicketSaveManager.UpdateLastUpdate(ticketId);

        return new QueryResponse<int>(ResponseType.Created, insertedId);
    }

    /// <summary>
    /// Example: "multipart/form-data; boundary=\"xyz\"" splits on spaces, the "boundary=" entry
    /// yields "\"xyz\"", and the quotes are stripped to xyz. First throws when no entry starts with
    /// "boundary=".
    /// </summary>
    private string GetBoundary(string contentType)
    {
        // Get boundary from content type header
        var boundary = contentType.Split(' ').Where(entry => entry.StartsWith("boundary=")).First().Substring("boundary=".Length);

        // Remove " character
        if (boundary.Length >= 2 && boundary[0] == '"' &&  boundary[boundary.Length -1] == '"')
        {
            boundary = boundary.Substring(1, boundary.Length - 2);
        }

        return boundary;
    }

    private static bool IsInsideFolder(string folder, string filePath)
    {
        // The trailing separator keeps a sibling such as folder 123 from counting as inside folder
        // 12. The comparison is ordinal, so it is case-sensitive.
        var fullFolder = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
        var fullFile = Path.GetFullPath(filePath);
        return fullFile.StartsWith(fullFolder, StringComparison.Ordinal);
    }

    /// <summary>
    /// Example: "form-data; name=\"file\"; filename=\"xyz\"" yields xyz. SingleOrDefault throws
    /// when more than one part contains "filename=". When none does, the following Split runs on
    /// null and throws.
    /// </summary>
    private string GetFileName(string contentDisposition)
    {
        // Take the value after "filename=" and remove " characters
        return contentDisposition.Split(';').SingleOrDefault(part => part.Contains("filename=")).Split("filename=").Last().Trim('"');
    }

	/// <summary>
	/// Shared by files and articles. For "Datei", Identifikation holds the full path; for other
	/// types it holds the article id as text. Beschreibung holds the file name or the article
	/// description. Anzahl and Berechnen are set only for "Artikel" and are DB null otherwise. The
	/// Sql.Insert result is returned unchanged, and callers judge success.
	/// </summary>
	private async Task<int> addFileToDatabase(int ticketId, int workstepId, string fileName, string type = "Datei", double quantity = 1, bool toCalculate = false, int articleId = 0)
	{
        var paramList = new List<SqlParameter>();
        paramList.Add(new SqlParameter("@ticketId", ticketId));
        paramList.Add(new SqlParameter("@workstepId", workstepId));
        paramList.Add(new SqlParameter("@filename", fileName));
        paramList.Add(new SqlParameter("@type", type));
        var path = TelviMex.Basic.PublicSettings.Instance.AnhaengePfad.Pfad;
        // The root is used here without the replacement. With root X:\att, ticket 12 and a.pdf,
        // the stored value is X:\att\12\a.pdf.
        paramList.Add(new SqlParameter("@path", type == "Datei" ? Path.Combine(path, ticketId.ToString(), fileName) : articleId.ToString()));
        paramList.Add(new SqlParameter("@date", DateTime.Now));        
        paramList.Add(new SqlParameter("@quantity", type == "Artikel" ? quantity : DBNull.Value));
        paramList.Add(new SqlParameter("@toCalculate", type == "Artikel" ? toCalculate : DBNull.Value));

        var sql = "insert into Ticket_Anhaenge(";
        sql += "Ticket_ID, Tickets_ID, Bezeichnung, Identifikation, Beschreibung, Datum, Anzahl, Berechnen)";
        sql += " values(@ticketId, @workstepId, @type ,@path, @filename, @date, @quantity, @toCalculate)";

        return await Sql.Insert(sql, paramList);
        
	}

	/// <summary>
	/// Separate parameter lists are built for the select and the delete. The row is removed first
	/// and the file second, so a failed delete leaves the file untouched. A file missing from disk
	/// is silently skipped.
	/// </summary>
	public async Task<QueryResponse<object>> deleteAttachment(int id)
	{
        var paramList = new List<SqlParameter>();
        paramList.Add(new SqlParameter("@id", id));

        var selectParamList = new List<SqlParameter>();
        selectParamList.Add(new SqlParameter("@id", id));

		var sql = "select Identifikation from Ticket_Anhaenge where id = @id";
        var filetable = await Sql.Select(sql, selectParamList);

		if(filetable.Rows.Count == 0)
		{
			return new QueryResponse<object>(false, ResponseType.NotFound, "Die ausgewählte Datei konnte nicht gefunden werden");
        }

		var path = (string) filetable.Rows[0]["Identifikation"];

		sql = "Delete from Ticket_Anhaenge where id = @id";
		var ok = await Sql.UpdateOrDelete(sql, paramList);
		if(!ok)
		{
			return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Löschen der Datei ist leider ein Fehler aufgetreten. Bitter versuchen Sie es erneut.");
        }

		// The file lies under the replaced path; an empty path names no file, as before.
		var filePath = path == "" ? path : replacePathByAppsettings(path);
		if(System.IO.File.Exists(filePath))
		{
			System.IO.File.Delete(filePath);
		}

		return new QueryResponse<object>(ResponseType.OK, "");
	}

	/// <summary>
	/// Returns a single entry that maps the stored Beschreibung (the file name) to an open stream
	/// of the replaced path.
	/// </summary>
	public async Task<QueryResponse<Dictionary<string, FileStream>>> downloadFile(int id)
	{
        var paramList = new List<SqlParameter>();
        paramList.Add(new SqlParameter("@id", id));

        var sql = "Select Identifikation, Beschreibung from Ticket_Anhaenge where id = @id";
        var fileTable = await Sql.Select(sql, paramList);

		if(fileTable.Rows.Count == 0)
		{
			return new QueryResponse<Dictionary<string, FileStream>>( false, ResponseType.NotFound, "Datei konnte nicht gefunden werden (Datenbank)");
        }

		var path = replacePathByAppsettings((string)fileTable.Rows[0]["Identifikation"]);
		var beschreibung = (string)fileTable.Rows[0]["Beschreibung"];

		if (!System.IO.File.Exists(path))
		{
			return new QueryResponse<Dictionary<string, FileStream>>(false, ResponseType.NotFound, "Datei konnte nicht gefunden werden (" + path + ")");
        }

		// The stream is not disposed here; the caller that receives the dictionary owns it and
		// must close it.
		FileStream stream = new FileStream(path, FileMode.Open);
        Dictionary<string, FileStream> dictionary = new Dictionary<string, FileStream>();


		dictionary.Add(beschreibung, stream);
		return new QueryResponse<Dictionary<string, FileStream>>(ResponseType.OK, dictionary );
	}

	public async Task<QueryResponse<int>> addArticle(ArticleBase article, int ticketId, int workstepId)
	{
		var itemId = await addFileToDatabase(ticketId, workstepId, article.Description, "Artikel", article.Quantity, article.ToCalculate, article.Id);
		// Any id of zero or below counts as failure here, stricter than the -1 check used for
		// uploads.
		if(itemId <= 0)
		{
			return new QueryResponse<int>(false, ResponseType.ServerError, "Beim Hinzufügen des Artikels ist leider ein Fehler aufgetreten. Bitte versuchen Sie es erneut.");
        }

        return new QueryResponse<int>(ResponseType.Created, itemId);
    }

	/// <summary>
	/// Throws when the path is empty, because every caller needs a usable root or stored path. The
	/// swap happens only when both settings are non-empty and replaces every ordinal match. For
	/// example, OldPath "D:\Data", NewPath "/mnt/data" and "D:\Data\12\a.pdf" give
	/// "/mnt/data\12\a.pdf"; the remaining separators are not converted.
	/// </summary>
	private string replacePathByAppsettings(string path)
	{
        if(string.IsNullOrEmpty(path))
        {
			throw new Exception("Anhängepfad ist leer. Eventuelle Urlsache: settings.dat konnte nicht aus \"" + AppSettingsHelper.ReadAppSetting<string>("TicketsystemDesktopPath", "") + "\\Einstellungen\" geladen werden.");
        }

        // Ersetzt gucken, ob überhaupt was eingetragen ist
        var oldPath = AppSettingsHelper.ReadAppSetting<string>("FilePathReplace:OldPath", "");
        var newPath = AppSettingsHelper.ReadAppSetting<string>("FilePathReplace:NewPath", "");
        if (oldPath != "" && newPath != "")
        {
            path = path.Replace(oldPath, newPath);
        }

        return path;
    }
    public async Task<QueryResponse<int>> createTicketReportOnWeb(TicketReportRequest report)
    {
        var path = replacePathByAppsettings(TelviMex.Basic.PublicSettings.Instance.AnhaengePfad.Pfad);
        var ticketPath = "";

        ticketPath = Path.Combine(path, report.ticketId.ToString());
        // Null or empty names are rejected along with names that resolve outside the ticket
        // folder, before any folder is created.
        if (string.IsNullOrEmpty(report.FileName) || !IsInsideFolder(ticketPath, Path.Combine(ticketPath, report.FileName)))
        {
            return new QueryResponse<int>(false, ResponseType.BadRequest, "Ungültiger Dateiname.");
        }

        if (!Directory.Exists(ticketPath))
        {
            Directory.CreateDirectory(ticketPath);
        }

        var filePath = Path.Combine(ticketPath, report.FileName);
       

        // As with uploads, an existing report file is not overwritten and gets Conflict.
        if (System.IO.File.Exists(filePath))
        {
            return new QueryResponse<int>(false, ResponseType.Conflict, $"Die hochgeladene Datei existiert bereits ");
        }

        // A browser installed on the machine (Browser:ExecutablePath) is used as it is; without
        // one, a browser is downloaded before launching.
        string browserPath = AppSettingsHelper.ReadAppSetting<string>("Browser:ExecutablePath", "");
        if (string.IsNullOrEmpty(browserPath))
        {
            await new PuppeteerSharp.BrowserFetcher().DownloadAsync();
        }

        // Browser:Args is split on spaces with empty entries dropped, so "--a  --b" gives two
        // arguments. A null ExecutablePath lets the library use the downloaded browser. Browser
        // and page are disposed asynchronously once the PDF is written.
        await using (var browser = await PuppeteerSharp.Puppeteer.LaunchAsync(new PuppeteerSharp.LaunchOptions { Headless = true, ExecutablePath = string.IsNullOrEmpty(browserPath) ? null : browserPath, Args = AppSettingsHelper.ReadAppSetting<string>("Browser:Args", "").Split(' ', StringSplitOptions.RemoveEmptyEntries) }))
        await using (var page = await browser.NewPageAsync())
        {
            await page.SetContentAsync(report.Html);
            // Wait until all images and fonts have loaded

            await page.EvaluateExpressionHandleAsync("document.fonts.ready");
            await page.GetContentAsync();

            // The paper is 8.2 by 11.6 inches with backgrounds printed, a 1.05 scale and 25px
            // margins on every side. The PDF goes straight to filePath.
            await page.PdfAsync(filePath, new PuppeteerSharp.PdfOptions() { 
                PrintBackground = true, 
                Scale = (decimal)1.05,
                Format = new PuppeteerSharp.Media.PaperFormat((decimal)8.2, (decimal)11.6),
                MarginOptions = new PuppeteerSharp.Media.MarginOptions() { 
                    Top = "25px",
                    Bottom = "25px",
                    Left = "25px",
                    Right = "25px",
                }
            });
        }

        // The row stores the report under the "Datei" type like an upload, so delete and download
        // handle it the same way.
        var insertedId = await addFileToDatabase(report.ticketId, report.workstepId, report.FileName);
        if (insertedId == -1)
        {
            return new QueryResponse<int>(false, ResponseType.ServerError, "Beim Speichern der Datei ist ein Fehler aufgetreten. Bitte versuchen Sie es erneut.");
        }

        await TicketSaveManager.UpdateLastUpdate(report.ticketId);

        return new QueryResponse<int>(ResponseType.Created, insertedId);
    }
}
