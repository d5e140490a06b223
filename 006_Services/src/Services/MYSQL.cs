/*
 * Provides the same ISQL operations against MySQL while accepting SqlParameter lists built for SQL
 * Server, so one parameter-building path serves both databases. Each parameter's name and value
 * are copied into a new MySqlParameter. Select also rewrites one SQL Server paging clause into
 * MySQL's LIMIT/OFFSET form before running the query. As in the SQL Server class, every call uses
 * a new connection, and failures are logged and reported through -1, false or the returned table
 * instead of being thrown.
 */
using MySqlConnector;
using Models.Interfaces;
using System.Data.SqlClient;
using System.Data;


namespace Services
{
    public class MYSQL : ISQL
    {


        public string ConnectionString { get; set; }
        public ILogger<Services.MSSQL> Logger { get; }




        public MYSQL(string connectionString, IServiceProvider serviceProvider)
        {
            // The charset is appended to every connection string, so the caller's string must not
            // already end in an unterminated key.
            ConnectionString = connectionString + ";Charset=utf8;";
            Logger = serviceProvider.GetRequiredService<ILogger<Services.MSSQL>>();
        }


        /// <summary>
        /// Unlike the other methods here, the try block also covers creating the connection,
        /// command and adapter, so a failure there is logged too and the table is still returned.
        /// </summary>
        public async Task<DataTable> Select(string sql, List<SqlParameter> parameters)
        {



            DataTable dt = new DataTable();


            try
            {
                // Only this exact text is translated. For example, 'ORDER BY x OFFSET @offset ROWS
                // FETCH NEXT @limit ROWS ONLY' becomes 'ORDER BY x  limit @limit offset @offset';
                // any other spelling or spacing passes through unchanged.
                if(sql.Contains("OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY"))
                {
                    sql = sql.Replace("OFFSET @offset ROWS FETCH NEXT @limit ROWS ONLY", " limit @limit offset @offset");
                }

                using (MySqlConnection conn = new MySqlConnection(ConnectionString))
                {
                    using (MySqlCommand cmd = new MySqlCommand(sql, conn))
                    {

                        foreach (var parameter in parameters)
                        {
                            // Only the name and value are copied; the SqlParameter's type, size
                            // and direction are not carried over, so MySqlConnector infers the
                            // type from the value.
                            cmd.Parameters.Add(new MySqlParameter(parameter.ParameterName, parameter.Value));
                        }



                        MySqlDataAdapter da = new MySqlDataAdapter(cmd);

                        await conn.OpenAsync();
                        da.Fill(dt);
                        da.Dispose();


                        cmd.Parameters.Clear();
                    }
                }
            }
            catch (Exception ex)
            {
                // sql already holds any paging rewrite at this point, so the logged statement is
                // the MySQL form that was actually sent.
                string qr = sql;
                foreach (var p in parameters)
                {
                    qr = qr.Replace(p.ParameterName, Convert.ToString(p.Value));
                }

                Logger.LogError(qr);

                Logger.LogError(ex.Message, ex);
            }



            return dt;

        }


        public async Task<int> Insert(string sql, List<SqlParameter> parameters)
        {
            using (MySqlConnection conn = new MySqlConnection(ConnectionString))
            {

                // LAST_INSERT_ID() is tied to the connection, so the insert and the lookup must
                // run in one command on this same connection to return this row's id.
                sql += "; SELECT cast(LAST_INSERT_ID() as Integer)";

                using (MySqlCommand cmd = new MySqlCommand(sql, conn))
                {


                    foreach (var parameter in parameters)
                    {
                        cmd.Parameters.Add(new MySqlParameter(parameter.ParameterName, parameter.Value));
                    }

                    int id = -1;

                    try
                    {
                        await conn.OpenAsync();

                        // Convert.ToInt32 accepts whatever integer type the driver returns for the
                        // scalar; a DBNull result throws instead, which leaves id at -1.
                        id = Convert.ToInt32(await cmd.ExecuteScalarAsync());

                    }
                    catch (Exception ex)
                    {
                        Logger.LogError(ex.Message, ex);
                    }

                    cmd.Parameters.Clear();

                    return id;
                }
            }
        }


        /// <summary>
        /// Returns true when execution raises no exception, no matter how many rows were affected.
        /// </summary>
        public async Task<bool> UpdateOrDelete(string sql, List<SqlParameter> parameters)
        {

            using (MySqlConnection conn = new MySqlConnection(ConnectionString))
            {
                using (MySqlCommand cmd = new MySqlCommand(sql, conn))
                {

                    foreach (var parameter in parameters)
                    {
                        cmd.Parameters.Add(new MySqlParameter(parameter.ParameterName, parameter.Value));
                    }

                    try
                    {
                        await conn.OpenAsync();

                        await cmd.ExecuteNonQueryAsync();

                        cmd.Parameters.Clear();

                        return true;

                    }
                    catch (Exception ex)
                    {
                        Logger.LogError(ex.Message, ex);
                        cmd.Parameters.Clear();
                        return false;
                    }

                }
            }
        }



        /// <summary>
        /// The tested string includes the charset suffix added in the constructor, so this checks
        /// exactly the string the other methods use.
        /// </summary>
        public async Task<bool> CheckConnection()
        {
            using (MySqlConnection conn = new MySqlConnection(ConnectionString))
            {

                try
                {
                    await conn.OpenAsync();

                    return true;

                }
                catch
                {
                    return false;
                }

            }
        }

    }
}
