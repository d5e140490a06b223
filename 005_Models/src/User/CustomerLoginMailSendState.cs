namespace Models.User
{
    /// <summary>
    /// Soll nach dem Login eine Mail gesendet werden
    /// </summary>
    public enum CustomerLoginMailSendState
    {
        /// <summary>
        /// Login Infos nicht versenden
        /// </summary>
        OFF = 1,
        /// <summary>
        /// Login Infos muss angefordert werden
        /// </summary>
        REQUEST = 2,
        /// <summary>
        /// Login Infos nach jedem Login versenden
        /// </summary>
        ALWAYS = 3
    }
}
