/*
 * Tests the user endpoints against the shared fixture of the "api" collection. Each test builds an
 * anonymous client, the fixture's employee client or a token client for contact person 901 or 902
 * with a named role, and passes each response to Data with the status it expects. Side effects are
 * checked by reading the database with Sql and by counting mails. The customer test must run in
 * its written order, because each step relies on the account row left by the step before it.
 */
using System.Net.Http.Json;
using static ApiFixture;

/// <summary>api/user: logins behind the licence check, customer credentials, password recovery, devices, online access.</summary>
[Collection("api")]
public class UserTests(ApiFixture api)
{
    [Fact]
    public async Task EmployeeLoginAndRenewal_RefusedByLicence()
    {
        var anonymous = api.CreateClient();
        // With the correct password the login is expected to fail with 403 and the reason
        // "license", while a wrong password gives 404, so the password is checked before the
        // licence.
        var refused = await Data(await anonymous.PostAsJsonAsync("api/user/login", new { username = "erika@localhost", password = "Geheim1", deviceDescription = "Test" }), 403);
        Assert.Equal("license", refused.GetProperty("login").GetString());
        await Data(await anonymous.PostAsJsonAsync("api/user/login", new { username = "erika@localhost", password = "falsch", deviceDescription = "Test" }), 404);
        await Data(await api.Employee().GetAsync("api/user/login/renew"), 403);
    }

    [Fact]
    public async Task DesktopLogin_OnlyWithItsPassword()
    {
        var anonymous = api.CreateClient();
        var desktop = await Data(await anonymous.PostAsJsonAsync("api/user/login", new { username = "TicketsystemDesktop", password = "desktop-local" }), 200);
        Assert.True(desktop.TryGetProperty("desktopToken", out _));
        // The null password goes out as JSON null, and whatever the status, neither body may
        // contain a desktopToken.
        foreach (var password in new[] { null, "falsch" })
        {
            var refused = await anonymous.PostAsJsonAsync("api/user/login", new { username = "TicketsystemDesktop", password });
            Assert.DoesNotContain("desktopToken", await refused.Content.ReadAsStringAsync());
        }
    }

    [Fact]
    public async Task Customer_OnlineAccessCredentialsRecoveryLogin()
    {
        var employee = api.Employee();
        // Removing any earlier account first lets Assert.Single require exactly one active row
        // after creation.
        Sql("DELETE FROM OnlineAccounts WHERE AnsprechpartnerID = 901");
        // A count with zero wait is the baseline, and the later count may wait up to ten seconds
        // for a new mail.
        int before = await Mailbox.Count("Zugang zum Ticketsystem", TimeSpan.Zero);
        await Data(await employee.PostAsJsonAsync("api/user/customer/onlineAccess", new { contactPersonID = 901, active = true, serverURL = "http://localhost/passwort" }), 200);
        Assert.Single(Sql("SELECT ID FROM OnlineAccounts WHERE AnsprechpartnerID = 901 AND Aktiv = 1"));
        Assert.True(await Mailbox.Count("Zugang zum Ticketsystem", TimeSpan.FromSeconds(10), before) > before);

        var passwordToken = api.Client(Token(901, "passwordCustomer"));
        await Data(await passwordToken.PutAsJsonAsync("api/user/customer/credantials", new { username = "karl@acme", password = "Start123" }), 200);
        // The stored value must equal the helper's hash of the plain password, so the plain text
        // itself is not what gets stored.
        Assert.Equal(global::Services.Helper.createMD5Hash("Start123", true), Sql("SELECT Passwort FROM OnlineAccounts WHERE AnsprechpartnerID = 901")[0]["Passwort"]);
        // A customer login with the credentials just set is expected to return 404.
        await Data(await api.CreateClient().PostAsJsonAsync("api/user/login/customer", new { username = "karl@acme", password = "Start123", deviceDescription = "Test" }), 404);
        // A customer's renewal gives an access token (30 minutes), not another renew token.
        string renewed = (await Data(await api.Client(Token(901, "customer")).GetAsync("api/user/login/renew"), 200)).GetString()!;
        // A validity under one hour rules out a long-lived renew token.
        Assert.True(new System.IdentityModel.Tokens.Jwt.JwtSecurityTokenHandler().ReadJwtToken(renewed).ValidTo < DateTime.UtcNow.AddHours(1));

        before = await Mailbox.Count("Passwort zurücksetzen", TimeSpan.Zero);
        await Data(await api.CreateClient().PostAsync("api/user/passwordrecovery/sendmail?mail=ticket@localhost&url=http://localhost/neu", null), 200);
        Assert.True(await Mailbox.Count("Passwort zurücksetzen", TimeSpan.FromSeconds(10), before) > before);
        // An address with no account gets 404 instead of a mail.
        await Data(await api.CreateClient().PostAsync("api/user/passwordrecovery/sendmail?mail=niemand@localhost&url=http://localhost/neu", null), 404);
        // A token with the recovery role is enough to set the new password, without giving the old
        // one.
        await Data(await api.Client(Token(901, "passwordRecoveryCustomer")).PutAsJsonAsync("api/user/passwordrecovery/update", new { password = "Neu456" }), 201);
        Assert.Equal(global::Services.Helper.createMD5Hash("Neu456", true), Sql("SELECT Passwort FROM OnlineAccounts WHERE AnsprechpartnerID = 901")[0]["Passwort"]);

        // Deactivating deletes the account row entirely, as the next line checks, rather than
        // clearing Aktiv.
        await Data(await employee.PostAsJsonAsync("api/user/customer/onlineAccess", new { contactPersonID = 901, active = false }), 200);
        Assert.Empty(Sql("SELECT ID FROM OnlineAccounts WHERE AnsprechpartnerID = 901"));
    }

    [Fact]
    public async Task Devices_DeleteByIdAndOwn()
    {
        // One device belongs to 902 and is deleted by its ID, while the other belongs to 901 and
        // is removed through that user's own token.
        Sql("INSERT INTO App_Anmeldungen (Mitarbeiter, Geraetebezeichnung, deviceUID, Datum) VALUES (902, 'Handy', 'uid-a', NOW()), (901, 'Tablet', 'device-901', NOW())");
        int id = Convert.ToInt32(Sql("SELECT ID FROM App_Anmeldungen WHERE deviceUID = 'uid-a'")[0]["ID"]);
        await Data(await api.Employee().DeleteAsync($"api/user/license/devices/{id}"), 200);
        Assert.Empty(Sql("SELECT ID FROM App_Anmeldungen WHERE deviceUID = 'uid-a'"));
        // This route is plural and takes no ID, so the owner comes from the token.
        await Data(await api.Client(Token(901, "employee")).DeleteAsync("api/user/licenses/devices"), 200);
        Assert.Empty(Sql("SELECT ID FROM App_Anmeldungen WHERE deviceUID = 'device-901'"));
    }
}
