/*
 * Reads and writes rows of the Appointments table and loads resources and statuses, all through
 * Daten.db.Ticket with values bound as SqlParameter. LoadAppointments, LoadResources and the
 * update and delete methods catch every exception, write it to the console, and return an empty or
 * partial list or false. LoadStatuses, ParseResourceIds and the save methods let exceptions reach
 * the caller. The update, delete and save paths each come as an async and a synchronous pair that
 * build identical SQL and parameters. The class holds no state, so one instance behaves like any
 * other.
 */
using TelviMex.Basic.DTO.Scheduling;
using TelviMex.Basic.Helper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace TelviMex.Basic.Helper
{
    public class SchedulingHelper
    {
        /// <summary>
        /// Lädt Termine anhand der angegebenen Parameter. 
        /// </summary>
        /// <param name="startDate">Das Startdatum für die Suche.</param>
        /// <param name="endDate">Das Enddatum für die Suche.</param>
        /// <param name="userIds">Optionale Liste von Benutzer-IDs zur Begrenzung der Ergebnisse.</param>
        /// <returns>Eine Liste von gefundenen Terminen als <see cref="CustomAppointment"/>-Objekte.</returns>
        public async Task<List<CustomAppointment>> LoadAppointments(DateTime startDate, DateTime endDate, int[] userIds = null, CancellationToken token = default)
        {
            // The list is created before the try so the method still returns a list when the query
            // fails. Rows added before a failing row stay in it, so a cast error partway through
            // the loop yields a partial result rather than an exception.
            List<CustomAppointment> appointments = new List<CustomAppointment>();

            // Every appointment overlapping the range matches. One running from 9:00 to 11:00 is
            // loaded for a range of 10:00 to 12:00. A null userIds loads every resource.
            // An empty array produces "IN ()", which the server rejects, so the catch returns an
            // empty list.
            var selectQuery = (userIds == null) ? "SELECT * FROM Appointments WHERE StartDate < @endDate AND EndDate > @startDate" : "SELECT * FROM Appointments WHERE ResourceID IN (" + string.Join(",", userIds) + ") AND StartDate < @endDate AND EndDate > @startDate";

            // Both query variants use these two named parameters. Only the user IDs are joined
            // into the SQL text, and as int values they render as digits with an optional minus
            // sign.
            var selectParams = new DbParameter[] { new SqlParameter("@startDate", startDate), new SqlParameter("@endDate", endDate) };
            try
            {
                // Any exception from this call, whatever its cause, goes to the catch below, so
                // the caller receives the still empty list instead of an error.
                var dt = await Daten.db.Ticket.SelectAsync(selectQuery, selectParams, token);

                foreach (System.Data.DataRow row in dt.Rows)
                {
                    // Only ID goes through Convert.ToInt32, so it accepts any numeric column type.
                    // The (int?), (DateTime?) and (bool?) casts unbox and need the column's CLR
                    // type to match exactly: a smallint Type column, for example, would throw
                    // InvalidCastException and end the loop. Text columns are read with ToString.
                    appointments.Add(new CustomAppointment()
                    {
                        UniqueID = Convert.ToInt32(row["ID"]),
                        Type = row.IsNull("Type") ? null : (int?)row["Type"],
                        StartDate = row.IsNull("StartDate") ? null : (DateTime?)row["StartDate"],
                        EndDate = row.IsNull("EndDate") ? null : (DateTime?)row["EndDate"],
                        QueryStartDate = row.IsNull("QueryStartDate") ? null : (DateTime?)row["QueryStartDate"],
                        QueryEndDate = row.IsNull("QueryEndDate") ? null : (DateTime?)row["QueryEndDate"],
                        AllDay = row.IsNull("AllDay") ? null : (bool?)row["AllDay"],
                        Subject = row.IsNull("Subject") ? null : row["Subject"].ToString(),
                        Location = row.IsNull("Location") ? null : row["Location"].ToString(),
                        Description = row.IsNull("Description") ? null : row["Description"].ToString(),
                        Status = row.IsNull("Status") ? null : (int?)row["Status"],
                        Label = row.IsNull("Label") ? null : (int?)row["Label"],
                        ResourceID = row.IsNull("ResourceID") ? null : (int?)row["ResourceID"],
                        ResourceIDs = row.IsNull("ResourceIDs") ? null : row["ResourceIDs"].ToString(),
                        ReminderInfo = row.IsNull("ReminderInfo") ? null : row["ReminderInfo"].ToString(),
                        RecurrenceInfo = row.IsNull("RecurrenceInfo") ? null : row["RecurrenceInfo"].ToString(),
                        TimeZoneId = row.IsNull("TimeZoneId") ? null : row["TimeZoneId"].ToString(),
                        TicketsID = row.IsNull("ticketsID") ? null : row["ticketsID"].ToString(),
                        OutlookEntryID = row.IsNull("OutlookEntryID") ? null : row["OutlookEntryID"].ToString()
                    });
                }
            }
            catch (Exception ex)
            {
                // Because the failure is only logged, a query that fails and a range with no
                // appointments look the same to the caller: both return an empty list.
                Console.WriteLine("Fehler beim Laden der Termine: " + ex.Message);
            }

            return appointments;
        }

        /// <summary>
        /// Erstellt eine SQL-Abfrage für das Aktualisieren eines Termins in der Datenbank.
        /// </summary>
        /// <returns>SQL-Update-Query als Zeichenfolge.</returns>
        private string GetUpdateQuery()
        {
            // COALESCE keeps the stored value whenever a parameter reaches the server as NULL. So
            // the update changes only the fields that carry a value and cannot set any listed
            // column to NULL. For example, an appointment object with only Subject and EndDate set
            // changes just those two columns. RecurrenceInfo, ResourceIDs, ReminderInfo,
            // TimeZoneId and ticketsID are not in the SET list and are never changed here.
            return @"
                UPDATE Appointments 
                SET 
                    Subject = COALESCE(@Subject, Subject),
                    StartDate = COALESCE(@Start, StartDate),
                    EndDate = COALESCE(@Ende, EndDate),
                    Description = COALESCE(@Description, Description),
                    Location = COALESCE(@Location, Location),
                    AllDay = COALESCE(@AllDay, AllDay),
                    Type = COALESCE(@Type, Type),
                    Status = COALESCE(@Status, Status),
                    Label = COALESCE(@Label, Label),
                    ResourceID = COALESCE(@ResourceID, ResourceID),
                    OutlookEntryID = COALESCE(@OutlookEntryID, OutlookEntryID),
                    QueryStartDate = COALESCE(@QueryStartDate, QueryStartDate), 
                    QueryEndDate = COALESCE(@QueryEndDate, QueryEndDate) 
                WHERE ID = @uniqueId";
        }
        /// <summary>
        /// Erstellt die Parameter für das Update eines Termins anhand des angegebenen <see cref="CustomAppointment"/>-Objekts.
        /// </summary>
        /// <param name="id">Die eindeutige ID des Termins, der aktualisiert werden soll.</param>
        /// <param name="customAppointment">Das <see cref="CustomAppointment"/>-Objekt mit den neuen Termindetails.</param>
        /// <returns>Ein <see cref="DbParameter"/>-Array, das die Parameter für die SQL-Update-Query enthält.</returns>
        private DbParameter[] GetUpdateParameters(int id, CustomAppointment customAppointment)
        {
            // SqlParameter binds by name, so the order here need not follow the query. The id goes
            // to @uniqueId in the WHERE clause, and each other entry must keep the exact name used
            // in GetUpdateQuery.
            return new DbParameter[]
            {
                new SqlParameter("@uniqueId", id),
                new SqlParameter("@Subject", customAppointment.Subject),
                new SqlParameter("@Start", customAppointment.StartDate),
                new SqlParameter("@Ende", customAppointment.EndDate),
                new SqlParameter("@Location", customAppointment.Location),
                new SqlParameter("@AllDay", customAppointment.AllDay),
                new SqlParameter("@Type", customAppointment.Type),
                new SqlParameter("@Status", customAppointment.Status),
                new SqlParameter("@Label", customAppointment.Label),
                new SqlParameter("@ResourceID", customAppointment.ResourceID),
                new SqlParameter("@Description", customAppointment.Description),
                new SqlParameter("@OutlookEntryID", customAppointment.OutlookEntryID),
                new SqlParameter("@QueryStartDate", customAppointment.QueryStartDate),
                new SqlParameter("@QueryEndDate", customAppointment.QueryEndDate)
            };
        }
        /// <summary>
        /// Aktualisiert einen Termin in der Datenbank anhand seiner eindeutigen ID.
        /// </summary>
        /// <param name="uniqueId">Die eindeutige ID des Termins, der aktualisiert werden soll.</param>
        /// <param name="updatedAppointment">Das <see cref="CustomAppointment"/>-Objekt mit den aktualisierten Termindaten.</param>
        /// <returns><c>true</c>, wenn die Aktualisierung erfolgreich war; ansonsten <c>false</c>.</returns>
        public async Task<bool> UpdateAppointmentAsync(int uniqueId, CustomAppointment updatedAppointment, CancellationToken token = default)
        {
            // This builds the same statement and parameters as UpdateAppointment, so the two
            // variants must be changed together.
            string updateQuery = GetUpdateQuery();
            DbParameter[] updateParams = GetUpdateParameters(uniqueId, updatedAppointment);

            try
            {
                // The value from UpdateAsync is not read, so true means only that no exception
                // occurred. An ID that matches no row also yields true.
                await Daten.db.Ticket.UpdateAsync(updateQuery, updateParams, token);
                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine("Fehler beim Aktualisieren des Termins: " + ex.Message);
                return false;
            }
        }
        /// <summary>
        /// Synchronous twin of UpdateAppointmentAsync, with the same query, the same parameters and
        /// the same true/false rule, but it blocks on Update.
        /// </summary>
        public bool UpdateAppointment(int uniqueId, CustomAppointment updatedAppointment)
        {
            string updateQuery = GetUpdateQuery();
            DbParameter[] updateParams = GetUpdateParameters(uniqueId, updatedAppointment);

            try
            {
                Daten.db.Ticket.Update(updateQuery, updateParams);
                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine("Fehler beim Aktualisieren des Termins: " + ex.Message);
                return false;
            }
        }
        /// <summary>
        /// Löscht einen Termin aus der Datenbank anhand seiner eindeutigen ID.
        /// </summary>
        /// <param name="uniqueId">Die eindeutige ID des Termins, der gelöscht werden soll.</param>
        /// <returns><c>true</c>, wenn das Löschen erfolgreich war; ansonsten <c>false</c>.</returns>
        public async Task<bool> DeleteAppointmentAsync(int uniqueId, CancellationToken token = default)
        {
            // The statement runs through InsertAsync. The result is true only when the value
            // returned is greater than zero, and any exception is logged and turned into false.
            string deleteQuery = "DELETE FROM Appointments WHERE ID = @uniqueId";
            DbParameter[] deleteParams = new DbParameter[]
            {
                new SqlParameter("@uniqueId", uniqueId)
            };

            try
            {
                return (await Daten.db.Ticket.InsertAsync(deleteQuery, deleteParams,token)) > 0;
            }
            catch (Exception ex)
            {
                Console.WriteLine("Fehler beim Löschen des Termins: " + ex.Message);
                return false;
            }
        }
        /// <summary>
        /// Löscht einen Termin aus der Datenbank anhand seiner eindeutigen ID.
        /// </summary>
        /// <param name="uniqueId">Die eindeutige ID des Termins, der gelöscht werden soll.</param>
        /// <returns><c>true</c>, wenn das Löschen erfolgreich war; ansonsten <c>false</c>.</returns>
        public bool DeleteAppointment(int uniqueId)
        {
            // Synchronous twin of DeleteAppointmentAsync. A positive value returned from Insert
            // gives true, and an exception gives false.
            string deleteQuery = "DELETE FROM Appointments WHERE ID = @uniqueId";
            DbParameter[] deleteParams = new DbParameter[]
            {
                new SqlParameter("@uniqueId", uniqueId)
            };

            try
            {
                return Daten.db.Ticket.Insert(deleteQuery, deleteParams) > 0;
            }
            catch (Exception ex)
            {
                Console.WriteLine("Fehler beim Löschen des Termins: " + ex.Message);
                return false;
            }
        }


        /// <summary>
        /// Extrahiert die Ressourcen-IDs aus einem XML-String.
        /// </summary>
        /// <param name="resourceIdsXml">Der XML-String mit den Ressourcen-IDs.</param>
        /// <returns>Eine Liste der Ressourcen-IDs.</returns>
        public List<int> ParseResourceIds(string resourceIdsXml)
        {
            // XDocument.Parse throws for null or malformed XML, and nothing here catches it.
            // Likewise a Value that is not valid Base64 throws FormatException, and one that
            // decodes to fewer than four bytes throws ArgumentException, so the caller must handle
            // all of these.
            var doc = XDocument.Parse(resourceIdsXml);
            var resourceIds = new List<int>();
            // Descendants matches elements named ResourceId at any depth that have no XML
            // namespace. Elements without a Value attribute are skipped, so XML with no usable
            // entries returns an empty list.
            foreach (var element in doc.Descendants("ResourceId"))
            {
                var resourceIdValue = element.Attribute("Value")?.Value;
                if (resourceIdValue != null)
                {
                    // Entferne das App-spezifische Suffix und konvertiere den Rest
                    var cleanValue = resourceIdValue.Replace("~Xtra#Base64", "");
                    var bytes = Convert.FromBase64String(cleanValue);
                    // BitConverter reads the first four decoded bytes in the machine's byte order
                    // and ignores any further bytes. On a little-endian machine, the bytes 05 00
                    // 00 00 give 5.
                    var value = BitConverter.ToInt32(bytes, 0);
                    resourceIds.Add(value);
                }
            }
            return resourceIds;
        }


        /// <summary>
        /// Lädt Ressourcen aus der Datenbank basierend auf den angegebenen Parametern. 
        /// </summary>
        /// <param name="WithUser">Gibt an, ob neben den Einträgen mit Art 1 auch die mit Art 0 geladen werden sollen.</param>
        /// <returns>Eine Liste von gefundenen Ressourcen als <see cref="CustomResource"/>-Objekte.</returns>
        public async Task<List<CustomResource>> LoadResources(bool WithUser, CancellationToken token = default)
        {
            // COALESCE(Art,0) makes a NULL Art count as 0. So WithUser true loads rows with Art 0,
            // 1 or NULL, while false loads only rows whose Art is exactly 1.
            string selectQuery = "";
            if (WithUser)
            {
                selectQuery = "SELECT * FROM Mitarbeiter where COALESCE(Art,0) in (0,1)";
            }else
            {
                selectQuery = "SELECT * FROM Mitarbeiter where COALESCE(Art,0) = 1";
            }
            

            List<CustomResource> resources = new List<CustomResource>();

            try
            {
                // No parameters are passed because neither query has placeholders.
                var dt = await Daten.db.Ticket.SelectAsync(selectQuery, null, token);

                foreach (System.Data.DataRow row in dt.Rows)
                {
                    // ResourceName is taken from the Anmeldename column. Color must be stored as
                    // an int and Image as binary for the unboxing casts to succeed; otherwise the
                    // loop stops and the rows read so far are returned.
                    resources.Add(new CustomResource()
                    {
                        ID = Convert.ToInt32(row["ID"]),
                        ResourceName = row.IsNull("Anmeldename") ? null : row["Anmeldename"].ToString(),
                        Color = row.IsNull("Color") ? null : (int?)row["Color"],
                        Image = row.IsNull("Image") ? null : (byte[])row["Image"]
                    });
                }
            }
            catch (Exception ex)
            {
                // As in LoadAppointments, a failure is only logged, and the caller gets whatever
                // resources were added before it.
                Console.WriteLine("Fehler beim Laden der Ressourcen: " + ex.Message);
            }

            return resources;
        }

        public async Task<List<CustomStatus>> LoadStatuses(CancellationToken token = default)
        {
            var result = new List<CustomStatus>();
            // The SELECT fixes ID and Bezeichnung as columns 0 and 1, which the Field calls below
            // read by position. Reordering the select list changes what they read.
            string sql = "select ID, Bezeichnung from ticket_status ts;";

            using System.Data.DataTable dt = await Daten.db.Ticket.SelectAsync(sql, null, default);
            // The using declaration disposes the table when the method ends. There is no catch
            // here, so a query failure reaches the caller instead of producing an empty list.
            foreach (System.Data.DataRow r in dt.Rows)
            {
                var item = new CustomStatus();
                // Field<int> throws if ID is NULL, while Field<string> returns null for a NULL
                // Bezeichnung.
                item.Id = r.Field<int>(0);
                item.Name = r.Field<string>(1);
                result.Add(item);
            }

            return result;
        }

        /// <summary>
        /// Speichert einen neuen Termin in der Datenbank und setzt die UniqueID des Termins.
        /// </summary>
        /// <param name="appointment">Der zu speichernde Termin als <see cref="CustomAppointment"/> Objekt.</param>
        public Task SaveAppointmentAsync(CustomAppointment appointment, CancellationToken ct=default)
        {
            // This wraps the single appointment in a one-element array and returns the task from
            // SaveAppointmentsAsync without awaiting it, so exceptions surface when the caller
            // awaits. On success, the passed object has its UniqueID set.
            return SaveAppointmentsAsync(new CustomAppointment[] {appointment},ct);
        }

        public async Task SaveAppointmentsAsync(ICollection<CustomAppointment> appointments, CancellationToken ct = default)
        {
            // The column list leaves out ResourceIDs, ReminderInfo, TimeZoneId and ticketsID, so
            // this insert does not write them. The parameter names here must match those built in
            // the loop below and in SaveAppointments.
            string query = "INSERT INTO Appointments " +
                           "(Type, Subject, StartDate, EndDate, AllDay, ResourceID, Description, Status, Label, RecurrenceInfo, Location, OutlookEntryID, QueryStartDate, QueryEndDate) " +
                           "VALUES (@Type, @Subject, @Start, @End, @AllDay, @ResourceID, @Description, @Status, @Label, @RecurrenceInfo, @Location, @OutlookEntryID, @QueryStartDate, @QueryEndDate)";

            // Appointments are inserted one at a time, each awaited before the next. Nothing
            // catches errors, so if one insert throws, the loop stops: earlier appointments keep
            // their new UniqueID, and later ones are neither inserted nor changed.
            foreach (var appointment in appointments)
            {
                // A null, empty or whitespace-only Description is sent as null, so "   " becomes
                // null. Subject, Location and the other strings are passed unchanged, so an empty
                // Subject goes to the server as an empty string.
                DbParameter[] parameters = new DbParameter[]
                {
                    new SqlParameter("@Type", appointment.Type),
                    new SqlParameter("@Subject", appointment.Subject),
                    new SqlParameter("@Start", appointment.StartDate),
                    new SqlParameter("@End", appointment.EndDate),
                    new SqlParameter("@AllDay", appointment.AllDay),
                    new SqlParameter("@ResourceID", appointment.ResourceID),
                    new SqlParameter("@Description", string.IsNullOrWhiteSpace(appointment.Description) ? null : appointment.Description),
                    new SqlParameter("@Status", appointment.Status),
                    new SqlParameter("@Label", appointment.Label),
                    new SqlParameter("@RecurrenceInfo", appointment.RecurrenceInfo),
                    new SqlParameter("@Location", appointment.Location),
                    new SqlParameter("@OutlookEntryID", appointment.OutlookEntryID),
                    new SqlParameter("@QueryStartDate", appointment.QueryStartDate),
                    new SqlParameter("@QueryEndDate", appointment.QueryEndDate)
                };

                // The value returned by InsertAsync is written back into the caller's object, so
                // the passed collection is changed in place.
                appointment.UniqueID = await Daten.db.Ticket.InsertAsync(query, parameters, ct);
            }
        }


        /// <summary>
        /// Synchronous single-item form, which wraps the appointment in a one-element array for
        /// SaveAppointments.
        /// </summary>
        public void SaveAppointment(CustomAppointment appointment)
        {
            SaveAppointments(new CustomAppointment[] { appointment });
        }

        /// <summary>
        /// Synchronous twin of SaveAppointmentsAsync, with the same query, the same parameters and
        /// the same whitespace rule for Description. Keep both in step when columns change.
        /// </summary>
        public void SaveAppointments(ICollection<CustomAppointment> appointments)
        {
            string query = "INSERT INTO Appointments " +
                           "(Type, Subject, StartDate, EndDate, AllDay, ResourceID, Description, Status, Label, RecurrenceInfo, Location, OutlookEntryID, QueryStartDate, QueryEndDate) " +
                           "VALUES (@Type, @Subject, @Start, @End, @AllDay, @ResourceID, @Description, @Status, @Label, @RecurrenceInfo, @Location, @OutlookEntryID, @QueryStartDate, @QueryEndDate)";

            foreach (var appointment in appointments)
            {
                DbParameter[] parameters = new DbParameter[]
                {
                    new SqlParameter("@Type", appointment.Type),
                    new SqlParameter("@Subject", appointment.Subject),
                    new SqlParameter("@Start", appointment.StartDate),
                    new SqlParameter("@End", appointment.EndDate),
                    new SqlParameter("@AllDay", appointment.AllDay),
                    new SqlParameter("@ResourceID", appointment.ResourceID),
                    new SqlParameter("@Description", string.IsNullOrWhiteSpace(appointment.Description) ? null : appointment.Description),
                    new SqlParameter("@Status", appointment.Status),
                    new SqlParameter("@Label", appointment.Label),
                    new SqlParameter("@RecurrenceInfo", appointment.RecurrenceInfo),
                    new SqlParameter("@Location", appointment.Location),
                    new SqlParameter("@OutlookEntryID", appointment.OutlookEntryID),
                    new SqlParameter("@QueryStartDate", appointment.QueryStartDate),
                    new SqlParameter("@QueryEndDate", appointment.QueryEndDate)
                };

                // Each insert blocks. As in the async version, an exception stops the loop and
                // leaves the earlier appointments with their assigned UniqueID.
                appointment.UniqueID = Daten.db.Ticket.Insert(query, parameters);
            }
        }
    }
}
