using System.Diagnostics;
using System.IdentityModel.Tokens.Jwt;
using System.Net.Http.Headers;
using System.Net.Http.Json;
using System.Security.Claims;
using System.Text;
using System.Text.Json;
using Microsoft.AspNetCore.Mvc.Testing;
using Microsoft.IdentityModel.Tokens;
using MySqlConnector;
using TelviMex.Basic;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// The API in-process on the test databases, with the stand-in server of stubs/standins on port
/// 5091 and the mail servers of tools/mail.sh; seeds employees 901/902, address 901 with contact
/// person 901 (ticket@localhost), states 901-903 and types 901/902.
/// </summary>
public class ApiFixture : WebApplicationFactory<TicketsystemAPI.Program>
{
    /// <summary>
    /// Signs every token from Token below, and LibraryCallTests expects this value to remain in the
    /// written appsettings.json.
    /// </summary>
    public const string Secret = "change-this-secret-to-32-or-more-characters";
    public const string StandIn = "http://localhost:5091";
    /// <summary>
    /// The environment variable replaces the default. The manager connection is derived by
    /// replacing the database name, so the text ticketsystem_test must appear in this string.
    /// </summary>
    public static readonly string Db = (Environment.GetEnvironmentVariable("TICKETSYSTEM_TEST_DB") ?? "Server=localhost;Database=ticketsystem_test;User ID=ticketsystem;Password=ticketsystem");
    private readonly Process standIn;

    public ApiFixture()
    {
        // Walks up from the test output directory through its parents until it reaches the
        // directory holding the solution file, so the script path below does not depend on how
        // deep the build output lies.
        string root = AppContext.BaseDirectory;
        while (!File.Exists(Path.Combine(root, "TicketSystem.slnx"))) root = Path.GetDirectoryName(root)!;
        // The port argument must match the one in StandIn.
        standIn = Process.Start(new ProcessStartInfo("python3", $"{Path.Combine(root, "stubs/standins/server.py")} 5091") { UseShellExecute = false })!;
        // These must be set before the host is built on the first CreateClient. In ASP.NET Core
        // configuration a double underscore separates nested keys, so
        // ConnectionStrings__ticketsystem becomes ConnectionStrings:ticketsystem.
        Environment.SetEnvironmentVariable("ASPNETCORE_ENVIRONMENT", "Development");
        Environment.SetEnvironmentVariable("ConnectionStrings__ticketsystem", Db);
        Environment.SetEnvironmentVariable("ConnectionStrings__manager", Db.Replace("ticketsystem_test", "manager_test"));
        Environment.SetEnvironmentVariable("OneSignal__Url", StandIn + "/api/v1/notifications");
        Environment.SetEnvironmentVariable("Standalone__Stripe__apiBase", StandIn);
        Environment.SetEnvironmentVariable("OpenAI__BaseDomain", StandIn + "/");
        // INSERT IGNORE keeps any row that already has one of these IDs, so the seed can run on
        // every start against a database left from earlier runs. Employee 901 gets the hashed
        // password that the payment test sends, and 902 gets none.
        Sql("""
            INSERT IGNORE INTO Mitarbeiter (ID, Vorname, Name, Anmeldename, E_Mail, Passwort) VALUES (901,'Erika','Muster','erika','erika@localhost', @pw), (902,'Max','Mann','max','max@localhost', NULL);
            INSERT IGNORE INTO Ticket_Status (ID, Bezeichnung, Sort, Abgeschlossen, Rueckmeldung) VALUES (901,'Offen',1,0,0), (902,'Wartet',2,0,1), (903,'Erledigt',3,1,0);
            INSERT IGNORE INTO Ticket_Art (ID, Art, Bezeichnung, Intervall, Berechnen) VALUES (901,0,'Support',15,1), (902,1,'Telefon',1,0);
            INSERT IGNORE INTO Adressen (ID, Nummer, Suchbegriff, Firma1, EMail) VALUES (901,'10001','ACME','ACME GmbH','info@acme.localhost');
            INSERT IGNORE INTO Ansprechpartner (ID, Adresse, Vorname, Name, EMail) VALUES (901,901,'Karl','Kunde','ticket@localhost');
            """, ("@pw", global::Services.Helper.createMD5Hash("Geheim1", true)));
        // Creating and disposing a client is what builds and starts the host.
        using var client = CreateClient();
        // Runs after the start because the start loads these settings again and would overwrite
        // values set earlier.
        UseTestSettings();
    }

    /// <summary>Points the settings of the Visual Basic parts, which each start loads again, at the test database.</summary>
    public static void UseTestSettings()
    {
        PublicSettings.Instance.SQL.db_art = "my";
        PublicSettings.Instance.SQL.db_connstr = Db + ";";
        // Each call creates a new temporary directory for attachments.
        PublicSettings.Instance.AnhaengePfad.Pfad = Directory.CreateTempSubdirectory("ticketsystem-api").FullName;
        TelviMex.Core.db.Reset();
    }

    protected override void Dispose(bool disposing)
    {
        standIn.Kill();
        base.Dispose(disposing);
    }

    /// <summary>
    /// Runs one batch on a fresh connection and returns the rows of every result set as
    /// dictionaries from column name to value. Values keep their database types, which is why tests
    /// wrap them in Convert.
    /// </summary>
    public static DataRowList Sql(string sql, params (string name, object value)[] parameters)
    {
        // With Allow User Variables, an @name that is not passed as a parameter is treated as a
        // MySQL user variable.
        using var connection = new MySqlConnection(Db + ";Allow User Variables=true");
        connection.Open();
        using var command = new MySqlCommand(sql, connection);
        foreach (var (name, value) in parameters) command.Parameters.AddWithValue(name, value);
        using var reader = command.ExecuteReader();
        var rows = new DataRowList();
        // Loops over every result set, so a multi-statement batch yields the rows of all its
        // SELECTs in order, while statements without results add nothing.
        do
        {
            while (reader.Read()) rows.Add(Enumerable.Range(0, reader.FieldCount).ToDictionary(reader.GetName, reader.GetValue));
        } while (reader.NextResult());
        return rows;
    }

    /// <summary>A token as Services.Helper issues it, signed with JwtConfig:Secret.</summary>
    public static string Token(int id, params string[] roles)
    {
        // The name claims are fixed, so only id and deviceUID depend on the arguments.
        var claims = new List<Claim> { new("id", id.ToString()), new("firstName", "Erika"), new("lastName", "Muster"), new("userName", "erika@localhost"), new("deviceUID", $"device-{id}"), new("deviceDescription", "Test") };
        claims.AddRange(roles.Select(r => new Claim("role", r)));
        // Any role beginning with passwordRecovery also marks the token as a password recovery
        // token.
        if (roles.Any(r => r.StartsWith("passwordRecovery"))) claims.Add(new("isPasswordRecovery", "true"));
        // The token is valid for ten minutes and signed with HMAC-SHA256 over the ASCII bytes of
        // Secret.
        var descriptor = new SecurityTokenDescriptor
        {
            Subject = new ClaimsIdentity(claims),
            Expires = DateTime.UtcNow.AddMinutes(10),
            Issuer = "Ticketsystem",
            SigningCredentials = new SigningCredentials(new SymmetricSecurityKey(Encoding.ASCII.GetBytes(Secret)), SecurityAlgorithms.HmacSha256Signature)
        };
        var handler = new JwtSecurityTokenHandler();
        return handler.WriteToken(handler.CreateToken(descriptor));
    }

    /// <summary>
    /// Each call creates a new client. The ticketId header is sent only for positive values, so the
    /// default 0 adds none.
    /// </summary>
    public HttpClient Client(string token, int ticketHeader = 0)
    {
        var client = CreateClient();
        client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", token);
        if (ticketHeader > 0) client.DefaultRequestHeaders.Add("ticketId", ticketHeader.ToString());
        return client;
    }

    /// <summary>
    /// Defaults to the seeded employee 901 with the roles employee, access_settings and
    /// see_other_worktimes.
    /// </summary>
    public HttpClient Employee(int id = 901) => Client(Token(id, "employee", "access_settings", "see_other_worktimes"));

    /// <summary>
    /// Fails with the actual status and body in the message when the status differs. An empty body
    /// yields a default JsonElement. Otherwise it returns the root's "data" property if present,
    /// else the root; for example {"data":[1]} gives [1].
    /// </summary>
    public static async Task<JsonElement> Data(HttpResponseMessage response, int status)
    {
        string body = await response.Content.ReadAsStringAsync();
        Assert.True((int)response.StatusCode == status, $"{(int)response.StatusCode}: {body}");
        return body.Length == 0 ? default : JsonDocument.Parse(body).RootElement.TryGetProperty("data", out var data) ? data : JsonDocument.Parse(body).RootElement;
    }

    public static async Task<JsonElement> StandInGet(string path)
    {
        using var http = new HttpClient();
        return JsonDocument.Parse(await http.GetStringAsync(StandIn + path)).RootElement;
    }
}

/// <summary>
/// The row list that Sql returns.
/// </summary>
public class DataRowList : List<Dictionary<string, object>> { }

/// <summary>
/// Every class marked [Collection("api")] receives this one fixture instance, created once for the
/// collection.
/// </summary>
[CollectionDefinition("api")]
public class ApiCollection : ICollectionFixture<ApiFixture> { }
