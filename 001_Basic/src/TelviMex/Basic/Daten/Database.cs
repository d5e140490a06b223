/*
 * Each public call builds a provider connection from ConnectionType and ConnectionString in
 * OpenAsync and attaches the parameters in CreateCommand. Connection and command are disposed when
 * the call ends. Select fills a DataTable through the provider's data adapter. Update returns the
 * ExecuteNonQuery count. Insert reads back a new key. The synchronous methods block on their
 * asynchronous counterparts. Both properties must be set before the first call; db.Ticket holds
 * the shared instance.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Threading;
using System.Threading.Tasks;
using MySqlConnector;

namespace TelviMex.Basic.Daten;

/// <summary>
/// Runs SQL on MSSQL or MySQL/MariaDB. Every call opens its own connection. Parameters may be of any
/// provider (callers build SqlParameter); name and value are copied into the provider's own parameter.
/// </summary>
public class Database
{
    public enum ConnectionTypes
    {
        MSSQL,
        MySQL,
        /// <summary>
        /// MYSQL has the same value as MySQL, so every comparison with MySQL also matches it;
        /// TestDatabase sets MYSQL.
        /// </summary>
        MYSQL = MySQL
    }

    public ConnectionTypes ConnectionType { get; set; }
    public string ConnectionString { get; set; }

    public DbParameter CreateParameter(string name, DbType type, object value)
    {
        DbParameter parameter = ConnectionType == ConnectionTypes.MySQL ? new MySqlParameter() : new SqlParameter();
        parameter.ParameterName = name;
        parameter.DbType = type;
        parameter.Value = value ?? DBNull.Value;
        return parameter;
    }

    /// <summary>
    /// Blocks the calling thread until SelectAsync has finished and its connection is closed.
    /// </summary>
    public DataTable Select(string sql, DbParameter[] parameters = null) => SelectAsync(sql, parameters).GetAwaiter().GetResult();

    public async Task<DataTable> SelectAsync(string sql, DbParameter[] parameters = null, CancellationToken ct = default)
    {
        await using var connection = await OpenAsync(ct);
        await using var command = CreateCommand(connection, sql, parameters);
        using DbDataAdapter adapter = command is MySqlCommand mySqlCommand ? new MySqlDataAdapter(mySqlCommand) : new SqlDataAdapter((SqlCommand)command);
        var dt = new DataTable();
        // Fill loads the first result set; an empty result gives a table with its columns and no
        // rows.
        adapter.Fill(dt);
        return dt;
    }

    /// <summary>Returns the number of affected rows.</summary>
    public int Update(string sql, DbParameter[] parameters = null) => UpdateAsync(sql, parameters).GetAwaiter().GetResult();

    public async Task<int> UpdateAsync(string sql, DbParameter[] parameters = null, CancellationToken ct = default)
    {
        await using var connection = await OpenAsync(ct);
        await using var command = CreateCommand(connection, sql, parameters);
        return await command.ExecuteNonQueryAsync(ct);
    }

    /// <summary>Returns the new identity, or the number of affected rows where the statement made none.</summary>
    public int Insert(string sql, DbParameter[] parameters = null) => InsertAsync(sql, parameters).GetAwaiter().GetResult();

    public async Task<int> InsertAsync(string sql, DbParameter[] parameters = null, CancellationToken ct = default)
    {
        await using var connection = await OpenAsync(ct);
        if (ConnectionType == ConnectionTypes.MSSQL)
        {
            // SQL Server returns no key by itself, so a second SELECT in the same batch reads
            // SCOPE_IDENTITY. That value is NULL when the statement inserted nothing.
            sql += ";SELECT CAST(SCOPE_IDENTITY() AS int)";
        }
        await using var command = CreateCommand(connection, sql, parameters);
        int id = 0;
        await using (var reader = await command.ExecuteReaderAsync(ct))
        {
            // On MSSQL the identity is the first column of the first row, taken only when that
            // value is not NULL.
            if (await reader.ReadAsync(ct) && !reader.IsDBNull(0))
            {
                id = Convert.ToInt32(reader.GetValue(0));
            }
            // The reader is closed before RecordsAffected and LastInsertedId are read, so the
            // statement has finished by then.
            await reader.CloseAsync();
            if (command is MySqlCommand mySqlCommand)
            {
                // On MySQL the connector reports the inserted key itself, and that value replaces
                // whatever the reader gave.
                id = (int)mySqlCommand.LastInsertedId;
            }
            // Example: a Delete removing one row makes no key, so id stays 0 and the method
            // returns 1, as DatabaseTests checks.
            return id > 0 ? id : reader.RecordsAffected;
        }
    }

    private async Task<DbConnection> OpenAsync(CancellationToken ct)
    {
        // Only MySQL selects the MySqlConnector types; any other value opens a SqlConnection.
        DbConnection connection = ConnectionType == ConnectionTypes.MySQL ? new MySqlConnection(ConnectionString) : new SqlConnection(ConnectionString);
        await connection.OpenAsync(ct);
        return connection;
    }

    private static DbCommand CreateCommand(DbConnection connection, string sql, DbParameter[] parameters)
    {
        var command = connection.CreateCommand();
        command.CommandText = sql;
        // A null array adds no parameters.
        foreach (var parameter in parameters ?? [])
        {
            // The copy comes from the command's own provider, so a SqlParameter also works on a
            // MySQL command. Only name and value are carried over, not DbType or direction.
            var copy = command.CreateParameter();
            copy.ParameterName = parameter.ParameterName;
            copy.Value = parameter.Value ?? DBNull.Value;
            command.Parameters.Add(copy);
        }
        return command;
    }
}
