/*
 * A hosted background job runs every two minutes. It reads unseen activity-log entries from the
 * last two minutes about ticket text edits, closure, settings changes and renamed worksteps, and
 * turns them into push notifications. One log entry can be linked to several employees, so rows
 * are grouped by log ID. Each group sends one notification to all of its employees, worded by
 * getDesktopNotificationText from the group's first row. StartAsync must run before StopAsync or
 * Dispose, because both use the timer it creates.
 */
using System.Data;
using System.Data.SqlClient;
using Microsoft.Extensions.Hosting;
using Models;
using Models.Extentions;
using Models.Interfaces;
using Newtonsoft.Json;
using OneSignal;

namespace Services.Scheduler;

public class DesktopNotifications : IHostedService, IDisposable
{
    private Timer _timer;
    private DateTime _lastRequestDate=DateTime.Now;
    
    public ILogger<DesktopNotifications> Logger { get; }
    public ISQL Sql { get; }
    private bool isMSSQL = true;

    public IConfiguration Configuration { get; }
    public Notification Notification { get; }

    public DesktopNotifications(ILogger<DesktopNotifications> logger, ISQL sql,IConfiguration configuration, Notification notification)
    {
        Logger = logger;
        Sql = sql;
        Configuration = configuration;
        Notification = notification;
        // Selects the SQL form of the description filter; any configured value other than MSSQL
        // selects the plain comparison.
        isMSSQL = Configuration.GetSection("TicketsystemDBTypes").Value == "MSSQL";
    }
    
    public Task StartAsync(CancellationToken cancellationToken)
    {
        _timer = new Timer(LoadDesktopNotifications, null, TimeSpan.Zero,
            TimeSpan.FromMinutes(2));

        return Task.CompletedTask;
    }

    public Task StopAsync(CancellationToken cancellationToken)
    {
        Logger.LogInformation("Desktop Benachrichtigungstimer hat gestoppt");
        // Stops further ticks; the timer stays allocated until Dispose.
        _timer.Change(Timeout.Infinite, 0);
        return Task.CompletedTask;
    }

    public void Dispose()
    {
        _timer.Dispose();
    }

    private async void LoadDesktopNotifications(object? state)
    {
        // The two-minute lookback matches the timer period, so successive runs cover roughly
        // consecutive windows. lm.Gesehen=0 limits results to entries the employee has not yet
        // seen. Under MSSQL the description column is passed through Convert(VARCHAR, ...) before
        // comparing; otherwise it is compared directly.
        var desktopNotificationActions = await Sql.Select($"""
           SELECT l.ID,lm.Mitarbeiter,l.TicketID,l.TicketsID,l.Beschreibung,t.Bezeichnung,l.Angemeldet,l.Datum FROM Log_Mitarbeiter lm JOIN Log l ON l.ID=lm.Log_ID JOIN ticket t ON t.id=l.TicketID WHERE l.Datum BETWEEN @fromDate and @toDate AND lm.Gesehen=0 AND l.TicketID IS NOT NULL AND {(isMSSQL ? $"( Convert( VARCHAR , l.Beschreibung ) = 'Text bearbeitet' OR Convert(VARCHAR,l.Beschreibung)='Ticket Abgeschlossen' OR Convert(VARCHAR,l.Beschreibung)='Einstellungen geändert' OR Convert(VARCHAR,l.Beschreibung)='Bezeichnung geändert')" : "(l.Beschreibung='Text bearbeitet' OR l.Beschreibung='Ticket Abgeschlossen' OR l.Beschreibung='Einstellungen geändert' OR l.Beschreibung='Bezeichnung geändert')")}
           """, new List<SqlParameter>()
        {
            new SqlParameter("@fromDate",DateTime.Now.AddMinutes(-2)),
            new SqlParameter("@toDate",DateTime.Now)
        });

        var desktopNotifications = new List<DesktopNotification>();
        foreach (DataRow row in desktopNotificationActions.Rows)
        {
            desktopNotifications.Add(new DesktopNotification
            {
                Id = row.DBValue("ID",0),
                UserId = row.DBValue("Mitarbeiter",0),
                TicketId = row.DBValue("TicketID",0),
                WorkstepId=row.DBValue("TicketsID",0),
                LogDescription = row.DBValue<string>("Beschreibung"),
                TicketDescription = row.DBValue<string>("Bezeichnung"),
                LogCreater = row.DBValue<string>("Angemeldet")
            });
        }

        
        // A log entry joined to three employees yields three rows with the same Id. These collapse
        // into one group and one notification sent to those three user IDs.
        var descGroupBy = desktopNotifications.GroupBy(n=>n.Id);
        foreach (var group in descGroupBy)
        {
            List<int> users = new List<int>();
            foreach (var data in group)
            {
                users.Add(data.UserId);
            }
            
            var first = group.First();
            await Notification.SendNotifications<OneSignalAdditionalDataDesktopChange>(getDesktopNotificationText(first), "SYRINEX-Ticketsystem Desktop", users.ToArray(), new OneSignalAdditionalDataDesktopChange
            {
                ticketId = first.TicketId,
                workstepId = first.WorkstepId
            });
        }
    }

    /// <summary>
    /// Maps the log description to a German message. Descriptions without their own case, such as
    /// 'Einstellungen geändert', get the generic 'hat etwas ... geändert' text.
    /// </summary>
    private string getDesktopNotificationText(DesktopNotification notification)
    {
        switch (notification.LogDescription)
        {
            case "Text bearbeitet":
                return
                    $"Ticketsystem Desktop: {notification.LogCreater} hat im Ticket \"{notification.TicketDescription}\" einen Eintrag geändert.";
            case "Ticket Abgeschlossen":
                return
                    $"Ticketsystem Desktop: {notification.LogCreater} hat das Ticket \"{notification.TicketDescription}\" abgeschlossen.";
            case "Bezeichnung geändert":
                return
                    $"Ticketsystem Desktop: {notification.LogCreater} hat die Bezeichnung eines Arbeitsschittes im Ticket \"{notification.TicketDescription}\" geändert.";
            default:
                return $"Ticketsystem Desktop: {notification.LogCreater} hat etwas im Ticket \"{notification.TicketDescription}\" geändert.";

        }
    }
}
