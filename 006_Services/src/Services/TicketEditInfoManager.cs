/*
 * Backs the administration screens of a ticket system: each public method performs one settings
 * operation against the database, the application settings store or the shared PublicSettings
 * object, and wraps the outcome in a QueryResponse with a German user message on failure. Database
 * access goes through the injected ISQL, where Insert yields the new row ID or -1 and
 * UpdateOrDelete yields a success flag; these two signals drive the database error branches.
 * Ticket types, employees and tags are marked with Art = 255 and ticket states with Geloescht = 1
 * rather than removed, while groups and task templates are deleted outright. Employee create and
 * update run ordered steps (license and e-mail checks, row write, group links, permission rights)
 * and return at the first failure without undoing earlier steps. Mail and customer-login settings
 * are written to the stored configuration and also pushed into the live Mail or
 * CustomerLoginService object.
 */
using System.Data;
using Models;
using Models.Extentions;
using Microsoft.Extensions.Configuration;
using Stream = System.IO.Stream;
using System.Data.SqlClient;
using static System.Collections.Specialized.BitVector32;
using Models.Interfaces;
using static MailKit.MessageSummaryItems;
using WebSocketApiController;
using System.Net.WebSockets;
using static System.Runtime.CompilerServices.RuntimeHelpers;
using TelviMex.Basic;
using static System.Net.WebRequestMethods;
using File = System.IO.File;
using TelviMex.Basic.DTO.Settings;

namespace Services
{
    public class TicketEditInfoManager
    {
        #region Services
        public ISQL Sql { get; }
        public IConfiguration Configuration { get; }
        public Mail Mail { get; set; }
        public PaymentService PaymentService { get; }
        public CustomerLoginService CustomerLoginService { get; }
        public AppSettingsHelper AppSettingsHelper { get; }
        public WebSocketConnection WebSocketConnection { get; }
        #endregion
        /// <summary>
        /// Fixed once in the constructor from the TicketsystemDBTypes setting; it selects how
        /// boolean-like columns are read, because the non-MSSQL backend stores them as small
        /// integers.
        /// </summary>
        private bool isMSSQL;
        /// <summary>
        /// Rights helper created per manager instance; the employee methods use it to read and save
        /// the named rights of a single employee and to get the default right set for a new one.
        /// </summary>
        cl_RechteCode permissionSrv = new cl_RechteCode();
        public TicketEditInfoManager(ISQL sql, IConfiguration configuration, Mail mail,PaymentService paymentService, CustomerLoginService customerLoginService, AppSettingsHelper appSettingsHelper, WebSocketConnection webSocketConnection)
        {
            this.Sql = sql;
            this.Configuration = configuration;
            this.Mail = mail;
            this.PaymentService = paymentService;
            this.CustomerLoginService = customerLoginService;
            this.AppSettingsHelper = appSettingsHelper;
            this.WebSocketConnection = webSocketConnection;
            // Only the exact value "MSSQL" enables MSSQL handling; a missing section or any other
            // text leaves the flag false.
            isMSSQL = Configuration.GetSection("TicketsystemDBTypes").Value == "MSSQL";
        }

        #region Ticket Art
        public async Task<QueryResponse<List<Art>>> getAllArts()
        {
            // Every row of Ticket_Art is read, including rows that deleteArt has marked with Art =
            // 255, so those come back with that Art value.
            var result = await Sql.Select("select ID, Art, Bezeichnung, Intervall, OberArt, Berechnen, Icon_index from Ticket_Art", new List<SqlParameter>());
            List<Art> arts = new List<Art>();
            foreach (DataRow row in result.Rows)
            {
                // The Berechnen column is read as int with short as the alternative type, and the
                // flag passed is true for non-MSSQL databases, so the conversion follows the
                // backend in use.
                arts.Add(new Art((int)row["ID"], row.DBValue<int>("Art"), row.DBValue<string>("Bezeichnung"), row.DBValue<int>("Intervall", 1),row.DBValue<int>("Oberart", 0), row.DBValue<int, short>("Berechnen", !isMSSQL), row.DBValue<int>("Icon_index", 0)));
            }
            return new QueryResponse<List<Art>>(ResponseType.OK, arts);
        }

        /// <summary>
        /// Type 0 entries carry a parent, a calculate flag and an interval; every other type stores
        /// only an icon index, so the insert column list depends on art.Type.
        /// </summary>
        public async Task<QueryResponse<Art>> createArt(Art art)
        {
            var valueList = new List<SqlParameter>()
            {
                new SqlParameter("@art", art.Type),
                new SqlParameter("@description", art.Description)
            };
            int id;
            if (art.Type == 0)
            {
                // A ParentId of -1 marks a top-level type and is stored as NULL instead of -1.
                valueList.Add(new SqlParameter("@mainArt", art.ParentId == -1 ? DBNull.Value : art.ParentId));
                valueList.Add(new SqlParameter("@calculate", art.ToCalculate));
                // Only a positive interval is stored; 0 or a negative value becomes NULL, e.g.
                // Interval 3 is written as 3 while Interval 0 is written as NULL.
                valueList.Add(new SqlParameter("@intervall", art.Interval > 0 ? art.Interval : DBNull.Value));
                id = await Sql.Insert("insert into Ticket_Art (Art, OberArt, Bezeichnung, Berechnen, Intervall) VALUES (@art, @mainArt, @description, @calculate, @intervall)", valueList);
            }
            else
            {
                valueList.Add(new SqlParameter("@iconIndex", art.IconIndex));
                id = await Sql.Insert("insert into Ticket_Art (Art, Bezeichnung, Icon_index) VALUES (@art, @description, @iconIndex)", valueList);
            }
            // Sql.Insert signals failure with -1, so no ID is assigned and the passed art is not
            // returned.
            if (id == -1)
            {
                return new QueryResponse<Art>(false, ResponseType.ServerError, "Fehler beim Speichern der Ticketart. Bitte versuchen Sie es später erneut.");
            }
            // The database-generated ID is copied back onto the caller's object so the client
            // receives the new key with the Created response.
            art.Id = id;
            return new QueryResponse<Art>(ResponseType.Created, art);
        }

        /// <summary>
        /// Mirrors createArt: the same type split decides which columns are written, and the Art
        /// column itself is never changed by an update.
        /// </summary>
        public async Task<QueryResponse<Art>> updateArt(Art art)
        {
            var valueList = new List<SqlParameter>()
            {
                new SqlParameter("@id", art.Id),
                new SqlParameter("@art", art.Type),
                new SqlParameter("@description", art.Description)
            };
            bool result;
            if (art.Type == 0)
            {
                // Same NULL mapping as in createArt: ParentId -1 becomes NULL and a non-positive
                // interval becomes NULL.
                valueList.Add(new SqlParameter("@mainArt", art.ParentId == -1 ? DBNull.Value : art.ParentId));
                valueList.Add(new SqlParameter("@calculate", art.ToCalculate));
                valueList.Add(new SqlParameter("@intervall", art.Interval > 0 ? art.Interval : DBNull.Value));
                result = await Sql.UpdateOrDelete("update Ticket_Art set Bezeichnung = @description, OberArt = @mainArt, Berechnen = @calculate, Intervall = @intervall where ID = @id",
                                                 valueList);
            }
            else
            {
                valueList.Add(new SqlParameter("@iconIndex", art.IconIndex));
                result = await Sql.UpdateOrDelete("update Ticket_Art set Bezeichnung = @description, Icon_index = @iconIndex where ID = @id", valueList);
            }

            if (!result)
            {
                return new QueryResponse<Art>(false, ResponseType.ServerError, "Fehler beim Speichern der Ticketart. Bitte versuchen Sie es später erneut.");
            }
            return new QueryResponse<Art>(ResponseType.OK, art);
        }

        public async Task<QueryResponse<object>> deleteArt(int id)
        {
            var valueList = new List<SqlParameter>()
            {
                new SqlParameter("@id", id)
            };
            // The row stays in the table; setting Art to 255 is the deletion marker, matching the
            // marker used for employees and tags.
            if (!await Sql.UpdateOrDelete("update Ticket_Art set Art = 255 where ID = @id", valueList))
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Fehler beim Löschen der Ticketart. Bitte versuchen Sie es später erneut.");
            }
            return new QueryResponse<object>(ResponseType.OK);
        }
        #endregion

        #region Ticket Status
        public async Task<QueryResponse<List<TicketState>>> getAllTicketStates()
        {
            List<TicketState> states = new List<TicketState>();
            // Rows flagged Geloescht are excluded and the list is ordered by the Sort column, so
            // the client receives the states in that configured order.
            var result = await Sql.Select("select ID, Bezeichnung, Abgeschlossen, Rueckmeldung from ticket_status where Geloescht is null order by Sort asc", new List<SqlParameter>());
            // This local re-reads the same setting as the field and shadows it inside the method.
            bool isMSSQL = Configuration.GetSection("TicketsystemDBTypes").Value == "MSSQL";
            foreach (DataRow row in result.Rows)
            {
                // On MSSQL the Abgeschlossen and Rueckmeldung columns are read as bool; otherwise
                // they are read as short and only the value 1 counts as true, so 0 or 2 both
                // become false.
                states.Add(new TicketState(row.DBValue<int>("ID"), row.DBValue<string>("Bezeichnung"), isMSSQL ? row.DBValue<bool>("Abgeschlossen") : row.DBValue<short>("Abgeschlossen") == 1, isMSSQL ? row.DBValue<bool>("Rueckmeldung") : row.DBValue<short>("Rueckmeldung") == 1));
            }
            return new QueryResponse<List<TicketState>>(ResponseType.OK, states);
        }

        public async Task<QueryResponse<TicketState>> createTicketState(TicketState state)
        {
            var valueList = new List<SqlParameter>()
            {
                new SqlParameter("@description", state.Description),
                new SqlParameter("@closed", state.Closed),
                new SqlParameter("@wait", state.Wait)
            };
            // New states get no Sort value here, so their position in getAllTicketStates depends
            // on how the database orders rows with an unset Sort.
            var result = await Sql.Insert("insert into Ticket_Status (Bezeichnung, Abgeschlossen, Rueckmeldung) Values (@description, @closed, @wait)", valueList);
            if (result == -1)
            {
                return new QueryResponse<TicketState>(false, ResponseType.ServerError, "Beim Speichern des Ticketstatus ist leider ein Fehler aufgetreten. Bitte versuchen Sie es später erneut.");
            }
            // The generated ID is written back onto the passed state before it is returned with
            // Created.
            state.Id = result;
            return new QueryResponse<TicketState>(ResponseType.Created, state);
        }

        public async Task<QueryResponse<TicketState>> updateTicketState(TicketState state)
        {
            var valueList = new List<SqlParameter>()
            {
                new SqlParameter("@id", state.Id),
                new SqlParameter("@description", state.Description),
                new SqlParameter("@closed", state.Closed),
                new SqlParameter("@wait", state.Wait),
            };
            var result = await Sql.UpdateOrDelete("Update Ticket_Status set Bezeichnung = @description, Abgeschlossen = @closed, Rueckmeldung = @wait where ID = @id", valueList);
            if (!result)
            {
                return new QueryResponse<TicketState>(false, ResponseType.ServerError, "Fehler beim Updaten des Ticket-Status. Bitte versuchen Sie es später erneut.");
            }
            return new QueryResponse<TicketState>(ResponseType.OK, state);
        }

        public async Task<QueryResponse<object>> deleteTicketState(int id)
        {
            var valueList = new List<SqlParameter>
            {
                new SqlParameter("@id", id)
            };
            // Soft delete: the Geloescht flag hides the state from getAllTicketStates while the
            // row stays in place.
            var result = await Sql.UpdateOrDelete("Update Ticket_Status set Geloescht = 1 where ID = @id", valueList);
            if (!result)
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Fehler beim Löschen des Ticket-Status, Bitte versuchen Sie es später erneut.");
            }
            return new QueryResponse<object>(ResponseType.OK);
        }
        #endregion

        #region Ticket Number Template
        /// <summary>
        /// Writes the ticket-number template into the shared PublicSettings singleton and persists
        /// it immediately; any exception during the assignment or save becomes a ServerError
        /// carrying the exception message.
        /// </summary>
        public QueryResponse<object> updateTicketNumber(Models.Swagger.TicketNumberUpdate ticketNumber)
        {
            try
            {
                // The assignment changes the in-memory instance before SaveSettings runs, so if
                // saving throws, the new template is still active in memory.
                PublicSettings.Instance.Allgemein.TicketNr = ticketNumber.Template;
                PublicSettings.Instance.SaveSettings();
                return new QueryResponse<object>(ResponseType.OK);
            }
            catch (Exception Ex)
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, Ex.Message);
            }
        }

        public QueryResponse<Models.Swagger.TicketNumberUpdate> getTicketNumberTemplate()
        {
            try
            {
                // An unset or empty stored template is reported as "{Nummer}", so the client
                // always receives a non-empty template string.
                var template = new Models.Swagger.TicketNumberUpdate
                {
                    Template = string.IsNullOrEmpty(PublicSettings.Instance.Allgemein.TicketNr) ? "{Nummer}" : PublicSettings.Instance.Allgemein.TicketNr
                };
                return new QueryResponse<Models.Swagger.TicketNumberUpdate>(ResponseType.OK, template);
            }
            catch (Exception Ex)
            {
                return new QueryResponse<Models.Swagger.TicketNumberUpdate>(false, ResponseType.ServerError, Ex.Message);
            }
        }
        #endregion

        #region Employees
        #region Get
        /// <summary>
        /// The response list has exactly two entries: index 0 is the list of all groups and index 1
        /// is the list of active employees, so clients must read them by position.
        /// </summary>
        public async Task<QueryResponse<List<object>>> getAllEmployees()
        {
            var result = new List<object>();
            var employeeGroupes = new List<EmployeeGroupe>();
            // All groups are returned, whether or not any employee belongs to them.
            foreach (DataRow row in (await Sql.Select("select ID, Bezeichnung from gruppen", new List<SqlParameter>())).Rows)
            {
                employeeGroupes.Add(new EmployeeGroupe((int)row["ID"], (string)row["Bezeichnung"]));
            }
            result.Add(employeeGroupes);
            var employees = new List<Employee>();
            // Employees marked deleted with Art 255 are excluded, while a NULL Art still counts as
            // active; the list is sorted by first name.
            foreach (DataRow row in (await Sql.Select("select ID, Name, Vorname, E_Mail, Telefon, Telefax, Handy from mitarbeiter where art <> 255 or art is null order by Vorname;", new List<SqlParameter>()))
                .Rows)
            {
                var employee = new Employee(
                    (int)row["ID"],
                    row.DBValue<string>("Vorname"),
                    row.DBValue<string>("Name"),
                    row.DBValue<string>("E_Mail"),
                    row.DBValue<string>("Telefon"),
                    row.DBValue<string>("Telefax"),
                    row.DBValue<string>("Handy")
                );
                // Group membership is fetched with one extra query per employee, so the number of
                // queries grows with the employee count.
                var groupTable = await Sql.Select("Select Gruppe from gruppen_mitarbeiter where Mitarbeiter = @employeeId", new List<SqlParameter>{
                    new SqlParameter("@employeeId", employee.id)
                });
                var groups = new List<int>();
                foreach (DataRow dataRow in groupTable.Rows)
                {
                    groups.Add(dataRow.DBValue<int>("Gruppe"));
                }

                employee.groups = groups.ToArray();
                // The stored rights are translated into two client tags; the other rights are not
                // sent to the client.
                var permissions = await permissionSrv.GetRechteFromMitarbeiter(employee.id);
                employee.permissions = new List<string>();
                if (cl_RechteCode.RechtFür("Zugriff auf Einstellungen", permissions))
                {
                    employee.permissions.Add("access_settings");
                }
                // The tag is inverted relative to the right: an employee whose right "Nur eigene
                // Arbeitszeit sehen" is not granted gets "see_other_worktimes", e.g. granted right
                // gives no tag and missing right gives the tag.
                if (!cl_RechteCode.RechtFür("Nur eigene Arbeitszeit sehen", permissions))
                {
                    employee.permissions.Add("see_other_worktimes");
                }
                employees.Add(employee);
            }
            result.Add(employees);
            return new QueryResponse<List<object>>(ResponseType.OK, result);
        }
        #endregion

        #region Create
        /// <summary>
        /// Steps run in a fixed order: license check, e-mail conflicts, insert, group links,
        /// rights; an early return leaves everything done before it in place.
        /// </summary>
        public async Task<QueryResponse<Employee>> createEmployee(Employee employee)
        {
            // The password is hashed before any check, and only the hash is written to the
            // Passwort column.
            var hashedPassword = Helper.createMD5Hash(employee.Password, true);
            List<SqlParameter> parameters = new List<SqlParameter>
            {
                new SqlParameter("@firstName", employee.firstName),
                new SqlParameter("@lastName", employee.lastName),
                new SqlParameter("@email", employee.EMail),
                new SqlParameter("@telefone", employee.Telefone ?? ""),
                new SqlParameter("@handy", employee.Handy ?? ""),
                new SqlParameter("@fax", employee.Fax ?? ""),
                new SqlParameter("@password", hashedPassword),
            };
            // The license limit is only enforced when the Standalone:isStandalone app setting is
            // true; otherwise any number of employees can be created.
            if (AppSettingsHelper.ReadAppSetting<bool>("Standalone:isStandalone"))
            {
                if (!await PaymentService.canCreateNewEmployee(-1))
                {
                    return new QueryResponse<Employee>(false, ResponseType.BadRequest, "Alle Lizenzen ausgebucht. Bitte ändern Sie erst die Benutzeranzahl unter:  \"Einstellungen\" -> \" Abonnement verwalten\" -> \"Benutzeranzahl anpassen\"  ");
                }
            }
            // The full parameter list is passed although only @email is used by this query.
            var resultEmail = await Sql.Select("Select ID, Vorname, Name from mitarbeiter where E_Mail = @email", parameters);
            // Any existing employee row with this e-mail blocks creation, including employees
            // marked deleted with Art 255, because this query does not filter on Art.
            if (resultEmail.Rows.Count > 0)
            {
                var firstName = resultEmail.Rows[0].DBValue<string>("Vorname");
                var lastName = resultEmail.Rows[0].DBValue<string>("Name");
                return new QueryResponse<Employee>(false, ResponseType.BadRequest, $"Die angegebene E-Mail-Adresse wird bereits von {firstName} {lastName} verwendet. Bitte geben Sie eine andere ein.");
            }
            // The address must also be free among customer contacts that have an online account,
            // because the e-mail becomes the login name of the new employee.
            var resultContact = await Sql.Select("SELECT a.Vorname,a.Name FROM ansprechpartner a left join OnlineAccounts oa on a.ID=oa.AnsprechpartnerID where oa.Anmeldename=@email", parameters);
            if (resultContact.Rows.Count > 0)
            {
                var firstName = resultContact.Rows[0].DBValue<string>("Vorname");
                var lastName = resultContact.Rows[0].DBValue<string>("Name");
                return new QueryResponse<Employee>(false, ResponseType.BadRequest, $"Die angegebene E-Mail-Adresse wird bereits von einem freigegebenen Ansprechpartner ({firstName} {lastName}) verwendet. Bitte geben Sie eine andere ein.");
            }
            // The e-mail is stored twice, as E_Mail and as Anmeldename, which is why both e-mail
            // checks above must pass first.
            int insertedId = await Sql.Insert("insert into mitarbeiter (Vorname, Name, E_Mail, Telefon, Handy, Telefax, Passwort, Anmeldename) VALUES (@firstName, @lastName, @email, @telefone, @handy, @fax, @password, @email)", parameters);
            if (insertedId == -1)
            {
                return new QueryResponse<Employee>(false, ResponseType.ServerError, "Fehler beim erstellen des Mitarbeiters. Bitte versuchen Sie es später erneut.");
            }
            // Group links are only inserted after the employee row exists, because they need the
            // new ID.
            var groupResult = await SetGroupsToUser(employee.groups, insertedId);
            // Returning here leaves the employee row in place and skips the rights save below, so
            // the new employee keeps whatever rights the store yields without a save.
            if (!groupResult)
            {
                return new QueryResponse<Employee>(false, ResponseType.ServerError, "Fehler beim Zuweisen der Gruppen. Der Benutzer wurde dennoch angelegt. Bitte weisen Sie die Gruppe manuell zu");
            }
            // Starts from the default right set and changes only two entries based on the client
            // tags.
            var permissions = permissionSrv.DefaultRechte(true);
            // An entry matches when it is a substring of "access_settings", so the exact tag
            // "access_settings" matches; without a match the settings right is turned off.
            if (!employee.permissions.Any("access_settings".Contains))
            {
                permissions.First(d => d.Name == "Zugriff auf Einstellungen").Erlaubt = false;
            }
            // The tag is inverted into the right: sending "see_other_worktimes" turns the "Nur
            // eigene Arbeitszeit sehen" right off. First throws if the default set lacks a right
            // of that name.
            if (employee.permissions.Any("see_other_worktimes".Contains))
            {
                permissions.First(d => d.Name == "Nur eigene Arbeitszeit sehen").Erlaubt = false;
            }
            await permissionSrv.SaveRechteFromMitarbeiter(insertedId, permissions);
            employee.id = insertedId;
            return new QueryResponse<Employee>(ResponseType.Created, employee);
        }
        #endregion

        #region Update
        /// <summary>
        /// Field update, optional password change, group replacement and rights update run in
        /// sequence, and each failure returns while keeping the steps already done.
        /// </summary>
        public async Task<QueryResponse<Employee>> updateEmployee(Employee employee)
        {
            List<SqlParameter> parameters = new List<SqlParameter>
            {
                new SqlParameter("@id", employee.id),
                new SqlParameter("@firstName", employee.firstName),
                new SqlParameter("@lastName",  employee.lastName),
                new SqlParameter("@email", employee.EMail),
                new SqlParameter("@telefone", employee.Telefone ?? ""),
                new SqlParameter("@handy", employee.Handy ?? ""),
                new SqlParameter("@fax", employee.Fax ?? ""),
            };
            // The employee's own row is excluded via ID <> @id, so keeping an unchanged e-mail
            // does not count as a conflict.
            var resultEmail = await Sql.Select("Select ID, Vorname, Name from mitarbeiter where E_Mail = @email and ID <> @id", parameters);
            if (resultEmail.Rows.Count > 0)
            {
                var firstName = resultEmail.Rows[0].DBValue<string>("Vorname");
                var lastName = resultEmail.Rows[0].DBValue<string>("Name");
                return new QueryResponse<Employee>(false, ResponseType.BadRequest, $"Die angegebene E-Mail-Adresse wird bereits von {firstName} {lastName} verwendet. Bitte geben Sie eine andere ein.");
            }
            // Unlike the employee check, this contact check does not exclude anything, so any
            // contact whose online login equals the e-mail blocks the update.
            var resultContact = await Sql.Select("SELECT a.Vorname,a.Name FROM ansprechpartner a left join OnlineAccounts oa on a.ID=oa.AnsprechpartnerID where oa.Anmeldename=@email", parameters);
            if (resultContact.Rows.Count > 0)
            {
                var firstName = resultContact.Rows[0].DBValue<string>("Vorname");
                var lastName = resultContact.Rows[0].DBValue<string>("Name");
                return new QueryResponse<Employee>(false, ResponseType.BadRequest, $"Die angegebene E-Mail-Adresse wird bereits von einem freigegebenen Ansprechpartner ({firstName} {lastName}) verwendet. Bitte geben Sie eine andere ein.");
            }
            // The login name Anmeldename is not updated here, so after an e-mail change it keeps
            // its previous value.
            var result = await Sql.UpdateOrDelete("Update mitarbeiter set Vorname = @firstName, Name = @lastName, E_Mail = @email, Telefon = @telefone, Handy = @handy, Telefax = @fax where ID = @id", parameters);
            if (!result)
            {
                return new QueryResponse<Employee>(false, ResponseType.ServerError, "Beim Speichern der Mitarbeiter-Daten ist leider ein Fehler aufgetrete. Bitte versuchen Sie es später erneut.");
            }
            // An empty or null password means keep the current one; only a non-empty value is
            // hashed and written.
            if (!string.IsNullOrEmpty(employee.Password))
            {
                parameters.Add(new SqlParameter("@password", Helper.createMD5Hash(employee.Password, true)));
                if (!await Sql.UpdateOrDelete("update mitarbeiter set Passwort = @password where ID = @id", parameters))
                {
                    return new QueryResponse<Employee>(false, ResponseType.ServerError, "Fehler beim Speichern des Passworts. Bitte versuchen Sie es später erneut.");
                }
            }
            // Group membership is replaced, not merged: all links are removed and then the sent
            // groups are inserted, so an empty groups array leaves the employee in no group.
            var deleteGroupResult = await Sql.UpdateOrDelete("Delete from gruppen_mitarbeiter where Mitarbeiter = @id", parameters);
            if (!deleteGroupResult)
            {
                return new QueryResponse<Employee>(false, ResponseType.ServerError, "Fehler beim Löschen der bisherigen Gruppen. Die Daten wurden dennoch überschrieben.");
            }
            var setGroupsResult = await SetGroupsToUser(employee.groups, employee.id);
            if (!setGroupsResult)
            {
                return new QueryResponse<Employee>(false, ResponseType.ServerError, "Fehler beim Setzen der Benutzergruppen. Die anderen Daten wurden dennoch überschrieben");
            }
            // The current rights are loaded so that only the two mapped rights change and every
            // other stored right is saved back unchanged.
            var permissions = await permissionSrv.GetRechteFromMitarbeiter(employee.id);
            permissions.First(d => d.Name == "Zugriff auf Einstellungen").Erlaubt = employee.permissions.Any("access_settings".Contains);
            // Inverted mapping as in getAllEmployees: with "see_other_worktimes" present the right
            // becomes false, without it true.
            permissions.First(d => d.Name == "Nur eigene Arbeitszeit sehen").Erlaubt = !employee.permissions.Any("see_other_worktimes".Contains);
            await permissionSrv.SaveRechteFromMitarbeiter(employee.id, permissions);
            return new QueryResponse<Employee>(ResponseType.OK, employee);
        }
        #endregion

        #region helper
        /// <summary>
        /// Inserts one link row per group ID and stops at the first failed insert, returning false;
        /// links inserted before the failure stay. An empty array inserts nothing and returns true.
        /// </summary>
        private async Task<bool> SetGroupsToUser(int[] groups, int employee)
        {
            foreach (var group in groups)
            {
                var valueList = new List<SqlParameter>
                {
                    new SqlParameter("@groupId", group),
                    new SqlParameter("@employeeId", employee),
                };
                // Duplicate group IDs in the array lead to one insert per occurrence.
                var result = await Sql.Insert("Insert into gruppen_mitarbeiter (Gruppe, Mitarbeiter) Values (@groupId, @employeeId)", valueList);
                if (result == -1)
                {
                    return false;
                }
            }
            return true;
        }
        #endregion
        #region Delete
        public async Task<QueryResponse<object>> deleteEmployee(int id)
        {
            // Soft delete: Art 255 hides the employee from getAllEmployees, but the row, its group
            // links and its rights stay, and the e-mail check in createEmployee still finds it.
            var result = await Sql.UpdateOrDelete("Update mitarbeiter set Art = 255 where ID = @id", 
            new List<SqlParameter>{
                new SqlParameter("@id", id)
            });
            if (result)
            {
                return new QueryResponse<object>(ResponseType.OK);
            }
            return new QueryResponse<object>(false, ResponseType.ServerError, "Fehler beim Löschen des Mitarbeiters. Bitte versuchen Sie es später erneut.");
        }
        #endregion

        #region Group
        public async Task<QueryResponse<EmployeeGroupe>> updateEmployeeGroup(EmployeeGroupe group)
        {
            var result = await Sql.UpdateOrDelete("Update gruppen set Bezeichnung = @description where ID = @id", new List<SqlParameter>{
                new SqlParameter("@id", group.Id),
                new SqlParameter("@description", group.Description)
            });
            if (result)
            {
                return new QueryResponse<EmployeeGroupe>(ResponseType.OK, group);
            }
            return new QueryResponse<EmployeeGroupe>(false, ResponseType.ServerError, "Beim Speichern der Benutzergruppe ist leider ein Fehler aufgetreten. Bitte versuchen Sie es später erneut.");
        }
        public async Task<QueryResponse<object>> deleteEmployeeGroup(int id)
        {
            // The group row is deleted outright; the gruppen_mitarbeiter links are not touched by
            // this statement.
            var result = await Sql.UpdateOrDelete("Delete from gruppen where ID = @id", 
            new List<SqlParameter>{
                new SqlParameter("@id", id)
            });
            if (result)
            {
                return new QueryResponse<object>(ResponseType.OK);
            }
            return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Löschen der Benutzergruppe ist leider ein Fehler aufgetreten. Bitte versuchen Sie es später erneut.");
        }
        public async Task<QueryResponse<EmployeeGroupe>> createEmployeeGroup(EmployeeGroupe group)
        {
            var result = await Sql.Insert("Insert into gruppen (Bezeichnung) Values (@description)", 
            new List<SqlParameter>{
                new SqlParameter("@description", group.Description),
            });
            if (result == -1)
            {
                return new QueryResponse<EmployeeGroupe>(false, ResponseType.ServerError, "Fehler beim Erstellen der Benutzergruppe. Bitte versuchen Sie es später erneut.");
            }
            // The generated ID is written back so the client can reference the new group right
            // away.
            group.Id = result;
            return new QueryResponse<EmployeeGroupe>(ResponseType.Created, group);
        }
        #endregion

        #endregion

        #region E-Mail Settings
        /// <summary>
        /// Each value is written to the stored app settings under the Mail section, then the whole
        /// object replaces Mail.MailSettings so the running Mail instance uses the new values as
        /// well.
        /// </summary>
        public QueryResponse<EmailSettings> updateEmailSettings(EmailSettings settings)
        {
            AppSettingsHelper.AddOrUpdateAppSetting<bool>("Mail:IsCustom", settings.IsCustom);
            AppSettingsHelper.AddOrUpdateAppSetting<string>("Mail:Mailaddress", settings.Mailaddress);
            // The password is stored as received in the Mail:Password setting.
            AppSettingsHelper.AddOrUpdateAppSetting<string>("Mail:Password", settings.Password);
            AppSettingsHelper.AddOrUpdateAppSetting<string>("Mail:Server", settings.Server);
            AppSettingsHelper.AddOrUpdateAppSetting<int>("Mail:Port", settings.Port);
            AppSettingsHelper.AddOrUpdateAppSetting<bool>("Mail:SSL", settings.SSL);
            AppSettingsHelper.AddOrUpdateAppSetting<string>("Mail:Sender", settings.Sender);
            Mail.MailSettings = settings;
            return new QueryResponse<EmailSettings>(ResponseType.OK, settings);
        }

        public QueryResponse<EmailSettings> getEmailSettings()
        {
            // Returns the live settings object held by Mail, which reflects the latest
            // updateEmailSettings call of this process.
            return new QueryResponse<EmailSettings>(ResponseType.OK, Mail.MailSettings);
        }

        public async Task<QueryResponse<object>> sendTestMail(EmailSettings settings)
        {
            // The settings are passed straight to the Mail service without being saved, so a
            // configuration can be tested before updateEmailSettings stores it.
            return await Mail.sendTestMail(settings);
        }
        #endregion

        #region Customer Login
        public QueryResponse<Models.User.CustomerLogin> GetCustomerLoginSettings()
        {
            // Returns the object currently held by CustomerLoginService, which UpdateCustomerLogin
            // replaces.
            return new QueryResponse<Models.User.CustomerLogin>(ResponseType.OK, CustomerLoginService.CustomerLoginSettings);
        }

        public QueryResponse<Models.User.CustomerLogin> UpdateCustomerLogin(Models.User.CustomerLogin settings)
        {
            // Every field is written under the CustomerLogin section before the in-memory settings
            // are replaced.
            AppSettingsHelper.AddOrUpdateAppSetting<int[]>("CustomerLogin:employees", settings.Employees);
            AppSettingsHelper.AddOrUpdateAppSetting<int>("CustomerLogin:selectedGroup", settings.SelectedGroup);
            AppSettingsHelper.AddOrUpdateAppSetting<int>("CustomerLogin:ticketArt", settings.TicketArt);
            AppSettingsHelper.AddOrUpdateAppSetting<bool>("CustomerLogin:withLogin", settings.WithLogin);
            AppSettingsHelper.AddOrUpdateAppSetting<string>("CustomerLogin:allocationType", settings.AllocationType);
            // SendMail is stored as its integer value, so the stored setting holds a number rather
            // than a name.
            AppSettingsHelper.AddOrUpdateAppSetting<int>("CustomerLogin:sendMail", (int)settings.SendMail);
            CustomerLoginService.CustomerLoginSettings = settings;
            // Responds with Created although the settings are overwritten rather than newly made.
            return new QueryResponse<Models.User.CustomerLogin>(ResponseType.Created, settings);
        }

        #endregion


        #region Report Settings
        public async Task<QueryResponse<object>> UpdateTicketReport(Models.Swagger.SubscriptionChange<string> data) //SubscriptionChange Stirng just to be able to set the value via JSON body
        {
            // The template path is resolved relative to the application's base directory, not the
            // current working directory.
            string projectPath = System.AppContext.BaseDirectory;
            // WriteAllText creates the file or replaces its whole content with the received text;
            // it throws if the Assets folder does not exist. The body runs synchronously as it
            // contains no await.
            System.IO.File.WriteAllText(System.IO.Path.Combine(projectPath, "Assets", "ticket_report_template.html"), data.Data);
            return new QueryResponse<object>(ResponseType.OK, "");
        }
        #endregion
        #region TaskTemplate
        public async Task<QueryResponse<TaskTemplateBase[]>> GetAllTaskTemplates()
        {
            // Template headers live in Taetigkeiten_Vorlagen, while their items are in the
            // separate Taetigkeiten_Vorlage table linked by VorlageID.
            var dt = await Sql.Select("Select * from Taetigkeiten_Vorlagen",new List<SqlParameter>());
            List<TaskTemplateBase> templates = new List<TaskTemplateBase>();
            foreach(DataRow row in dt.Rows)
            {
                templates.Add(new TaskTemplateBase
                {
                    Id = row.DBValue<int>("ID"),
                    Description = row.DBValue<string>("Bezeichnung"),
                });
            }
            return new QueryResponse<TaskTemplateBase[]>(ResponseType.OK, templates.ToArray());
        }

        public async Task<QueryResponse<TaskTemplateItem[]>> GetAllTaskTemplateItems(int id)
        {
            // Returns the items of one template; an unknown ID yields an empty array with OK.
            var dt = await Sql.Select("select * from Taetigkeiten_Vorlage where VorlageID = @id",new List<SqlParameter>{new SqlParameter("@id", id)});
            List<TaskTemplateItem> templates = new List<TaskTemplateItem>();
            foreach (DataRow row in dt.Rows)
            {
                // Items are returned in the order the database delivers them, and the Sort value
                // is passed along for the client to order by.
                templates.Add(new TaskTemplateItem
                {
                    Id = row.DBValue<int>("ID"),
                    Description = row.DBValue<string>("Bezeichnung"),
                    TemplateId = row.DBValue<int>("VorlageID"),
                    Sort = row.DBValue<int>("Sort")
                });
            }
            return new QueryResponse<TaskTemplateItem[]>(ResponseType.OK, templates.ToArray());
        }

        public async Task<QueryResponse<TaskTemplateBase>> CreateTaskTemplate(TaskTemplateBase template)
        {
            var id = await Sql.Insert("insert into Taetigkeiten_Vorlagen (Bezeichnung) values(@description)",new List<SqlParameter>{
                new SqlParameter("@description", template.Description),
            });
            if (id == -1)
            {
                return new QueryResponse<TaskTemplateBase>(false, ResponseType.ServerError, "Fehler beim erstellen der Ticket-Vorlage. Bitte versuchen Sie es später erneut.");
            }
            // The generated ID is copied onto the template, and the client needs it to save items
            // via UpdateTaskTemplateItems.
            template.Id = id;
            return new QueryResponse<TaskTemplateBase>(ResponseType.Created,template);
        }

        public async Task<QueryResponse<TaskTemplateBase>> updateTaskTemplate(TaskTemplateBase template)
        {
            var result = await Sql.UpdateOrDelete("Update Taetigkeiten_Vorlagen set Bezeichnung = @description where ID = @id", new List<SqlParameter>{
                new SqlParameter("@description", template.Description),
                new SqlParameter("@id", template.Id)
            });
            if (!result)
            {
                return new QueryResponse<TaskTemplateBase>(false, ResponseType.ServerError, "Beim Speichern der Bezeichnung ist leider ein Fehler aufgetreten. Bitte versuchen Sie es später erneut.");
            }
            return new QueryResponse<TaskTemplateBase>(ResponseType.OK, template);
        }

        /// <summary>
        /// Replaces the whole item list of a template: all existing items are deleted first and the
        /// sent items are inserted fresh, so item IDs from the client are ignored and new IDs are
        /// assigned.
        /// </summary>
        public async Task<QueryResponse<object>> UpdateTaskTemplateItems(TaskTemplateItem[] items, int templateId)
        {
            // The outcome of this delete is not checked, so the inserts run even if it reported
            // failure.
            await Sql.UpdateOrDelete("delete from Taetigkeiten_Vorlage where VorlageID = @templateId", new List<SqlParameter>{
                new SqlParameter("@templateId", templateId)
            });
            foreach(var item in items)
            {
                var result = await Sql.Insert("Insert into Taetigkeiten_Vorlage(Bezeichnung, VorlageID, Sort) values(@description, @templateId, @sort)", new List<SqlParameter>{
                    new SqlParameter("@description", item.Description),
                    new SqlParameter("@templateId", templateId),
                    new SqlParameter("@sort",item.Sort),
                });
                // Stopping at a failed insert leaves only the items inserted before it, because
                // the old items were already deleted, e.g. with five items and the third failing,
                // two items remain.
                if(result == -1)
                {
                    return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Speichern der Tätigkeit ist leider ein Fehler aufgetreten. Bitte versuchen Sie es später erneut.");
                }
            }
            // An empty items array deletes all items and returns OK.
            return new QueryResponse<object>(ResponseType.OK);
        }

        public async Task<QueryResponse<object>> DeleteTaskTemplate(int templateID)
        {
            // The same parameter list serves both deletes, since both statements use @id for the
            // template ID.
            var paramList = new List<SqlParameter>
            {
                new SqlParameter("@id", templateID)
            };
            // The header is removed first; if the item delete then fails, the items remain linked
            // by VorlageID to a header that no longer exists.
            if (!await Sql.UpdateOrDelete("Delete from Taetigkeiten_Vorlagen where id = @id", paramList))
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Leider ist ein Fehler beim Löschen der Tätigkeiten-Vorlage aufgetreten. Bitte versuchen Sie es später erneut.");
            }
            if (!await Sql.UpdateOrDelete("Delete from Taetigkeiten_Vorlage where VorlageID = @id", paramList))
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Beim Löschen der Tätigkeiten ist leider ein Fehler aufgetreten. Bitte versuchen Sie es später erneut.");
            }
            return new QueryResponse<object>(ResponseType.OK);
        }
        #endregion

        #region Ticket Tag Settings
        public async Task<QueryResponse<TicketTag>> CreateTicketTag(TicketTag tag)
        {
            // New tags are always created with Art 0; the value 255 is used as the deletion marker
            // by DeleteTicketTag.
            var result = await Sql.Insert("insert into stichworte (Art, Bezeichnung, color) values (0, @description, @color)", new List<SqlParameter>{ new SqlParameter("@description", tag.Description), new SqlParameter("@color", tag.Color) });
            if (result == -1)
            {
                return new QueryResponse<TicketTag>(false, ResponseType.ServerError, "Beim Anlegen des Tags ist leider ein Fehler aufgetreten. Bitte versuchen Sie es später erneut.");
            }
            tag.Id = result;
            return new QueryResponse<TicketTag>(ResponseType.Created, tag);
        }

        public async Task<QueryResponse<object>> DeleteTicketTag(int id)
        {
            // Soft delete by setting Art to 255; the row and its description stay in the table.
            var result = await Sql.UpdateOrDelete("update stichworte set Art = 255 where ID = @id", new List<SqlParameter> { new SqlParameter("@id", id) });
            if (!result)
            {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Fehler beim Löschen des Tags. Bitte versuchen Sie es später erneut.");
            }
            return new QueryResponse<object>(ResponseType.OK);
        }

        public async Task<QueryResponse<TicketTag>> UpdateTicketTag(TicketTag tag)
        {
            // Only the description and color change; Art is left as it is, so a tag marked deleted
            // stays marked.
            var result = await Sql.UpdateOrDelete("Update stichworte set Bezeichnung = @description, color = @color where ID = @id",
                new List<SqlParameter> { new SqlParameter("@description", tag.Description), new SqlParameter("@color", tag.Color), new SqlParameter("@id", tag.Id) });
            if(!result)
            {
                return new QueryResponse<TicketTag>(false, ResponseType.ServerError, "Fehler beim Updaten des Tags. Bitte versuchen Sie es später erneut.");
            }
            return new QueryResponse<TicketTag>(ResponseType.OK, tag);
        }

        /// <summary>
        /// Replaces the whole OpenAI settings object in PublicSettings and persists it; unlike
        /// updateTicketNumber there is no try/catch, so a failing save reaches the caller as an
        /// exception.
        /// </summary>
        public QueryResponse<object> UpdateOpenAI(TelviMex.Basic.DTO.Settings.OpenAI data)
        {
            PublicSettings.Instance.OpenAI = data;
            PublicSettings.Instance.SaveSettings();
            return new QueryResponse<object>(ResponseType.OK);
        }
        #endregion
    }
}
