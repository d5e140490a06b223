/*
 * Holds an API key and an organization ID, plus an Aktiviert switch that defaults to false.
 */
namespace TelviMex.Basic.DTO.Settings
{
    public class OpenAI
    {
        public string ApiKey { get; set; }
        public string OrganizationId { get; set; }
        public bool Aktiviert { get; set; } = false;
    }
}
