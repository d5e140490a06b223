/*
 * Integration tests for the ticket and customer portal endpoints. They run as the default employee
 * client, and where another view matters, as employee 902 or with customer tokens. Most tests
 * start with newTicket, which creates a ticket and reads back its first workstep. They then call
 * the endpoints and check the JSON reply or the database rows read through Sql, passing Data the
 * status code each call should return. Notifications and mails come from background work, so those
 * checks poll or wait with a time limit. One test changes IConfiguration at run time and clears
 * the values again in finally.
 */
using System.Net.Http.Json;
using System.Text.Json;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using static ApiFixture;

/// <summary>api/ticket and api/ticket/customer: tickets, worksteps, entries, tasks, times, files, calendar, edits, customer portal.</summary>
[Collection("api")]
public class TicketTests(ApiFixture api)
{
    /// <summary>
    /// xUnit creates a new class instance for each test, so each test gets its own employee client.
    /// </summary>
    private readonly HttpClient employee = api.Employee();

    /// <summary>
    /// Creates a ticket for type and address 901 with 201 expected, then lists its worksteps; a new
    /// ticket comes with one workstep, which sits at index 0.
    /// </summary>
    private async Task<(int ticket, int workstep)> newTicket(string description)
    {
        var ticket = await Data(await employee.PostAsJsonAsync("api/ticket", new { art = 901, address = 901, description, toCalculate = 1 }), 201);
        var worksteps = await Data(await employee.GetAsync($"api/ticket/{ticket.GetProperty("id").GetInt32()}/worksteps"), 200);
        return (ticket.GetProperty("id").GetInt32(), worksteps[0].GetProperty("id").GetInt32());
    }

    [Fact]
    public async Task Tickets_CreateListGetDelete()
    {
        var (ticket, _) = await newTicket("Drucker druckt nicht");
        var row = Sql("select TicketNR, Sichtbar from ticket where ID = @id", ("@id", ticket))[0];
        // Creating a ticket must assign it a ticket number.
        Assert.False(string.IsNullOrEmpty(row["TicketNR"].ToString()));

        // The creator finds the ticket with filter=my; employee 902 does not, even with state=all;
        // a new ticket is not in the waiting list, and an unknown addressId gives 404 rather than
        // an empty list.
        var mine = await Data(await employee.GetAsync("api/ticket?state=open&filter=my&searchText=Drucker druckt"), 200);
        Assert.Contains(mine.EnumerateArray(), t => t.GetProperty("id").GetInt32() == ticket);
        var othersTickets = await Data(await api.Employee(902).GetAsync("api/ticket?state=all&filter=my&searchText=Drucker druckt"), 200);
        Assert.DoesNotContain(othersTickets.EnumerateArray(), t => t.GetProperty("id").GetInt32() == ticket);
        var waiting = await Data(await employee.GetAsync("api/ticket?state=wait&filter=all&searchText=Drucker druckt"), 200);
        Assert.DoesNotContain(waiting.EnumerateArray(), t => t.GetProperty("id").GetInt32() == ticket);
        await Data(await employee.GetAsync("api/ticket?filter=all&addressId=999999"), 404);

        var one = await Data(await employee.GetAsync($"api/ticket/{ticket}"), 200);
        // The detail view carries the description of address 901 from the seed data.
        Assert.Equal("ACME GmbH", one.GetProperty("address").GetProperty("description").GetString());

        await Data(await employee.DeleteAsync($"api/ticket/{ticket}"), 200);
        await Data(await employee.GetAsync($"api/ticket/{ticket}"), 404);
        // Deleting an already deleted ticket is answered with 400, while reading it gives 404.
        await Data(await employee.DeleteAsync($"api/ticket/{ticket}"), 400);
    }

    [Fact]
    public async Task Worksteps_CreateGetEmployeesAppointment()
    {
        var (ticket, _) = await newTicket("Netzwerk");
        // The workstep from newTicket has number 1, so the added one gets 2; an unknown ticket id
        // is refused with 400.
        var created = await Data(await employee.PostAsJsonAsync("api/ticket/workstep", new { ticketId = ticket, workstepName = "Vor Ort", ticketArt = new { id = 901 }, targetTime = 5400 }), 201);
        int workstep = created.GetProperty("id").GetInt32();
        Assert.Equal(2, created.GetProperty("number").GetInt32());
        await Data(await employee.PostAsJsonAsync("api/ticket/workstep", new { ticketId = 999999, workstepName = "x" }), 400);

        var list = await Data(await employee.GetAsync($"api/ticket/{ticket}/worksteps"), 200);
        Assert.Equal(2, list.GetArrayLength());
        await Data(await employee.PutAsJsonAsync("api/ticket/save/contactart", new { ticketId = ticket, workstepId = workstep, contactArt = 902 }), 200);
        var single = await Data(await employee.GetAsync($"api/ticket/worksteps/{workstep}"), 200);
        Assert.Equal(5400, single.GetProperty("targetTime").GetInt32());
        // Contact type 902 reads back with type 1, and ticket type 901 has the description
        // "Support" in the seed data.
        Assert.Equal((902, 1), (single.GetProperty("contactArt").GetProperty("id").GetInt32(), single.GetProperty("contactArt").GetProperty("type").GetInt32()));
        Assert.Equal("Support", single.GetProperty("ticketArt").GetProperty("description").GetString());
        var employees = await Data(await employee.GetAsync($"api/ticket/worksteps/{workstep}/employees"), 200);
        // The creating employee is listed first among the workstep's employees.
        Assert.Equal(901, employees[0].GetProperty("value").GetInt32());

        // The appointment is set three days ahead at 15:00 and sent in sortable "s" format without
        // an offset, so it must read back as the same local DateTime.
        var day = DateTime.Today.AddDays(3).AddHours(15);
        await Data(await employee.PutAsJsonAsync($"api/ticket/save/worksteps/{workstep}/appointment", new { ticketId = ticket, workstepId = workstep, active = true, timeAsIsoString = day.ToString("s"), location = 1 }), 201);
        var appointment = await Data(await employee.GetAsync($"api/ticket/worksteps/{workstep}/appointment"), 200);
        Assert.True(appointment.GetProperty("active").GetBoolean());
        Assert.Equal(day, appointment.GetProperty("time").GetDateTime());
        await Data(await employee.GetAsync("api/ticket/worksteps/999999/appointment"), 404);

        var calendar = await Data(await employee.GetAsync($"api/ticket/appointment/{day:dd-MM-yyyy}"), 200);
        // The calendar day is addressed as dd-MM-yyyy; location 1 shows up as isOutdoor, and
        // employee 902's calendar for that day does not list the workstep.
        Assert.Contains(calendar.EnumerateArray(), a => a.GetProperty("workstepId").GetInt32() == workstep && a.GetProperty("isOutdoor").GetBoolean());
        var others = await Data(await employee.GetAsync($"api/ticket/appointment/{day:dd-MM-yyyy}/902"), 200);
        Assert.DoesNotContain(others.EnumerateArray(), a => a.GetProperty("workstepId").GetInt32() == workstep);
    }

    [Fact]
    public async Task Entries_AddPageSearchDelete_AndNotifyOthers()
    {
        var (ticket, workstep) = await newTicket("Mailserver");
        // Adding employee 902 to the workstep is what makes a new entry push a notification to 902
        // further down.
        await Data(await employee.PutAsJsonAsync("api/ticket/save/employee", new { ticketId = ticket, workstepId = workstep, id = 902, isEmployee = true, isAdd = true }), 201);
        var content = await Data(await employee.PostAsJsonAsync("api/ticket/worksteps/content", new { workstepId = workstep, htmlText = "<p>Postfach voll</p>", plainText = "Postfach voll", art = new { id = 901 }, from = new { type = 0, description = "Erika" } }), 201);
        int contentId = content.GetProperty("id").GetInt32();
        await Data(await employee.PostAsJsonAsync("api/ticket/worksteps/content", new { workstepId = 999999, plainText = "x" }), 400);

        var page = await Data(await employee.GetAsync($"api/ticket/worksteps/{workstep}/content?searchtext=voll"), 200);
        Assert.Equal(contentId, page[0].GetProperty("id").GetInt32());
        // An offset of 20 lies past the few entries this workstep has, so the page is empty.
        Assert.Equal(0, (await Data(await employee.GetAsync($"api/ticket/worksteps/{workstep}/content?offset=20"), 200)).GetArrayLength());
        var search = await Data(await employee.GetAsync("api/ticket/quicksearch/content/Postfach voll"), 200);
        Assert.Contains(search.EnumerateArray(), c => c.GetProperty("ticket").GetProperty("id").GetInt32() == ticket);

        bool pushed = false;
        // Polls the notifications up to 20 times, 250 ms apart (about 5 seconds), for one that
        // carries the new content id and is filtered to employee 902.
        for (int i = 0; i < 20 && !pushed; i++)
        {
            await Task.Delay(250);
            pushed = (await StandInGet("/api/v1/notifications")).EnumerateArray().Any(n => n.GetProperty("data").TryGetProperty("contentId", out var id) && id.GetInt32() == contentId
                && n.GetProperty("filters")[0].GetProperty("value").GetString() == "902");
        }
        Assert.True(pushed);

        await Data(await employee.DeleteAsync($"api/ticket/worksteps/content/{contentId}"), 200);
        // A second delete of the same entry gives 400.
        await Data(await employee.DeleteAsync($"api/ticket/worksteps/content/{contentId}"), 400);
    }

    [Fact]
    public async Task Entries_MailToContactPersonsOnlyWhenAskedAndReleased()
    {
        // A six-character GUID suffix keeps the ticket name unique, so the mailbox count for this
        // name is not mixed up with other tickets.
        var (ticket, workstep) = await newTicket("Freigabe Mail " + Guid.NewGuid().ToString("N")[..6]);
        // Adds an active online account for contact 901 only when none exists, so repeated runs
        // don't insert duplicates.
        Sql("INSERT INTO OnlineAccounts (AdresseID, AnsprechpartnerID, Anmeldename, Aktiv) SELECT 901, 901, 'karl', 1 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM OnlineAccounts WHERE AnsprechpartnerID = 901 AND Aktiv = 1)");
        string name = Sql("select Bezeichnung from ticket where ID = @id", ("@id", ticket))[0]["Bezeichnung"].ToString()!;
        var entry = new { workstepId = workstep, plainText = "Neuigkeit", htmlText = "<p>Neuigkeit</p>" };
        await Data(await employee.PostAsJsonAsync("api/ticket/worksteps/content?sendCustomerMail=false", entry), 201);
        await Data(await employee.PostAsJsonAsync("api/ticket/worksteps/content?sendCustomerMail=true", entry), 201);
        // Before the online release, neither sendCustomerMail=false nor true sends a mail; the
        // count waits 2 seconds for stray mails.
        Assert.Equal(0, await Mailbox.Count(name, TimeSpan.FromSeconds(2)));
        await Data(await employee.PutAsJsonAsync("api/ticket/save/onlineRelease", new { ticketId = ticket, state = true }), 200);
        await Data(await employee.PostAsJsonAsync("api/ticket/worksteps/content?sendCustomerMail=true", entry), 201);
        // After the release exactly one mail is expected, from the third entry only; the count
        // waits up to 10 seconds.
        Assert.Equal(1, await Mailbox.Count(name, TimeSpan.FromSeconds(10)));
    }

    [Fact]
    public async Task Tasks_AddListUpdateReorderDelete()
    {
        var (_, workstep) = await newTicket("Aufgaben");
        var first = await Data(await employee.PostAsJsonAsync($"api/ticket/worksteps/{workstep}/tasks", new { description = "Toner bestellen" }), 201);
        var second = await Data(await employee.PostAsJsonAsync($"api/ticket/worksteps/{workstep}/tasks", new { description = "Toner einsetzen" }), 201);
        // Tasks are numbered in the order they are added, so the second one gets 2.
        Assert.Equal(2, second.GetProperty("orderNumber").GetInt32());
        int firstId = first.GetProperty("id").GetInt32(), secondId = second.GetProperty("id").GetInt32();

        // Linking an entry to the first task gives that task a contentCount of 1 and makes the
        // entry show up under the task's content.
        await Data(await employee.PostAsJsonAsync("api/ticket/worksteps/content", new { workstepId = workstep, plainText = "bestellt", taskId = firstId }), 201);
        await Data(await employee.PutAsJsonAsync("api/ticket/worksteps/tasks", new { id = firstId, description = "Toner bestellt", @checked = true, orderNumber = 1 }), 200);
        // Each pair maps a task id to its new order number, so after the swap the second task is
        // listed first.
        await Data(await employee.PutAsJsonAsync("api/ticket/worksteps/tasks/reorder", new[] { new KeyValuePair<int, int>(firstId, 2), new KeyValuePair<int, int>(secondId, 1) }), 200);
        var tasks = await Data(await employee.GetAsync($"api/ticket/worksteps/{workstep}/tasks"), 200);
        Assert.Equal(secondId, tasks[0].GetProperty("id").GetInt32());
        Assert.True(tasks[1].GetProperty("checked").GetBoolean());
        Assert.Equal(1, tasks[1].GetProperty("contentCount").GetInt32());
        var byTask = await Data(await employee.GetAsync($"api/ticket/worksteps/tasks/{firstId}/content"), 200);
        Assert.Equal("bestellt", byTask[0].GetProperty("plainText").GetString());

        await Data(await employee.DeleteAsync($"api/ticket/worksteps/tasks/{firstId}"), 200);
        // Deleting the first task leaves one task on the workstep.
        Assert.Equal(1, (await Data(await employee.GetAsync($"api/ticket/worksteps/{workstep}/tasks"), 200)).GetArrayLength());
    }

    [Fact]
    public async Task Times_StartStopListDelete()
    {
        var (_, workstep) = await newTicket("Zeiten");
        // Id 0 starts a new running time on the workstep and returns its id.
        var started = await Data(await employee.PostAsJsonAsync("api/ticket/time", new { id = 0, workstepId = workstep }), 200);
        int time = started.GetProperty("id").GetInt32();
        var running = await Data(await employee.GetAsync("api/ticket/worksteps/activetimes"), 200);
        Assert.Contains(running.EnumerateArray(), t => t.GetProperty("id").GetInt32() == time);
        // Employee 902 sees the other employee's running time as an external time unless its id is
        // named in excludedTimeIds.
        var excluded = await Data(await api.Employee(902).GetAsync($"api/ticket/worksteps/{workstep}?excludedTimeIds=0-{time}"), 200);
        Assert.Empty(excluded.GetProperty("externalTimes").EnumerateArray());
        var external = await Data(await api.Employee(902).GetAsync($"api/ticket/worksteps/{workstep}"), 200);
        Assert.Equal(time, external.GetProperty("externalTimes")[0].GetProperty("id").GetInt32());

        // Stopping the time with an end 30 minutes ahead stores a duration of 30 minutes, compared
        // at zero decimal places.
        await Data(await employee.PostAsJsonAsync("api/ticket/time", new { id = time, note = "erledigt", timeToAsISOString = DateTime.Now.AddMinutes(30) }), 200);
        var row = Sql("select Datum_bis, Dauer from ticket_zeiten where ID = @id", ("@id", time))[0];
        Assert.Equal(30, ((TimeSpan)row["Dauer"]).TotalMinutes, 0);
        // A second stop of the same time is refused with 400.
        await Data(await employee.PostAsJsonAsync("api/ticket/time", new { id = time }), 400);
        var times = await Data(await employee.GetAsync($"api/ticket/worksteps/{workstep}/times"), 200);
        Assert.Equal("erledigt", times[0].GetProperty("note").GetString());

        var old = await Data(await employee.PostAsJsonAsync("api/ticket/time", new { id = 0, workstepId = workstep, timeFromAsISOString = DateTime.Now.AddHours(-25) }), 200);
        // A time started 25 hours earlier cannot be stopped: the API answers 409.
        await Data(await employee.PostAsJsonAsync("api/ticket/time", new { id = old.GetProperty("id").GetInt32() }), 409);

        await Data(await employee.DeleteAsync($"api/ticket/time/{time}"), 200);
        // Deleting the same time twice gives 400 the second time.
        await Data(await employee.DeleteAsync($"api/ticket/time/{time}"), 400);
    }

    [Fact]
    public async Task Files_UploadDownloadReportArticleDelete()
    {
        var (ticket, workstep) = await newTicket("Dateien");
        var form = new MultipartFormDataContent();
        var file = new ByteArrayContent("Hallo Datei"u8.ToArray());
        // The part's file name is sent as Base64 of its UTF-8 bytes; the download must return the
        // decoded name, umlaut included, in the filename* header value.
        form.Add(file, "file", Convert.ToBase64String("Bestätigung.txt"u8.ToArray()));
        var upload = await Data(await employee.PostAsync($"api/ticket/file?ticketid={ticket}&workstepId={workstep}", form), 201);
        int attachment = upload.GetInt32();
        // The download uses a client without headers and passes the token in the query string; a
        // malformed token gives 401.
        var download = await api.CreateClient().GetAsync($"api/ticket/attachment/{attachment}?token={Token(901, "employee")}");
        Assert.Equal("Hallo Datei", await download.Content.ReadAsStringAsync());
        Assert.Equal("Bestätigung.txt", download.Content.Headers.ContentDisposition!.FileNameStar);
        Assert.Equal(System.Net.HttpStatusCode.Unauthorized, (await api.CreateClient().GetAsync($"api/ticket/attachment/{attachment}?token=x.y.z")).StatusCode);

        await Data(await employee.PostAsJsonAsync($"api/ticket/{ticket}/worksteps/{workstep}/attachment/article", new { id = 1, number = "A-1", description = "Toner", quantity = 2, toCalculate = true }), 201);
        var pdf = await Data(await employee.PostAsJsonAsync("api/ticket/file/ticketreport", new { ticketId = ticket, workstepId = workstep, fileName = "bericht.pdf", html = "<h1>Bericht</h1>" }), 201);
        string pdfPath = Sql("select Identifikation from Ticket_Anhaenge where ID = @id", ("@id", pdf.GetInt32()))[0]["Identifikation"].ToString()!;
        // The report is rendered from HTML to a PDF on disk, whose path is stored in
        // Identifikation; the file must start with the %PDF signature.
        Assert.StartsWith("%PDF", File.ReadAllText(pdfPath)[..4]);

        var attachments = (await Data(await employee.GetAsync($"api/ticket/{ticket}"), 200)).GetProperty("attachments");
        // The ticket now has three attachments: the upload, the article and the report, and one of
        // them has managerId 1.
        Assert.Equal(3, attachments.GetArrayLength());
        Assert.Contains(attachments.EnumerateArray(), a => a.GetProperty("managerId").GetInt32() == 1);
        await Data(await employee.DeleteAsync($"api/ticket/attachment/{attachment}/{ticket}"), 200);
        // Unlike entries and times, deleting a missing attachment gives 404.
        await Data(await employee.DeleteAsync($"api/ticket/attachment/{attachment}/{ticket}"), 404);

        // With FilePathReplace the file is deleted under its replaced path.
        string share = Directory.CreateTempSubdirectory("share").FullName;
        File.WriteAllText(Path.Combine(share, "alt.txt"), "alt");
        // The row points to a path under /altes-laufwerk, which only exists once FilePathReplace
        // maps it to the temp folder.
        int moved = Convert.ToInt32(Sql("INSERT INTO Ticket_Anhaenge (Ticket_ID, Bezeichnung, Identifikation) VALUES (@t, 'Datei', '/altes-laufwerk/alt.txt'); SELECT LAST_INSERT_ID() AS id", ("@t", ticket))[0]["id"]);
        var config = api.Services.GetRequiredService<IConfiguration>();
        // The mapping is written into the live IConfiguration, so the running API reads it on the
        // delete.
        config["FilePathReplace:OldPath"] = "/altes-laufwerk";
        config["FilePathReplace:NewPath"] = share;
        try
        {
            await Data(await employee.DeleteAsync($"api/ticket/attachment/{moved}/{ticket}"), 200);
            Assert.False(File.Exists(Path.Combine(share, "alt.txt")));
        }
        finally
        {
            // Clearing both values stops the mapping from affecting other tests, even when the
            // delete fails.
            config["FilePathReplace:OldPath"] = config["FilePathReplace:NewPath"] = "";
        }
    }

    [Fact]
    public async Task SingleFieldEdits_StateTypePriorityNameTargetTimeTags()
    {
        var (ticket, workstep) = await newTicket("Felder");
        await Data(await employee.PutAsJsonAsync("api/ticket/save/ticketState", new { ticketId = ticket, stateId = 903 }), 200);
        // An unknown state id gives 404.
        await Data(await employee.PutAsJsonAsync("api/ticket/save/ticketState", new { ticketId = ticket, stateId = 999999 }), 404);
        await Data(await employee.PutAsJsonAsync("api/ticket/save/ticketart", new { ticketId = ticket, workstepId = workstep, artId = 902 }), 200);
        await Data(await employee.PutAsJsonAsync("api/ticket/save/priority", new { ticketId = ticket, priority = 1 }), 200);
        await Data(await employee.PutAsJsonAsync($"api/ticket/save/name/{ticket}", new { name = "Felder neu" }), 200);
        await Data(await employee.PutAsJsonAsync($"api/ticket/save/worksteps/{workstep}/targettime", 600), 200);
        var row = Sql("select t.Abgeschlossen, t.Prioritaet, t.Bezeichnung, ts.Typ, ts.SollZeit from ticket t join tickets ts on ts.TICKETID = t.ID where t.ID = @id", ("@id", ticket))[0];
        // State 903 closes the ticket (Abgeschlossen 1), priority 1 is stored as "Niedrig", and
        // the target time, sent as a bare JSON number, is stored as 600.
        Assert.Equal((1, "Niedrig", "Felder neu", 902, 600), (Convert.ToInt32(row["Abgeschlossen"]), row["Prioritaet"], row["Bezeichnung"], row["Typ"], row["SollZeit"]));
    }

    [Fact]
    public async Task CustomerPortal_OwnTicketsOnly()
    {
        var (ticket, workstep) = await newTicket("Portal");
        // A customer token for contact 901 scoped to the ticket gets 403 until the ticket is
        // released online.
        var customer = api.Client(Token(901, "customer"), ticket);
        await Data(await customer.GetAsync($"api/ticket/customer/{workstep}/targettime"), 403);
        await Data(await employee.PutAsJsonAsync("api/ticket/save/onlineRelease", new { ticketId = ticket, state = true }), 200);

        Assert.Equal("ACME GmbH", (await Data(await customer.GetAsync("api/ticket/customer/address"), 200)).GetProperty("description").GetString());
        var mine = await Data(await customer.GetAsync("api/ticket/customer?searchText=Portal"), 200);
        Assert.Contains(mine.EnumerateArray(), t => t.GetProperty("id").GetInt32() == ticket);
        // Once released, the customer sees the address and the ticket; the workstep's target time
        // reads as 0, employee 901 is on the workstep, and the ticket has no attachments.
        Assert.Equal(0, (await Data(await customer.GetAsync($"api/ticket/customer/{workstep}/targettime"), 200)).GetInt32());
        Assert.Equal(901, (await Data(await customer.GetAsync($"api/ticket/customer/{workstep}/employees"), 200))[0].GetProperty("id").GetInt32());
        Assert.Equal(0, (await Data(await customer.GetAsync("api/ticket/customer/attachments"), 200)).GetArrayLength());

        var created = await Data(await customer.PostAsJsonAsync("api/ticket/customer", new { description = "Scanner defekt", customerDescription = "Kein Papiereinzug" }), 201);
        int newTicketId = created.GetProperty("id").GetInt32();
        Assert.Contains((await Data(await customer.GetAsync("api/ticket/customer?searchText=Scanner"), 200)).EnumerateArray(), t => t.GetProperty("id").GetInt32() == newTicketId);
        // A ticket created by the customer stores the customer's text as the plain text of its
        // first entry.
        Assert.Equal("Kein Papiereinzug", Sql("select PlainText from TicketTexteHTML where TicketID = @id", ("@id", newTicketId))[0]["PlainText"]);

        // A contact id with no account gets 403 for the workstep, and an empty search does not
        // return the other customer's ticket.
        var stranger = api.Client(Token(999999, "customer"), ticket);
        await Data(await stranger.GetAsync($"api/ticket/customer/{workstep}/targettime"), 403);
        Assert.DoesNotContain((await Data(await stranger.GetAsync("api/ticket/customer?searchText="), 200)).EnumerateArray(), t => t.GetProperty("id").GetInt32() == ticket);
    }
}
