/*
 * Stores rights for a new employee row and reads them back through cl_RechteCode. It then
 * round-trips a short text through AES_versschlüsseln with a password.
 */
using TelviMex.Basic.Daten;

namespace TelviMex.Basic.Tests;

public class RechteCodeTests
{
    public RechteCodeTests() => TestDatabase.Use();

    [Fact]
    public async Task SavedRightIsReadBackForEmployee()
    {
        // Insert returns the new employee's ID, which keys the stored rights.
        int id = db.Ticket.Insert("Insert into Mitarbeiter (Anmeldename) values ('rights')");
        var code = new cl_RechteCode();
        // Without stored rights everything but the restricting rights is allowed.
        Assert.True(cl_RechteCode.RechtFür("Tickets löschen", await code.GetRechteFromMitarbeiter(id)));
        Assert.False(cl_RechteCode.RechtFür("Nur eigene Tickets sehen/öffnen", await code.GetRechteFromMitarbeiter(id)));

        // The list from DefaultRechte(true) is saved with one right turned off. The others stay as
        // given, so CRM öffnen is still allowed after loading.
        var rechte = code.DefaultRechte(true);
        rechte.Single(r => r.Name == "Tickets löschen").Erlaubt = false;
        Assert.True(await code.SaveRechteFromMitarbeiter(id, rechte));

        var loaded = await code.GetRechteFromMitarbeiter(id);
        Assert.False(cl_RechteCode.RechtFür("Tickets löschen", loaded));
        Assert.True(cl_RechteCode.RechtFür("CRM öffnen", loaded));
        // Decrypting gives back exactly the text, without padding or trailing zeros.
        var aes = new AES_versschlüsseln();
        Assert.Equal("Rechte", aes.Entschlüsseln(aes.Verschlüsseln("Rechte", "pw"), "pw"));
    }
}
