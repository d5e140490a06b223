/*
 * Keeps customer addresses and their contact persons in the local database and, when a manager
 * database is configured, mirrors each change there as well. The constructor reads configuration
 * once to decide whether a manager connection exists. Each method then uses that flag to pick
 * which database is queried, which column names are put into placeholder SQL ("Adresse"/"Zaehler"
 * versus "ID", "E-Mail" versus "EMail"), and whether local rows are matched by ID or by Fremd_ID,
 * the column that holds the manager's key. Writes go to the manager first and to the local
 * database only after that succeeds. Records that exist only in the manager are copied locally on
 * demand through addFromManager. Granting portal access inserts an OnlineAccounts row and mails a
 * password token.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using Models.User;
using Models.Address;
using Models.Interfaces;
using Models.Extentions;
using Microsoft.Extensions.Configuration;
using System.Threading.Tasks;
using System.Net.Mail;
using Models.Super;

namespace Services
{
    public class AddressManager
    {
        /// <summary>
        /// Assigned only in the constructor's last step, together with hasManagerConnection being
        /// true; every use sits behind that flag, directly or through the early returns in
        /// addAddressfromManager and addContactPersonFromManager.
        /// </summary>
        private ISQL managerSQL;    //Datenbank-Verbindung zum Manager
        /// <summary>
        /// Stays false unless the manager connection string and "ManagerDBTypes" are both
        /// non-empty; it then decides for every method which database is the source of truth.
        /// </summary>
        private bool hasManagerConnection;  //True wenn eine Verbindung zum Manager vorhanden ist.
        /// <summary>
        /// Describes the local database, not the manager; used only in saveContactPerson to tell
        /// DBValue to read COUNT results as long when the database is not MSSQL.
        /// </summary>
        private bool isMSSQL;   //boolischer Wert, ob eine MSSQL-Datenbank verwendet wird, andernfalls wird eine MySQL verwendet.

        private IConfiguration Configuration { get; }
        public ISQL Sql { get; }
        public Helper Helper { get; }
        public Mail Mail { get; }
        public IServiceProvider ServiceProvider { get; }
        public ILicense License { get; }
        public AppSettingsHelper appSettingsHelper { get; }

        public Microsoft.Extensions.Logging.ILogger<MSSQL> LoggerMSSQL { get; }
        /// <summary>
        /// Its WithLogin value feeds EmployeeCanSetOnlinePermission in getSingleAddresses, but only
        /// when the CustomerLogin licence feature is active.
        /// </summary>
        private CustomerLogin customerLogin { get; set; }
        public AddressManager(IConfiguration configuration, ISQL sql, Helper helper, Mail mail, IServiceProvider serviceProvider, ILicense license, AppSettingsHelper appSettingsHelper) {
            this.Configuration = configuration;
            this.Sql = sql;
            this.Helper = helper;
            this.Mail = mail;
            this.ServiceProvider = serviceProvider;
            this.License = license;
            this.appSettingsHelper = appSettingsHelper;

            this.customerLogin = Configuration.GetSection("CustomerLogin").Get<CustomerLogin>();

            // The comparison is exact and case-sensitive, so any other spelling counts as MySQL.
            this.isMSSQL = Configuration.GetSection("TicketsystemDBTypes").Value == "MSSQL";
            // ! Manager Datenbank
            if (this.appSettingsHelper.ReadAppSetting<string>("ConnectionStrings:manager", "") == "") return;   //keine Verbindung zum Manager vorhanden

            // Both early returns leave hasManagerConnection false and managerSQL unassigned, so
            // every method then works only on the local database.
            var managerType = Configuration.GetSection("ManagerDBTypes").Value;  //ändert ob ein MySQl- oder MSSQL DBMS des Managers verwendet wird
            if (managerType == "" || managerType == null) return;    //kein DB-Typ

            // Set before the connection string is decrypted and the client is built, so an
            // exception below would leave the flag true with no client.
            this.hasManagerConnection = true;
            var managerCns = this.appSettingsHelper.ReadAppSetting<string>("ConnectionStrings:manager", null);
            // When "Encrypted" is true, the stored string is decrypted before use; otherwise it is
            // used as read.
            if (this.appSettingsHelper.ReadAppSetting<bool>("Encrypted", false)) managerCns = AppSettingsHelper.GetDecryptedAppSetting(managerCns);

            // Only the exact value "MYSQL" selects the MySQL client; any other non-empty value,
            // including "MSSQL", creates an MSSQL client.
            this.managerSQL = (managerType == "MYSQL") ? new MYSQL(managerCns, this.ServiceProvider) : new MSSQL(managerCns, this.ServiceProvider);
        }

        /// <summary>
        ///  Gibt alle Adressen im System zurück
        /// </summary>
        public async Task<QueryResponse<List<AddressBase>>> getAllBaseAddresses(string searchText, int limit = 0, int offset = 0) {
            // The search text is wrapped in wildcards for a substring match; a null searchText
            // concatenates to "%%", which matches every row.
            List<SqlParameter> paramList = new List<SqlParameter>();
            paramList.Add(new SqlParameter("@search", "%" + searchText + "%"));
            // A limit of zero or less falls back to a page of 50 rows; offset is passed unchanged.
            paramList.Add(new SqlParameter("@limit", (limit > 0 ? limit : 50)));
            paramList.Add(new SqlParameter("@offset", offset));
            // Always added, but the query references @mandant only when the manager filter below
            // is active; the default tenant is 1.
            paramList.Add(new SqlParameter("@mandant", this.appSettingsHelper.ReadAppSetting<int>("ManagerMandant", 1)));

            string ManagerMandant = hasManagerConnection ? "and a.Mandant = @mandant" : "";
            // [[ID]] and [[EMail]] are placeholders replaced per database below. DISTINCT is
            // needed because the left join yields one row per matching contact person. Art 255
            // marks soft-deleted addresses (see deleteAddress). OFFSET/FETCH needs the ORDER BY,
            // so pages run from the highest id down.
            string sqlQuery = "select DISTINCT a.[[ID]] as ID, a.Nummer, a.Suchbegriff, a.Plz, a.Ort, a.Vorname, a.Name, a.Firma1, a.[[EMail]] as EMail" +
                                " from Adressen a left join ansprechpartner ap on ap.adresse = a.[[ID]]" +
                                " where ((a.Suchbegriff like @search or a.Nummer like @search OR a.Name LIKE @search OR a.Vorname LIKE @search)" +
                                " or (ap.Vorname like @search or ap.Name like @search)) and COALESCE(Art, 0) <> 255 " + ManagerMandant + " order by a.[[ID]] desc OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY";

            DataTable dataTable;
            if (hasManagerConnection) {
                // The manager's key column "Adresse" is aliased back to ID, so the row mapping
                // below reads "ID" for both databases.
                sqlQuery = sqlQuery.Replace("[[ID]]", "Adresse");

                // The manager column "E-Mail" contains a hyphen and must be quoted: brackets for
                // MSSQL, backticks otherwise.
                if (Configuration.GetSection("ManagerDBTypes").Value == "MSSQL") {
                    sqlQuery = sqlQuery.Replace("[[EMail]]", "[E-Mail]");
                } else {
                    sqlQuery = sqlQuery.Replace("[[EMail]]", "`E-Mail`");
                } 

                dataTable = await this.managerSQL.Select(sqlQuery, paramList);
            } else {
                sqlQuery = sqlQuery.Replace("[[ID]]", "ID");
                sqlQuery = sqlQuery.Replace("[[EMail]]", "EMail");
                dataTable = await this.Sql.Select(sqlQuery, paramList);
            }

            List<AddressBase> result = new List<AddressBase>();
            foreach (DataRow row in dataTable.Rows) {
                // ID is cast directly while every other column goes through DBValue.
                result.Add(new AddressBase((int)row["ID"], row.DBValue<string>("Nummer"), row.DBValue<string>("Suchbegriff"), row.DBValue<string>("Plz"), row.DBValue<string>("Ort"), row.DBValue<string>("Vorname"), row.DBValue<string>("Name"), row.DBValue<string>("Firma1"), row.DBValue<string>("EMail")));
            }

            return new QueryResponse<List<AddressBase>>(ResponseType.OK, result);
        }

        /// <summary>
        ///  Erstellt eine neue Adresse
        /// </summary>
        /// <param name="address"></param>
        /// <returns></returns>
        public async Task<QueryResponse<Address>> createAddress(Address address) {
            // Description and CompanyOne are passed as given; every other optional field is sent
            // as an empty string instead of null.
            List<SqlParameter> paramList = new List<SqlParameter>() {
                new SqlParameter("@description", address.Description),     //Suchbegriff
                new SqlParameter("@companyOne", address.CompanyOne),
                new SqlParameter("@salutation", address.Salutation ?? ""),
                new SqlParameter("@firstName", address.firstName ?? ""),
                new SqlParameter("@lastName", address.lastName ?? ""),
                new SqlParameter("@street", address.Street ?? ""),
                new SqlParameter("@plz", address.Plz ?? ""),
                new SqlParameter("@town", address.Town ?? ""),
                new SqlParameter("@country", address.Country ?? ""),
                new SqlParameter("@telefoneOne", address.telefone ?? ""),
                new SqlParameter("@telefoneTwo", address.telefoneTwo ?? ""),
                new SqlParameter("@mobile", address.Mobile ?? ""),
                new SqlParameter("@telefax", address.Telefax ?? ""),
                new SqlParameter("@email", address.Email ?? ""),
                new SqlParameter("@website", address.Website ?? "")
            };

            if (hasManagerConnection) {
                // Quotes the hyphenated manager column to match that DBMS.
                string emailColumnName = (appSettingsHelper.ReadAppSetting<string>("ManagerDBTypes", null) == "MYSQL") ? "`E-Mail`" : "[E-Mail]";
                int mandant = this.appSettingsHelper.ReadAppSetting<int>("ManagerMandant", 1);

                // The tenant number is written into the SQL text; Art 0 marks a live address, in
                // contrast to 255 for deleted ones.
                string sqlManager = $"insert into adressen (Suchbegriff, Anrede, Firma1, Vorname, Name, Strasse, Land, Plz, Ort, Telefon, Telefon2, Telefax, Handy, {emailColumnName}, Internet, Mandant, Art) " +
                    $"VALUES(@description, @salutation, @companyOne, @firstName, @lastName, @street, @country, @plz, @town, @telefoneOne, @telefoneTwo, @telefax, @mobile, @email, @website, {mandant}, 0)";

                // Insert's return value is used as the new manager row id, with -1 meaning
                // failure. A failure here returns before anything is written locally.
                int errorCode = await this.managerSQL.Insert(sqlManager, paramList);
                if(errorCode == -1) return new QueryResponse<Address>(false, ResponseType.ServerError, "Fehler beim Erstellen der Adresse im SYRINEX-Manager. Bitte versuchen Sie es später erneut.");

                // The manager id is stored in the local Fremd_ID column, which updateAddress and
                // deleteAddress later use to find the local row.
                paramList.Add(new SqlParameter("@managerId", errorCode));
                address.ManagerId = errorCode;
            } else {
               //Kein Manager vorhanden
               paramList.Add(new SqlParameter("@managerId", DBNull.Value));
            }

            // The same parameter list serves both inserts; the manager-only name @managerId is
            // filled with either the manager id or DBNull.
            string sql = "insert into adressen (Suchbegriff, Anrede, Firma1, Vorname, Name, Strasse, Land, Plz, Ort, Telefon, Telefon2, Telefax, Handy, EMail, Internet, Fremd_ID) VALUES(@description, @salutation, @companyOne, @firstName, @lastName, @street, @country, @plz, @town, @telefoneOne, @telefoneTwo, @telefax, @mobile, @email, @website, @managerId)";
            int createdId = await this.Sql.Insert(sql, paramList);

            if (createdId == -1) return new QueryResponse<Address>(false, ResponseType.ServerError, "Fehler beim Erstellen einer neuen Adresse. Bitte versuchen Sie es später erneut.");

            // Without a manager the customer number is built from the current year, the unpadded
            // month and the new id; for example, id 42 created in month 3 gives "<year>.3.42".
            if (!hasManagerConnection) {
                string customerNumber = $"{DateTime.Now.Year}.{DateTime.Now.Month}.{createdId}";
                await this.Sql.UpdateOrDelete("Update adressen set Nummer = @number where ID = @id", new List<SqlParameter>() { new SqlParameter("@id", createdId), new SqlParameter("@number", customerNumber) });

                address.Number = customerNumber;
                // ManagerId is set to the local id so callers can always pass ManagerId to
                // updateAddress and deleteAddress, whether or not a manager is connected.
                address.ManagerId = createdId;
            }

            address.Id = createdId;
            return new QueryResponse<Address>(ResponseType.Created, address);
        }

        /// <summary>
        ///  Ändert eine bereits existierende Adresse
        /// </summary>
        public async Task<QueryResponse<Address>> updateAddress(Address address) {
            // ManagerId identifies the row in both modes; without a manager it equals the local
            // ID, as createAddress sets it.
            List<SqlParameter> paramList = new List<SqlParameter>() {
                new SqlParameter("@id", address.ManagerId),     // ManagerId wird immer verwendet   
                new SqlParameter("@number", address.Number),     
                new SqlParameter("@description", address.Description),     //Suchbegriff
                new SqlParameter("@companyOne", address.CompanyOne),
                new SqlParameter("@salutation", address.Salutation ?? ""),
                new SqlParameter("@firstName", address.firstName ?? ""),
                new SqlParameter("@lastName", address.lastName ?? ""),
                new SqlParameter("@street", address.Street ?? ""),
                new SqlParameter("@plz", address.Plz ?? ""),
                new SqlParameter("@town", address.Town ?? ""),
                new SqlParameter("@country", address.Country ?? ""),
                new SqlParameter("@telefoneOne", address.telefone ?? ""),
                new SqlParameter("@telefoneTwo", address.telefoneTwo ?? ""),
                new SqlParameter("@mobile", address.Mobile ?? ""),
                new SqlParameter("@telefax", address.Telefax ?? ""),
                new SqlParameter("@email", address.Email ?? ""),
                new SqlParameter("@website", address.Website ?? "")
            };

            // One statement serves both databases; the manager variant is derived by text
            // replacement, so the "EMail =" and "where ID" fragments must keep exactly this
            // spelling.
            string sql = "update adressen set Nummer = @number, Suchbegriff = @description, Anrede = @salutation, Firma1 = @companyOne, Vorname = @firstName, Name = @lastName, Strasse = @street, Land = @country, Plz = @plz, Ort = @town, Telefon = @telefoneOne, Telefon2 = @telefoneTwo, Telefax = @telefax, Handy = @mobile, EMail = @email, Internet = @website where ID = @id";
            if (hasManagerConnection) {
                string emailColumnName = (appSettingsHelper.ReadAppSetting<string>("ManagerDBTypes", null) == "MYSQL") ? "`E-Mail`" : "[E-Mail]";
                // The manager is updated first, keyed by its "Adresse" column; on failure the
                // local row is left untouched.
                if (!await this.managerSQL.UpdateOrDelete(sql.Replace("EMail =", emailColumnName + " =").Replace("where ID", "where Adresse"), paramList)) return new QueryResponse<Address>(false, ResponseType.ServerError, "Fehler beim Speichern der Adress-Daten. Bitte versuchen Sie es später erneut.");
                // Locally the address is then matched through Fremd_ID, the copy of the manager
                // key.
                sql = sql.Replace("where ID", "where Fremd_ID");
            }

            // Without a manager this is the only write, matched by the local ID.
            if (!await this.Sql.UpdateOrDelete(sql, paramList)) return new QueryResponse<Address>(false, ResponseType.ServerError, "Fehler beim Speichern der Adress-Daten. Bitte versuchen Sie es später erneut.");
            return new QueryResponse<Address>(ResponseType.OK, address);
        }

        /// <summary>
        ///  Löscht eine Adresse anhand der id
        /// Nach vereinbarung (SYRINEX internt) wird die Adresse nur in der Datenbank auf (Art = 255) gesetzt
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public async Task<QueryResponse<object>> deleteAddress(int id) {
            // Deletion only sets Art to 255, which getAllBaseAddresses filters out. With a
            // manager, id is the manager key; the local row is then matched by Fremd_ID, otherwise
            // by ID.
            if (hasManagerConnection && !await this.managerSQL.UpdateOrDelete("Update adressen set Art = 255 where Adresse = @id", new List<SqlParameter>() { new SqlParameter("@id", id) })) {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Leider ist beim Löschen der Adresse ein Fehler aufgetreten. Bitte versuchen Sie es später erneut.");
            }
            if(!await this.Sql.UpdateOrDelete("Update adressen set Art = 255 where " + (hasManagerConnection ? "Fremd_ID" : "ID") + " = @id", new List<SqlParameter>() { new SqlParameter("@id", id) })) {
                return new QueryResponse<object>(false, ResponseType.ServerError, "Leider ist beim Löschen der Adresse ein Fehler aufgetreten. Bitte versuchen Sie es später erneut.");
            }
            return new QueryResponse<object>(ResponseType.OK, null);
        }

        /// <summary>
        /// Gibt eine Adresse mit einem bestimmten Format zurück
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public async Task<QueryResponse<Address>> getSingleAddresses(int id) {
            List<SqlParameter> paramList = new List<SqlParameter>();
            paramList.Add(new SqlParameter("@id", id));

            // Without a manager the local column name EMail needs no quoting.
            string emailColumnName = this.hasManagerConnection ? (Configuration.GetSection("ManagerDBTypes").Value == "MYSQL" ? "`E-Mail`" : "[E-Mail]") : "EMail";
            string sql = "select [[ID]] as ID , Nummer, Suchbegriff, Anrede, Firma1, Firma2, Vorname, Name, Titel , Strasse , Plz , Ort , Land , Telefon , Telefon2 , Handy , Telefax , " + emailColumnName + " as EMail, Internet from adressen a  where [[ID]] = @id";

            DataTable dataTable;

            if (hasManagerConnection) {
                // The manager key "Adresse" is aliased to ID, so the mapping below is the same for
                // both sources.
                sql = sql.Replace("[[ID]]", "Adresse");       // fix für den Manager
                dataTable = await this.managerSQL.Select(sql, paramList);
            }
            else {
                sql = sql.Replace("[[ID]]", "ID");
                dataTable = await this.Sql.Select(sql, paramList);
            }

            // An unknown id returns NotFound rather than an empty address.
            if (dataTable.Rows.Count == 0) {
                return new QueryResponse<Address>(false, ResponseType.NotFound, $"Es konnte keine Adresse mit der Id '{id}' gefunden werden.");
            }

            DataRow row = dataTable.Rows[0];
            // EmployeeCanSetOnlinePermission is true only when the CustomerLogin feature is
            // licensed and the configuration enables WithLogin.
            Address addr = new Address(row.DBValue<int>("ID"), row.DBValue<string>("Nummer"), row.DBValue<string>("Suchbegriff"), row.DBValue<string>("Plz"), row.DBValue<string>("Ort"), row.DBValue<string>("Vorname"), row.DBValue<string>("Name"), row.DBValue<string>("Firma1")) {
                Salutation = row.DBValue<string>("Anrede"),
                CompanyTwo = row.DBValue<string>("Firma2"),
                Titel = row.DBValue<string>("Titel"),
                Street = row.DBValue<string>("Strasse"),
                Country = row.DBValue<string>("Land"),
                telefone = row.DBValue<string>("Telefon"),
                telefoneTwo = row.DBValue<string>("Telefon2"),
                Mobile = row.DBValue<string>("Handy"),
                Telefax = row.DBValue<string>("Telefax"),
                Email = row.DBValue<string>("EMail"),
                Website = row.DBValue<string>("Internet"),
                EmployeeCanSetOnlinePermission = this.License.isFeatureActive(Features.CustomerLogin) ? customerLogin.WithLogin : false
            };
            return new QueryResponse<Address>(ResponseType.OK, addr);
        }

        /// <summary>
        /// Fügt eine neue Adresse anhand des Addressen-Records des Managers hinzu und gibt die Id der neuen Adress-entry wieder. 
        /// Bei einem Fehler wird -1 zurückgegeben
        /// </summary>
        /// <param name="managerID"></param>
        public async Task<int> addAddressfromManager(int managerID) {
            // Without a manager, ids are already local ids (createAddress sets ManagerId to ID),
            // so the id is returned unchanged.
            if (!this.hasManagerConnection) return managerID;

            // keys and values are paired by index: keys[i] receives the manager column values[i]
            // (for example, "@zip" gets "Plz"). Both arrays have 27 entries and must stay the same
            // length and order.
            string[] keys = new string[] { "@mandant", "@art", "@billaddress", "@representative", "@employee", "@number", "@searchtext", "@salutation", "@company1", "@company2", "@lastName", "@firstName", "@Title", "@street", "@country", "@zip", "@town", "@zippstbox", "@postbox", "@telefon", "@telefon2", "@telefax", "@mobile", "@email", "@internet", "@note", "@warning" };
            string[] values = new string[] { "Mandant", "Art", "Rechnungsanschrift", "Vertreter", "Mitarbeiter", "Nummer", "Suchbegriff", "Anrede", "Firma1", "Firma2", "Name", "Vorname", "Titel", "Strasse", "Land", "Plz", "Ort", "Plz-Postfach", "Postfach", "Telefon", "Telefon2", "Telefax", "Handy", "E-Mail", "Internet", "Notiz", "Warnung" };
            // @managerId is not in keys; addFromManager adds it, filled with the manager id, so
            // the local row records its origin in Fremd_ID.
            string insertSQL = "insert into adressen(Fremd_ID, Mandant, Art, Rechnungsanschrift, Vertreter, Mitarbeiter, Nummer, Suchbegriff, Anrede, Firma1, Firma2, Name, Vorname, Titel, Strasse, Land, Plz, Ort, Plz_Postfach, Postfach, Telefon, Telefon2, Telefax, Handy, EMail, Internet, Notiz, Warnung) VALUES (@managerId, @mandant, @art, @billaddress, @representative, @employee, @number, @searchtext, @salutation, @company1, @company2, @lastName, @firstName, @Title, @street, @country, @zip, @town, @zippstbox, @postbox, @telefon, @telefon2, @telefax, @mobile, @email, @internet, @note, @warning)";

            // The manager's address table uses "Adresse" as its primary key.
            return await this.addFromManager(managerID, "Adressen", "Adresse", keys, values, insertSQL);
        }

        /// <summary>
        /// Fügt einen neuen Ansprechpartner anhand des Ansprechpartner-Records des Managers hinzu und 
        /// gibt die Id der neuen Ansprechpartner-Entry wieder
        /// </summary>
        public async Task<int> addContactPersonFromManager(int managerId, int addressId) {
            // Without a manager the contact id is already local and is returned as is.
            if (!this.hasManagerConnection) return managerId;

            string[] keys = new string[] { "@salutation", "@firstName", "@lastName", "@telefone", "@mobile", "@title", "@department", "@func", "@mail" };
            string[] values = new string[] { "Anrede", "Vorname", "Name", "Telefon", "Handy", "Titel", "Abteilung", "Funktion", "EMail" };
            // addressId must be the local address id; it is written directly into the SQL text.
            // saveContactPerson passes 0 when it only needs an existing local copy.
            string insertSQL = $"insert into ansprechpartner (Fremd_ID, adresse, Anrede, Vorname, Name , Telefon, Handy, Titel, Abteilung, Funktion, EMail ) values(@managerId, {addressId} , @salutation, @firstName, @lastName, @telefone, @mobile, @title, @department, @func, @mail)";

            // The manager's contact table is keyed by "Zaehler".
            return await this.addFromManager(managerId, "ansprechpartner", "Zaehler", keys, values, insertSQL);
        }

        /// <param name="managerId">Manager-Id des Datensatzes</param>
        /// <param name="tableName">Zum Manager verbundene Tabelle</param>
        /// <param name="keys">Keys aus der TelviMex Datenbank</param>
        /// <param name="values">Keys aus der Afsmanager Datenbank</param>
        /// <param name="insertSQL">Insert-SQl-Query</param>
        /// <returns>Gibt die Id des neu in der AfstTicketsystem DB angelegten Eintrages zurück</returns>
        private async Task<int> addFromManager(int managerId, string tableName, string primaryKey, string[] keys, string[] values, string insertSQL) {
            // Returns the local id of the row linked to managerId, copying it from the manager
            // when no local copy exists, or -1 when the manager has no such row or the insert
            // fails.
            List<SqlParameter> paramList = new List<SqlParameter>();
            paramList.Add(new SqlParameter("@managerid", managerId));

            // Exactly one local row with this Fremd_ID counts as already copied. Zero rows, or
            // more than one, falls through to a new copy.
            DataTable ticketsystemDataTable = await this.Sql.Select("select * from " + tableName + " where Fremd_ID = @managerid", paramList);
            if (ticketsystemDataTable.Rows.Count == 1) {
                // Datensatz bereits vorhanden
                return (int)ticketsystemDataTable.Rows[0]["ID"];
            }

            // Datenabzug aus dem Manager
            DataTable dataTable = await this.managerSQL.Select($"select * from {tableName} where {primaryKey} = @managerid", paramList);

            if (dataTable.Rows.Count > 0) {
                DataRow row = dataTable.Rows[0];
                List<SqlParameter> paramListTicketsystem = new List<SqlParameter>();
                paramListTicketsystem.Add(new SqlParameter("@managerId", managerId));   //Manager-Id zum Verbinden der beiden Systeme

                // Copies each mapped manager column into its named parameter, so insertSQL must
                // reference every name in keys.
                for (int i = 0; i < keys.Length; i++) {
                    paramListTicketsystem.Add(new SqlParameter(keys[i], row[values[i]]));
                }

                // The manager row was read, but if the local insert fails, -1 is passed on like a
                // missing record.
                int createdIdInTicketSystem = await this.Sql.Insert(insertSQL, paramListTicketsystem);
                if (createdIdInTicketSystem == -1) return -1;

                return createdIdInTicketSystem;
            }
            else {
                // The manager has no row with that key.
                return -1;
            }
        }

        /// <summary>
        ///  Gibt alle Ansprechpartner einer bestimmten Adresse anhand der ID(!) zurück
        /// </summary>
        public async Task<QueryResponse<ContactPerson[]>> getAllBaseContactPerson(int addressId, string searchText) {
            // With a manager, addressId is the manager's address key, because the query below runs
            // against the manager's table.
            List<SqlParameter> paramList = new List<SqlParameter>();
            paramList.Add(new SqlParameter("@addressId", addressId));
            paramList.Add(new SqlParameter("@searchText", "%" + searchText + "%"));

            // [[ID]] becomes the manager key "Zaehler" or the local "ID"; the search text matches
            // first name, last name, department or salutation.
            string sql = "select [[ID]] as ID, Anrede, Vorname, Name, Abteilung, Telefon, Handy, EMail from ansprechpartner where adresse = @addressId and (Vorname like @searchText or Name like @searchText or Abteilung like @searchText or Anrede like @searchText)";

            DataTable dataTable;
            if (hasManagerConnection) {
                sql = sql.Replace("[[ID]]", "Zaehler");  
                dataTable = await this.managerSQL.Select(sql, paramList);
            } else {
                sql = sql.Replace("[[ID]]", "ID");
                dataTable = await this.Sql.Select(sql, paramList);
            }

            List<ContactPerson> contactPersons = new List<ContactPerson>();
            foreach (DataRow row in dataTable.Rows){         
                // The row id goes into the second constructor argument; the lookup below reads it
                // back through cp.ManagerId.
                ContactPerson cp = new ContactPerson(0, (int)row["ID"], row.DBValue<string>("Anrede"), row.DBValue<string>("Vorname"), row.DBValue<string>("Name"), row.DBValue<string>("Abteilung"), row.DBValue<string>("Telefon"), row.DBValue<string>("Handy"), row.DBValue<string>("EMail"));

                List<SqlParameter> sqlParams = new List<SqlParameter>() { new SqlParameter("@cpId", cp.ManagerId)};

                // Runs one extra query per contact. With a manager, the manager contact key is
                // matched through the local contact's Fremd_ID, with no Aktiv filter. Without one,
                // the key is the local AnsprechpartnerID and only active accounts count.
                DataTable onlinePermissionDataTable = await this.Sql.Select((this.hasManagerConnection) ? "select oa.ID from OnlineAccounts oa join ansprechpartner a on a.ID = oa.AnsprechpartnerID where a.Fremd_ID = @cpId" : "select id from OnlineAccounts where AnsprechpartnerID = @cpId and Aktiv = 1" ,sqlParams);
                // Any matching account row marks the contact as having portal access.
                if(onlinePermissionDataTable.Rows.Count >= 1) cp.OnlinePermission = true;
                contactPersons.Add(cp);
            }
            return new QueryResponse<ContactPerson[]>(ResponseType.OK, contactPersons.ToArray());
        }

        /// <summary>
        ///  Speichert den Ansprechpartner Record (kann online verwendet werden) im Manager
        /// </summary>
        public async Task<QueryResponse<ContactPerson>> saveContactPerson(ContactPerson contactPerson, int managerAddressId = 0, string url = "") {
            // One list is shared by every statement below; parameters needed later (@managerId,
            // @id, @managerAddressId) are appended as each path needs them.
            List<SqlParameter> paramLIst = new List<SqlParameter>();
            paramLIst.Add(new SqlParameter("@salutation", contactPerson.Salutation ?? ""));
            paramLIst.Add(new SqlParameter("@firstName", contactPerson.firstName ?? ""));
            paramLIst.Add(new SqlParameter("@lastName", contactPerson.lastName ?? ""));
            paramLIst.Add(new SqlParameter("@department", contactPerson.Department ?? ""));
            paramLIst.Add(new SqlParameter("@telefone", contactPerson.Telefone ?? ""));
            paramLIst.Add(new SqlParameter("@mobile", contactPerson.Mobile ?? ""));
            paramLIst.Add(new SqlParameter("@email", contactPerson.Email ?? ""));

            // Prüfung, ob der AP die E-Mail eines anderen AP oder Mitarbeiter verwendet -> AP nicht über das Kundenportal einladbar
            DataTable dtExistingEmail = await this.Sql.Select(
                $"SELECT count(ID) as hasMail FROM ansprechpartner where EMail=@email and Fremd_ID<>{contactPerson.ManagerId} UNION SELECT count(ID) FROM mitarbeiter WHERE E_Mail=@email;", 
                paramLIst
                );
            // The UNION returns one count for other contacts (excluding this one by ManagerId) and
            // one for employees. Equal counts collapse into a single row, so row 1 is checked only
            // if it exists; for example, counts 0 and 0 give one row, and the check passes. An
            // empty email skips both checks.
            if(dtExistingEmail.Rows[0].DBValue<int, long>("hasMail", !this.isMSSQL, 0) > 0 && !String.IsNullOrEmpty(contactPerson.Email)) return new QueryResponse<ContactPerson>(false, ResponseType.BadRequest, "Die E-Mail Adresse wurde bereits einem anderen Ansprechpartner oder Mitarbeiter zugeordnet");
            if(dtExistingEmail.Rows.Count > 1 && dtExistingEmail.Rows[1].DBValue<int, long>("hasMail", !this.isMSSQL, 0) > 0 && !String.IsNullOrEmpty(contactPerson.Email)) return new QueryResponse<ContactPerson>(false, ResponseType.BadRequest, "Die E-Mail Adresse wurde bereits einem anderen Ansprechpartner oder Mitarbeiter zugeordnet");

            // A positive ManagerId means an existing contact; zero or less creates a new one.
            if (contactPerson.ManagerId > 0) {
                //bereits vorhandener Kontakt
                paramLIst.Add(new SqlParameter("@managerId", contactPerson.ManagerId));

                // Gets the local id, copying the contact from the manager first if needed; without
                // a manager the id comes back unchanged.
                int createdId = await this.addContactPersonFromManager(contactPerson.ManagerId, 0);
                if (createdId == -1) return new QueryResponse<ContactPerson>(false, ResponseType.NotFound, "Der Ansprechpartner konnt nicht in der Datenbank gefunden werden");

                // Placeholders pick the key column and parameter: "Zaehler"/@managerId for the
                // manager, "ID"/@id locally.
                string sql = "update Ansprechpartner set Anrede = @salutation, Vorname = @firstName, Name = @lastName, Abteilung = @department, Telefon = @telefone, Handy = @mobile, EMail = @email where {{identifierName}} = {{identifier}}";
                
                //Manager aktualisieren
                bool success = true;
                // The manager is written first, so a failure there leaves the local row unchanged.
                if(hasManagerConnection) success = await this.managerSQL.UpdateOrDelete(sql.Replace("{{identifierName}}", "Zaehler").Replace("{{identifier}}", "@managerId"), paramLIst);
                if (!success) return new QueryResponse<ContactPerson>(false, ResponseType.ServerError, "Beim Speichern des Ansprechpartners in der Datenbank ist leider ein Fehler aufgetreten.");

                //SyrinexTs aktualisieren
                paramLIst.Add(new SqlParameter("@id", createdId));
                if (!await this.Sql.UpdateOrDelete(sql.Replace("{{identifierName}}", "ID").Replace("{{identifier}}", "@id"), paramLIst)) return new QueryResponse<ContactPerson>(false, ResponseType.ServerError, "Beim Speichern des Ansprechpartners ist leider ein Fehler aufgetreten.");

                // @id holds the local contact id, which OnlineAccounts references.
                DataTable onlineAccessTable = await this.Sql.Select("select id from OnlineAccounts where AnsprechpartnerID = @id", paramLIst );
                if (contactPerson.OnlinePermission) {
                    if (onlineAccessTable.Rows.Count == 0) {
                        // An account is created only when none exists; this path inserts it with
                        // Aktiv false and still sends the password mail.
                        if(!await this.setOnlinePermission(createdId, managerAddressId, contactPerson.Email, false, url ,contactPerson.Email)) return new QueryResponse<ContactPerson>(false, ResponseType.ServerError, "Der Server konnte die E-Mail für das Senden des Passwortes leider nicht versenden.");
                    }
                } else {
                    // Removes the account only when exactly one row exists.
                    if (onlineAccessTable.Rows.Count == 1) {
                        if (!await this.Sql.UpdateOrDelete("Delete from OnlineAccounts where AnsprechpartnerID = @id", paramLIst )) return new QueryResponse<ContactPerson>(false, ResponseType.ServerError, "Der Online-Account konnte leider nicht entfernt werden.");
                    }
                }

                return new QueryResponse<ContactPerson>(ResponseType.OK, contactPerson);
            } else {
                // Neuer Kontakt
                
                //in die Manager-Datenbank einspeisen
                string sql = "insert into Ansprechpartner(Adresse, Anrede, Vorname, Name, Abteilung, Telefon, Handy, EMail ) values( @managerAddressId , @salutation , @firstName , @lastName , @department , @telefone , @mobile , @email ) ";

                paramLIst.Add(new SqlParameter("@managerAddressId", managerAddressId));
                if (hasManagerConnection) {
                    //mit Manager verbunden
                    int managerId = await this.managerSQL.Insert(sql, paramLIst);
                    if (managerId == -1) return new QueryResponse<ContactPerson>(false, ResponseType.ServerError, "Beim Anlegen des Ansprechpartners in der Manager-Datenbank ist leider ein Fehler aufgetreten.");

                    //Adresse aus dem Manager abrufen
                    int apManagerId = await this.addAddressfromManager(managerAddressId);
                    if (apManagerId == -1) return new QueryResponse<ContactPerson>(false, ResponseType.NotFound, "Die Adresse konnte leider nicht gefunden werden.");

                    // Copies the new manager contact into the local database, linked to the local
                    // address.
                    int newContactPersonId = await this.addContactPersonFromManager(managerId, apManagerId);
                    if (newContactPersonId == -1) return new QueryResponse<ContactPerson>(false, ResponseType.ServerError, "Beim Speichern des Ansprechpartners ist leider ein Fehler aufgetreten.");

                    contactPerson.id = newContactPersonId;
                    contactPerson.ManagerId = managerId;

                } else {
                    // ohne Manager verbunden
                    int createdId = await this.Sql.Insert(sql, paramLIst);
                    if (createdId == -1) return new QueryResponse<ContactPerson>(false, ResponseType.ServerError, "Beim Anlegen des Ansprechpartners in der Datenbank ist leider ein Fehler aufgetreten.");
                    contactPerson.id = createdId;
                    contactPerson.ManagerId = createdId;
                }

                // Needs a non-empty url, or setOnlinePermission fails and this returns a server
                // error after the contact was already saved.
                if (contactPerson.OnlinePermission) {
                    if (!await this.setOnlinePermission(contactPerson.id, managerAddressId, contactPerson.Email, false, url, contactPerson.Email)) return new QueryResponse<ContactPerson>(false, ResponseType.ServerError, "Der Server konnte die E-Mail für das Senden des Passwortes leider nicht versenden.");
                }

                return new QueryResponse<ContactPerson>(ResponseType.Created, contactPerson);
            }
        }

        /// <summary>
        /// Ändert die Berechtigung eines Ansprechpartners anhand des Online-Access Records
        /// </summary>
        /// <param name="onlineAccess"></param>
        public async Task<QueryResponse<object>> updateOnlinePermissionByRoute(OnlineAccessRequest onlineAccess) {
            List<SqlParameter> paramList = new List<SqlParameter> { new SqlParameter("@contactPersonID", onlineAccess.ContactPersonID) };
            if (onlineAccess.Active) {
                // Online Zugriff einrichten
                DataTable dataTable = await this.Sql.Select("SELECT a.adresse,a.EMail,ad.Fremd_ID FROM ansprechpartner a join adressen ad on ad.ID=a.adresse WHERE a.id=@contactPersonID", paramList);
                if (dataTable.Rows.Count == 0) return new QueryResponse<object>(false, ResponseType.NotFound, "Der angegebene Ansprechpartner konnte leider nicht gefunden werden");

                //Manager-Id wird bisher verwendet
                int addressId = dataTable.Rows[0].DBValue<int>("Fremd_ID", dataTable.Rows[0].DBValue<int>("adresse"));
                string toMail = dataTable.Rows[0].DBValue<string>("EMail");

                // A portal account needs an email address, which serves as both login name and
                // mail recipient.
                if (String.IsNullOrEmpty(toMail)) return new QueryResponse<object>(false, ResponseType.Conflict, "Der angegebene Ansprechpartner hat keine E-Mail-Adresse hinterlegt");

                // setOnlinePermission darf nur mit der ManagerId verwendet werden
                if (await this.setOnlinePermission(onlineAccess.ContactPersonID, addressId, toMail, true, onlineAccess.ServerURL,toMail)) return new QueryResponse<object>(ResponseType.OK, null);
                return new QueryResponse<object>(false, ResponseType.ServerError, "Unerwarteter Fehler beim versenden der Passwort-E-Mail");
            } else {
                // Online Zugriff löschen
                if (await this.Sql.UpdateOrDelete("Delete from OnlineAccounts where AnsprechpartnerID = @contactPersonID", paramList))     return new QueryResponse<object>(ResponseType.OK, null);
                return new QueryResponse<object>(false, ResponseType.ServerError, "Unerwarteter Fehler beim löschen des Online-Accounts.");
            }
        }

        /// <summary>
        /// setzt die Berechtigung für den Login am Kundenportal und versendet die E-Mail zum Setzen des Passwortes
        /// </summary>
        private async Task<bool> setOnlinePermission(int contactPersonId, int AddressId, string username, bool active, string url, string mail) {
            // An empty url means no password link can be built, so nothing is inserted and the
            // call fails.
            if (url == "") return false;

            List<SqlParameter> paramList = new List<SqlParameter>() {
                new SqlParameter("@contactPersonId", contactPersonId),
                new SqlParameter("@addressID", AddressId),
                new SqlParameter("@username", username),
                new SqlParameter("@active", active)
            };

            // The account row is written first; -1 from Insert aborts before a token is made.
            if (await this.Sql.Insert("insert into OnlineAccounts (AdresseID, AnsprechpartnerID, Anmeldename, Aktiv) values(@addressID, @contactPersonId, @username, @active)", paramList) == -1) return false;
            // The token is generated for this contact and login name, and the mail result decides
            // the method's return value.
            string token = this.Helper.generateCustomerToken(contactPersonId, username, "", "", false, true, false);
            // The result reports only whether the mail was sent.
            return (await this.Mail.sendContactpersonPasswordMail(url, token, mail)).Success;
        }
    }
}
