/*
 * Runs SQL Server statements behind the ISQL contract. Each method opens its own SqlConnection
 * from ConnectionString, attaches the caller's SqlParameter list to a new command, executes it and
 * disposes the connection before returning. Exceptions are logged and turned into a result value
 * instead of being rethrown: a DataTable that may be empty or partly filled, -1 or false. Callers
 * must therefore check the return value. CheckConnection lets a caller test a connection string
 * before relying on the other methods.
 */
using Models.Interfaces;
using System.Data;
using System.Data.SqlClient;


namespace Services
    {


    public class MSSQL : ISQL
    {
            public string ConnectionString { get; set; }
            public ILogger<MSSQL> Logger { get; }




            /// <summary>
            /// The logger is resolved from the container here, so if ILogger&lt;MSSQL&gt; is not
            /// registered the constructor throws, not a later query.
            /// </summary>
            public MSSQL(string connectionString, IServiceProvider serviceProvider)
            {
                ConnectionString = connectionString;
                Logger = serviceProvider.GetRequiredService<ILogger<MSSQL>>();
            }


            public async Task<DataTable> Select(string sql, List<SqlParameter> parameters)
            {



                DataTable dt = new DataTable();
                using (SqlConnection conn = new SqlConnection(ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand(sql, conn))
                    {

                        foreach (var parameter in parameters)
                        {
                            cmd.Parameters.Add(parameter);
                        }


                        SqlDataAdapter da = new SqlDataAdapter(cmd);

                        try
                        {
                            await conn.OpenAsync();

                            da.Fill(dt);

                            da.Dispose();

                        }
                        catch (Exception ex)
                        {
                            string qr = sql;
                            foreach (var p in parameters)
                            {
                                qr = qr.Replace(p.ParameterName, Convert.ToString(p.Value));
                            }

                            Logger.LogError(qr);

                            Logger.LogError(ex.Message, ex);
                        }

                        // Clearing detaches the caller's SqlParameter objects from this command,
                        // since a SqlParameter can belong to only one parameter collection at a
                        // time; the same instances can then be added to another command.
                        cmd.Parameters.Clear();

                        return dt;

                    }
                }
            }


            public async Task<int> Insert(string sql, List<SqlParameter> parameters)
            {

                using (SqlConnection conn = new SqlConnection(ConnectionString))
                {

                    // SCOPE_IDENTITY runs in the same batch and scope as the insert, so the scalar
                    // result is the identity of the row this statement created.
                    sql += "; SELECT cast(SCOPE_IDENTITY() as Int)";

                    using (SqlCommand cmd = new SqlCommand(sql, conn))
                    {


                        foreach (var parameter in parameters)
                        {
                            cmd.Parameters.Add(parameter);
                        }

                        // Stays -1 when opening, executing or casting fails. That includes a
                        // statement that produced no identity, because casting the DBNull scalar
                        // to int throws.
                        int id = -1;

                        try
                        {
                            await conn.OpenAsync();

                            var idObj = await cmd.ExecuteScalarAsync();
                            id = (int)idObj;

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
            /// Returns true as soon as execution raises no exception; the affected-row count is
            /// discarded, so a statement that matches no rows still returns true.
            /// </summary>
            public async Task<bool> UpdateOrDelete(string sql, List<SqlParameter> parameters)
            {

                using (SqlConnection conn = new SqlConnection(ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand(sql, conn))
                    {

                        foreach (var parameter in parameters)
                        {
                            cmd.Parameters.Add(parameter);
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
            /// Opens and disposes a connection only to test it; an exception from opening returns
            /// false and is not logged.
            /// </summary>
            public async Task<bool> CheckConnection()
            {
                using (SqlConnection conn = new SqlConnection(ConnectionString))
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
