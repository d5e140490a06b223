using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace OneSignal
{
    struct OneSignalText
    {
        public string en { get; set; }
    }

    struct OneSignalFilter
    {
        public string field { get; set; }
        public string key { get; set; }
        public string relation { get; set; }
        public string value { get; set; }
    }
    /// <summary>
    /// Additional Data for OneSignal Notification
    /// </summary>
    public class OneSignalAdditionalData
    {
        /// <summary>
        /// Notification Reason - Do not change!
        /// </summary>
        public NotificationReason notificationReason { get; protected set; }
        /// <summary>
        /// TicketId for Reference in the Mobile App
        /// </summary>
        public int ticketId { get; set; }
        /// <summary>
        /// WorkstepId for Reference in the Mobile App
        /// </summary>
        public int workstepId { get; set; }
    }

    /// <summary>
    /// Additional Data for OneSignal Notification with NotificationReason = NotificationReason.TicketAllocationChange
    /// </summary>
    public class OneSignalAdditionalDataAllocation : OneSignalAdditionalData
    {
        
        /// <summary>
        /// Public Constructor
        /// </summary>
        public OneSignalAdditionalDataAllocation()
        {
            this.notificationReason = NotificationReason.TicketAllocationChange;
        }
    }

    /// <summary>
    /// Additional Data for OneSignal Notification with NotificationReason = NotificationReason.AddContent
    /// </summary>
    public class OneSignalAdditionalDataContentAdd : OneSignalAdditionalData
    {
        /// <summary>
        /// ContentId for Reference in the Mobile App
        /// </summary>
        public int contentId { get; set; }
        /// <summary>
        /// Public Constructor
        /// </summary>
        public OneSignalAdditionalDataContentAdd()
        {
            this.notificationReason = NotificationReason.ContentAdd;
        }
    }

    /// <summary>
    /// Additional Data for OneSignal Notification with NotificationReason = NotificationReason.StateChange
    /// </summary>
    public class OneSignalAdditionalDataStateChange : OneSignalAdditionalData
    {
        /// <summary>
        /// Public Constructor
        /// </summary>
        public OneSignalAdditionalDataStateChange()
        {
            this.notificationReason = NotificationReason.StateChange;
        }
    }

    /// <summary>
    /// Additional Data for OneSignal Notification with NotificationReason = NotificationReason.Desktop
    /// </summary>
    public class OneSignalAdditionalDataDesktopChange : OneSignalAdditionalData
    {
        /// <summary>
        /// Public Constructor
        /// </summary>
        public OneSignalAdditionalDataDesktopChange()
        {
            this.notificationReason = NotificationReason.Desktop;
        }
    }

    /// <summary>
    /// Additional Data for OneSignal Notification with NotificationReason = NotificationReason.AppointmentChange
    /// </summary>
    public class OneSignalAdditionalDataAppointmentChange : OneSignalAdditionalData
    {
        /// <summary>
        /// Time for Reference in the Mobile App
        /// </summary>
        public DateTime time { get; set; }
        /// <summary>
        /// Public Constructor
        /// </summary>
        public OneSignalAdditionalDataAppointmentChange()
        {
            this.notificationReason = NotificationReason.AppointmentChange;
        }
    }
    /// <summary>
    /// Ends a Live Activity on the device of the given user to hide it from the Live Activity Pane / Lock Screen
    /// </summary>
    public class OneSignalEndLiveActivity
    {
        /// <summary>
        /// OneSignal Event to send - Use "update" for End
        /// </summary>
        public string Event { get; set; }
        /// <summary>
        /// OneSignal Event Updates
        /// </summary>
        public Dictionary<string, bool> Event_updates { get; set; }
        /// <summary>
        /// Name of the Live Activity ("ticket-&lt;TicketId&gt;")
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// Public Constructor
        /// </summary>
        public OneSignalEndLiveActivity() { }
    }


    /// <summary>
    /// Body for OneSignal Notification with Generic AdditionalData
    /// </summary>
    class OneSignalBody<T> where T : OneSignalAdditionalData
    {
        public string app_id { get; set; }
        public OneSignalText heading { get; set; }
        public OneSignalText contents { get; set; }
        public OneSignalFilter[] filters { get; set; }
        public T data { get; set; }
    }

}
