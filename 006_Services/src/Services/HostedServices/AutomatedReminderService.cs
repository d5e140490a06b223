/*
 * A hosted background job checks once a minute for ticket worksteps with automatic reminders due
 * within the next ten minutes and pushes a reminder to each employee assigned to them. StartAsync
 * creates the timer, StopAsync pauses it and DisposeAsync releases it. Each tick queries the due
 * worksteps, gets recipients from getUserIds, sends through Notification, and records the workstep
 * in messageSentDic so it is not resent every minute.
 */
using System.Data;
using System.Data.SqlClient;
using Microsoft.Extensions.Hosting;
using Models.Extentions;
using Models.Interfaces;
using Newtonsoft.Json;
using OneSignal;

namespace Services.HostedServices;

public class AutomatedReminderService : IHostedService, IAsyncDisposable
{
    private Timer? _timer;
    /// <summary>
    /// Maps workstep ID to the number of ticks it has been skipped since its reminder was sent;
    /// only Callback reads or changes it.
    /// </summary>
    private Dictionary<int, int> messageSentDic = new ();
    private readonly IServiceScopeFactory scopeFactory;
    public ISQL Sql { get; }
    public Notification Notification { get; }

    public AutomatedReminderService(IServiceScopeFactory scopeFactory, ISQL sql, Notification notification)
    {
        this.scopeFactory = scopeFactory;
        Sql = sql;
        Notification = notification;
    }

    
    
    public async ValueTask DisposeAsync()
    {
        if (_timer is null)
        {
            return;
        }
        
        await _timer.DisposeAsync();
    }

    public Task StartAsync(CancellationToken cancellationToken)
    {
        // A due time of 0 runs the first check immediately, then every 60,000 ms.
        _timer = new Timer(Callback,
            null,
            0,
            (int) TimeSpan.FromSeconds(60).TotalMilliseconds);
        
        return Task.CompletedTask;
    }

    public Task StopAsync(CancellationToken cancellationToken)
    {
        if (_timer is null)
            return Task.CompletedTask;

        // Infinite due time and period stop further callbacks without disposing the timer.
        _timer.Change(Timeout.Infinite, Timeout.Infinite);
        return Task.CompletedTask;
    }

    private async void Callback(object? state)
    {
        // Time bounds are passed as date values, so no database has to parse a date layout.
        var dataTable=await Sql.Select("select ts.ID as WorkstepId, ts.Erinnerung, t.Bezeichnung, t.ID as TicketId from tickets ts JOIN ticket t on t.ID = ts.TICKETID where AutoErinnerung = 1 and Erinnerung BETWEEN @startTime and @endTime", new List<SqlParameter>()
        {
            new SqlParameter("@startTime", DateTime.Now),
            new SqlParameter("@endTime", DateTime.Now.AddMinutes(10)),
        });

        foreach (DataRow row in dataTable.Rows)
        {
            var workstepId = row.DBValue<int>("WorkstepId");
            // A known workstep is skipped: counts 0 through 8 are incremented, and at 9 the entry
            // is removed. If the row is still returned on the next tick, the reminder goes out
            // again. The cycle is one send, nine silent ticks, one removal, then another send.
            if (messageSentDic.ContainsKey(workstepId))
            {
                if (messageSentDic[workstepId]>=9)
                {
                    messageSentDic.Remove(workstepId);
                }
                else
                {
                    messageSentDic[workstepId]++;
                }
            }
            else
            {
                string text = $"Um {row.DBValue<DateTime>("Erinnerung").ToString("HH:mm")} Uhr fängt Ihr Termin für das Ticket \"{row.DBValue<string>("Bezeichnung")}\" an.";
                await Notification.SendNotifications<OneSignalAdditionalDataAppointmentChange>(text, "Termin",await getUserIds(workstepId), new OneSignalAdditionalDataAppointmentChange()
                {
                    workstepId = workstepId,
                    time = row.DBValue<DateTime>("Erinnerung")
                });
                messageSentDic.Add(workstepId,0);
            }
        }
    }

    /// <summary>
    /// Collects the distinct non-null employee IDs linked to the workstep in ticket_bearbeiter, or
    /// an empty array if there are none.
    /// </summary>
    private async Task<int[]> getUserIds(int workstepId)
    {
        var mitarbeiterIds = await Sql.Select("select DISTINCT mitarbeiter from ticket_bearbeiter where tickets = @workstepid and mitarbeiter is not null ",new List<SqlParameter>()
        {
            new SqlParameter("@workstepid",workstepId),
        });

        List<int> ids = new List<int>();

        foreach (DataRow row in mitarbeiterIds.Rows)
        {
            ids.Add(row.DBValue<int>("mitarbeiter"));
        }
        
        return ids.ToArray();
    }
}
