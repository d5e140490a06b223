using System.Net.Http.Json;
using System.Text.Json;
using static ApiFixture;

/// <summary>Lookups, board, timeline, addresses, articles, e-mail, settings, payment, OpenAI and the public routes.</summary>
[Collection("api")]
public class MasterDataTests(ApiFixture api)
{
    /// <summary>
    /// xUnit creates a new class instance for each test, so each test gets its own client.
    /// </summary>
    private readonly HttpClient employee = api.Employee();

    /// <summary>
    /// Creates a ticket with type 901 and address 901 and returns its id together with the id of
    /// its first workstep. This requires the creation to answer 201 and the worksteps list to
    /// contain at least one entry.
    /// </summary>
    private async Task<(int ticket, int workstep)> newTicket(string description)
    {
        var ticket = await Data(await employee.PostAsJsonAsync("api/ticket", new { art = 901, address = 901, description }), 201);
        int id = ticket.GetProperty("id").GetInt32();
        return (id, (await Data(await employee.GetAsync($"api/ticket/{id}/worksteps"), 200))[0].GetProperty("id").GetInt32());
    }

    [Fact]
    public async Task Lookups_TypesEmployeesStatesTaskTemplates()
    {
        // Type 902 was seeded with Art 1, which the route reports as type, and state 903 was
        // seeded with Abgeschlossen 1, which it reports as closed.
        Assert.Contains((await Data(await employee.GetAsync("api/ticket/editinfo/art"), 200)).EnumerateArray(), a => a.GetProperty("id").GetInt32() == 902 && a.GetProperty("type").GetInt32() == 1);
        Assert.Contains((await Data(await employee.GetAsync("api/ticket/editinfo/ticketstates"), 200)).EnumerateArray(), s => s.GetProperty("id").GetInt32() == 903 && s.GetProperty("closed").GetBoolean());
        // Element 1 of the employees response holds the list of employees.
        Assert.Contains((await Data(await employee.GetAsync("api/ticket/editinfo/employees"), 200))[1].EnumerateArray(), e => e.GetProperty("id").GetInt32() == 902);
        // The GUID keeps the mail address unique between runs. The employee gets a single
        // permission, so the list read back can be compared exactly.
        var created = await Data(await employee.PostAsJsonAsync("api/Settings/employee", new { firstName = "Sina", lastName = "Sicht", eMail = $"sina{Guid.NewGuid():N}@localhost", password = "Geheim1", groups = new int[0], permissions = new[] { "see_other_worktimes" } }), 201);
        var permissions = (await Data(await employee.GetAsync("api/ticket/editinfo/employees"), 200))[1].EnumerateArray().First(e => e.GetProperty("id").GetInt32() == created.GetProperty("id").GetInt32()).GetProperty("permissions");
        Assert.Equal(["see_other_worktimes"], permissions.EnumerateArray().Select(p => p.GetString()));
        var template = await Data(await employee.PostAsJsonAsync("api/Settings/tasktemplate", new { description = "Einrichtung" }), 201);
        int templateId = template.GetProperty("id").GetInt32();
        // The PUT replaces the template's tasks, and reading the template back returns them.
        await Data(await employee.PutAsJsonAsync($"api/Settings/tasktemplate/tasks/{templateId}", new[] { new { description = "Konto anlegen" } }), 200);
        Assert.Equal("Konto anlegen", (await Data(await employee.GetAsync($"api/ticket/editinfo/tasktemplates/{templateId}"), 200))[0].GetProperty("description").GetString());
    }

    [Fact]
    public async Task Board_BoardsMoveReorderAndTimeline()
    {
        var (ticket, workstep) = await newTicket("Board Ticket");
        var (high, _) = await newTicket("Board Hoch");
        // The ticket given priority 3 must come before the one given 1 on the board.
        await Data(await employee.PutAsJsonAsync("api/ticket/save/priority", new { ticketId = ticket, priority = 1 }), 200);
        await Data(await employee.PutAsJsonAsync("api/ticket/save/priority", new { ticketId = high, priority = 3 }), 200);
        var boards = await Data(await employee.GetAsync("api/ticket/Board?selectedDate=all&searchText=Board"), 200);
        // Board 901 is the seeded first state, where both new tickets are listed.
        var open = boards.EnumerateArray().First(b => b.GetProperty("id").GetInt32() == 901);
        Assert.Equal([high, ticket], open.GetProperty("tickets").EnumerateArray().Select(t => t.GetProperty("id").GetInt32()));
        // Offset 1 starts the list at its second ticket, here the lower-priority one.
        var more = await Data(await employee.GetAsync("api/ticket/Board/offset?boardId=901&offset=1&selectedDate=all&searchText=Board"), 200);
        Assert.Equal(ticket, more[0].GetProperty("id").GetInt32());
        await Data(await employee.PutAsync($"api/ticket/Board/item/position?ticketId={ticket}&newPosition=1&status=902&closed=false", null), 200);
        Assert.Equal(902, Convert.ToInt32(Sql("select Status_ID from ticket where ID = @id", ("@id", ticket))[0]["Status_ID"]));
        // The dictionary maps state id to new Sort value and is sent as a JSON object keyed by
        // those ids.
        await Data(await employee.PutAsJsonAsync("api/ticket/Board/reorder", new Dictionary<int, int> { [902] = 4, [903] = 5 }), 200);
        Assert.Equal(4, Convert.ToInt32(Sql("select Sort from Ticket_Status where ID = 902")[0]["Sort"]));
        await Data(await employee.GetAsync("api/ticket/Board/tags"), 200);

        // The first call, with id 0, creates a time entry and returns its id, and the second sends
        // that id back. Afterwards today's timeline of the calling employee includes the workstep,
        // while employee 902's timeline stays empty.
        var started = await Data(await employee.PostAsJsonAsync("api/ticket/time", new { id = 0, workstepId = workstep }), 200);
        await Data(await employee.PostAsJsonAsync("api/ticket/time", new { id = started.GetProperty("id").GetInt32() }), 200);
        var timeline = await Data(await employee.GetAsync($"api/ticket/timeline?date={DateTime.Today:yyyy-MM-dd}"), 200);
        Assert.Contains(timeline.EnumerateArray(), t => t.GetProperty("workstepId").GetInt32() == workstep);
        Assert.Empty((await Data(await employee.GetAsync($"api/ticket/timeline/902?date={DateTime.Today:yyyy-MM-dd}"), 200)).EnumerateArray());
    }

    [Fact]
    public async Task Addresses_FromManagerCreateListUpdateContactPersonsDelete()
    {
        // The address is written to the manager database and its id there is returned as
        // managerId, while a local copy in Adressen refers to it through Fremd_ID.
        var created = await Data(await employee.PostAsJsonAsync("api/Addresses", new { description = "Beta AG", companyOne = "Beta AG", plz = "10115", town = "Berlin", email = "info@beta.localhost" }), 201);
        int managerId = created.GetProperty("managerId").GetInt32();
        Assert.Equal("Beta AG", Sql("select Firma1 from manager_test.Adressen where Adresse = @id", ("@id", managerId))[0]["Firma1"]);
        var found = await Data(await employee.GetAsync("api/Addresses?searchText=Beta AG"), 200);
        Assert.Contains(found.EnumerateArray(), a => a.GetProperty("managerId").GetInt32() == managerId);
        Assert.Equal("Berlin", (await Data(await employee.GetAsync($"api/Addresses/{managerId}"), 200)).GetProperty("town").GetString());
        int copy = Convert.ToInt32(Sql("select ID from Adressen where Fremd_ID = @id", ("@id", managerId))[0]["ID"]);
        // Adds a local row whose ID happens to equal managerId, and other() snapshots it. The
        // final assertion then shows that the update and delete changed only the copy found
        // through Fremd_ID.
        Sql("INSERT IGNORE INTO Adressen (ID, Suchbegriff) VALUES (@id, 'Andere')", ("@id", managerId));
        string other() => System.Text.Json.JsonSerializer.Serialize(Sql("select Ort, EMail, Art from Adressen where ID = @id", ("@id", managerId)));
        string before = other();
        // The update reaches both the manager record and the local copy.
        await Data(await employee.PutAsJsonAsync("api/Addresses", new { managerId, number = "20001", description = "Beta AG", companyOne = "Beta AG", town = "Potsdam", email = "post@beta.localhost" }), 200);
        var updated = await Data(await employee.GetAsync($"api/Addresses/{managerId}"), 200);
        Assert.Equal(("Potsdam", "post@beta.localhost"), (updated.GetProperty("town").GetString(), updated.GetProperty("email").GetString()));
        Assert.Equal("Potsdam", Sql("select Ort from Adressen where ID = @id", ("@id", copy))[0]["Ort"]);

        await Data(await employee.PostAsJsonAsync($"api/Addresses/contactpersons/{managerId}", new { firstName = "Berta", lastName = "Beta", email = $"berta{Guid.NewGuid():N}@beta.localhost" }), 201);
        var persons = await Data(await employee.GetAsync($"api/Addresses/contactpersons/{managerId}"), 200);
        Assert.Equal("Berta", persons[0].GetProperty("firstName").GetString());
        // After the delete the address no longer appears in searches, but the local copy remains
        // with Art set to 255.
        await Data(await employee.DeleteAsync($"api/Addresses/{managerId}"), 200);
        Assert.DoesNotContain((await Data(await employee.GetAsync("api/Addresses?searchText=Beta AG"), 200)).EnumerateArray(), a => a.GetProperty("managerId").GetInt32() == managerId);
        Assert.Equal(255, Convert.ToInt32(Sql("select Art from Adressen where ID = @id", ("@id", copy))[0]["Art"]));
        Assert.Equal(before, other());
    }

    [Fact]
    public async Task Articles_ListAndSetToCalculate()
    {
        Sql("INSERT IGNORE INTO manager_test.Artikel (Artikel, Mandant, Art, Artikelnummer, Bezeichnung, VK1) VALUES (901, 1, 0, 'A-901', 'Toner schwarz', 49.9)");
        var articles = await Data(await employee.GetAsync("api/Article?searchText=Toner schwarz"), 200);
        Assert.Equal(49.9, articles[0].GetProperty("vk1").GetDouble());
        var (ticket, workstep) = await newTicket("Artikel");
        // The attach route answers with the new attachment id as a bare number.
        int attachment = (await Data(await employee.PostAsJsonAsync($"api/ticket/{ticket}/worksteps/{workstep}/attachment/article", new { id = 901, description = "Toner schwarz", quantity = 2, toCalculate = false }), 201)).GetInt32();
        // Without a description the change is refused with 400.
        await Data(await employee.PutAsJsonAsync($"api/Article/{ticket}/{workstep}", new { id = 901, idInWorkstep = attachment, quantity = 3, toCalculate = true }), 400);
        // With a description the call answers 201 and a new attachment id. Afterwards the original
        // attachment has Anzahl 1 and the new one Berechnen 1.
        int calculated = (await Data(await employee.PutAsJsonAsync($"api/Article/{ticket}/{workstep}", new { id = 901, description = "Toner schwarz", idInWorkstep = attachment, quantity = 1, toCalculate = true }), 201)).GetInt32();
        Assert.Equal(1.0, Convert.ToDouble(Sql("select Anzahl from Ticket_Anhaenge where ID = @id", ("@id", attachment))[0]["Anzahl"]));
        Assert.Equal(1, Convert.ToInt32(Sql("select Berechnen from Ticket_Anhaenge where ID = @id", ("@id", calculated))[0]["Berechnen"]));
    }

    [Fact]
    public async Task Email_MailboxTemplateSendBecomesEntry()
    {
        // Seeds mailbox 901 on local IMAP port 143 and SMTP port 25 with a temporary archive
        // directory. It also seeds template 901, in which one placeholder has markup inside its
        // brackets.
        Sql("""
            INSERT IGNORE INTO Postfaecher (ID, Mitarbeiter, Bezeichnung, Emailadresse, MailArchiv, Posteingang_Server, Posteingang_Port, Posteingang_Benutzer, Posteingang_Passwort, Postausgang_Server, Postausgang_Port, Postausgang_Benutzer)
              VALUES (901, 901, 'Support', 'ticket@localhost', @archive, 'localhost', 143, 'ticket', 'ticket', 'localhost', 25, '');
            INSERT IGNORE INTO Mail_Vorlagen (ID, Bezeichnung, InhaltHTML) VALUES (901, 'Antwort', '<p>Ticket [Ticketnummer]: [TICKET<b>BETREFF</b>]</p><p>Gruß [Mitarbeiter_Name]</p>');
            """, ("@archive", Directory.CreateTempSubdirectory("mailarchiv").FullName));
        var (ticket, workstep) = await newTicket("Mail an Kunde");
        // Sets the workstep's Bearbeiter directly in the worksteps table tickets before the
        // template is rendered for that workstep.
        Sql("update tickets set Bearbeiter = 901 where ID = @id", ("@id", workstep));
        Assert.Contains((await Data(await employee.GetAsync("api/ticket/email/mailboxes"), 200)).EnumerateArray(), m => m.GetProperty("id").GetInt32() == 901);
        Assert.Contains((await Data(await employee.GetAsync("api/ticket/email/templates"), 200)).EnumerateArray(), m => m.GetProperty("id").GetInt32() == 901);
        // The ticket description can reach the template only through the placeholder split by <b>
        // tags, so the next assertion checks that such a placeholder is still filled.
        string html = (await Data(await employee.GetAsync($"api/ticket/email/templates/901?workstepId={workstep}"), 200)).GetString()!;
        Assert.Contains("Mail an Kunde", html);
        Assert.Contains("Gruß Erika Muster", html);
        // The address search finds the address mail by its search term and the contact person's
        // mail by full name.
        Assert.Contains((await Data(await employee.GetAsync("api/ticket/email/addresses?searchtext=ACME"), 200)).EnumerateArray(), a => a.GetProperty("email").GetString() == "info@acme.localhost");
        Assert.Contains((await Data(await employee.GetAsync("api/ticket/email/addresses?searchtext=Karl Kunde"), 200)).EnumerateArray(), a => a.GetProperty("email").GetString() == "ticket@localhost");

        // Eight hex characters of a GUID make the subject unique, so the inbox holds exactly one
        // match afterwards.
        string subject = "Antwort " + Guid.NewGuid().ToString("N")[..8];
        var entry = await Data(await employee.PostAsJsonAsync("api/ticket/email/send", new { mailboxId = 901, to = new[] { "ticket@localhost" }, cc = new string[0], bcc = new string[0], subject, html = "<p>Toner ist getauscht.</p>", plainText = "Toner ist getauscht.", fileIds = new int[0], ticketId = ticket, workstepId = workstep, user = new { id = 901, firstName = "Erika", lastName = "Muster" } }), 201);
        Assert.True(entry.GetProperty("isMail").GetBoolean());
        Assert.StartsWith("Erika Muster", entry.GetProperty("userText").GetString());
        Assert.Equal(1, await Mailbox.Count(subject, TimeSpan.FromSeconds(10)));
        // An unknown mailbox id is answered with 404.
        await Data(await employee.PostAsJsonAsync("api/ticket/email/send", new { mailboxId = 999999, to = new[] { "ticket@localhost" }, cc = new string[0], bcc = new string[0], subject, fileIds = new int[0] }), 404);
    }

    [Fact]
    public async Task Settings_NumbersMailCustomerLoginReportTagsOpenAi()
    {
        await Data(await employee.PutAsJsonAsync("api/Settings/ticketnumbers", new { template = "T-{Jahr}-{Nummer}" }), 200);
        Assert.Equal("T-{Jahr}-{Nummer}", (await Data(await employee.GetAsync("api/Settings/ticketnumbers"), 200)).GetProperty("template").GetString());
        var (ticket, _) = await newTicket("Nummernkreis");
        // A ticket created under the template gets a number that starts with T-, the current year
        // and a dash.
        Assert.StartsWith($"T-{DateTime.Today.Year}-", Sql("select TicketNR from ticket where ID = @id", ("@id", ticket))[0]["TicketNR"].ToString());
        // Set back to a plain number so later tickets are not affected.
        await Data(await employee.PutAsJsonAsync("api/Settings/ticketnumbers", new { template = "{Nummer}" }), 200);

        // SMTP on local port 25 with no SSL and no password. The same object is both saved and
        // used for the test mail.
        var mail = new { isCustom = true, mailaddress = "ticket@localhost", sender = "Ticketsystem", password = "", server = "localhost", port = 25, ssl = false };
        await Data(await employee.PutAsJsonAsync("api/Settings/mail", mail), 200);
        Assert.Equal("localhost", (await Data(await employee.GetAsync("api/Settings/mail"), 200)).GetProperty("server").GetString());
        // A zero wait makes a single poll, giving the count before sending, and the later call
        // waits up to ten seconds for more than that.
        int before = await Mailbox.Count("Test E-Mail", TimeSpan.Zero);
        await Data(await employee.PostAsJsonAsync("api/Settings/mail/testmail", mail), 200);
        Assert.True(await Mailbox.Count("Test E-Mail", TimeSpan.FromSeconds(10), before) > before);
        // The with expression copies the anonymous object with port 1, where sending fails and the
        // route answers 500.
        await Data(await employee.PostAsJsonAsync("api/Settings/mail/testmail", mail with { port = 1 }), 500);

        await Data(await employee.PutAsJsonAsync("api/Settings/customerlogin", new { withLogin = true, allocationType = "employees", employees = new[] { 902 }, sendMail = 2, selectedGroup = 0, ticketArt = 901 }), 201);
        Assert.Equal(902, (await Data(await employee.GetAsync("api/Settings/customerlogin"), 200)).GetProperty("employees")[0].GetInt32());

        await Data(await employee.PutAsJsonAsync("api/Settings/ticketreport", new { data = "<p>{{LOGOPATH}} Bericht</p>" }), 200);
        // The stored report template is served on the public route to a client without a token.
        Assert.Contains("Bericht", (await Data(await api.CreateClient().GetAsync("api/ticketreport"), 200)).GetProperty("html").GetString());

        var tag = await Data(await employee.PostAsJsonAsync("api/Settings/tag", new { description = "Dringend", color = "#ff0000" }), 201);
        Assert.Contains((await Data(await employee.GetAsync("api/ticket/Board/tags"), 200)).EnumerateArray(), t => t.GetProperty("id").GetInt32() == tag.GetProperty("id").GetInt32());

        // Enabling the assistant shows on both the settings route and the anonymous config route.
        await Data(await employee.PutAsJsonAsync("api/Settings/openai", new { apiKey = "sk-local", organizationId = "org", aktiviert = true }), 200);
        Assert.True((await Data(await employee.GetAsync("api/openai/settings"), 200)).GetProperty("aktiviert").GetBoolean());
        Assert.True((await Data(await api.CreateClient().GetAsync("api/config"), 200)).GetProperty("openAiActive").GetBoolean());
    }

    [Fact]
    public async Task OpenAi_AnswerStreamedFromTheText()
    {
        await Data(await employee.PutAsJsonAsync("api/Settings/openai", new { apiKey = "sk-local", organizationId = "org", aktiviert = true }), 200);
        // The body serializes as {"Key":"text","Value":...}. The assertion requires the returned
        // answer to be exactly the text that was sent.
        var answer = await Data(await employee.PostAsJsonAsync("api/openai?connectionId=", new KeyValuePair<string, string>("text", "bitte drucker reparieren")), 200);
        Assert.Equal("bitte drucker reparieren", answer.GetString());
    }

    [Fact]
    public async Task Payment_UnpaidStandInPricesAmountInvoices()
    {
        Assert.Equal("unpaid", (await Data(await employee.GetAsync("api/Payment/subscription"), 200)).GetProperty("status").GetString());
        using var http = new HttpClient();
        await http.PostAsJsonAsync(StandIn + "/standin/stripe", new { prices = new Dictionary<string, int> { ["price_local"] = 1500 } });
        Assert.Equal(1500, (await Data(await employee.PostAsJsonAsync("api/Payment/prices", new[] { new { priceId = "price_local" } }), 200))[0].GetProperty("price").GetInt32());
        // A quantity of 0 is refused with 400 even with the right password, and a wrong password
        // gets 403. With the seeded password of employee 901 the change succeeds and the
        // subscription item then has quantity 3.
        await Data(await employee.PutAsJsonAsync("api/Payment/subscription/amount", new { data = 0, password = "Geheim1" }), 400);
        await Data(await employee.PutAsJsonAsync("api/Payment/subscription/amount", new { data = 3, password = "falsch" }), 403);
        await Data(await employee.PutAsJsonAsync("api/Payment/subscription/amount", new { data = 3, password = "Geheim1" }), 200);
        Assert.Equal(3, (await Data(await employee.GetAsync("api/Payment/subscription"), 200)).GetProperty("items").GetProperty("data")[0].GetProperty("quantity").GetInt32());
        // The subscription has no invoices.
        Assert.Equal(0, (await Data(await employee.GetAsync("api/Payment/invoices"), 200)).GetArrayLength());
    }

    [Fact]
    public async Task PublicInfo_CompanyConfigReport()
    {
        var anonymous = api.CreateClient();
        // The company identifier must equal Helper.createMD5Hash of the fixed id in the assertion.
        Assert.Equal(global::Services.Helper.createMD5Hash("cus_local"), (await Data(await anonymous.GetAsync("api"), 200)).GetProperty("companyIdentifier").GetString());
        Assert.False((await Data(await anonymous.GetAsync("api/config"), 200)).GetProperty("isStandalone").GetBoolean());
        Assert.Contains("data:image/png;base64,", (await Data(await anonymous.GetAsync("api/ticketreport"), 200)).GetProperty("html").GetString());

        // Client error reports sent at the same time all land in LOGS.json.
        string logs = Path.Combine(Directory.GetCurrentDirectory(), "LOGS.json");
        // Deleting first makes the count below exact, and File.Delete does nothing when the file
        // is absent.
        File.Delete(logs);
        // Select is lazy, so the 30 posts start on pool threads only when Task.WhenAll enumerates
        // them, and they run concurrently.
        var reports = Enumerable.Range(0, 30).Select(i => Task.Run(() => anonymous.PostAsJsonAsync("api/ClientLog", new { message = $"Fehler {i}" })));
        Assert.All(await Task.WhenAll(reports), r => Assert.Equal(System.Net.HttpStatusCode.OK, r.StatusCode));
        Assert.Equal(30, JsonDocument.Parse(File.ReadAllText(logs)).RootElement.GetArrayLength());
    }
}
