using Models;
using Microsoft.Extensions.Configuration;
using Models.Interfaces;
using Models.Extentions;
using System.Data;
using System.Text.RegularExpressions;

namespace Services
{
    /// <summary>
    /// Handles all save operations the user can execute on a ticket. Every save trigger for ticket will lead into one method
    /// in this manageer class. The method will call sql querys, check for null exceptions and notify the database about any
    /// changes.
    /// </summary>
    public class TicketSaveManager
    {

        public Notification Notification { get; }
        public Mail Mail { get; }
        private readonly Helper helper;
        private readonly AddressManager addressManager;
        private readonly TicketEditInfoManager ticketEditInfoManager;
        public ISQL Sql { get; }

        public TicketSaveManager(ISQL sql, Helper helper, AddressManager addressManager, TicketEditInfoManager ticketEditInfoManager, Notification notification, Mail mail)
        {
            this.Sql = sql;
            this.helper = helper;
            this.addressManager = addressManager;
            this.ticketEditInfoManager = ticketEditInfoManager;
            this.Notification = notification;
            this.Mail = mail;
        }

        /// <summary>
        /// Checks that a column name is a plain identifier before it is put into a query.
        /// </summary>
        private static bool IsValidColumnName(string column)
        {
            // The column is accepted only when it starts with a letter or underscore and then has
            // only letters, digits or underscores. So "Status_ID" passes and "a;b" or "1x" fail.
            // This is what stops free text from reaching the query.
            return !string.IsNullOrEmpty(column) && Regex.IsMatch(column, "^[A-Za-z_][A-Za-z0-9_]*$");
        }

        /// <summary>
        /// Updates the LastUpdate column in the tickets database to get software if seach tag has updated.
        /// </summary>
        /// <param name="ticketId">The ticket-Id of which lastUpdate should be updated</param>
        /// <param name="workstepId">If of the workstep of which the lastUpdate should be updated</param>
        public async Task UpdateLastUpdate(int ticketId, int workstepId = 0)
        {
            // A ticketId of 0 means no ticket, so nothing is written, not even for the work step.
            if (ticketId == 0)
            {
                return;
            }
            List<System.Data.SqlClient.SqlParameter> paramList = new List<System.Data.SqlClient.SqlParameter>();
            paramList.Add(new System.Data.SqlClient.SqlParameter("@time", DateTime.Now));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@ticketId", ticketId));
            await Sql.UpdateOrDelete("update ticket set lastUpdate = @time where ID = @ticketId", paramList);

            // A workstepId of 0, the default, updates only the ticket row.
            if (workstepId == 0)
            {
                return;
            }
            // The list still holds @time and @ticketId from the first query, so both statements
            // stamp the same time value.
            paramList.Add(new System.Data.SqlClient.SqlParameter("@workstepId", workstepId));
            await Sql.UpdateOrDelete("update tickets set lastUpdate = @time where ID = @workstepId", paramList);
        }

        /// <summary>
        /// Updates a property of a workstep-editor-page
        /// </summary>
        /// <param name="column">Column in the tickets table in which the data should be updated</param>
        /// <param name="state">Property WorkstepId must be set. (Json data will be deserilized as TicketSaveRequest but using the factory will create the the object needed.) </param>
        /// <param name="value">New value for the column</param>
        /// <returns>Whether the column was updated with success.</returns>
        public async Task<QueryResponse<object>> updateSingleWorkstepField(string column, WorkstepSaveRequest state, object value)
        {
            if (!IsValidColumnName(column))
            {
                return new QueryResponse<object>(false, ResponseType.BadRequest, "Beim Speichern ist leider ein Fehler aufgetreten");
            }
            List<System.Data.SqlClient.SqlParameter> paramList = new List<System.Data.SqlClient.SqlParameter>();

            paramList.Add(new System.Data.SqlClient.SqlParameter("@newState", value));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@workstepId", state.workstepId));

            // Setting progress to 0 or 100 when the Berechnen property is changed.
            string berechnen_prozent = column == "Berechnen" ? $", Berechnen_prozent = {((int)value == 0 ? 0 : 100)}" : "";

            // The column name is only spliced into the SQL after passing IsValidColumnName; the
            // value itself always goes in as @newState. Berechnen_prozent is written as a literal
            // 0 or 100, so the cast of value to int must hold whenever column is "Berechnen".
            if (await Sql.UpdateOrDelete($"update tickets set {column} = @newState " + berechnen_prozent + " where id = @workstepId", paramList))
            {
                // This cast assumes state is really a TicketSaveRequest; a plain
                // WorkstepSaveRequest here throws InvalidCastException after the update has
                // already run. A ticketId of 0 or less skips the change-time update.
                if (((TicketSaveRequest)state).ticketId > 0)
                {
                    await UpdateLastUpdate(((TicketSaveRequest)state).ticketId, state.workstepId);
                }
                return new QueryResponse<object>(ResponseType.OK);
            }
            return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Speichern ist leider ein Fehler aufgetreten");
        }
        /// <summary>
        /// Updates a property of a ticket-editor-page
        /// </summary>
        /// <param name="column">Column in the ticket abel in which the info should be updated.</param>
        /// <param name="newState">New state of article</param>
        /// <param name="ticketId">The Id of the opened ticket.</param>
        /// <returns>Whether the request was seccussful</returns>
        public async Task<QueryResponse<object>> updateSingleTicketField(string column, object newState, int ticketId)
        {
            if (!IsValidColumnName(column))
            {
                return new QueryResponse<object>(false, ResponseType.BadRequest, "Beim Speichern ist leider ein Fehler aufgetreten");
            }
            List<System.Data.SqlClient.SqlParameter> paramList = new List<System.Data.SqlClient.SqlParameter>();
            paramList.Add(new System.Data.SqlClient.SqlParameter("@newState", newState));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@ticketId", ticketId));
            if (await Sql.UpdateOrDelete("update ticket set " + column + " = @newState where id = @ticketId", paramList))
            {
                await UpdateLastUpdate(ticketId);
                return new QueryResponse<object>(ResponseType.OK);
            }
            return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Speichern ist leider ein Fehler aufgetreten");
        }

        /// <summary>
        /// Adds a employee or group as editor to an workstep
        /// </summary>
        /// <param name="ca">The object to transmitt all information like id ids of worksteps and tickets to perfomer the operation.</param>
        /// <returns>The state of the request</returns>
        public async Task<QueryResponse<object>> updateEmployeeList(ChangeEditor ca)
        {
            // All three ids must be non-zero; the delete path needs workstepId and the id, and the
            // insert needs all of them.
            if (ca.Id == 0 || ca.WorkstepId == 0 || ca.TicketId == 0)
            {
                return new QueryResponse<object>(false, ResponseType.BadRequest, "Fehlende Attribute");
            }
            List<System.Data.SqlClient.SqlParameter> paramList = new List<System.Data.SqlClient.SqlParameter>();
            paramList.Add(new System.Data.SqlClient.SqlParameter("@id", ca.Id));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@workstepId", ca.WorkstepId));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@ticketId", ca.TicketId));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@observer", ca.IsObserver));

            // This picks the column to match against, either employee or group; IsEmployee decides
            // which one the id fills.
            string column = ca.IsEmployee ? "Mitarbeiter" : "Gruppe";
            if (ca.IsAdd)
            {
                if (await Sql.Insert($"insert into ticket_bearbeiter(Ticket, Tickets, {column}, Beobachter) values(@ticketId, @workstepId, @id, @observer)", paramList) == -1)
                {
                    return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Hinzufügen eines neuen Bearbeiters ist leider ein Fehler aufgetreten.");
                }
                await UpdateLastUpdate(ca.TicketId);
                // Push notification!		
                if (ca.Id != helper.getIdFromJWT())
                {
                    DataTable ticketInfo = await Sql.Select($"select Bezeichnung from ticket where ID = @ticketId", paramList);
                    if (ticketInfo.Rows.Count == 1 && ca.IsEmployee)
                    {
                        await Notification.SendNotifications($"Du wurdest von {helper.getFirstNameFromJWT()} {helper.getLastNameFromJWT()} einem Arbeitsschritt im Ticket \"{ticketInfo.Rows[0].DBValue("Bezeichnung", (string?)null)}\" zugeordnet.", ticketInfo.Rows[0].DBValue("Bezeichnung", "Neues Ticket"), new int[] { ca.Id }, new OneSignal.OneSignalAdditionalDataAllocation() { ticketId = ca.TicketId }, true);
                    }
                }

                return new QueryResponse<object>(ResponseType.Created);
            }
            // Removal matches on the work step and the editor column only, so every matching row
            // for that editor on this step is deleted, including duplicates.
            if (!await Sql.UpdateOrDelete($"delete from ticket_bearbeiter where Tickets = @workstepId and {column} = @id", paramList))
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Löschen eines bestehenden Mitarbeiters ist leider ein Fehler aufgetreten");
            }
            await UpdateLastUpdate(ca.TicketId);
            return new QueryResponse<object>(ResponseType.OK);
        }

        /// <summary>
        /// Updates the content of a ticket
        /// </summary>
        /// <param name="content">The object containing the HtmlText, the ContentId to edit and then PlainText to edit</param>
        /// <param name="contentId">The id of the content that should be edited.</param>
        /// <returns>whether the content could be updated.</returns>
        public async Task<QueryResponse<object>> updateWorkstepContent(WorkstepContent content, int contentId)
        {
            List<System.Data.SqlClient.SqlParameter> paramList = new List<System.Data.SqlClient.SqlParameter>();
            paramList.Add(new System.Data.SqlClient.SqlParameter("@content", content.HtmlText));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@contentId", contentId));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@plainText", content.plainText));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@date", DateTime.Now));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@artId", content.art.Id));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@addressFrom", content.from.Type));
            // Mail texts keep the user text as the sender. Other texts get the description plus
            // the local time, for example "Support / 01.02.2024 10:00:00" depending on culture.
            string from = content.IsMail ? content.UserText : content.from.Description + " / " + DateTime.Now.ToString();
            paramList.Add(new System.Data.SqlClient.SqlParameter("@from", from));
            if (await Sql.UpdateOrDelete($"update TicketTexteHTML set Datum = @date, HTMLText = @content, PlainText = @plainText, Von = @from, Art = @artId, VonAdresse = @addressFrom where id = @contentId", paramList))
            {
                await UpdateLastUpdate(content.ticketId);
                return new QueryResponse<object>(ResponseType.OK);
            }
            return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Speichern des Textes ist leider ein Fehler aufgetreten.");

        }

        /// <summary>
        /// Updates the customer-address of a ticket
        /// </summary>
        /// <param name="addressId">The new addressId or -1.</param>
        /// <param name="ticketId">The ticketId to the Id of the ticket that customer-adress should be updated.</param>
        /// <param name="workstepId">The worksteps contact person should be updated to null. Only if worksteoId > 0!!!</param>
        /// <returns>The id of the updated or inserted address.</returns>
        public async Task<QueryResponse<object>> updateTicketAddress(int addressId, int ticketId, int workstepId)
        {
            List<System.Data.SqlClient.SqlParameter> paramList = new List<System.Data.SqlClient.SqlParameter>();
            // The address is fetched or created first; -1 signals failure, and in that case the
            // ticket is left unchanged.
            int addressIdFromDB = await addressManager.addAddressfromManager(addressId);
            if (addressIdFromDB == -1)
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Es konnte keine Adresse aus der Datenbank geholt werden.");
            }

            paramList.Add(new System.Data.SqlClient.SqlParameter("@id", addressIdFromDB));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@ticketId", ticketId));
            if (!await Sql.UpdateOrDelete("update ticket set Adresse = @id where ID = @ticketId", paramList))
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Speichern der Addresse ist leider ein Fehler aufgetreten.");
            }
            await UpdateLastUpdate(ticketId);

            // When workstepId is above 0, the step's contact person is cleared, because it may
            // belong to the old address. This runs after the ticket is already saved, so a failure
            // here returns an error while the address change stays.
            if (workstepId > 0) // If workstepId is set the ticket-page-collection contact person should be set to null;
            {
                paramList.Add(new System.Data.SqlClient.SqlParameter("@workstepId", workstepId));
                if (!await Sql.UpdateOrDelete("update tickets set Ansprechpartner = NULL where ID = @workstepId", paramList))
                {
                    return new QueryResponse<object>(false, ResponseType.BadRequest, "Der angegebene Arbeitsschritt konnte nicht gefunden werden.");
                }

            }
            return new QueryResponse<object>(ResponseType.OK, addressIdFromDB);
        }

        /// <summary>
        /// Updates the contact person of a workstep
        /// </summary>
        /// <param name="workstepId">Workstepd whose contact person will be updated.</param>
        /// <param name="managerId">Contact person id or null</param>
        /// <param name="addressId">Addressid, does not have be addressId of ticket but must be address</param>
        /// <returns>The new contact person id or -1</returns>
        public async Task<QueryResponse<int>> updateTicketContactPerson(int workstepId, int managerId, int addressId)
        {
            List<System.Data.SqlClient.SqlParameter> paramList = new List<System.Data.SqlClient.SqlParameter>();
            // -1 from the manager means no contact person could be resolved, and then the work
            // step is not touched.
            int contactPersonId = await addressManager.addContactPersonFromManager(managerId, addressId);
            if (contactPersonId == -1)
            {
                return new QueryResponse<int>(false, ResponseType.ServerError, "Es konnte keine Kontaktperson aus der Datenbank geholt werden");
            }
            paramList.Add(new System.Data.SqlClient.SqlParameter("@workstepId", workstepId));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@contactPersonId", contactPersonId));

            if (!await Sql.UpdateOrDelete("update tickets set Ansprechpartner = @contactPersonId where ID = @workstepId ", paramList))
            {
                return new QueryResponse<int>(false, ResponseType.ServerError, "Beim Setzen des Ansprechpartners ist leider ein Fehler aufgetreten.");
            }
            return new QueryResponse<int>(ResponseType.OK, contactPersonId);
        }

        /// <summary>
        /// Updates the state of a ticket
        /// </summary>
        /// <param name="ticketId">The ticketid of the ticket whose status should be changed.</param>
        /// <param name="stateId">The stateId of the new ticket state.</param>
        /// <returns>Whether the ticket was updated</returns>
        public async Task<QueryResponse<object>> updateTicketState(int ticketId, int stateId)
        {
            List<System.Data.SqlClient.SqlParameter> paramList = new List<System.Data.SqlClient.SqlParameter>();
            paramList.Add(new System.Data.SqlClient.SqlParameter("@ticketId", ticketId));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@stateId", stateId));

            QueryResponse<List<TicketState>> res = await ticketEditInfoManager.getAllTicketStates();
            if (!res.Success)
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Holen der TicketStati ist leider ein Fehler aufgetreten.");
            }
            // SingleOrDefault throws if two states share the same id. The Closed flag of the
            // chosen state is copied into Abgeschlossen, so both columns change together.
            TicketState? ticketStatus = res.Data.SingleOrDefault(tS => tS.Id == stateId);
            if (ticketStatus == null)
            {
                return new QueryResponse<object>(false, ResponseType.NotFound, "Der angegebene Status konnt leider nicht gefunden werden");
            }
            paramList.Add(new System.Data.SqlClient.SqlParameter("@isFinish", ticketStatus.Closed));
            if (!await Sql.UpdateOrDelete("update ticket set Status_ID = @stateId, Abgeschlossen = @isFinish where ID = @ticketId", paramList))
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Speichern des Ticketstatus ist einer ein Fehler aufgetreten.");
            }
            await UpdateLastUpdate(ticketId);


            DataTable ticketInfo = await Sql.Select($"select Bezeichnung from ticket where ID = @ticketId", paramList);
            paramList.Add(new System.Data.SqlClient.SqlParameter("@userId", helper.getIdFromJWT()));
            // I want to push a notification to all editors of all tickets except the user herself. To this I need to filter Each mitarbeiter only once because they
            // may be RELATED to more than one ticket_bearbeiter.
            DataTable ticketEditors = await Sql.Select("select DISTINCT mitarbeiter from ticket_bearbeiter where Ticket = @ticketId and mitarbeiter is not null and mitarbeiter != @userId", paramList);
            List<int> editors = new List<int>();
            foreach (DataRow row in ticketEditors.Rows)
            {
                editors.Add(row.DBValue("mitarbeiter", 0));
            }
            // Push Notification!
            if (ticketInfo.Rows.Count == 1)
            {

                await Notification.SendNotifications($"{helper.getFirstNameFromJWT()} {helper.getLastNameFromJWT()} hat den Status im Ticket \"{ticketInfo.Rows[0].DBValue("Bezeichnung", (string?)null)}\" geändert.", "Ticketstatus geändert", editors.ToArray(), new OneSignal.OneSignalAdditionalDataStateChange() { ticketId = ticketId }, true);
            }

            return new QueryResponse<object>(ResponseType.OK);
        }


        /// <summary>
        /// Updates the workstep appointment.
        /// </summary>
        /// <param name="workstepId">The Id of the workstep which appointment should be updated.</param>
        /// <param name="appointment">The appointment which will be updated</param>
        /// <returns></returns>
        public async Task<QueryResponse<object>> updateAppointment(int workstepId, Models.Appointment appointment)
        {
            List<System.Data.SqlClient.SqlParameter> paramList = new List<System.Data.SqlClient.SqlParameter>();
            paramList.Add(new System.Data.SqlClient.SqlParameter("@workstepid", workstepId));
            // An inactive appointment stores a null reminder and sets AutoErinnerung to 0.
            // DateTime.Parse throws on a malformed time string only when the appointment is
            // active.
            paramList.Add(new System.Data.SqlClient.SqlParameter("@reminder", appointment.Active ? DateTime.Parse(appointment.TimeAsIsoString) : System.DBNull.Value));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@location", appointment.Location));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@autoReminder", appointment.Active ? 1 : 0));

            if (!await Sql.UpdateOrDelete("update tickets set Erinnerung = @reminder, Termin_Ort = @location, AutoErinnerung = @autoReminder where ID = @workstepid ", paramList))
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Fehler beim Speichern des Termines. Bitte versuchen Sie es erneut.");
            }
            if (appointment.Active)
            {
                paramList.Add(new System.Data.SqlClient.SqlParameter("@userId", helper.getIdFromJWT()));
                DataTable ticketInfo = await Sql.Select("select t.Bezeichnung from ticket t left join tickets ts on ts.TICKETID = t.ID where ts.ID = @workstepid", paramList);
                DataTable employees = await Sql.Select("select DISTINCT mitarbeiter from ticket_bearbeiter where tickets = @workstepid and mitarbeiter is not null and mitarbeiter != @userId", paramList);

                List<int> idsOfEmployees = new List<int>();
                foreach (DataRow r in employees.Rows)
                {
                    idsOfEmployees.Add(r.DBValue("mitarbeiter", 0));
                }
                // Push notification!
                await Notification.SendNotifications($"{helper.getFirstNameFromJWT()} {helper.getLastNameFromJWT()} hat dem Ticket \"{ticketInfo.Rows[0].DBValue("Bezeichnung", (string?)null)}\" einen neuen Termin zugeordnet.", "Neuer Termin", idsOfEmployees.ToArray(), new OneSignal.OneSignalAdditionalDataAppointmentChange() { workstepId = workstepId, time = DateTime.Parse(appointment.TimeAsIsoString) }, true);
            }

            return new QueryResponse<object>(ResponseType.Created);
        }

        /// <summary>
        /// Updates the name of a workstep
        /// </summary>
        /// <param name="workstepId">The id of the workstep that will be renamed.</param>
        /// <param name="name">The new name of the workstep</param>
        /// <returns> Whether the request was seccussful</returns>
        public async Task<QueryResponse<object>> updateWorkstepName(int workstepId, string name)
        {
            List<System.Data.SqlClient.SqlParameter> paramList = new List<System.Data.SqlClient.SqlParameter>();
            paramList.Add(new System.Data.SqlClient.SqlParameter("@workstepId", workstepId));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@name", name));
            if (!await Sql.UpdateOrDelete("update tickets set Bezeichnung = @name where id = @workstepId", paramList))
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Speichern des neuen Namens des Arbeitsschrittes ist leider ein uerwarteter Fehler aufgetreten.");
            }
            return new QueryResponse<object>(ResponseType.OK);
        }
        public async Task<QueryResponse<object>> updateTicketName(int ticketId, string name)
        {
            List<System.Data.SqlClient.SqlParameter> paramList = new List<System.Data.SqlClient.SqlParameter>();
            paramList.Add(new System.Data.SqlClient.SqlParameter("@ticketId", ticketId));
            paramList.Add(new System.Data.SqlClient.SqlParameter("@name", name));
            if (!await Sql.UpdateOrDelete("update ticket set Bezeichnung = @name where id = @ticketId", paramList))
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Speichern des neuen Namens des Tickets ist leider ein unerwarteter Fehler aufgetreten.");
            }
            await UpdateLastUpdate(ticketId);
            return new QueryResponse<object>(ResponseType.OK);
        }
        /// <summary>
        /// Updated the OnlineRelease state of a ticket which user can see the ticket from frontend based url.
        /// </summary>
        /// <param name="ticketId">The ticketId for which the state should be changed.</param>
        /// <param name="state">The new boolen state.</param>
        /// <param name="sendMailToContactPerson">Whether to send mail to contact person (Optinal)</param>
        /// <param name="contactPersonId">The ticketId of the contactPerson who should receive the mail (Optinal)</param>
        /// <param name="serverURL">The url of the page for url to release the ticket in the mail frontend.</param>
        /// <returns>Whether the ticket's online release were updated.</returns>
        public async Task<QueryResponse<object>> updateOnlineRelease(int ticketId, bool state, bool sendMailToContactPerson = false, int contactPersonId = 0, string serverURL = "")
        {
            List<System.Data.SqlClient.SqlParameter> paramList = new List<System.Data.SqlClient.SqlParameter>() { new System.Data.SqlClient.SqlParameter("@ticketId", ticketId), new System.Data.SqlClient.SqlParameter("@state", state), new System.Data.SqlClient.SqlParameter("@contactPersonId", contactPersonId) };
            if (!await Sql.UpdateOrDelete("update ticket set OnlineFreigabe = @state where id = @ticketId", paramList))
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Freigeben des Tickets ist leider ein Fehler aufgetreten. Bitte versuchen Sie es später noch einmal.");
            }

            await UpdateLastUpdate(ticketId);
            // Send a mail
            if (state && sendMailToContactPerson && contactPersonId > 0)
            {
                // The join condition uses only @ticketId, so a missing ticket also yields no rows
                // and is reported as a missing contact person. The release itself stays saved.
                DataTable table = await Sql.Select("select a.EMail, t.Bezeichnung from Ansprechpartner a join ticket t on t.ID = @ticketId where a.id = @contactPersonId", paramList);
                if (table.Rows.Count == 0)
                {
                    return new QueryResponse<object>(false, ResponseType.NotFound, "Der angegebene Ansprechpartner konnte leider nicht gefunden werden.");
                }
                QueryResponse<object> success = await Mail.sendContactpersonTicketReleaseMail(serverURL, table.Rows[0].DBValue<string>("Bezeichnung", null!), table.Rows[0].DBValue<string>("EMail", null!));
                if (!success.Success)
                {
                    // A failed mail is reported as BadRequest even though the release was already
                    // stored.
                    success.ResponseType = ResponseType.BadRequest;
                    return success;
                }
            }
            return new QueryResponse<object>(ResponseType.OK);
        }

        /// <summary>
        /// Updates the target time of a workstep.
        /// </summary>
        /// <param name="workstepId">The workstep whose target time will be updated</param>
        /// <param name="targettime">The new target time in mins</param>
        /// <returns>Whether the target time were updated.</returns>
        public async Task<QueryResponse<object>> updateTargetTime(int workstepId, int targettime)
        {
            List<System.Data.SqlClient.SqlParameter> paramList = new List<System.Data.SqlClient.SqlParameter>() { new System.Data.SqlClient.SqlParameter("@workstepId", workstepId), new System.Data.SqlClient.SqlParameter("@targettime", targettime) };
            if (!await Sql.UpdateOrDelete("update tickets set SollZeit = @targettime where ID = @workstepId", paramList))
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Freigeben des Tickets ist leider ein Fehler aufgetreten.Bitte versuchen Sie es später noch einmal.");
            }

            return new QueryResponse<object>(ResponseType.OK);
        }

        /// <summary>
        /// Adds a ticket tag to a ticket
        /// </summary>
        /// <param name="workstepId">The Id of the workstep to which a new tag should be added.</param>
        /// <param name="tagId">The tagid that should be added to the workstep/ticket</param>
        /// <returns>Whether the tag was added</returns>
        public async Task<QueryResponse<object>> addTicketTag(int workstepId, int tagId)
        {
            // Ids of 0 or below are rejected before any insert or delete; the workstepId is not
            // checked.
            if (tagId <= 0)
            {
                return new QueryResponse<object>(false, ResponseType.BadRequest, "Bitte geben Sie eine Tag-Id an");
            }
            if (await Sql.Insert($"insert into nm_stichworte (Stichwort, TicketsID) values(@tagId, @workstepId)", new List<System.Data.SqlClient.SqlParameter>() { new System.Data.SqlClient.SqlParameter("@tagId", tagId), new System.Data.SqlClient.SqlParameter("@workstepId", workstepId) }) == -1)
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Fehler beim Zuweisen eines Ticket-Tags. Bitte versuchen Sie es später erneut");
            }
            return new QueryResponse<object>(ResponseType.Created);
        }

        /// <summary>
        /// Removes a ticket-tag-connection from the database
        /// </summary>
        /// <param name="workstepId">The id of a workstep which tag should be removed</param>
        /// <param name="tagId">The id of the tag which should be removed.</param>
        /// <returns>Whether the tag-connection was removed</returns>
        public async Task<QueryResponse<object>> removeTicketTag(int workstepId, int tagId)
        {
            if (tagId <= 0)
            {
                return new QueryResponse<object>(false, ResponseType.BadRequest, "Bitte geben Sie eine Tag-Id an");
            }
            if (!await Sql.UpdateOrDelete($"Delete from nm_stichworte where Stichwort = @tagId and TicketsID = @workstepId", new List<System.Data.SqlClient.SqlParameter>() { new System.Data.SqlClient.SqlParameter("@tagId", tagId), new System.Data.SqlClient.SqlParameter("@workstepId", workstepId) }))
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Fehler beim Löschen des Tags. Bitte versuchen Sie es später erneut.");
            }
            return new QueryResponse<object>(ResponseType.OK);
        }
    }

}
