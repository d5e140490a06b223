using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.Threading.Tasks;

namespace Models.Interfaces
{
    /// <summary>
    /// Contract for SQL Server access; every command takes its values as SqlParameter objects
    /// rather than concatenated into the SQL text.
    /// </summary>
    public interface ISQL
    {
        /// <summary>
        /// Testet die Verbindung zum MSSQL-Server
        /// </summary>
        /// <returns>true = Verbinung erfolgreich, false = Verbindung nicht erfolgreich</returns>
        Task<bool> CheckConnection();

        /// <summary>
        /// Führt einen SQL-Select aus
        /// </summary>
        /// <param name="sql">SQL-Command als String</param>
        /// <param name="parameters">Parameter für den SQL-Command</param>
        /// <returns>Gibt ein DataTable zurück</returns>
        Task<DataTable> Select(string sql, List<SqlParameter> parameters);

        /// <summary>
        /// Führt ein SQL-Insert Command aus. Achtung Auto-Identity-Felder sind zu beachten. Diese müssen vorher gelöscht werden. Insert gibt nichts zurück
        /// </summary>
        /// <param name="sql">SQL-Command als String</param>
        /// <param name="parameters">Parameter für den SQL-Command</param>
        /// <returns>Gibt die Anzahl beeinträchtiger Zeilen zurück</returns>
        Task<int> Insert(string sql, List<SqlParameter> parameters);

        /// <summary>
        /// Führt ein SQL-Update oder Delete Command aus. Achtung Update muss mit Update beginnen und das Selectstatement mit Select
        /// </summary>
        /// <param name="sql">SQL-Command als String</param>
        /// <param name="parameters">Parameter für den SQL-Command</param>
        /// <returns>true wenn die Aktion erfolgreich war, false wenn nicht.</returns>
        Task<bool> UpdateOrDelete(string sql, List<SqlParameter> parameters);
    }
}
