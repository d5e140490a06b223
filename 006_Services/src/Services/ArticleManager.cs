/*
 * Searches articles in a separate manager database and moves article quantities from a ticket
 * attachment onto a workstep. The constructor builds the manager connection only when
 * ManagerDBTypes is set, decrypting the connection string through AppSettingsHelper when Encrypted
 * is true. getAllArticles answers Conflict without that connection. setArticlesToCalculate uses
 * the main Sql connection: it checks the attachment row, has Files add the article, then lowers or
 * deletes that row.
 */
using System.Data;
using System.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Models;
using Models.Article;
using Models.Extentions;
using Models.Interfaces;

namespace Services
{
    public class ArticleManager
    {
        public ISQL Sql { get; }
        public IConfiguration Configuration { get; }
        public Files Files { get; }
        private ISQL managerSQL { get; }

        /// <summary>
        /// Taken from TicketsystemDBTypes, not ManagerDBTypes, because it describes rows read
        /// through Sql; it stays false after the early return.
        /// </summary>
        private bool isMSSQL;
        private bool hasManagerConnection;

        public AppSettingsHelper AppSettingsHelper { get; set; }

        public ArticleManager(ISQL sql, IConfiguration configuration, Files files, IServiceProvider serviceProvider, AppSettingsHelper appSettingsHelper)
        {
            AppSettingsHelper = appSettingsHelper;

            Sql = sql;
            Configuration = configuration;
            Files = files;
            string? managerDBTypes = Configuration.GetSection("ManagerDBTypes").Value;
            // Returning here leaves managerSQL null and hasManagerConnection false.
            if (managerDBTypes == "" || managerDBTypes == null) return;
            isMSSQL = Configuration.GetSection("TicketsystemDBTypes").Value == "MSSQL";
            var connectionString = AppSettingsHelper.ReadAppSetting<string?>("ConnectionStrings:manager", null);

            bool encrypted = AppSettingsHelper.ReadAppSetting<bool>("Encrypted", false);

            if (encrypted)
            {
                // A failed decryption yields null, which is passed on as the connection string.
                connectionString = AppSettingsHelper.GetDecryptedAppSetting(connectionString);
            }

            hasManagerConnection = true;
            // Any value other than "MYSQL" selects MSSQL.
            managerSQL = managerDBTypes == "MYSQL" ? new MYSQL(connectionString, serviceProvider) : new MSSQL(connectionString, serviceProvider);
        }

        public async Task<QueryResponse<ArticleBase[]>> getAllArticles(string searchText, int limit = 0, int offset = 0)
        {
            // A limit of zero or below becomes 20; "abc" becomes "%abc%" for a substring match;
            // the mandant falls back to 1.
            List<SqlParameter> parameter = new()
            {
                new SqlParameter("@limit", limit > 0 ? limit : 20),
                new SqlParameter("@offset", offset),
                new SqlParameter("@searchText", "%" + searchText + "%"),
                new SqlParameter("@mandant", AppSettingsHelper.ReadAppSetting<int>("ManagerMandant", 1)),
            };

            var query = "select Artikel, Artikelnummer, EANNummer, Bezeichnung, VK1, VK2 from Artikel where (art = 0 or art = 10) and (Bezeichnung like @searchText or EANNummer like @searchText or Artikelnummer like @searchText) and Mandant = @mandant order by Bezeichnung asc OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY";

            // Only managerSQL depends on this check; the parameters built above are unused when it
            // fails.
            if (!hasManagerConnection)
            {
                return new QueryResponse<ArticleBase[]>(false, ResponseType.Conflict, "Es wurde leider keine SYRINEX-Manager-Anbindung gefunden. Bitte konfigurieren Sie den Server.");
            }

            List<ArticleBase> articleList = new();
            var res = await managerSQL.Select(query, parameter);
            foreach (DataRow data in res.Rows)
            {
                articleList.Add(new ArticleBase
                {
                    Id = data.DBValue("Artikel", 0),
                    Number = data.DBValue<string?>("Artikelnummer"),
                    Description = data.DBValue<string?>("Bezeichnung"),
                    EAN = data.DBValue<string?>("EANNummer"),
                    Vk1 = data.DBValue("VK1", 0.0),
                    Vk2 = data.DBValue("VK2", 0.0),
                });
            }

            return new QueryResponse<ArticleBase[]>(ResponseType.OK, articleList.ToArray());
        }

        /// <summary>
        /// Adds the article to the workstep through Files and then takes article.Quantity off the
        /// ticket attachment row, so a failed add leaves the attachment as it was.
        /// </summary>
        public async Task<QueryResponse<int>> setArticlesToCalculate(ArticleBase article, int ticketId, int workstepId)
        {
            // IdInWorkstep is the Ticket_Anhaenge row id; the list is reused for the update or
            // delete.
            List<SqlParameter> paramList = new()
            {
                new SqlParameter("@tid", article.IdInWorkstep)
            };
            var checkQuery = "select ID, Anzahl, Berechnen from Ticket_Anhaenge where id = @tid";
            var dtCheck = await Sql.Select(checkQuery, paramList);
            if (dtCheck.Rows.Count == 0)
            {
                return new QueryResponse<int>(false, ResponseType.NotFound, "Der angegebene Artikel konnt leider nicht gefunden werden. Bitte geben Sie einen anderen anderen Artikel an");
            }
            // Berechnen is read through the two-type DBValue overload, flagged by !isMSSQL, and
            // counts as true only when it equals 1.
            var attach = new ArticleBase()
            {
                Id = dtCheck.Rows[0].DBValue("ID", 0),
                Quantity = dtCheck.Rows[0].DBValue("Anzahl", 0.0),
                ToCalculate = dtCheck.Rows[0].DBValue<int, short>("Berechnen", !isMSSQL, 0) == 1
            };

            // With 5 stored, a request for 6 stops here, 3 updates the row to 2, and 5 deletes it.
            if (attach.Quantity < article.Quantity)
            {
                return new QueryResponse<int>(false, ResponseType.BadRequest, "Die übergebene Anzahl ist hörer als der tatsächliche Anzahl in der Datenbank. Bitte geben Sie eine kleinere Anzahl ein.");
            }

            // Runs before the attachment row is changed, so nothing is taken off when this fails.
            var response = await Files.addArticle(article, ticketId, workstepId);

            if (!response.Success)
            {
                return new QueryResponse<int>(false, ResponseType.ServerError, response.Message);
            }

            var saveSuccess = false;
            // The delete query ignores @quantity; only the update uses it.
            paramList.Add(new SqlParameter("@quantity", attach.Quantity - article.Quantity));

            if (attach.Quantity - article.Quantity == 0)
            {
                var deleteQuery = "DELETE from Ticket_Anhaenge where id = @tid";
                saveSuccess = await Sql.UpdateOrDelete(deleteQuery, paramList);
            }
            else
            {
                var updateQuery = "update Ticket_Anhaenge set Anzahl = @quantity where id = @tid";
                saveSuccess = await Sql.UpdateOrDelete(updateQuery, paramList);
            }

            // Files has already added the article by now, so a false here leaves that addition
            // with the attachment unchanged.
            if (!saveSuccess)
            {
                return new QueryResponse<int>(false, ResponseType.ServerError, "Beim Speichern der neuen Daten ist leider ein Fehler aufgetreten. Bitte versuchen Sie es erneut");
            }

            // Data is whatever Files.addArticle returned.
            return new QueryResponse<int>(ResponseType.Created, response.Data);
        }
    }
}
