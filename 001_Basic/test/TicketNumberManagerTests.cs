/*
 * Checks that TicketNumberManager fills a ticket's TicketNR and GUID from the TicketNr template
 * once and keeps them on later calls. It also checks that an id without a ticket gives "0".
 */
using TelviMex.Basic.Daten;
using TelviMex.Basic.Logic.Ticket;

namespace TelviMex.Basic.Tests;

public class TicketNumberManagerTests
{
    public TicketNumberManagerTests()
    {
        TestDatabase.Use();
        TestDatabase.NewSettingsFolder();
    }

    [Fact]
    public async Task NewTicketGetsNumberFromTemplateOnce()
    {
        PublicSettings.Instance.Allgemein.TicketNr = "T{Jahr}-{Nummer}x5";
        int id = db.Ticket.Insert("Insert into ticket (Bezeichnung) values ('number')");

        var number = await new TicketNumberManager().CreateTicketNumberAsync(id);

        // With "T{Jahr}-{Nummer}x5" the result is T, the current year, a dash and five digits. The
        // x5 itself does not appear in the number.
        Assert.Matches($"^T{DateTime.Now.Year}-\\d{{5}}$", number);
        var dt = db.Ticket.Select($"Select TicketNR, GUID from ticket where ID={id}");
        Assert.Equal(number, dt.Rows[0]["TicketNR"]);
        Assert.False(dt.Rows[0].IsNull("GUID"));
        // A ticket that has a number keeps it.
        Assert.Equal(number, new TicketNumberManager().CreateTicketNumber(id));
    }

    [Fact]
    public void UnknownTicketGivesZero()
    {
        Assert.Equal("0", new TicketNumberManager().CreateTicketNumber(int.MaxValue));
    }
}
