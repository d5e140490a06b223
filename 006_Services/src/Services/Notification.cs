/*
 * Sends one OneSignal REST request per user id, each filtered to devices tagged with that id.
 * Every request carries the same heading, text and extra data. Nothing is sent when
 * OneSignal:AppId is empty. Delivery problems do not reach the caller: a failed status is logged
 * as a warning and an exception as an error, and the loop goes on with the next user.
 */
using System.Text;
using Newtonsoft.Json;
using OneSignal;

namespace Services
{
    /// <summary>
    /// Push notifications to employees' devices through OneSignal. Each user is addressed by the
    /// device tag "userId"; the service's address and keys come from the OneSignal:* settings.
    /// </summary>
    public class Notification
    {
        /// <summary>
        /// A single HttpClient is shared by all instances, so connections are reused across
        /// requests.
        /// </summary>
        private static readonly HttpClient client = new HttpClient();
        private readonly IConfiguration configuration;
        private readonly ILogger<Notification> logger;

        public Notification(IConfiguration configuration, ILogger<Notification> logger)
        {
            this.configuration = configuration;
            this.logger = logger;
        }

        /// <param name="inBackground">true: the request does not wait for the push service.</param>
        public Task SendNotifications<T>(string text, string heading, int[] userIds, T data, bool inBackground = false) where T : OneSignalAdditionalData
        {
            // Sending starts here in either case; inBackground only decides whether the caller
            // receives the task to await.
            Task sending = send(text, heading, userIds, data);
            return inBackground ? Task.CompletedTask : sending;
        }

        private async Task send<T>(string text, string heading, int[] userIds, T data) where T : OneSignalAdditionalData
        {
            // Checked on every call, so a missing AppId silently turns notifications off.
            string? appId = configuration["OneSignal:AppId"];
            if (string.IsNullOrEmpty(appId))
            {
                return;
            }
            // Users are handled one after another, each awaiting its own response before the next
            // request starts.
            foreach (int userId in userIds)
            {
                var body = new OneSignalBody<T>
                {
                    app_id = appId,
                    heading = new OneSignalText { en = heading },
                    contents = new OneSignalText { en = text },
                    filters = [new OneSignalFilter { field = "tag", key = "userId", relation = "=", value = userId.ToString() }],
                    data = data
                };
                try
                {
                    // OneSignal:Url, when set, replaces the public endpoint.
                    using var request = new HttpRequestMessage(HttpMethod.Post, configuration["OneSignal:Url"] ?? "https://onesignal.com/api/v1/notifications");
                    // The ApiKey goes into a Basic Authorization header as it stands;
                    // TryAddWithoutValidation leaves the value unchecked.
                    request.Headers.TryAddWithoutValidation("Authorization", $"Basic {configuration["OneSignal:ApiKey"]}");
                    request.Content = new StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json");
                    using var response = await client.SendAsync(request);
                    if (!response.IsSuccessStatusCode)
                    {
                        logger.LogWarning("Push notification for user {userId} answered {status}", userId, response.StatusCode);
                    }
                }
                catch (Exception ex)
                {
                    logger.LogError(ex, "Push notification for user {userId} failed", userId);
                }
            }
        }
    }
}
