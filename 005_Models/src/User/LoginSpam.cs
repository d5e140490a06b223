using System;
using Swashbuckle.AspNetCore.Annotations;

namespace Models.User
{
    /// <summary>
    /// Tracks repeated login attempts for one request, counting tries and keeping the time of the
    /// latest.
    /// </summary>
    public struct LoginSpam
    {
        /// <summary>
        /// Anmeldedaten
        /// </summary>
        public LoginRequest Request { get; set; }
        /// <summary>
        /// Anzahl wie oft dieser Request Versucht wurde
        /// </summary>
        public int LoginsTries { get; set; }
        /// <summary>
        /// Datum des letztes Logins
        /// </summary>
        public DateTime Date { get; set; }
    }
}
