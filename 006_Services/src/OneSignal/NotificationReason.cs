/*
 * Names the kinds of events a push notification can be sent for.
 */
using System.Security.Cryptography;
using Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace OneSignal
{
    public enum NotificationReason
    {
        TicketAllocationChange,
        ContentAdd,
        StateChange,
        AppointmentChange,
        Desktop
    }
}
