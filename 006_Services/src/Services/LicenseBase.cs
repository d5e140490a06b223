using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Models;
using Models.Interfaces;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Data.SqlClient;
using Models.Licence;
using System.Data;
using Models.Extentions;

namespace Services
{
    public abstract class LicenseBase
    {
        public IConfiguration Configuration { get; }

        public ISQL Sql { get; }
        public Helper Helper { get; }

        private bool isMSSQL { get; set; }

        public LicenseBase(IConfiguration configuration, ISQL sql, Helper helper)
        {
            Configuration = configuration;
            Sql = sql;
            Helper = helper;
            isMSSQL = configuration.GetSection("TicketsystemDBTypes").Value == "MSSQL";
        }

        public async Task<QueryResponse<LicenseLogin[]>> addUserLoginToDataBase(int userId, string deviceDescription, string generatedUID)
        {
            List<SqlParameter> paramList = new List<SqlParameter>();
            paramList.Add(new SqlParameter("@userId", userId));
            paramList.Add(new SqlParameter("@deviceUID", generatedUID));

            if (((DataTable)await Sql.Select("select Cast(count(ID) as int) as count from App_Anmeldungen aa where deviceUID = @deviceUID and Mitarbeiter = @userId", paramList)).Rows[0].DBValue<int, long>("count", !isMSSQL, 0) == 1)
            {
                return new QueryResponse<LicenseLogin[]>(true, "");
            }

            DataTable result = (DataTable)await Sql.Select("select ID, Geraetebezeichnung, Datum from App_Anmeldungen aa where Mitarbeiter = @userId", paramList);

            if (result.Rows.Count >= 2)
            {
                // zu viele bereitz angemeldete Geräte.
                List<LicenseLogin> LicenseList = new List<LicenseLogin>();
                foreach (DataRow item in result.Rows)
                    LicenseList.Add(new LicenseLogin(item.DBValue<int>("ID"), item.DBValue<string>("Geraetebezeichnung"), item.DBValue<DateTime>("Datum")));
                return new QueryResponse<LicenseLogin[]>(false, ResponseType.Forbidden, "Es sind bereits 2 Geräte mit diesem Benutzer verknüpft. ")
                {
                    Data = LicenseList.ToArray()
                };
            }

            paramList.Add(new SqlParameter("@deviceDescription", deviceDescription));
            paramList.Add(new SqlParameter("@date", DateTime.Now));

            if (await Sql.Insert("insert into App_Anmeldungen  (Mitarbeiter, Geraetebezeichnung, deviceUID, Datum) values (@userId, @deviceDescription, @deviceUID, @date)", paramList) == -1)
            {
                return new QueryResponse<LicenseLogin[]>(false, ResponseType.ServerError, "Unerwarteter Fehler beim Anlegen einer neuen Benutzerlizenz. Bitte versuchen Sie es erneut.");
            }
            return new QueryResponse<LicenseLogin[]>(true, "");
        }

        public async Task<QueryResponse<object>> removeDeviceFromDB(int id)
        {
            List<SqlParameter> paramList = new List<SqlParameter>();
            paramList.Add(new SqlParameter("@id", id));

            if (await Sql.UpdateOrDelete("delete from App_Anmeldungen where id = @id", paramList))
            {
                return new QueryResponse<object>(ResponseType.OK, "");
            }

            return new QueryResponse<object>(false, ResponseType.ServerError, "Das Geräte konnte aus unerwarteten Gründen nicht gelöscht werden. Bitte versuchen Sie es später noch einmal.");
        }

        /// <summary>
        /// Löscht den Eintrag in der Datenbank mit jener UID die auch im JWT eingetragen ist
        /// </summary>
        public async Task<QueryResponse<object>> removeDeviceFromDbByUid()
        {
            List<SqlParameter> paramList = new List<SqlParameter>();
            paramList.Add(new SqlParameter("@uid", Helper.getDeviceUIDFromJWT()));

            if (await Sql.UpdateOrDelete("delete from App_Anmeldungen where deviceUID = @uid", paramList))
            {
                paramList.Add(new SqlParameter("@userId", Helper.getIdFromJWT()));

                if (((DataTable)await Sql.Select("select count(ID) as count from App_Anmeldungen aa WHERE Mitarbeiter = @userId", paramList)).Rows[0].DBValue<int, long>("count", !isMSSQL, 0) == 0)
                {
                    // keine Arbeitgeräte mehr vorhanden > release license
                    if (!releaseLicense(Helper.getIdFromJWT()))
                    {
                        return new QueryResponse<object>(false, ResponseType.ServerError, "Unerwarteter Fehler beim Freigeben der Lizenz des Benutzers");
                    }
                }
                return new QueryResponse<object>(ResponseType.OK, "");
            }
            return new QueryResponse<object>(false, ResponseType.ServerError, "Das Geräte konnte aus unerwarteten Gründen nicht gelöscht werden. Bitte versuchen Sie es später noch einmal.");
        }

        public virtual bool releaseLicense(int userId)
        {
            return true;
        }
    }
}
