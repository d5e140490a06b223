/*
 * Declares an empty internal class with only a parameterless constructor.
 */
using TelviMex.Basic.DTO;
using TelviMex.Basic.DTO.Settings;
using System.Net.Mail;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;

namespace TelviMex.Basic.Helper
{
    internal class SchedulerHelper
    {
        public SchedulerHelper() { }
    }
}
