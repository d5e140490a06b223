/*
 * Integration tests that drive the running API through the shared ApiFixture: they fetch pages and
 * the Swagger document over HTTP, run the column patch on the test database, connect two SignalR
 * clients to the hub at api/ws, and start hosted services by hand before reading the notifications
 * they pushed. Each test reaches the app through the fixture's clients or its service provider.
 * The SQL helper and tokens come from ApiFixture's static members. The start test swaps the
 * database type in a derived host, so it restores the test settings before it ends.
 */
using System.Net.Http.Json;
using System.Text.Json;
using Microsoft.AspNetCore.Http.Connections;
using Microsoft.AspNetCore.SignalR.Client;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using static ApiFixture;

/// <summary>Start and pipeline: setup page, front end, Swagger, column patch, SignalR hub, hosted services.</summary>
[Collection("api")]
public class PipelineTests(ApiFixture api)
{
    [Fact]
    public async Task Start_SetupPageFrontEndSwagger()
    {
        var client = api.CreateClient();
        string setup = await client.GetStringAsync("/");
        // The setup page marks the licence key item with the error icon and the ticket database
        // item with the success icon, so the test host has a working database but no licence key.
        Assert.Contains("<div class=\"item error\"><img src=\"./no_complete/circle-error.png\"><h3>Lizenzschlüssel hinterlegt</h3></div>", setup);
        Assert.Contains("circle-success.png\"><h3>Datenbankverbindung Ticketsystem", setup);
        Assert.Equal(System.Net.HttpStatusCode.OK, (await client.GetAsync("/no_complete/circle-error.png")).StatusCode);
        // A non-API route such as /tickets/12 returns the front end's page, while an unknown /api
        // path stays 404, so the fallback does not cover unknown API routes.
        Assert.Contains("<title>Ticketsystem</title>", await client.GetStringAsync("/tickets/12"));
        Assert.Equal(System.Net.HttpStatusCode.NotFound, (await client.GetAsync("/api/unbekannt")).StatusCode);
        Assert.Contains("\"/api/ticket\"", await client.GetStringAsync("/swagger/v1/swagger.json"));

        // A database type in another casing gives MySQL to the ticket library and the SQL service alike.
        using (var other = api.WithWebHostBuilder(b => b.ConfigureAppConfiguration((_, c) => c.AddInMemoryCollection([new("TicketsystemDBTypes", "MySql")]))))
        {
            // The derived host overrides TicketsystemDBTypes with "MySql", which is cased
            // differently from the enum name MySQL; the ISQL registration and the library's
            // connection type must both still resolve to MySQL.
            Assert.IsType<global::Services.MYSQL>(other.Services.GetRequiredService<Models.Interfaces.ISQL>());
            Assert.Equal(TelviMex.Basic.Daten.Database.ConnectionTypes.MySQL, TelviMex.Basic.Daten.db.Ticket.ConnectionType);
        }
        // ConnectionType is static on db.Ticket, so the MySQL value set by the derived host
        // outlives its disposal; UseTestSettings runs before the test ends so later tests see the
        // test settings.
        UseTestSettings();
    }

    [Fact]
    public void ColumnPatch_AddsMissingColumns()
    {
        // Dropping the column first gives CreateNewColumns a missing column to add; the pause lets
        // the change land before INFORMATION_SCHEMA is read, and Assert.Single expects exactly one
        // matching row.
        Sql("ALTER TABLE ticket DROP COLUMN IF EXISTS OnlineFreigabe");
        api.Services.GetRequiredService<global::Services.SQL.SQLColumnManager>().CreateNewColumns();
        Thread.Sleep(1000);
        Assert.Single(Sql("SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'ticket' AND COLUMN_NAME = 'OnlineFreigabe'"));
    }

    [Fact]
    public async Task Hub_ConnectionGroupsMessagesAndOpenAiStream()
    {
        // Negotiation is skipped and the WebSocket comes from the TestServer's in-memory client,
        // with the user's employee token appended as access_token to the URI the factory receives.
        HubConnection connect(int user) => new HubConnectionBuilder()
            .WithUrl(new Uri(api.Server.BaseAddress, "api/ws"), o =>
            {
                o.Transports = HttpTransportType.WebSockets;
                o.SkipNegotiation = true;
                o.WebSocketFactory = async (context, cancel) =>
                {
                    var client = api.Server.CreateWebSocketClient();
                    return await client.ConnectAsync(new Uri(context.Uri + "?access_token=" + Token(user, "employee")), cancel);
                };
            }).Build();
        await using var erika = connect(901);
        await using var max = connect(902);
        var messages = new List<JsonElement>();
        var ticketMessage = new TaskCompletionSource<JsonElement>();
        // Handlers are registered before StartAsync so no early message is lost; the "OpenAI"
        // messages arrive on another thread, hence the lock around the list.
        erika.On<JsonElement>("TicketMessage", m => ticketMessage.TrySetResult(m));
        erika.On<string>("OpenAI", m => { lock (messages) messages.Add(JsonDocument.Parse(m).RootElement); });
        var joined = new TaskCompletionSource<JsonElement>();
        erika.On<JsonElement>("ticket-77", m => joined.TrySetResult(m));
        await erika.StartAsync();
        await max.StartAsync();
        // The connection id returned by the hub is what the later calls use to address the first
        // client directly.
        string erikaId = await erika.InvokeAsync<string>("GetConnectionId");

        await erika.InvokeAsync("JoinTicketGroup", "ticket-77");
        await max.InvokeAsync("JoinTicketGroup", "ticket-77");
        // Joining the group fires an event named after the group, whose eventName is "Joined";
        // TrySetResult keeps only the first one, since both clients join.
        Assert.Equal("Joined", (await joined.Task.WaitAsync(TimeSpan.FromSeconds(10))).GetProperty("eventName").GetString());
        await max.InvokeAsync("SendTicketMessage", erikaId, "Hallo");
        // The second client sends to the first one's connection id, and the text arrives as the
        // data of a TicketMessage.
        Assert.Equal("Hallo", (await ticketMessage.Task.WaitAsync(TimeSpan.FromSeconds(10))).GetProperty("data").GetString());

        await Data(await api.Employee().PutAsJsonAsync("api/Settings/openai", new { apiKey = "sk-local", organizationId = "org", aktiviert = true }), 200);
        await Data(await api.Employee().PostAsJsonAsync($"api/openai?connectionId={erikaId}", new KeyValuePair<string, string>("text", "drei kleine Worte")), 200);
        await Task.Delay(1000);
        lock (messages)
        {
            // The streamed reply arrives as several messages; those with complete false carry the
            // pieces, which must join to the posted text, and the last message must have complete
            // true.
            Assert.Equal("drei kleine Worte", string.Concat(messages.Where(m => !m.GetProperty("complete").GetBoolean()).Select(m => m.GetProperty("data").GetString())));
            Assert.True(messages[^1].GetProperty("complete").GetBoolean());
        }
    }

    /// <summary>
    /// Picks the one registered IHostedService of type T (Single throws on zero or several), starts
    /// it, and waits 1.5 seconds for its first run.
    /// </summary>
    private async Task runHostedService<T>()
    {
        var service = api.Services.GetServices<IHostedService>().OfType<T>().Cast<IHostedService>().Single();
        await service.StartAsync(CancellationToken.None);
        await Task.Delay(1500);
    }

    [Fact]
    public async Task HostedServices_DesktopChangesAndRemindersArePushed()
    {
        var ticket = await Data(await api.Employee().PostAsJsonAsync("api/ticket", new { art = 901, address = 901, description = "Hintergrund" }), 201);
        int ticketId = ticket.GetProperty("id").GetInt32();
        int workstep = Convert.ToInt32(Sql("SELECT ID FROM tickets WHERE TICKETID = @id", ("@id", ticketId))[0]["ID"]);
        // Seeds a change from the desktop that employee 902 has not seen, and turns on an
        // automatic reminder due in five minutes for the new workstep.
        Sql("""
            INSERT INTO Log (Beschreibung, Datum, Angemeldet, TicketID, TicketsID) VALUES ('Text bearbeitet', NOW(), 'Desktop', @ticket, @workstep);
            INSERT INTO Log_Mitarbeiter (Log_ID, Mitarbeiter, Gesehen) VALUES (LAST_INSERT_ID(), 902, 0);
            UPDATE tickets SET AutoErinnerung = 1, Erinnerung = NOW() + INTERVAL 5 MINUTE WHERE ID = @workstep;
            """, ("@ticket", ticketId), ("@workstep", workstep));

        await runHostedService<global::Services.Scheduler.DesktopNotifications>();
        await runHostedService<global::Services.HostedServices.AutomatedReminderService>();
        var pushed = (await StandInGet("/api/v1/notifications")).EnumerateArray().ToList();
        // The desktop change must be pushed to employee 902 with the ticket id, and the reminder,
        // headed "Termin", to employee 901 with the workstep id.
        Assert.Contains(pushed, n => n.GetProperty("data").GetProperty("ticketId").GetInt32() == ticketId && n.GetProperty("filters")[0].GetProperty("value").GetString() == "902");
        Assert.Contains(pushed, n => n.GetProperty("heading").GetProperty("en").GetString() == "Termin" && n.GetProperty("data").GetProperty("workstepId").GetInt32() == workstep
            && n.GetProperty("filters")[0].GetProperty("value").GetString() == "901");
    }
}
