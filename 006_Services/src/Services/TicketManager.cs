/*
 * Maps API requests onto the ticket tables with SQL. ticket holds one row per ticket, hidden
 * rather than removed on delete; tickets holds its worksteps; ticket_bearbeiter holds employee or
 * group assignments; TicketTexteHTML holds entries; taetigkeiten holds tasks; ticket_zeiten holds
 * time records. Rows are mapped with toInt, toStr and toDate, which turn NULL into 0, null or
 * DateTime.MinValue. Expected failures come back as a QueryResponse with a German message instead
 * of an exception. New worksteps and entries refresh LastUpdate through TicketSaveManager, and new
 * entries trigger push notifications and optional customer mails.
 */
using System.Data;
using System.Data.SqlClient;
using Models;
using Models.Address;
using Models.Interfaces;
using OneSignal;
using TelviMex.Basic.Logic.Ticket;

namespace Services
{
    /// <summary>
    /// Tickets, their worksteps, entries, tasks, times and appointments for employees, and the
    /// customer portal's view of them. Employees and customers are taken from the JWT.
    /// </summary>
    public class TicketManager
    {
        /// <summary>
        /// Page size of getWorkstepContent, so its offsets step in twenties.
        /// </summary>
        private const int contentPageSize = 20;

        public ISQL Sql { get; }
        public Helper Helper { get; }
        public Mail Mail { get; }
        public Notification Notification { get; }
        public TicketNumberManager TicketNumberManager { get; }
        public CustomerLoginService CustomerLoginService { get; }
        public TicketSaveManager TicketSaveManager { get; }

        public TicketManager(ISQL sql, Helper helper, Mail mail, Notification notification, TicketNumberManager ticketNumberManager, CustomerLoginService customerLoginService, TicketSaveManager ticketSaveManager)
        {
            Sql = sql;
            Helper = helper;
            Mail = mail;
            Notification = notification;
            TicketNumberManager = ticketNumberManager;
            CustomerLoginService = customerLoginService;
            TicketSaveManager = ticketSaveManager;
        }

        /// <summary>
        /// NULL or DBNull gives 0, so optional foreign keys read back as 0 instead of failing.
        /// </summary>
        private static int toInt(object value) => value is null or DBNull ? 0 : Convert.ToInt32(value);
        private static string? toStr(object value) => value is null or DBNull ? null : Convert.ToString(value);
        /// <summary>
        /// DateTime.MinValue stands for a missing date, and callers pass it on unchanged.
        /// </summary>
        private static DateTime toDate(object value) => value is null or DBNull ? DateTime.MinValue : Convert.ToDateTime(value);
        /// <summary>
        /// Ids of 0 or below are stored as SQL NULL; e.g. orNull(0) for a ticket without address
        /// writes NULL into Adresse.
        /// </summary>
        private static object orNull(int id) => id > 0 ? id : DBNull.Value;

        /// <summary>
        /// Used by every query that ends in toTicketBase, so such queries must alias ticket as t
        /// and adressen as a. Suchbegriff returns the company name when Firma1 is non-empty, else
        /// the address's search term.
        /// </summary>
        private const string ticketColumns = "t.ID, t.Status_ID, t.Abgeschlossen, t.TicketNR, t.Datum, t.Bezeichnung, t.LastUpdate, t.Prioritaet, t.Art, coalesce(nullif(a.Firma1, ''), a.Suchbegriff) as Suchbegriff";

        private static TicketBase toTicketBase(DataRow row, bool isObserver = false)
        {
            // A ticket counts as closed only when Abgeschlossen equals 1; NULL and other values
            // read as open.
            return new TicketBase(toInt(row["ID"]), toInt(row["Status_ID"]), toInt(row["Abgeschlossen"]) == 1, toStr(row["TicketNR"]), toDate(row["Datum"]), toStr(row["Bezeichnung"]), toStr(row["Suchbegriff"]), toDate(row["LastUpdate"]), toStr(row["Prioritaet"]), isObserver)
            {
                Art = toInt(row["Art"])
            };
        }

        #region Tickets

        /// <summary>
        /// Visible tickets: "my" only those assigned to the user or one of the user's groups
        /// (observerFilter editor / observer narrows that), state open / wait / finish by the state's
        /// kind, a search over name, number and address, one address, newest / oldest / lastUpdate
        /// order and limit / offset paging.
        /// </summary>
        public async Task<QueryResponse<TicketBase[]>> getTicketsByUserID(string state, string searchText, string filter, int limit, int offset, bool sorted, int addressId, string sortfilter, string observerFilter)
        {
            // Both queries below receive this list, including parameters they do not reference.
            // @search wraps the text in % so LIKE matches anywhere.
            var paramList = new List<SqlParameter>
            {
                new SqlParameter("@userId", Helper.getIdFromJWT()),
                new SqlParameter("@search", "%" + searchText + "%"),
                new SqlParameter("@addressId", addressId),
                new SqlParameter("@limit", limit),
                new SqlParameter("@offset", offset)
            };
            // An address filter naming a missing address answers NotFound rather than an empty
            // list.
            if (addressId > 0 && (await Sql.Select("select ID from adressen where ID = @addressId", paramList)).Rows.Count == 0)
            {
                return new QueryResponse<TicketBase[]>(false, ResponseType.NotFound, "Die angegebene Adresse existiert nicht.");
            }
            // Only visible tickets are listed. State follows the ticket's Ticket_Status row: open
            // means neither Abgeschlossen nor Rueckmeldung is set, wait means Rueckmeldung = 1,
            // and finish means Abgeschlossen = 1. Any other state value adds no state filter.
            string where = "where t.Sichtbar = 1";
            // With "my", the ticket needs an assignment row for the caller, either directly or
            // through a group the caller belongs to via gruppen_mitarbeiter.
            if (filter == "my")
            {
                // editor keeps assignments that are not observer rows, with NULL counted as
                // editor. observer keeps only observer rows. Any other value keeps both.
                string observer = observerFilter switch { "editor" => " and COALESCE(tb.Beobachter, 0) = 0", "observer" => " and tb.Beobachter = 1", _ => "" };
                where += " and exists (select tb.ID from ticket_bearbeiter tb left join gruppen_mitarbeiter gm on gm.Gruppe = tb.Gruppe where tb.Ticket = t.ID and (tb.Mitarbeiter = @userId or gm.Mitarbeiter = @userId)" + observer + ")";
            }
            where += state switch { "open" => " and COALESCE(st.Abgeschlossen, 0) = 0 and COALESCE(st.Rueckmeldung, 0) = 0", "wait" => " and st.Rueckmeldung = 1", "finish" => " and st.Abgeschlossen = 1", _ => "" };
            // The search condition is added only for a non-empty text, so an empty text filters
            // nothing.
            if (!string.IsNullOrEmpty(searchText)) where += " and (t.Bezeichnung like @search or t.TicketNR like @search or a.Suchbegriff like @search or a.Firma1 like @search)";
            if (addressId > 0) where += " and t.Adresse = @addressId";
            // The ID tie-break fixes the order among tickets with equal dates, so consecutive
            // pages neither overlap nor skip rows.
            string order = sortfilter switch { "oldest" => "t.Datum asc, t.ID asc", "lastUpdate" => "t.LastUpdate desc, t.ID desc", _ => "t.Datum desc, t.ID desc" };
            // A limit of 0 or below returns all rows and ignores offset. Example: limit 20 with
            // offset 40 gives the third page.
            string paging = limit > 0 ? " OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY" : "";
            // Beobachter counts the caller's own observer rows on the ticket; a value above 0
            // marks it as observed by the caller.
            DataTable dt = await Sql.Select($"select {ticketColumns}, (select count(*) from ticket_bearbeiter tbo where tbo.Ticket = t.ID and tbo.Mitarbeiter = @userId and tbo.Beobachter = 1) as Beobachter " +
                $"from ticket t left join adressen a on a.ID = t.Adresse left join Ticket_Status st on st.ID = t.Status_ID {where} order by {order}{paging}", paramList);
            return new QueryResponse<TicketBase[]>(ResponseType.OK, dt.Rows.Cast<DataRow>().Select(r => toTicketBase(r, toInt(r["Beobachter"]) > 0)).ToArray());
        }

        public async Task<QueryResponse<Models.Ticket>> getTicketById(int ticketId)
        {
            var paramList = new List<SqlParameter> { new SqlParameter("@ticketId", ticketId) };
            // A hidden ticket is not found and gives NotFound. The left join leaves the address
            // columns NULL when the ticket has no address.
            DataTable dt = await Sql.Select($"select {ticketColumns}, t.OnlineFreigabe, a.ID as AdresseID, a.Nummer, a.Fremd_ID, a.EMail from ticket t left join adressen a on a.ID = t.Adresse where t.ID = @ticketId and t.Sichtbar = 1", paramList);
            if (dt.Rows.Count == 0)
            {
                return new QueryResponse<Models.Ticket>(false, ResponseType.NotFound, "Das angegebene Ticket existiert nicht.");
            }
            DataRow r = dt.Rows[0];
            // A NULL AdresseID means no address row matched, so the ticket gets no address object.
            AddressBase? address = r["AdresseID"] is DBNull ? null : new AddressBase(toInt(r["AdresseID"]), toStr(r["Nummer"]), toStr(r["Suchbegriff"]), toInt(r["Fremd_ID"]), toStr(r["EMail"]));
            // Attachments come from a second query through getAttachments.
            var ticket = new Models.Ticket(toInt(r["ID"]), toInt(r["Status_ID"]), toInt(r["Abgeschlossen"]) == 1, toStr(r["TicketNR"]), toDate(r["Datum"]), toStr(r["Bezeichnung"]), toStr(r["Suchbegriff"]), toInt(r["Art"]), toStr(r["Prioritaet"]), address, toInt(r["OnlineFreigabe"]) == 1)
            {
                LastUpdate = toDate(r["LastUpdate"]),
                Attachments = (await getAttachments(ticketId)).ToList()
            };
            return new QueryResponse<Models.Ticket>(ResponseType.OK, ticket);
        }

        /// <summary>A new ticket with its first workstep, assigned to the creating employee; the number comes from the ticket-number template.</summary>
        public async Task<QueryResponse<TicketBase>> createNewTicket(NewTicket newTicket)
        {
            // Only the description is required; status, address and type may be left at 0.
            if (newTicket == null || string.IsNullOrEmpty(newTicket.Description))
            {
                return new QueryResponse<TicketBase>(false, ResponseType.BadRequest, "Bitte geben Sie eine Bezeichnung für das Ticket an.");
            }
            int userId = Helper.getIdFromJWT();
            // The creator is the only assigned employee. No group is set, and the ticket is not
            // released to customers.
            return await insertTicket(newTicket, userId, [userId], 0, false);
        }

        /// <summary>The ticket disappears from every list; its data stays in the database.</summary>
        public async Task<QueryResponse<object>> deleteSingleTicket(int ticketId)
        {
            var paramList = new List<SqlParameter> { new SqlParameter("@ticketId", ticketId) };
            // Hidden tickets count as missing, so deleting the same ticket twice gives BadRequest
            // the second time.
            if ((await Sql.Select("select ID from ticket where ID = @ticketId and Sichtbar = 1", paramList)).Rows.Count == 0)
            {
                return new QueryResponse<object>(false, ResponseType.BadRequest, "Das angegebene Ticket existiert nicht.");
            }
            // Sichtbar = 0 hides the ticket from the list and detail queries; its worksteps,
            // entries and times remain.
            await Sql.UpdateOrDelete("update ticket set Sichtbar = 0, LastUpdate = @date where ID = @ticketId", [.. paramList, new SqlParameter("@date", DateTime.Now)]);
            return new QueryResponse<object>(ResponseType.OK);
        }

        private async Task<QueryResponse<TicketBase>> insertTicket(NewTicket newTicket, int creatorId, int[] employees, int group, bool onlineRelease)
        {
            DateTime now = DateTime.Now;
            int stateId = newTicket.Status;
            // Without a chosen state, the first non-deleted Ticket_Status by Sort, then ID, is
            // used. With no such row stateId stays 0 and is stored as NULL.
            if (stateId <= 0)
            {
                DataTable states = await Sql.Select("select ID from Ticket_Status where COALESCE(Geloescht, 0) = 0 order by Sort, ID", []);
                stateId = states.Rows.Count > 0 ? toInt(states.Rows[0]["ID"]) : 0;
            }
            // The list grows through the method, so each later statement receives every earlier
            // parameter plus its own. A creatorId of 0, as customer tickets use, stores NULL in
            // Mitarbeiter and Ersteller.
            var paramList = new List<SqlParameter>
            {
                new SqlParameter("@date", now),
                new SqlParameter("@address", orNull(newTicket.Address)),
                new SqlParameter("@creator", orNull(creatorId)),
                new SqlParameter("@description", newTicket.Description),
                new SqlParameter("@art", newTicket.Art),
                new SqlParameter("@state", orNull(stateId)),
                new SqlParameter("@priority", (object?)newTicket.Priority ?? DBNull.Value),
                new SqlParameter("@online", onlineRelease ? 1 : 0),
            };
            // Datum, LDatum and LastUpdate all get the same moment. The ticket starts visible, not
            // closed and without a number.
            int ticketId = await Sql.Insert("insert into ticket (Datum, LDatum, LastUpdate, Adresse, Mitarbeiter, Ersteller, Bezeichnung, Art, Sichtbar, Abgeschlossen, Status_ID, Prioritaet, OnlineFreigabe) " +
                "values (@date, @date, @date, @address, @creator, @creator, @description, @art, 1, 0, @state, @priority, @online)", paramList);
            // A failed insert stops here, before any workstep or assignment is written.
            if (ticketId <= 0)
            {
                return new QueryResponse<TicketBase>(false, ResponseType.ServerError, "Beim Erstellen des Tickets ist leider ein Fehler aufgetreten.");
            }
            paramList.Add(new SqlParameter("@ticketId", ticketId));
            paramList.Add(new SqlParameter("@toCalculate", newTicket.ToCalculate));
            // Every ticket gets workstep number 1, carrying the ticket's description and type,
            // with the creator as its editor.
            int workstepId = await Sql.Insert("insert into tickets (TICKETID, Typ, Adresse, Berechnen, Nr, Bezeichnung, Bearbeiter, Datum, LastUpdate) " +
                "values (@ticketId, @art, @address, @toCalculate, 1, @description, @creator, @date, @date)", paramList);
            paramList.Add(new SqlParameter("@workstepId", workstepId));
            // Ids of 0 or below are skipped, so an empty or zero-filled list adds no employee
            // rows.
            foreach (int employee in employees.Where(e => e > 0))
            {
                await Sql.Insert("insert into ticket_bearbeiter (Ticket, Tickets, Mitarbeiter, Beobachter) values (@ticketId, @workstepId, @employee, 0)", [.. paramList, new SqlParameter("@employee", employee)]);
            }
            // A group assignment is a row with Gruppe set and no Mitarbeiter; getActiveEmployees
            // tells the two kinds apart by that.
            if (group > 0)
            {
                await Sql.Insert("insert into ticket_bearbeiter (Ticket, Tickets, Gruppe, Beobachter) values (@ticketId, @workstepId, @group, 0)", [.. paramList, new SqlParameter("@group", group)]);
            }
            if (!string.IsNullOrEmpty(newTicket.CustomerDescription))
            {
                // The customer's text is stored as given in PlainText and HTML-encoded in
                // HTMLText, with line breaks turned into <br>. Example: "a<b" then a newline, then
                // "c", becomes "a&lt;b<br>c".
                await Sql.Insert("insert into TicketTexteHTML (TicketID, TicketsID, Datum, PlainText, HTMLText, Von) values (@ticketId, @workstepId, @date, @text, @html, @from)",
                    [.. paramList, new SqlParameter("@text", newTicket.CustomerDescription), new SqlParameter("@html", System.Net.WebUtility.HtmlEncode(newTicket.CustomerDescription).Replace("\n", "<br>")), new SqlParameter("@from", "Kunde / " + now)]);
            }
            // The number is created only after the ticket row exists, since TicketNumberManager
            // works from the stored ticket id.
            string number = await TicketNumberManager.CreateTicketNumberAsync(ticketId);
            // The ticket is read back so the caller gets the same shape as the list queries
            // return.
            DataTable dt = await Sql.Select($"select {ticketColumns} from ticket t left join adressen a on a.ID = t.Adresse where t.ID = @ticketId", paramList);
            TicketBase ticket = toTicketBase(dt.Rows[0]);
            ticket.Number = number;
            return new QueryResponse<TicketBase>(ResponseType.Created, ticket);
        }

        #endregion

        #region Worksteps

        public async Task<QueryResponse<WorkStepBase[]>> getAllWorkSteps(int ticketId)
        {
            // Left joins keep worksteps without contact type or editor. Ordering by Nr, then ID,
            // keeps equal numbers in insertion order.
            DataTable dt = await Sql.Select("select ts.ID, ts.Nr, ts.Bezeichnung, ts.Erinnerung, ka.Bezeichnung as Kontakt, m.ID as MitarbeiterID, m.Vorname, m.Name " +
                "from tickets ts left join Ticket_Art ka on ka.ID = ts.Kontaktart left join mitarbeiter m on m.ID = ts.Bearbeiter where ts.TICKETID = @ticketId order by ts.Nr, ts.ID",
                [new SqlParameter("@ticketId", ticketId)]);
            // A workstep without editor gets a null employee. The contact text is the Ticket_Art
            // description of Kontaktart.
            return new QueryResponse<WorkStepBase[]>(ResponseType.OK, dt.Rows.Cast<DataRow>().Select(r => new WorkStepBase(toInt(r["ID"]), toInt(r["Nr"]), toStr(r["Kontakt"]),
                r["MitarbeiterID"] is DBNull ? null : new Employee(toInt(r["MitarbeiterID"]), toStr(r["Vorname"]), toStr(r["Name"])), toStr(r["Bezeichnung"]))
            {
                // Erinnerung holds the workstep's appointment time; NULL gives no appointment
                // rather than DateTime.MinValue.
                Appointment = r["Erinnerung"] is DBNull ? null : toDate(r["Erinnerung"])
            }).ToArray());
        }

        /// <param name="excludedTimeIds">Running times already shown to the caller, as "1-5-9"; the others come back as externalTimes.</param>
        public async Task<QueryResponse<Workstep>> getSingleWorkstep(int workstepId, string excludedTimeIds)
        {
            var paramList = new List<SqlParameter> { new SqlParameter("@workstepId", workstepId) };
            // Ticket_Art is joined twice, once for the workstep type (Typ) and once for the
            // contact type (Kontaktart). Contact person columns get the ap prefix so they do not
            // clash with ts.*.
            DataTable dt = await Sql.Select("select ts.*, ta.Art as TypArt, ta.Bezeichnung as TypBezeichnung, ka.Art as KontaktTypArt, ka.Bezeichnung as KontaktBezeichnung, " +
                "ap.Fremd_ID as apFremd, ap.Anrede as apAnrede, ap.Vorname as apVorname, ap.Name as apName, ap.Abteilung as apAbteilung, ap.Telefon as apTelefon, ap.Handy as apHandy, ap.EMail as apEMail " +
                "from tickets ts left join Ticket_Art ta on ta.ID = ts.Typ left join Ticket_Art ka on ka.ID = ts.Kontaktart left join ansprechpartner ap on ap.ID = ts.Ansprechpartner where ts.ID = @workstepId", paramList);
            if (dt.Rows.Count == 0)
            {
                return new QueryResponse<Workstep>(false, ResponseType.NotFound, "Der angegebene Arbeitsschritt konnte nicht gefunden werden.");
            }
            DataRow r = dt.Rows[0];
            // Contact person details are filled only when Ansprechpartner is set.
            ContactPerson? contactPerson = r["Ansprechpartner"] is DBNull ? null : new ContactPerson(toInt(r["Ansprechpartner"]), toInt(r["apFremd"]), toStr(r["apAnrede"]), toStr(r["apVorname"]), toStr(r["apName"]), toStr(r["apAbteilung"]), toStr(r["apTelefon"]), toStr(r["apHandy"]), toStr(r["apEMail"]));
            var workstep = new Workstep(workstepId, toInt(r["Berechnen"]), toInt(r["Status"]), new Art(toInt(r["Typ"]), toInt(r["TypArt"]), toStr(r["TypBezeichnung"])),
                new Art(toInt(r["Kontaktart"]), toInt(r["KontaktTypArt"]), toStr(r["KontaktBezeichnung"])), contactPerson, toInt(r["SollZeit"]))
            {
                TicketId = toInt(r["TICKETID"]),
                WorkstepName = toStr(r["Bezeichnung"])
            };
            // Example: "3-7-" gives {3, 7}. Empty entries are dropped and null gives an empty set,
            // but a non-numeric part makes int.Parse throw.
            var excluded = (excludedTimeIds ?? "").Split('-', StringSplitOptions.RemoveEmptyEntries).Select(int.Parse).ToHashSet();
            // Running times of this workstep from any employee, minus those the caller already
            // shows.
            workstep.externalTimes = (await selectActiveTimes("tz.Tickets_ID = @workstepId", paramList)).Where(t => !excluded.Contains(t.id)).ToList();
            DataTable tags = await Sql.Select("select sw.ID, sw.Bezeichnung from nm_stichworte nm join stichworte sw on sw.ID = nm.Stichwort where nm.TicketsID = @workstepId", paramList);
            workstep.tags = tags.Rows.Cast<DataRow>().Select(t => new TicketTag { Id = toInt(t["ID"]), Description = toStr(t["Bezeichnung"]) }).ToList();
            return new QueryResponse<Workstep>(ResponseType.OK, workstep);
        }

        /// <summary>A further workstep of a ticket, numbered after the last one and assigned to the creating employee.</summary>
        public async Task<QueryResponse<WorkStepBase>> createNewWorkstep(Workstep workstep)
        {
            var paramList = new List<SqlParameter> { new SqlParameter("@ticketId", workstep.TicketId) };
            // One query returns the ticket's address and its highest workstep number; a hidden
            // ticket gives no row.
            DataTable ticket = await Sql.Select("select Adresse, (select max(Nr) from tickets where TICKETID = @ticketId) as Nr from ticket where ID = @ticketId and Sichtbar = 1", paramList);
            if (ticket.Rows.Count == 0 || string.IsNullOrEmpty(workstep.WorkstepName))
            {
                return new QueryResponse<WorkStepBase>(false, ResponseType.BadRequest, "Bitte geben Sie ein bestehendes Ticket und eine Bezeichnung an.");
            }
            int userId = Helper.getIdFromJWT();
            // max(Nr) is NULL for a ticket without worksteps, so the first one gets 1. Otherwise,
            // e.g., a max of 3 gives 4.
            int number = toInt(ticket.Rows[0]["Nr"]) + 1;
            DateTime now = DateTime.Now;
            // A missing type, contact type or contact person is stored as NULL through orNull. The
            // address is copied from the ticket row as it is.
            paramList.AddRange([
                new SqlParameter("@typ", orNull(workstep.TicketArt?.Id ?? 0)),
                new SqlParameter("@contactArt", orNull(workstep.ContactArt?.Id ?? 0)),
                new SqlParameter("@address", ticket.Rows[0]["Adresse"]),
                new SqlParameter("@contactPerson", orNull(workstep.ContactPerson?.id ?? 0)),
                new SqlParameter("@toCalculate", workstep.ToCalculate),
                new SqlParameter("@nr", number),
                new SqlParameter("@description", workstep.WorkstepName),
                new SqlParameter("@userId", userId),
                new SqlParameter("@targetTime", workstep.TargetTime),
                new SqlParameter("@date", now)]);
            int workstepId = await Sql.Insert("insert into tickets (TICKETID, Typ, Kontaktart, Adresse, Ansprechpartner, Berechnen, Nr, Bezeichnung, Bearbeiter, SollZeit, Datum, LastUpdate) " +
                "values (@ticketId, @typ, @contactArt, @address, @contactPerson, @toCalculate, @nr, @description, @userId, @targetTime, @date, @date)", paramList);
            if (workstepId <= 0)
            {
                return new QueryResponse<WorkStepBase>(false, ResponseType.ServerError, "Beim Erstellen des Arbeitsschrittes ist leider ein Fehler aufgetreten.");
            }
            paramList.Add(new SqlParameter("@workstepId", workstepId));
            // The creator is assigned to the new workstep as editor, not as observer.
            await Sql.Insert("insert into ticket_bearbeiter (Ticket, Tickets, Mitarbeiter, Beobachter) values (@ticketId, @workstepId, @userId, 0)", paramList);
            await TicketSaveManager.UpdateLastUpdate(workstep.TicketId);
            // The returned editor's name is taken from the JWT, not from the database.
            return new QueryResponse<WorkStepBase>(ResponseType.Created, new WorkStepBase(workstepId, number, workstep.ContactArt?.Description, new Employee(userId, Helper.getFirstNameFromJWT(), Helper.getLastNameFromJWT()), workstep.WorkstepName));
        }

        public async Task<QueryResponse<EmployeeGroupTicket[]>> getActiveEmployees(int workstepId)
        {
            DataTable dt = await Sql.Select("select Mitarbeiter, Gruppe, Beobachter from ticket_bearbeiter where Tickets = @workstepId", [new SqlParameter("@workstepId", workstepId)]);
            // A row without Mitarbeiter is a group row; its Type is the string "groupe" and its
            // value is the group id.
            return new QueryResponse<EmployeeGroupTicket[]>(ResponseType.OK, dt.Rows.Cast<DataRow>().Select(r => new EmployeeGroupTicket
            {
                Type = r["Mitarbeiter"] is DBNull ? "groupe" : "employee",
                value = r["Mitarbeiter"] is DBNull ? toInt(r["Gruppe"]) : toInt(r["Mitarbeiter"]),
                IsObserver = toInt(r["Beobachter"]) == 1
            }).ToArray());
        }

        public async Task<QueryResponse<Appointment>> getWorkstepAppointment(int workstepId)
        {
            DataTable dt = await Sql.Select("select TICKETID, Erinnerung, Termin_Ort, AutoErinnerung from tickets where ID = @workstepId", [new SqlParameter("@workstepId", workstepId)]);
            if (dt.Rows.Count == 0)
            {
                return new QueryResponse<Appointment>(false, ResponseType.NotFound, "Der angegebene Arbeitsschritt konnte nicht gefunden werden.");
            }
            DataRow r = dt.Rows[0];
            // A missing Erinnerung comes back as DateTime.MinValue.
            return new QueryResponse<Appointment>(ResponseType.OK, new Appointment(toInt(r["AutoErinnerung"]) == 1, toDate(r["Erinnerung"]), toInt(r["Termin_Ort"]))
            {
                TicketId = toInt(r["TICKETID"]),
                WorkstepId = workstepId
            });
        }

        #endregion

        #region Entries

        /// <summary>
        /// Entries of a workstep (workstepId above 0) or of a task (taskId above 0), newest first, in
        /// pages of 20 from offset; a search text matches the plain text, a contentId one entry.
        /// </summary>
        public async Task<QueryResponse<WorkstepContent[]>> getWorkstepContent(string search, int workstepId, int taskId, int offset = 0, int contentId = -1)
        {
            var paramList = new List<SqlParameter>
            {
                new SqlParameter("@workstepId", workstepId),
                new SqlParameter("@taskId", taskId),
                new SqlParameter("@search", "%" + search + "%"),
                new SqlParameter("@contentId", contentId),
                new SqlParameter("@offset", offset),
                new SqlParameter("@limit", contentPageSize)
            };
            // Entries marked Geloescht are left out. With workstepId and taskId both 0 and no
            // other filter, entries of all worksteps are paged together.
            string where = "where COALESCE(tt.Geloescht, 0) = 0";
            if (workstepId > 0) where += " and tt.TicketsID = @workstepId";
            if (taskId > 0) where += " and tt.Taetigkeit = @taskId";
            if (!string.IsNullOrEmpty(search)) where += " and tt.PlainText like @search";
            if (contentId > 0) where += " and tt.ID = @contentId";
            // Example: offset 40 returns the 41st to 60th newest matching entries. The ID
            // tie-break fixes the order of entries with the same time.
            DataTable dt = await Sql.Select("select tt.*, ta.Bezeichnung as ArtBezeichnung from TicketTexteHTML tt left join Ticket_Art ta on ta.ID = tt.Art " +
                $"{where} order by tt.Datum desc, tt.ID desc OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY", paramList);
            // An entry counts as a mail when Mail is 1 or it references a MailID. The sender Art
            // takes VonAdresse as its Type and Von as its text.
            return new QueryResponse<WorkstepContent[]>(ResponseType.OK, dt.Rows.Cast<DataRow>().Select(r => new WorkstepContent(toInt(r["ID"]), toStr(r["HTMLText"]), toStr(r["Von"]),
                new Art(toInt(r["Art"]), toStr(r["ArtBezeichnung"])), new Art { Type = toInt(r["VonAdresse"]), Description = toStr(r["Von"]) }, toInt(r["Mail"]) == 1 || toInt(r["MailID"]) > 0, toDate(r["Datum"]))
            {
                plainText = toStr(r["PlainText"]),
                ticketId = toInt(r["TicketID"]),
                workstepId = toInt(r["TicketsID"]),
                taskId = toInt(r["Taetigkeit"])
            }).ToArray());
        }

        /// <summary>
        /// Adds an entry and tells the other assigned employees. With sendCustomerMail the contact
        /// persons of the ticket's address with an active online account get a mail with the link
        /// baseUrl, when the ticket is released for them.
        /// </summary>
        public async Task<QueryResponse<WorkstepContent>> createNewWorkstepContent(WorkstepContent content, bool sendCustomerMail = false, string baseUrl = "")
        {
            var paramList = new List<SqlParameter> { new SqlParameter("@workstepId", content.workstepId) };
            DataTable workstep = await Sql.Select("select ts.TICKETID, t.Bezeichnung, t.Adresse, t.OnlineFreigabe from tickets ts join ticket t on t.ID = ts.TICKETID where ts.ID = @workstepId", paramList);
            // The workstep must exist, and at least one of HtmlText or plainText must be
            // non-empty.
            if (workstep.Rows.Count == 0 || (string.IsNullOrEmpty(content.HtmlText) && string.IsNullOrEmpty(content.plainText)))
            {
                return new QueryResponse<WorkstepContent>(false, ResponseType.BadRequest, "Bitte geben Sie einen Arbeitsschritt und einen Inhalt an.");
            }
            DataRow ticket = workstep.Rows[0];
            content.ticketId = toInt(ticket["TICKETID"]);
            // The server's clock, not the client's, dates the entry.
            content.date = DateTime.Now;
            int userId = Helper.getIdFromJWT();
            // Mails keep the sender text as sent, falling back to the from description. Other
            // entries get the from description, " / " and the date formatted in the server's
            // culture.
            string from = content.IsMail ? content.UserText ?? content.from?.Description : content.from?.Description + " / " + content.date;
            paramList.AddRange([
                new SqlParameter("@ticketId", content.ticketId),
                new SqlParameter("@userId", userId),
                new SqlParameter("@date", content.date),
                new SqlParameter("@plainText", (object?)content.plainText ?? DBNull.Value),
                new SqlParameter("@content", (object?)content.HtmlText ?? DBNull.Value),
                new SqlParameter("@artId", orNull(content.art?.Id ?? 0)),
                new SqlParameter("@addressFrom", content.from?.Type ?? 0),
                new SqlParameter("@from", (object?)from ?? DBNull.Value),
                new SqlParameter("@mail", content.IsMail ? 1 : 0),
                new SqlParameter("@taskId", orNull(content.taskId))]);
            // Insert returns the new row's id, so the returned content carries its database id.
            content.Id = await Sql.Insert("insert into TicketTexteHTML (TicketID, TicketsID, Mitarbeiter, Datum, PlainText, HTMLText, Art, VonAdresse, Von, Mail, Taetigkeit) " +
                "values (@ticketId, @workstepId, @userId, @date, @plainText, @content, @artId, @addressFrom, @from, @mail, @taskId)", paramList);
            if (content.Id <= 0)
            {
                return new QueryResponse<WorkstepContent>(false, ResponseType.ServerError, "Beim Speichern des Eintrags ist leider ein Fehler aufgetreten.");
            }
            content.UserText = from;
            // Ticket and workstep get their new LastUpdate before anyone is notified.
            await TicketSaveManager.UpdateLastUpdate(content.ticketId, content.workstepId);

            // Only directly assigned employees other than the author are notified; group rows have
            // no Mitarbeiter and drop out.
            DataTable employees = await Sql.Select("select distinct Mitarbeiter from ticket_bearbeiter where Tickets = @workstepId and Mitarbeiter is not null and Mitarbeiter <> @userId", paramList);
            if (employees.Rows.Count > 0)
            {
                // Sent in the background, so the response does not wait for the push service.
                await Notification.SendNotifications($"Neuer Eintrag im Ticket \"{toStr(ticket["Bezeichnung"])}\"", toStr(ticket["Bezeichnung"]) ?? "Ticket",
                    employees.Rows.Cast<DataRow>().Select(r => toInt(r["Mitarbeiter"])).ToArray(),
                    new OneSignalAdditionalDataContentAdd { ticketId = content.ticketId, workstepId = content.workstepId, contentId = content.Id }, true);
            }

            // Customers are mailed only when the caller asks for it and the ticket is released
            // online.
            if (sendCustomerMail && toInt(ticket["OnlineFreigabe"]) == 1)
            {
                // Recipients are the contact persons of the ticket's address who have an active
                // online account and an e-mail. distinct keeps one row per address.
                DataTable contacts = await Sql.Select("select distinct ap.EMail from ansprechpartner ap join OnlineAccounts oa on oa.AnsprechpartnerID = ap.ID where ap.Adresse = @address and oa.Aktiv = 1 and ap.EMail is not null",
                    [new SqlParameter("@address", ticket["Adresse"])]);
                foreach (DataRow contact in contacts.Rows)
                {
                    QueryResponse<object> mailResult = await Mail.sendContactpersonTicketReleaseMail(baseUrl, toStr(ticket["Bezeichnung"]), toStr(contact["EMail"]));
                    // The first failed mail ends the loop with a ServerError. The entry is already
                    // saved by then, and the remaining contacts are not mailed.
                    if (!mailResult.Success)
                    {
                        return new QueryResponse<WorkstepContent>(false, ResponseType.ServerError, mailResult.Message);
                    }
                }
            }
            return new QueryResponse<WorkstepContent>(ResponseType.Created, content);
        }

        public async Task<QueryResponse<object>> deleteWorkstepContent(int contentId)
        {
            var paramList = new List<SqlParameter> { new SqlParameter("@contentId", contentId) };
            if ((await Sql.Select("select ID from TicketTexteHTML where ID = @contentId", paramList)).Rows.Count == 0)
            {
                return new QueryResponse<object>(false, ResponseType.BadRequest, "Der angegebene Eintrag existiert nicht.");
            }
            // The row itself is removed; the Geloescht flag that the list queries filter on is not
            // used here.
            await Sql.UpdateOrDelete("delete from TicketTexteHTML where ID = @contentId", paramList);
            return new QueryResponse<object>(ResponseType.OK);
        }

        #endregion

        #region Tasks

        public async Task<QueryResponse<WTask[]>> getAllWorkstepTasks(int workstepId)
        {
            // The inner join with tickets returns tasks only for an existing workstep. Anzahl is
            // the number of entries linked to each task.
            DataTable dt = await Sql.Select("select tae.ID, tae.Bezeichnung, tae.Abgeschlossen, tae.Sort, ts.TICKETID, (select count(*) from TicketTexteHTML tt where tt.Taetigkeit = tae.ID) as Anzahl " +
                "from taetigkeiten tae join tickets ts on ts.ID = tae.TicketsID where tae.TicketsID = @workstepId order by tae.Sort, tae.ID", [new SqlParameter("@workstepId", workstepId)]);
            return new QueryResponse<WTask[]>(ResponseType.OK, dt.Rows.Cast<DataRow>().Select(r => new WTask
            {
                ID = toInt(r["ID"]),
                Description = toStr(r["Bezeichnung"]),
                Checked = toInt(r["Abgeschlossen"]) == 1,
                OrderNumber = toInt(r["Sort"]),
                ContentCount = toInt(r["Anzahl"]),
                TicketID = toInt(r["TICKETID"]),
                WorkstepId = workstepId
            }).ToArray());
        }

        /// <summary>The new task goes after the workstep's last one.</summary>
        public async Task<QueryResponse<WTask>> addNewTask(int workstepId, WTask task)
        {
            var paramList = new List<SqlParameter> { new SqlParameter("@workstepId", workstepId) };
            // Returns the workstep's ticket and the highest Sort among its tasks, or no row when
            // the workstep does not exist.
            DataTable dt = await Sql.Select("select ts.TICKETID, (select max(Sort) from taetigkeiten where TicketsID = @workstepId) as Sort from tickets ts where ts.ID = @workstepId", paramList);
            if (dt.Rows.Count == 0 || string.IsNullOrEmpty(task.Description))
            {
                return new QueryResponse<WTask>(false, ResponseType.BadRequest, "Bitte geben Sie einen bestehenden Arbeitsschritt und eine Bezeichnung an.");
            }
            // max(Sort) is NULL for the first task, giving 1. Otherwise the task goes one after
            // the last, e.g. a max of 4 gives 5.
            task.OrderNumber = toInt(dt.Rows[0]["Sort"]) + 1;
            task.TicketID = toInt(dt.Rows[0]["TICKETID"]);
            task.WorkstepId = workstepId;
            paramList.AddRange([new SqlParameter("@description", task.Description), new SqlParameter("@checked", task.Checked ? 1 : 0), new SqlParameter("@sort", task.OrderNumber)]);
            task.ID = await Sql.Insert("insert into taetigkeiten (TicketsID, Bezeichnung, Abgeschlossen, Sort) values (@workstepId, @description, @checked, @sort)", paramList);
            // The given task object is returned with its new ID, position, ticket and workstep
            // filled in.
            return new QueryResponse<WTask>(ResponseType.Created, task);
        }

        public async Task<QueryResponse<WTask>> updateTask(WTask task)
        {
            // All three columns are overwritten. An unknown ID updates nothing and still answers
            // OK.
            await Sql.UpdateOrDelete("update taetigkeiten set Bezeichnung = @description, Abgeschlossen = @checked, Sort = @sort where ID = @id",
                [new SqlParameter("@description", task.Description), new SqlParameter("@checked", task.Checked ? 1 : 0), new SqlParameter("@sort", task.OrderNumber), new SqlParameter("@id", task.ID)]);
            return new QueryResponse<WTask>(ResponseType.OK, task);
        }

        /// <param name="order">Task id and its new order number.</param>
        public async Task<QueryResponse<object>> reorderWorkstepTasks(List<KeyValuePair<int, int>> order)
        {
            // One update per pair, each its own statement. Example: [(12, 1), (9, 2)] gives task
            // 12 Sort 1 and task 9 Sort 2. Tasks not listed keep their Sort.
            foreach (var item in order)
            {
                await Sql.UpdateOrDelete("update taetigkeiten set Sort = @sort where ID = @id", [new SqlParameter("@sort", item.Value), new SqlParameter("@id", item.Key)]);
            }
            return new QueryResponse<object>(ResponseType.OK);
        }

        /// <summary>The task's entries stay in the workstep.</summary>
        public async Task<QueryResponse<object>> deleteTask(int taskId)
        {
            var paramList = new List<SqlParameter> { new SqlParameter("@taskId", taskId) };
            // Entries are detached first, so none still points at the task once its row is gone.
            await Sql.UpdateOrDelete("update TicketTexteHTML set Taetigkeit = NULL where Taetigkeit = @taskId", paramList);
            await Sql.UpdateOrDelete("delete from taetigkeiten where ID = @taskId", paramList);
            return new QueryResponse<object>(ResponseType.OK);
        }

        #endregion

        #region Times

        public async Task<QueryResponse<TicketTime[]>> getAllWorkstepTimes(int workstepId)
        {
            // Running times are included too; their NULL Datum_bis reads as DateTime.MinValue.
            DataTable dt = await Sql.Select("select tz.ID, tz.Datum_von, tz.Datum_bis, tz.Notiz, tz.Taetigkeit, tz.Mitarbeiter, m.Vorname, m.Name from ticket_zeiten tz left join mitarbeiter m on m.ID = tz.Mitarbeiter " +
                "where tz.Tickets_ID = @workstepId order by tz.Datum_von", [new SqlParameter("@workstepId", workstepId)]);
            // Trimming removes the space when the first or last name is missing; with both missing
            // the name is an empty string.
            return new QueryResponse<TicketTime[]>(ResponseType.OK, dt.Rows.Cast<DataRow>().Select(r => new TicketTime(toInt(r["ID"]), toDate(r["Datum_von"]), toDate(r["Datum_bis"]), toStr(r["Notiz"]),
                $"{toStr(r["Vorname"])} {toStr(r["Name"])}".Trim(), toInt(r["Taetigkeit"]), toInt(r["Mitarbeiter"]))
            {
                WorkstepId = workstepId
            }).ToArray());
        }

        /// <summary>The caller's running timers.</summary>
        public async Task<QueryResponse<ActiveTicketTime[]>> getAllActiveWorkTimes()
        {
            return new QueryResponse<ActiveTicketTime[]>(ResponseType.OK, (await selectActiveTimes("tz.Mitarbeiter = @userId", [new SqlParameter("@userId", Helper.getIdFromJWT())])).ToArray());
        }

        private async Task<List<ActiveTicketTime>> selectActiveTimes(string where, List<SqlParameter> paramList)
        {
            // A time is running while Datum_bis is NULL. The where fragment goes into the SQL as
            // given, so its parameters must be in paramList.
            DataTable dt = await Sql.Select("select tz.ID, tz.Datum_von, tz.Ticket_ID, tz.Tickets_ID, tz.Taetigkeit, tz.Mitarbeiter, t.Bezeichnung, tae.Bezeichnung as TaetigkeitBezeichnung from ticket_zeiten tz " +
                $"left join ticket t on t.ID = tz.Ticket_ID left join taetigkeiten tae on tae.ID = tz.Taetigkeit where tz.Datum_bis is null and {where} order by tz.Datum_von", paramList);
            return dt.Rows.Cast<DataRow>().Select(r => new ActiveTicketTime
            {
                id = toInt(r["ID"]),
                timeFrom = toDate(r["Datum_von"]),
                ticketId = toInt(r["Ticket_ID"]),
                workstepId = toInt(r["Tickets_ID"]),
                ticketName = toStr(r["Bezeichnung"]),
                taskId = toInt(r["Taetigkeit"]),
                taskDescription = toStr(r["TaetigkeitBezeichnung"]),
                employeeId = toInt(r["Mitarbeiter"])
            }).ToList();
        }

        /// <summary>
        /// Id 0 starts a timer for the caller on the workstep (at TimeFromAsISOString or now);
        /// another id stops that running timer (at TimeToAsISOString or now) and stores its duration.
        /// A timer started more than 24 hours before is not stopped.
        /// </summary>
        public async Task<QueryResponse<TicketTime>> addNewTicketTime(TicketTime time)
        {
            var paramList = new List<SqlParameter> { new SqlParameter("@id", time.Id), new SqlParameter("@note", (object?)time.Note ?? DBNull.Value) };
            // Id 0 starts a new record; any other id names a running record to stop.
            if (time.Id == 0)
            {
                // DateTime.MinValue in TimeFromAsISOString means no start time was sent.
                time.TimeFrom = time.TimeFromAsISOString != DateTime.MinValue ? time.TimeFromAsISOString : DateTime.Now;
                DataTable ticket = await Sql.Select("select TICKETID from tickets where ID = @workstepId", [new SqlParameter("@workstepId", time.WorkstepId)]);
                if (ticket.Rows.Count == 0)
                {
                    return new QueryResponse<TicketTime>(false, ResponseType.BadRequest, "Der angegebene Arbeitsschritt existiert nicht.");
                }
                time.TicketId = toInt(ticket.Rows[0]["TICKETID"]);
                paramList.AddRange([new SqlParameter("@ticketId", time.TicketId), new SqlParameter("@workstepId", time.WorkstepId), new SqlParameter("@userId", Helper.getIdFromJWT()),
                    new SqlParameter("@from", time.TimeFrom), new SqlParameter("@taskId", orNull(time.TaskId))]);
                // Only the start is written; the NULL Datum_bis marks the time as running.
                time.Id = await Sql.Insert("insert into ticket_zeiten (Ticket_ID, Tickets_ID, Mitarbeiter, Datum_von, Notiz, Taetigkeit) values (@ticketId, @workstepId, @userId, @from, @note, @taskId)", paramList);
                time.isNewTime = true;
                // A start answers OK, not Created, with isNewTime telling the caller that a record
                // was started.
                return new QueryResponse<TicketTime>(ResponseType.OK, time);
            }
            // Only running records match, so stopping the same record twice gives BadRequest the
            // second time.
            DataTable dt = await Sql.Select("select Datum_von, Ticket_ID, Tickets_ID from ticket_zeiten where ID = @id and Datum_bis is null", paramList);
            if (dt.Rows.Count == 0)
            {
                return new QueryResponse<TicketTime>(false, ResponseType.BadRequest, "Die angegebene Zeit läuft nicht.");
            }
            // The start time comes from the database, not from the request.
            time.TimeFrom = toDate(dt.Rows[0]["Datum_von"]);
            time.TimeTo = time.TimeToAsISOString != DateTime.MinValue ? time.TimeToAsISOString : DateTime.Now;
            // Example: started at 08:00 yesterday and stopped at 09:00 today is 25 hours, which is
            // refused. The record stays running.
            if (time.TimeTo - time.TimeFrom > TimeSpan.FromHours(24))
            {
                return new QueryResponse<TicketTime>(false, ResponseType.Conflict, "Die Zeit läuft seit mehr als 24 Stunden und kann nicht gestoppt werden.");
            }
            // The duration is cut to whole seconds: 09:00:00 to 10:15:30.7 stores 01:15:30.
            paramList.AddRange([new SqlParameter("@to", time.TimeTo), new SqlParameter("@duration", TimeSpan.FromSeconds(Math.Floor((time.TimeTo - time.TimeFrom).TotalSeconds)))]);
            // COALESCE keeps the stored note when the request sends none.
            await Sql.UpdateOrDelete("update ticket_zeiten set Datum_bis = @to, Dauer = @duration, Notiz = COALESCE(@note, Notiz) where ID = @id", paramList);
            // Ticket and workstep are taken from the stored record, not from the request.
            time.TicketId = toInt(dt.Rows[0]["Ticket_ID"]);
            time.WorkstepId = toInt(dt.Rows[0]["Tickets_ID"]);
            return new QueryResponse<TicketTime>(ResponseType.OK, time);
        }

        public async Task<QueryResponse<object>> deleteTicketTime(int timeId)
        {
            var paramList = new List<SqlParameter> { new SqlParameter("@id", timeId) };
            if ((await Sql.Select("select ID from ticket_zeiten where ID = @id", paramList)).Rows.Count == 0)
            {
                return new QueryResponse<object>(false, ResponseType.BadRequest, "Die angegebene Zeit existiert nicht.");
            }
            await Sql.UpdateOrDelete("delete from ticket_zeiten where ID = @id", paramList);
            return new QueryResponse<object>(ResponseType.OK);
        }

        #endregion

        #region Calendar and search

        /// <summary>Appointments of the day in worksteps the employee is assigned to.</summary>
        public async Task<QueryResponse<AppointmentItem[]>> getAllAppointmentsByDate(DateTime date, int userId)
        {
            // Only direct employee assignments count, not group ones, and distinct folds repeated
            // assignments to one workstep. The day runs from midnight up to, but not including,
            // the next midnight.
            DataTable dt = await Sql.Select("select distinct ts.ID, ts.Bezeichnung, ts.Erinnerung, ts.Termin_Ort, t.ID as TicketID, t.Bezeichnung as TicketBezeichnung, t.TicketNR from tickets ts " +
                "join ticket t on t.ID = ts.TICKETID join ticket_bearbeiter tb on tb.Tickets = ts.ID where tb.Mitarbeiter = @userId and t.Sichtbar = 1 and ts.Erinnerung >= @day and ts.Erinnerung < @nextDay order by ts.Erinnerung",
                [new SqlParameter("@userId", userId), new SqlParameter("@day", date.Date), new SqlParameter("@nextDay", date.Date.AddDays(1))]);
            return new QueryResponse<AppointmentItem[]>(ResponseType.OK, dt.Rows.Cast<DataRow>().Select(r => new AppointmentItem
            {
                WorkstepId = toInt(r["ID"]),
                Description = toStr(r["Bezeichnung"]),
                TicketDescription = toStr(r["TicketBezeichnung"]),
                TicketNumber = toStr(r["TicketNR"]),
                TicketId = toInt(r["TicketID"]),
                time = toDate(r["Erinnerung"]),
                isOutdoor = toInt(r["Termin_Ort"]) == 1
            }).ToArray());
        }

        public async Task<QueryResponse<ContentQuickSearch[]>> getAllTicketContent(string searchText)
        {
            // Searches the plain text of undeleted entries in visible tickets, newest first. An
            // empty search text matches every entry whose PlainText is not NULL.
            DataTable dt = await Sql.Select($"select tt.TicketsID, tt.PlainText, {ticketColumns} from TicketTexteHTML tt join ticket t on t.ID = tt.TicketID left join adressen a on a.ID = t.Adresse " +
                "where t.Sichtbar = 1 and COALESCE(tt.Geloescht, 0) = 0 and tt.PlainText like @search order by tt.Datum desc", [new SqlParameter("@search", "%" + searchText + "%")]);
            return new QueryResponse<ContentQuickSearch[]>(ResponseType.OK, dt.Rows.Cast<DataRow>().Select(r => new ContentQuickSearch
            {
                WorkstepId = toInt(r["TicketsID"]),
                Ticket = toTicketBase(r),
                Content = toStr(r["PlainText"])
            }).ToArray());
        }

        #endregion

        #region Customer portal

        private async Task<DataTable> selectCustomer()
        {
            // In the customer portal the JWT id is a contact person's ID, not an employee's. The
            // contact's address is joined in.
            return await Sql.Select("select ap.ID, ap.Vorname, ap.Name, a.ID as AdresseID, a.Nummer, a.Fremd_ID, a.EMail, coalesce(nullif(a.Firma1, ''), a.Suchbegriff) as Suchbegriff " +
                "from ansprechpartner ap join adressen a on a.ID = ap.Adresse where ap.ID = @customerId", [new SqlParameter("@customerId", Helper.getIdFromJWT())]);
        }

        public async Task<QueryResponse<AddressBase>> getCurrentAddressForCustomer()
        {
            DataTable dt = await selectCustomer();
            // No row means the contact person does not exist or has no address.
            if (dt.Rows.Count == 0)
            {
                return new QueryResponse<AddressBase>(false, ResponseType.NotFound, "Ihrem Zugang ist keine Adresse zugeordnet.");
            }
            DataRow r = dt.Rows[0];
            return new QueryResponse<AddressBase>(ResponseType.OK, new AddressBase(toInt(r["AdresseID"]), toStr(r["Nummer"]), toStr(r["Suchbegriff"]), toInt(r["Fremd_ID"]), toStr(r["EMail"])));
        }

        /// <summary>The released, visible tickets of the customer's address.</summary>
        public async Task<QueryResponse<TicketBase[]>> getTicketsByCustomerId(string searchText)
        {
            // The joins reach the tickets of the caller's address through the contact person. Only
            // released and visible tickets are listed, most recently changed first.
            DataTable dt = await Sql.Select($"select {ticketColumns} from ticket t join adressen a on a.ID = t.Adresse join ansprechpartner ap on ap.Adresse = a.ID " +
                "where ap.ID = @customerId and t.Sichtbar = 1 and t.OnlineFreigabe = 1 and (t.Bezeichnung like @search or t.TicketNR like @search) order by t.LastUpdate desc",
                [new SqlParameter("@customerId", Helper.getIdFromJWT()), new SqlParameter("@search", "%" + searchText + "%")]);
            return new QueryResponse<TicketBase[]>(ResponseType.OK, dt.Rows.Cast<DataRow>().Select(r => toTicketBase(r)).ToArray());
        }

        public async Task<QueryResponse<Models.Super.Person[]>> getEmployeesForCustomer(int workstepId)
        {
            // Observers are left out, and group rows drop out of the join with mitarbeiter.
            DataTable dt = await Sql.Select("select distinct m.ID, m.Vorname, m.Name from ticket_bearbeiter tb join mitarbeiter m on m.ID = tb.Mitarbeiter where tb.Tickets = @workstepId and COALESCE(tb.Beobachter, 0) = 0",
                [new SqlParameter("@workstepId", workstepId)]);
            return new QueryResponse<Models.Super.Person[]>(ResponseType.OK, dt.Rows.Cast<DataRow>().Select(r => new Models.Super.Person(toInt(r["ID"]), toStr(r["Vorname"]), toStr(r["Name"]))).ToArray());
        }

        public async Task<QueryResponse<Attachment[]>> getAttachmentsForCustomer(int ticketId)
        {
            return new QueryResponse<Attachment[]>(ResponseType.OK, await getAttachments(ticketId));
        }

        private async Task<Attachment[]> getAttachments(int ticketId)
        {
            // Attachments of the whole ticket across all its worksteps, oldest first.
            DataTable dt = await Sql.Select("select ID, Bezeichnung, Identifikation, Beschreibung, Anzahl, Datum, Tickets_ID, Berechnen from Ticket_Anhaenge where Ticket_ID = @ticketId order by Datum", [new SqlParameter("@ticketId", ticketId)]);
            // A NULL Anzahl counts as 0. Identifikation becomes ManagerId only for rows named
            // "Artikel"; all others get 0.
            return dt.Rows.Cast<DataRow>().Select(r => new Attachment(toInt(r["ID"]), toStr(r["Beschreibung"]), toStr(r["Bezeichnung"]), r["Anzahl"] is DBNull ? 0 : Convert.ToDouble(r["Anzahl"]), toDate(r["Datum"]), toInt(r["Tickets_ID"]))
            {
                ToCalculate = toInt(r["Berechnen"]) == 1,
                ManagerId = toStr(r["Bezeichnung"]) == "Artikel" ? toInt(r["Identifikation"]) : 0
            }).ToArray();
        }

        /// <summary>The workstep's target time in seconds.</summary>
        public async Task<QueryResponse<int>> getWorkstepTargetTime(int workstepId)
        {
            DataTable dt = await Sql.Select("select SollZeit from tickets where ID = @workstepId", [new SqlParameter("@workstepId", workstepId)]);
            if (dt.Rows.Count == 0)
            {
                return new QueryResponse<int>(false, ResponseType.NotFound, "Der angegebene Arbeitsschritt konnte nicht gefunden werden.");
            }
            return new QueryResponse<int>(ResponseType.OK, toInt(dt.Rows[0]["SollZeit"]));
        }

        /// <summary>
        /// A ticket for the customer's address, released to the customer, with the type and the
        /// employees or group of the customer-login settings (AllocationType "group" takes the group).
        /// </summary>
        public async Task<QueryResponse<TicketBase>> createNewTicketByCustomer(NewTicket newTicket)
        {
            DataTable customer = await selectCustomer();
            // A contact person that is not found, a missing body and an empty description all give
            // the same BadRequest.
            if (customer.Rows.Count == 0 || newTicket == null || string.IsNullOrEmpty(newTicket.Description))
            {
                return new QueryResponse<TicketBase>(false, ResponseType.BadRequest, "Bitte geben Sie eine Bezeichnung für das Ticket an.");
            }
            var settings = CustomerLoginService.CustomerLoginSettings;
            // Address and type come from the contact person and the settings, replacing any values
            // the customer sent.
            newTicket.Address = toInt(customer.Rows[0]["AdresseID"]);
            newTicket.Art = settings.TicketArt;
            bool byGroup = settings.AllocationType == "group";
            // Creator 0 is stored as NULL. With AllocationType group, SelectedGroup is assigned
            // and no employee; otherwise the configured employees are assigned, or none when the
            // list is null. The ticket is released online.
            return await insertTicket(newTicket, 0, byGroup ? [] : settings.Employees ?? [], byGroup ? settings.SelectedGroup : 0, true);
        }

        #endregion
    }
}
