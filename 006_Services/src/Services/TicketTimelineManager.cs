/*
 * Loads one employee's time entries for a single day, adding the names of their ticket and
 * workstep, and returns them as timeline items. The constructor picks the SQL dialect once, and
 * getTimeItems builds its date filter from that choice.
 */
using Microsoft.Extensions.Configuration;
using Models;
using Models.Extentions;
using Models.Interfaces;
using System.Data;

namespace Services
{
    public class TicketTimelineManager
    {
        private readonly AppSettingsHelper appSettingsHelper;
        public ISQL SQL { get; }
        private readonly bool isMSSQL;
        public TicketTimelineManager(ISQL sQL, AppSettingsHelper appSettingsHelper)
        {
            this.SQL = sQL;
            this.appSettingsHelper = appSettingsHelper;
            // Any setting value other than exactly "MSSQL", including the default "MYSQL", selects
            // the MySQL Date() form below.
            isMSSQL = this.appSettingsHelper.ReadAppSetting("TicketsystemDBTypes", "MYSQL") == "MSSQL";
        }

        public async Task<QueryResponse<List<TicketTimelineItem>>> getTimeItems(int userId, string date)
        {
            List<TicketTimelineItem> items = new List<TicketTimelineItem>();
            // Left joins keep a time entry even when its ticket or workstep row is missing.
            // Datum_von is cut to its date so that entries at any time of day match @date.
            string sqlString = "SELECT tz.ID, tz.Ticket_ID, tz.Tickets_ID, tz.Datum_von, tz.Datum_bis, tz.Notiz, t.Bezeichnung as TicketBezeichnung, ts.Bezeichnung as WorkstepBezeichnung FROM ticket_zeiten tz left join ticket t on t.ID = tz.Ticket_ID left join tickets ts on ts.ID = tz.Tickets_ID WHERE tz.mitarbeiter = @user AND " + (isMSSQL ? "Cast(tz.Datum_von as date)" : "Date(tz.Datum_von)") + " = @date";
            DataTable items_db = await SQL.Select(sqlString, new List<System.Data.SqlClient.SqlParameter>() { new System.Data.SqlClient.SqlParameter("@user", userId), new System.Data.SqlClient.SqlParameter("@date", date) });
            foreach (DataRow row in items_db.Rows)
            {
                // The second argument of each DBValue call is that column's fallback, so missing
                // values become 0, DateTime.MinValue or null.
                items.Add(new TicketTimelineItem() { Id = row.DBValue("ID", 0), TicketId = row.DBValue("Ticket_ID", 0), WorkstepId = row.DBValue("Tickets_ID", 0), DateFrom = row.DBValue("Datum_von", default(DateTime)), DateTo = row.DBValue("Datum_bis", default(DateTime)), Note = row.DBValue("Notiz", (string)null), TicketDescription = row.DBValue("TicketBezeichnung", (string)null), WorkstepDescription = row.DBValue("WorkstepBezeichnung", (string)null) });
            }
            // No matching rows still gives OK, with an empty list.
            return new QueryResponse<List<TicketTimelineItem>>(ResponseType.OK, items);
        }
    }
}
