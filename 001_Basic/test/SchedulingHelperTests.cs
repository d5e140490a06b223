/*
 * Walks one appointment for resource 4711 through SchedulingHelper. The steps are save, load by
 * time range and resource, a partial update, delete, and a second delete of the same id.
 */
using TelviMex.Basic.DTO.Scheduling;
using TelviMex.Basic.Helper;

namespace TelviMex.Basic.Tests;

public class SchedulingHelperTests
{
    public SchedulingHelperTests() => TestDatabase.Use();

    [Fact]
    public async Task AppointmentIsSavedLoadedUpdatedAndDeleted()
    {
        var helper = new SchedulingHelper();
        var start = new DateTime(2031, 3, 4, 9, 0, 0);
        var appointment = new CustomAppointment { Subject = "Wartung", StartDate = start, EndDate = start.AddHours(1), AllDay = false, ResourceID = 4711, Type = 0 };
        await helper.SaveAppointmentAsync(appointment);
        Assert.True(appointment.UniqueID > 0);

        var loaded = Assert.Single(await helper.LoadAppointments(start.AddHours(-1), start.AddHours(2), [4711]));
        Assert.Equal("Wartung", loaded.Subject);
        Assert.Equal(start, loaded.StartDate);
        // Appointments overlapping the range are loaded, those before it are not.
        Assert.Single(await helper.LoadAppointments(start.AddMinutes(30), start.AddHours(2), [4711]));
        // The range starts at 10:00, exactly where the 09:00–10:00 appointment ends, and finds
        // nothing. So touching the range start does not count as overlapping.
        Assert.Empty(await helper.LoadAppointments(start.AddHours(1), start.AddHours(2), [4711]));

        // The update carries only a Subject, and the following load still shows the old EndDate.
        // Unset members therefore keep their stored values.
        Assert.True(await helper.UpdateAppointmentAsync(appointment.UniqueID, new CustomAppointment { Subject = "Umzug" }));
        loaded = Assert.Single(await helper.LoadAppointments(start.AddHours(-1), start.AddHours(2), [4711]));
        Assert.Equal("Umzug", loaded.Subject);
        Assert.Equal(start.AddHours(1), loaded.EndDate);

        Assert.True(await helper.DeleteAppointmentAsync(appointment.UniqueID));
        // Deleting an id that no longer exists answers false rather than throwing.
        Assert.False(helper.DeleteAppointment(appointment.UniqueID));
        Assert.Empty(await helper.LoadAppointments(start.AddHours(-1), start.AddHours(2), [4711]));
    }
}
