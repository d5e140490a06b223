using Microsoft.Extensions.Logging;
using Newtonsoft.Json.Linq;
using System.Data.SqlClient;
using File = System.IO.File;

namespace Services.SQL;

/// <summary>
/// A class to manage sql table new columns added by external tools
/// </summary>
public class SQLColumnManager
{
	/// <summary>
	/// Creates a new instance of the SQLColumnManager
	/// </summary>
	/// <param name="sql">An object implementing ISQL (MYSQL or MSSQL)</param>
	public SQLColumnManager(Models.Interfaces.ISQL sql, AppSettingsHelper appSettingsHelper, ILogger<SQLColumnManager> logger)
	{
		Logger = logger;
		try
		{
			string json = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Assets", "sql", "NewColumns.json"));
			TablesJSON = JArray.Parse(json);
		}
		catch (Exception ex)
		{
			Logger.LogError(ex, ex.Message);
		}
		isMSSQL = ("MSSQL" == appSettingsHelper.ReadAppSetting<string>("TicketsystemDBTypes", "MYSQL"));
		Sql = sql;
	}

	/// <summary>
	/// The class to communicate with the database
	/// </summary>
	public Models.Interfaces.ISQL Sql { get; }

	/// <summary>
	/// The logger 
	/// </summary>
	public ILogger<SQLColumnManager> Logger { get; }

	private bool isMSSQL = true;

	private dynamic TablesJSON;

	/// <summary>
	/// this function checks the file NewColumns.json. In this file all new columns should be defined for the database. Missing columns are added.
	/// </summary>
	public async void CreateNewColumns()
	{
		if (TablesJSON == null)
		{
			return;
		}
		string query = "";
		foreach (dynamic table in TablesJSON)
		{
			foreach (dynamic column in table.columns)
			{
				query += isMSSQL ?
					string.Format("IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS " +
						"WHERE TABLE_NAME = '{0}' AND COLUMN_NAME = '{1}') " +
						"BEGIN " +
						"ALTER TABLE {0} ADD {1} {2}; " +
						"END; ", table.name, column.name, column.type_mssql) :
					string.Format("ALTER TABLE {0} ADD COLUMN IF NOT EXISTS {1} {2}; ", table.name, column.name, column.type_mysql);
			}
		}
		await Sql.UpdateOrDelete(query, new List<SqlParameter>());
	}
}
