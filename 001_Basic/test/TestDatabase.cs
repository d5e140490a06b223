/*
 * Shared setup for the database and settings tests. The assembly attribute runs the tests one at a
 * time because they all change db.Ticket and PublicSettings.Instance.
 */
using TelviMex.Basic.Daten;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace TelviMex.Basic.Tests;

/// <summary>Points db.Ticket at the test database that tools/setup-db.sh _test creates.</summary>
public static class TestDatabase
{
    public static void Use()
    {
        db.Ticket.ConnectionType = Database.ConnectionTypes.MYSQL;
        // TICKETSYSTEM_TEST_DB, when set, replaces the local default connection string.
        db.Ticket.ConnectionString = Environment.GetEnvironmentVariable("TICKETSYSTEM_TEST_DB")
            ?? "Server=localhost;Database=ticketsystem_test;User ID=ticketsystem;Password=ticketsystem";
    }

    public static string NewSettingsFolder()
    {
        // A new temporary folder on each call, so no test reads another test's settings.dat.
        var path = Directory.CreateTempSubdirectory("ticketsystem-test").FullName;
        PublicSettings.Initialize(path);
        return path;
    }
}
