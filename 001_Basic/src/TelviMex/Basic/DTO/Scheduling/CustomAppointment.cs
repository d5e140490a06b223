/*
 * Plain data holder for one appointment: its times, flags, texts and assigned resource. It has no
 * logic of its own. Nullable members may stay unset.
 */
using System;

namespace TelviMex.Basic.DTO.Scheduling
{
    /// <summary>
    /// One row of the Appointments table, as SchedulingHelper loads and saves it.
    /// </summary>
    public class CustomAppointment
    {
        /// <summary>
        /// UniqueID is 0 until the appointment is saved. SchedulingHelperTests expects it to be
        /// above 0 after SaveAppointmentAsync.
        /// </summary>
        public int UniqueID { get; set; }
        public int? Type { get; set; }
        public int? Status { get; set; }
        public int? Label { get; set; }
        public int? ResourceID { get; set; }
        public DateTime? StartDate { get; set; }
        public DateTime? EndDate { get; set; }
        public DateTime? QueryStartDate { get; set; }
        public DateTime? QueryEndDate { get; set; }
        public bool? AllDay { get; set; }
        public string Subject { get; set; }
        public string Location { get; set; }
        public string Description { get; set; }
        public string ResourceIDs { get; set; }
        public string ReminderInfo { get; set; }
        public string RecurrenceInfo { get; set; }
        public string TimeZoneId { get; set; }
        public string TicketsID { get; set; }
        public string OutlookEntryID { get; set; }
    }
}
