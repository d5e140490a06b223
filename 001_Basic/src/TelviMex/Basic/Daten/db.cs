namespace TelviMex.Basic.Daten;

/// <summary>
/// The process-wide database connections. Startup sets the type and the connection string of Ticket.
/// </summary>
public class db
{
    public static Database Ticket { get; } = new Database();
}
