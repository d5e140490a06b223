/*
 * Builds the data for a ticket board: one column per ticket status, each holding up to ten visible
 * tickets filtered by date, tags, users, search text and editor role, plus a ticket count per
 * status. getBoards loads the statuses and counts tickets per status. It then runs one query per
 * status, collects the returned ticket IDs and makes three batch queries for employees, tasks and
 * tags, whose rows are matched back to each ticket in memory. getTicketsWithOffset pages further
 * through a single status with the same filters. The SQL text differs between MSSQL and another
 * dialect, chosen once in the constructor from configuration.
 */
using Models;
using static Models.Extentions.DBValueExtention;
using Models.Interfaces;
using Microsoft.Extensions.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Text.RegularExpressions;

namespace Services
{
    public class BoardManager
    {
        public ISQL Sql { get; set; }
        public TicketEditInfoManager TicketEditInfoManager { get; set; }
        public IConfiguration Configuration { get; }
        /// <summary>
        /// Switches SQL syntax (top vs limit, charindex vs boolean ordering) and how some columns
        /// are read. When it is false, counts and sort values use the two-type DBValue read, and
        /// task completion is read as a short.
        /// </summary>
        public bool isMSSQL { get; set; }
        public TicketSaveManager TicketSaveManager { get; }
        readonly Helper helper;

        public BoardManager(ISQL sql, TicketEditInfoManager ticketEditInfoManager, IConfiguration configuration, Helper helper, TicketSaveManager ticketSaveManager)
        {
			this.TicketSaveManager = ticketSaveManager;
			this.helper = helper;
            this.Configuration = configuration;
            this.TicketEditInfoManager = ticketEditInfoManager;
            Sql = sql;            
            // Any value other than exactly "MSSQL", including a missing section, selects the
            // non-MSSQL dialect.
            this.isMSSQL = configuration.GetSection("TicketsystemDBTypes").Value == "MSSQL";
        }


        /// <summary>
        /// Get a list of TicketBoard including a list of tickets to every board
        /// </summary>
        /// <param name="selectedDate">String to specify how far back the ticket should be filtered to</param>
        /// <param name="tags">Values of tag-IDs to filter by - <br />one or more IDs (seperated by comma)</param>
        /// <param name="searchText">Text to search for in the ticket description</param>
        /// <returns>List of TicketsBoard</returns>
        public async Task<QueryResponse<List<TicketBoard>>> getBoards(string selectedDate,string tags, string userIds, string searchText, string editorFilter)
        {
            // Only a null or empty date filter is rejected here. Unknown strings go on to
            // getFormattedDateByFilterString, which then adds no date condition.
            if (String.IsNullOrEmpty(selectedDate)) return new QueryResponse<List<TicketBoard>>(false, ResponseType.BadRequest, "Bitte geben Sie ein Datum an.");
            // Tickets with a sort value come first in ascending order, because ordering by the
            // negated value descending puts NULL sorts last. On MSSQL, charindex puts tickets
            // without a given priority word ahead of those with it, so "Hoch" ends up first, then
            // "Mittel", then "Niedrig". The other dialect orders by the same words as boolean
            // comparisons, where false sorts before true, which gives the same order.
            string sortSQL = isMSSQL ? "order by -t.sort desc , charindex('Niedrig',t.Prioritaet) , charindex('Mittel',t.Prioritaet) , charindex('Hoch',t.Prioritaet), t.LastUpdate desc" : "order by -t.sort desc , t.Prioritaet = 'Niedrig' , t.Prioritaet = 'Mittel' , t.Prioritaet = 'Hoch', t.LastUpdate desc";                
            // Tag IDs are reduced to parsed integers before they are written into the SQL, e.g. "
            // 3, x,7" becomes "3,7".
            var tagSQL = string.IsNullOrEmpty(tags) ? "" : "and nmst.Stichwort in (" + sanitizeIdList(tags) + ")";
            // Without explicit user IDs, the caller's own ID from the JWT is used. The X join then
            // matches tickets assigned to that user directly or through one of their groups.
            var userIdsSQL = !string.IsNullOrEmpty(userIds) ? sanitizeIdList(userIds) : helper.getIdFromJWT().ToString();
            // Only the placeholder goes into the text. The value is bound below with % on both
            // sides, so the search is a substring match on the description. The parameter is bound
            // even when the clause is absent.
            var searchSQL = string.IsNullOrEmpty(searchText) ? "" : "and t.Bezeichnung like @searchText";
            // "onlyEditor" keeps assignments where Beobachter is not 1, "onlyViewer" those where
            // it is 1, and any other value adds no filter. This clause goes into the per-board
            // queries but not into the count query.
            var editorFilterSql = editorFilter == "onlyEditor" ? "AND tb.Beobachter <> 1" : (editorFilter == "onlyViewer" ? "AND tb.Beobachter = 1" : "");

            // The statuses decide which boards exist and their order. A failure is passed straight
            // back with its response type and message.
            var States = await TicketEditInfoManager.getAllTicketStates();
            if (!States.Success) return new QueryResponse<List<TicketBoard>>(false, States.ResponseType, States.Message);
            // Maps status ID to its number of distinct tickets. Keys are unique because the query
            // groups by Status_ID, so Add does not collide.
            Dictionary<int, int> countDic = new Dictionary<int, int>();
            // The count uses neither the date filter nor the editor filter, so TicketCount can
            // exceed the tickets loaded for a board. It leaves out statuses marked deleted,
            // tickets without a status and tickets without any assignment row.
            foreach(DataRow r in (await Sql.Select(
                $@"select t.Status_ID,COUNT(distinct t.ID) as count " +
                $@"from ticket t left join ticket_bearbeiter tb on tb.Ticket = t.ID " +
                $@"right join tickets ts on ts.TICKETID = t.ID " +
                $@"left join nm_stichworte nmst on nmst.TicketsID = ts.ID " +
                $@"left Join Ticket_Status tst on tst.ID = t.Status_ID " +
                $@"join(" +
                $@"select m.ID as MitarbeiterId, " +
                $@"gm.Gruppe as GruppeId " +
                $@"from mitarbeiter m left join gruppen_mitarbeiter gm on gm.Mitarbeiter= m.ID" +
                $@")as X on (x.MitarbeiterId = tb.Mitarbeiter or x.GruppeId = tb.Gruppe) " +
                $@"where COALESCE(tst.Geloescht,0)=0 and t.Sichtbar = 1 and tb.ID is not null {searchSQL} {tagSQL} and X.MitarbeiterId in({userIdsSQL}) and t.Status_ID is not null Group by t.Status_ID;", 
                new List<SqlParameter>() { new SqlParameter("@searchText", "%" + searchText + "%") })).Rows)
            {
               countDic.Add(r.DBValue<int>("Status_ID"), r.DBValue<int,long>("count",!isMSSQL));
            }
            var Boards = new List<TicketBoard>();

            // One board per status, in the order the statuses were returned. A status with no
            // count row gets 0 from the default pair.
            foreach (var State in States.Data) Boards.Add(new TicketBoard { Id = State.Id, Label = State.Description, Tickets = new List<BoardTicket>(),
                TicketCount = countDic.FirstOrDefault(dic => dic.Key == State.Id, new KeyValuePair<int, int>(0,0)).Value });
            var UnionTicketsQuery = new List<string>();
            // Builds one separate query per board, each limited to 10 rows (top 10 on MSSQL, limit
            // 10 otherwise), so every board gets its own first ten tickets.
            for(int i = 0; i < Boards.Count; i++)
            {
                // Sort falls back to 9999 only for display, while ordering uses -t.sort so NULL
                // sort values stay last. The charindex columns are selected on MSSQL because
                // SELECT DISTINCT there requires ORDER BY expressions in the select list.
                // Suchbegriff shows Firma1 unless it is null or empty. The GROUP BY keeps one row
                // per ticket despite the tag and assignment joins, and COUNT(DISTINCT ta.ID)
                // counts each attachment once.
                UnionTicketsQuery.Add("SELECT DISTINCT " + (isMSSQL ? "top 10" : "") + $@" t.ID,t.Status_ID AS Status,t.TicketNr,t.Datum,t.Bezeichnung,t.Abgeschlossen,t.Prioritaet,-t.sort AS minusSort,t.LastUpdate, coalesce(NULLIF(a.Firma1, ''), a.Suchbegriff) as Suchbegriff, cast(COALESCE(t.sort,9999) as int) AS Sort,COUNT(DISTINCT ta.ID) AS Anzahl_Dateien " +
                    $@"{(isMSSQL ? ",charindex ('Niedrig',t.Prioritaet) as priorityIndexLow, charindex ('Mittel',t.Prioritaet) as priorityIndexMiddle, charindex ('Hoch',t.Prioritaet) as priorityIndexHigh  " : "") }" +
                    $@"FROM ticket t " +
                    $@"JOIN ticket_bearbeiter tb ON tb.Ticket=t.ID " +
                    $@"RIGHT JOIN tickets ts ON ts.TICKETID=t.ID " +
                    $@"LEFT JOIN nm_stichworte nmst ON nmst.TicketsID=ts.ID " +
                    $@"LEFT JOIN ticket_anhaenge ta ON ta.Ticket_ID=t.ID " +
                    $@"JOIN adressen a on t.Adresse = a.ID " +
                    $@"JOIN(" +
                    $@"SELECT m.ID AS'MitarbeiterId'," +
                    $@"gm.Gruppe AS'GruppeId' FROM mitarbeiter m LEFT JOIN gruppen_mitarbeiter gm ON gm.Mitarbeiter=m.ID" +
                    $@")AS X ON(x.MitarbeiterId=tb.Mitarbeiter OR x.GruppeId=tb.Gruppe) " +

                    $@"WHERE " +
                    $@"t.Sichtbar=1 " +
                    $@"{searchSQL} " +
                    $@"AND t.Status_ID={Boards[i].Id} " +
                    $@"AND X.MitarbeiterId in({userIdsSQL}) " +
                    $@"{editorFilterSql} " +
                    $@"{getFormattedDateByFilterString(selectedDate)} " +
                    $@"{tagSQL} " +
                    $@"GROUP BY t.ID,t.Status_ID,t.TicketNr,t.Datum,t.Bezeichnung,t.LastUpdate,t.Abgeschlossen,t.sort,t.Prioritaet, a.Firma1, a.Suchbegriff " +
                    $@"{sortSQL} " +
                    $@"{(!isMSSQL ? "limit 10" : "")}");
            }

            // Gathers the IDs from all boards for the batch lookups below. Each ticket has one
            // status, so it appears under one board only.
            var ticketIds = new List<int>();
            
            foreach(string query in UnionTicketsQuery)
            {
                // Every query gets the same @searchText parameter, whether or not its text
                // contains the placeholder.
                foreach(DataRow t in (await Sql.Select(query, new List<SqlParameter>() { new SqlParameter("@searchText", "%" + searchText + "%") })).Rows)
                {
                    ticketIds.Add(t.DBValue<int>("ID"));
                    int StatusID = t.DBValue<int>("Status");
                    // Each row goes back to the board whose status it was queried for.
                    var Board = Boards.Find(b => b.Id == StatusID);
                    if(Board.Id > 0)
                        Board.Tickets.Add(new BoardTicket(t.DBValue<int>("ID"),t.DBValue<int>("Status"),t.DBValue<int>("Abgeschlossen") == 1, t.DBValue<string>("TicketNr"), t.DBValue<DateTime>("Datum"), t.DBValue<string>("Bezeichnung"),t.DBValue<string>("Suchbegriff"),t.DBValue<DateTime>("LastUpdate"),t.DBValue<int,long>("Sort",!isMSSQL), t.DBValue<int,long>("Anzahl_Dateien", !isMSSQL), new List<Models.Super.Person>(), t.DBValue<string>("Prioritaet")));
                    
                }
            }
            // Three batch queries keyed by the collected IDs stand in for per-ticket queries. Each
            // result list is filtered in memory for every ticket, so the work grows with tickets
            // times rows.
            var tktEmployees = await getTicketEmployees(ticketIds);
            foreach(var b in Boards)
            {
                foreach(var ticket in b.Tickets)
                {
                    ticket.Employees = tktEmployees.Where(el => el.TicketId == ticket.Id).ToList<Models.Super.Person>();
                }
            }
            var tktTasks = await getTasks(ticketIds);
            foreach (var b in Boards)
            {
                foreach (var ticket in b.Tickets)
                {
                    ticket.Tasks = tktTasks.Where(task => task.TicketID == ticket.Id).ToList();
                }
            }
            var tagList = await getTagsByTickets(ticketIds);
            foreach (var b in Boards)
            {
                foreach (var ticket in b.Tickets)
                {                    
                    // tags ends up as a list of tag IDs, not tag objects.
                    ticket.tags = tagList.Where(r => r.Key == ticket.Id).Select(r => r.Value).ToList();
                }
            }
            return new QueryResponse<List<TicketBoard>>(ResponseType.OK, Boards);
        }

        /// <summary>
        /// Returns the next page of ten tickets for one status, with the same joins, filters and
        /// order as getBoards but without the editor filter. The offset is the number of rows
        /// already shown, e.g. offset 10 returns rows 11 to 20. OFFSET … FETCH is used for both
        /// dialects.
        /// </summary>
        public async Task<QueryResponse<List<BoardTicket>>> getTicketsWithOffset(int boardId, string selectedDate,int offset, string tags, string userIds, string searchText)
        {
            // A boardId of 0 is rejected; selectedDate is not checked in this method.
            if (boardId == 0) return new QueryResponse<List<BoardTicket>>(false, ResponseType.BadRequest, "Bitte geben Sie einen Status an");
            string sortSQL = isMSSQL ? "order by -t.sort desc , charindex('Niedrig',t.Prioritaet) , charindex('Mittel',t.Prioritaet) , charindex('Hoch',t.Prioritaet), t.LastUpdate desc" : "order by -t.sort desc , t.Prioritaet = 'Niedrig' , t.Prioritaet = 'Mittel' , t.Prioritaet = 'Hoch', t.LastUpdate desc";
            var tagSQL = string.IsNullOrEmpty(tags) ? "" : "and nmst.Stichwort in (" + sanitizeIdList(tags) + ")";
            var userIdsSQL = !string.IsNullOrEmpty(userIds) ? sanitizeIdList(userIds) : helper.getIdFromJWT().ToString();
            var searchSQL = string.IsNullOrEmpty(searchText) ? "" : "and t.Bezeichnung like @searchText";
            var query = (
                $@"SELECT DISTINCT t.ID,t.Status_ID AS Status,t.TicketNr,t.Datum,t.Bezeichnung,t.Abgeschlossen,t.Prioritaet,-t.sort AS minusSort,t.LastUpdate, coalesce(NULLIF(a.Firma1, ''), a.Suchbegriff) as Suchbegriff, cast(COALESCE(t.sort,9999) as int) AS Sort,COUNT(DISTINCT ta.ID) AS Anzahl_Dateien " +
                $@"{(isMSSQL ? ",charindex ('Niedrig',t.Prioritaet) as priorityIndexLow, charindex ('Mittel',t.Prioritaet) as priorityIndexMiddle, charindex ('Hoch',t.Prioritaet) as priorityIndexHigh " : "")}" +
                $@"FROM ticket t " +
                $@"JOIN ticket_bearbeiter tb ON tb.Ticket=t.ID " +
                $@"RIGHT JOIN tickets ts ON ts.TICKETID=t.ID " +
                $@"LEFT JOIN nm_stichworte nmst ON nmst.TicketsID=ts.ID " +
                $@"LEFT JOIN ticket_anhaenge ta ON ta.Ticket_ID=t.ID " +
                $@"JOIN adressen a on t.Adresse = a.ID " +
                $@"JOIN(" +
                $@"SELECT m.ID AS'MitarbeiterId'," +
                $@"gm.Gruppe AS'GruppeId' FROM mitarbeiter m LEFT JOIN gruppen_mitarbeiter gm ON gm.Mitarbeiter=m.ID" +
                $@")AS X ON(x.MitarbeiterId=tb.Mitarbeiter OR x.GruppeId=tb.Gruppe) " +

                $@"WHERE " +
                $@"t.Sichtbar=1 " +
                $@"{searchSQL} " +
                $@"AND t.Status_ID={boardId} " +
                $@"AND X.MitarbeiterId in({userIdsSQL}) " +
                $@"{getFormattedDateByFilterString(selectedDate)} " +
                $@"{tagSQL} " +
                $@"GROUP BY t.ID,t.Status_ID,t.TicketNr,t.Datum,t.Bezeichnung,t.LastUpdate,t.Abgeschlossen,t.sort,t.Prioritaet, a.Firma1, a.Suchbegriff " +
                $@"{sortSQL} " +
                $@"OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY"
                );
            var tickets = new List<BoardTicket>();
            // The page size is fixed at 10 through @limit, matching the ten tickets per board in
            // getBoards.
            var table = await Sql.Select(query, new List<SqlParameter>(){ new SqlParameter("@offset", offset), new SqlParameter("@limit", 10), new SqlParameter("@searchText", "%" + searchText + "%") });
            var ticketIds = new List<int>();
            foreach (DataRow row in table.Rows)
            {
                ticketIds.Add(row.DBValue<int>("ID"));
            }
            // Employees are loaded before the tickets are built because BoardTicket takes its
            // employee list in the constructor.
            var tktEmployees = await getTicketEmployees(ticketIds);
            foreach (DataRow row in table.Rows)
            {
                var curBoard = new BoardTicket(row.DBValue<int>("ID"),row.DBValue<int>("Status"),row.DBValue<int>("Abgeschlossen") == 1, row.DBValue<string>("TicketNr"), row.DBValue<DateTime>("Datum"), row.DBValue<string>("Bezeichnung"), row.DBValue<string>("Suchbegriff"), row.DBValue<DateTime>("LastUpdate"), row.DBValue<int,long>("Sort",!isMSSQL), row.DBValue<int,long>("Anzahl_Dateien",!isMSSQL), tktEmployees.Where(el => el.TicketId == row.DBValue<int>("ID")).ToList<Models.Super.Person>(),row.DBValue<string>("Prioritaet"));

                tickets.Add(curBoard);
            }
            var tktTasks = await getTasks(ticketIds);
            foreach (var ticket in tickets)
            {
                ticket.Tasks = tktTasks.Where(task => task.TicketID == ticket.Id).ToList();
            }
            var tagList = await getTagsByTickets(ticketIds);
            foreach (var ticket in tickets)
            {
                ticket.tags = tagList.Where(r => r.Key == ticket.Id).Select(r => r.Value).ToList();
            }
            return new QueryResponse<List<BoardTicket>>(ResponseType.OK, tickets);
        }

        /// <summary>
        /// Keeps only the comma-separated parts that parse as int after trimming, then joins them
        /// again. Input with no valid part gives an empty string.
        /// </summary>
        string sanitizeIdList(string ids)
        {
            var idList = new List<int>();
            foreach (var id in ids.Split(','))
            {
                if (int.TryParse(id.Trim(), out var parsedId)) idList.Add(parsedId);
            }
            return string.Join(",", idList);
        }

        /// <summary>
        /// Returns one BoardEmployee per assigned employee and ticket, carrying the ticket ID for
        /// matching. The inner join on Mitarbeiter leaves out assignments made only to a group. An
        /// empty ID list returns early, before any query is built.
        /// </summary>
        async Task<List<BoardEmployee>> getTicketEmployees(List<int> ticketIds)
        {
            if (ticketIds.Count == 0) return new List<BoardEmployee>();
            var empRows = (await Sql.Select("select DISTINCT m.ID, m.Name, m.Vorname, tb.Ticket from ticket_bearbeiter tb join mitarbeiter m on m.ID=tb.Mitarbeiter where tb.Ticket in (" + string.Join(',', ticketIds) + ")", new List<SqlParameter>() {})).Rows;
            var employeeList = new List<BoardEmployee>();
            foreach (DataRow e in empRows)
            {
                employeeList.Add(new BoardEmployee(e.DBValue<int>("ID"), e.DBValue<string>("Vorname"), e.DBValue<string>("Name"), e.DBValue<int>("Ticket")));
            }
            return employeeList;
        }
        /// <summary>
        /// Tasks belong to work steps in the tickets table, and TICKETID links each one back to its
        /// ticket. Rows come sorted by Sort descending, and the per-ticket Where in the callers
        /// keeps that order.
        /// </summary>
        async Task<List<WTask>> getTasks(List<int> ticketIds)
        {
            if (ticketIds.Count == 0) return new List<WTask>();
            var dt = await Sql.Select("SELECT tae.ID, tae.Bezeichnung, tae.Abgeschlossen, ts.TICKETID, tae.TicketsID, tae.sort  FROM taetigkeiten tae left join tickets ts on ts.ID=tae.TicketsID where ts.TICKETID in (" + string.Join(',', ticketIds) + ") order by Sort desc", new List<SqlParameter>());
            var list = new List<WTask>();
            foreach (DataRow t in dt.Rows)
            {
                // Completion is read as a bool on MSSQL; otherwise it is read as a short and
                // compared to 1.
                list.Add(new WTask
                {
                    ID = t.DBValue<int>("ID"),
                    Description = t.DBValue<string>("Bezeichnung"),
                    Checked = this.isMSSQL ? t.DBValue<bool>("Abgeschlossen"): (t.DBValue<int,short>("Abgeschlossen",!isMSSQL) == 1),
                    TicketID = t.DBValue<int>("TICKETID"),
                    WorkstepId = t.DBValue<int>("TicketsID"),
                    OrderNumber = t.DBValue<int>("sort")
                });
            }
            return list;
        }
        async Task<List<KeyValuePair<int,int>>> getTagsByTickets(List<int> ticketIds)
        {
            if (ticketIds.Count == 0) return new List<KeyValuePair<int, int>>();
            // Returns pairs of ticket ID and tag ID through the work-step link table. A tag linked
            // to several work steps of one ticket yields one pair per link.
            var dt = await Sql.Select("SELECT t.ID as tID ,sw.ID as swID FROM stichworte sw RIGHT JOIN nm_stichworte nm ON nm.Stichwort=sw.ID LEFT JOIN tickets ts ON ts.ID=nm.TicketsID LEFT JOIN ticket t ON t.ID=ts.TICKETID WHERE t.ID in(" + string.Join(',',ticketIds) + ")", new List<SqlParameter>());
            var list = new List<KeyValuePair<int, int>>();
            foreach (DataRow t in dt.Rows)
            {
                list.Add(new KeyValuePair<int, int>(t.DBValue<int>("tID"),t.DBValue<int>("swID")));
            }
            return list;
        }

        /// <summary>
        /// Moves a ticket by writing its sort position, status and closed flag in one update.
        /// LastUpdate is refreshed before the result is checked, so it also runs when the update
        /// reports failure.
        /// </summary>
        public async Task<QueryResponse<object>> updateTicketPosition(int ticketId, int newPosition, int status, bool closed)
        {
            if (ticketId == 0) return new QueryResponse<object>(false, ResponseType.BadRequest, "Es wurde keine Ticket-Id angegeben.");
            var success = await Sql.UpdateOrDelete("Update ticket set sort = @sort, Status_ID = @status, Abgeschlossen = @closed where ID = @ticketId", new List<SqlParameter>() { new SqlParameter("@ticketId", ticketId), new SqlParameter("@sort", newPosition), new SqlParameter("@status", status), new SqlParameter("@closed", closed) });
            await TicketSaveManager.UpdateLastUpdate(ticketId);
            if (!success) return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Updaten der Position ist leider ein Fehler aufgetreten. Bitte versuchen Sie es später erneut.");
            return new QueryResponse<object>(ResponseType.OK);
        }
        /// <summary>
        /// Turns a named period or a "start_end" pair into a SQL condition on LastUpdate. Named
        /// periods count back days from today, e.g. "7Days" runs from seven days before today's
        /// date to today. The placeholders sit inside quotes and are replaced as text, not bound.
        /// The added check that cast(LastUpdate as Date) equals the end day includes rows later
        /// than midnight on that day, which the between with a date-only bound would leave out.
        /// </summary>
        string getFormattedDateByFilterString(string selectedDate)
        {
            var query = "and (t.LastUpdate between '@Date1' and '@Date2' or cast(t.LastUpdate as Date) = '@Date2')";
            switch (selectedDate)
            {
                case "all":
                    return "";
                case "today":
                    return "and cast(t.LastUpdate as Date) = cast('" + DateTime.Now.ToString("yyyy-MM-dd") + "' as Date)";
                case "7Days":
                    return query.Replace("@Date1", DateTime.Now.AddDays(-7).ToString("yyyy-MM-dd")).Replace("@Date2", DateTime.Now.ToString("yyyy-MM-dd"));
                case "30Days":
                    return query.Replace("@Date1", DateTime.Now.AddDays(-30).ToString("yyyy-MM-dd")).Replace("@Date2", DateTime.Now.ToString("yyyy-MM-dd"));
                case "3Month":
                    return query.Replace("@Date1", DateTime.Now.AddDays(-90).ToString("yyyy-MM-dd")).Replace("@Date2", DateTime.Now.ToString("yyyy-MM-dd"));
                case "6Month":
                    return query.Replace("@Date1", DateTime.Now.AddDays(-180).ToString("yyyy-MM-dd")).Replace("@Date2", DateTime.Now.ToString("yyyy-MM-dd"));
                case "12Month":
                    return query.Replace("@Date1", DateTime.Now.AddDays(-360).ToString("yyyy-MM-dd")).Replace("@Date2", DateTime.Now.ToString("yyyy-MM-dd"));
                default:
                    // Custom ranges are split at '_'. Both parts may hold only digits, '-', '.',
                    // '/', ':', space or 'T', or no date condition is added; parts after the
                    // second are ignored.
                    var splitted = selectedDate.Split("_");
                    var datePattern = new Regex(@"^[0-9\-./: T]*$");
                    if (splitted.Length < 2 || !datePattern.IsMatch(splitted[0]) || !datePattern.IsMatch(splitted[1])) return "";
                    return query.Replace("@Date1", splitted[0]).Replace("@Date2", splitted[1]);
            }
        }
        /// <summary>
        /// Lists the tags whose art is 0, highest Sort first, with #6576AD given as the default for
        /// color.
        /// </summary>
        public async Task<QueryResponse<List<TicketTag>>> getTags()
        {
            var dt = await Sql.Select("select ID, Bezeichnung, color from stichworte where art = 0 order by Sort desc", new List<SqlParameter>());
            var list = new List<TicketTag>();
            foreach (DataRow t in dt.Rows)
            {
                list.Add(new TicketTag
                {
                    Id = t.DBValue<int>("ID"),
                    Description = t.DBValue<string>("Bezeichnung"),
                    Color = t.DBValue<string>("color", "#6576AD")
                });
            }
            return new QueryResponse<List<TicketTag>>(ResponseType.OK, list);
        }

        /// <summary>
        /// Takes a map of status ID to new sort value and writes all of them in one UPDATE with a
        /// CASE. For example, {3:1, 5:2} builds "Case ID when 3 then 1 when 5 then 2 End" for IDs 3
        /// and 5. It returns OK without checking the update's result.
        /// </summary>
        public async Task<QueryResponse<object>> reorderBoards(Dictionary<int, int> boardList)
        {
            var updateBoards = "Case ID ";
            var boardIds = new List<int>();
            foreach (var b in boardList)
            {
                boardIds.Add(b.Key);
                updateBoards += $"when {b.Key} then {b.Value} ";                
            }
            updateBoards += "End ";
            await Sql.UpdateOrDelete($@"Update ticket_status Set sort = {updateBoards} where ID in ({string.Join(",", boardIds)})", new List<SqlParameter>());
            return new QueryResponse<object>(ResponseType.OK);
        }
    }

}
