/*
 * Checks that PublicSettings writes settings.dat in a folder and reads it back. It also checks
 * that a folder holding only Einstellungen.ini gets its values taken over and a settings.dat
 * written. Both tests change the process-wide PublicSettings.Instance.
 */
namespace TelviMex.Basic.Tests;

public class PublicSettingsTests
{
    [Fact]
    public void SavedSettingsAreLoadedFromSettingsDat()
    {
        var folder = TestDatabase.NewSettingsFolder();
        PublicSettings.Instance.Allgemein.TicketNr = "{Nummer}";
        PublicSettings.Instance.SQL.db_art = "my";
        PublicSettings.Instance.SaveSettings();

        // The saved file does not contain the template as plain text, yet Initialize on the same
        // folder restores it.
        Assert.DoesNotContain("{Nummer}", File.ReadAllText(Path.Combine(folder, "settings.dat")));
        PublicSettings.Initialize(folder);
        Assert.Equal("{Nummer}", PublicSettings.Instance.Allgemein.TicketNr);
        Assert.Equal("my", PublicSettings.Instance.SQL.db_art);
    }

    [Fact]
    public void LegacyIniIsTakenOverIntoSettingsDat()
    {
        var folder = Directory.CreateTempSubdirectory("ticketsystem-test").FullName;
        File.WriteAllText(Path.Combine(folder, "Einstellungen.ini"),
            "[Allgemein]\nTicketNr=TK{Nummer}\n[Anhaenge_pfad]\nPfad=/srv/anhaenge\n[SQL]\ndb_art=my\ndb_connstr=not-encrypted\n[Erinnerung]\nAktiviert=true\nHoch=3\n");
        PublicSettings.Initialize(folder);

        Assert.Equal("TK{Nummer}", PublicSettings.Instance.Allgemein.TicketNr);
        Assert.Equal("/srv/anhaenge", PublicSettings.Instance.AnhaengePfad.Pfad);
        Assert.Equal("my", PublicSettings.Instance.SQL.db_art);
        // The INI value of db_connstr is expected back as an empty string, not as written.
        Assert.Equal("", PublicSettings.Instance.SQL.db_connstr);
        Assert.True(PublicSettings.Instance.Erinnerung.Aktiviert);
        Assert.Equal(3, PublicSettings.Instance.Erinnerung.Hoch);
        Assert.True(File.Exists(Path.Combine(folder, "settings.dat")));
    }
}
