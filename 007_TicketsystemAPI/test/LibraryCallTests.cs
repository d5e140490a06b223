/*
 * Calls API classes directly rather than over HTTP. ServerConfigManager is taken from the host's
 * services, and the CheckRequestHostIsMyself middleware is built with a next delegate that records
 * whether it ran. The config test writes the real appsettings.json in the working directory and
 * restores the saved text in finally, so later hosts start from the original file.
 */
using System.Net;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;
using static ApiFixture;

/// <summary>Library calls no controller makes: ServerConfigManager and the CheckRequestHostIsMyself middleware.</summary>
[Collection("api")]
public class LibraryCallTests(ApiFixture api)
{
    [Fact]
    public async Task ServerConfigManager_WritesSettingsAfterPermissionCheck()
    {
        string file = Path.Combine(Directory.GetCurrentDirectory(), "appsettings.json");
        string original = File.ReadAllText(file);
        try
        {
            // Resolving inside a scope allows the manager to be registered as a scoped service.
            using var scope = api.Services.CreateScope();
            var manager = scope.ServiceProvider.GetRequiredService<global::Services.ServerConfigManager>();
            Assert.True((await manager.checkPermissionToAppsettings()).Success);
            await manager.setLicense("LIZENZ-123");
            // A connection string to a database that does not exist is refused with Conflict,
            // while the manager test database is accepted.
            Assert.Equal(ResponseTypeOf(await manager.setConnectionString(false, "Server=localhost;Database=gibtesnicht;User ID=x;Password=y", "MYSQL")), global::Services.ResponseType.Conflict);
            Assert.True((await manager.setConnectionString(false, Db.Replace("ticketsystem_test", "manager_test"), "MYSQL")).Success);
            string desktop = Directory.CreateTempSubdirectory("desktop").FullName;
            // The desktop path is refused with Conflict until it contains TelviMex.exe, and an
            // empty file is enough.
            Assert.Equal(global::Services.ResponseType.Conflict, ResponseTypeOf(await manager.setConnectionString(true, Db, "MYSQL", desktop)));
            File.WriteAllText(Path.Combine(desktop, "TelviMex.exe"), "");
            Assert.True((await manager.setConnectionString(true, Db, "MYSQL", desktop)).Success);
            await manager.setServerFinding(new Models.Settings.ServerFinding { ServerName = "Büro", DomainName = "", ServerPort = 5080 });
            string written = File.ReadAllText(file);
            Assert.Contains("\"LicenseKey\": \"LIZENZ-123\"", written);
            Assert.Contains("manager_test", written);
            Assert.Contains("\"TicketsystemDesktopPath\": \"" + desktop, written);
            // The umlaut in the server name sent above is written as ue.
            Assert.Contains("\"ServerName\": \"Buero\"", written);
            // The JWT secret stays in the file after all the writes.
            Assert.Contains("\"Secret\": \"" + Secret, written);
        }
        finally
        {
            File.WriteAllText(file, original);
        }
    }

    /// <summary>
    /// Returns the ResponseType of a QueryResponse so it can be compared.
    /// </summary>
    private static global::Services.ResponseType ResponseTypeOf(global::Services.QueryResponse<object> response) => response.ResponseType;

    [Fact]
    public async Task CheckRequestHostIsMyself_PassesLocalRequestsOnly()
    {
        bool passed = false;
        // The delegate only records that the request was passed on.
        var middleware = new Models.Request.CheckRequestHostIsMyself(_ => { passed = true; return Task.CompletedTask; });
        var local = new DefaultHttpContext();
        local.Connection.RemoteIpAddress = IPAddress.Loopback;
        await middleware.Invoke(local);
        Assert.True(passed);

        passed = false;
        var remote = new DefaultHttpContext();
        // A non-local address is not passed on and receives status 400.
        remote.Connection.RemoteIpAddress = IPAddress.Parse("203.0.113.7");
        await middleware.Invoke(remote);
        Assert.False(passed);
        Assert.Equal(400, remote.Response.StatusCode);
    }
}
