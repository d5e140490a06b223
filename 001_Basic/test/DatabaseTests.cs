/*
 * Round-trips one ticket_status row through db.Ticket against the test database. It inserts,
 * updates and selects the row, then deletes it through Insert to check the affected-row fallback.
 */
using System.Data.SqlClient;
using TelviMex.Basic.Daten;

namespace TelviMex.Basic.Tests;

public class DatabaseTests
{
    public DatabaseTests() => TestDatabase.Use();

    [Fact]
    public async Task InsertReturnsNewIdAndUpdateAndSelectUseParameters()
    {
        // A random name keeps this row apart from rows left by earlier runs.
        var name = "db-" + Guid.NewGuid().ToString("N");
        int id = await db.Ticket.InsertAsync("Insert into ticket_status (Bezeichnung, Sort) values (@Bez, @Sort)",
            [new SqlParameter("@Bez", name), new SqlParameter("@Sort", 5)]);
        Assert.True(id > 0);

        int rows = db.Ticket.Update("Update ticket_status set Sort=@Sort where ID=@ID",
            [db.Ticket.CreateParameter("@Sort", System.Data.DbType.Int32, 7), new SqlParameter("@ID", id)]);
        Assert.Equal(1, rows);

        var dt = await db.Ticket.SelectAsync("Select Bezeichnung, Sort from ticket_status where ID=@ID", [new SqlParameter("@ID", id)], default);
        Assert.Equal(name, dt.Rows[0]["Bezeichnung"]);
        Assert.Equal(7, Convert.ToInt32(dt.Rows[0]["Sort"]));

        // A statement that makes no identity reports its affected rows instead.
        Assert.Equal(1, db.Ticket.Insert("Delete from ticket_status where ID=@ID", [new SqlParameter("@ID", id)]));
    }
}
