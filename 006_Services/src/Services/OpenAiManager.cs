/*
 * ConvertProfessional runs OpenAIHelper.WriteProfessional and forwards each piece reported through
 * OnNewMessage to one SignalR client. It then sends the full result flagged complete and returns
 * it. Without a connection id the text is still produced, but nothing is pushed.
 */
using Microsoft.AspNetCore.SignalR;
using Newtonsoft.Json;
using TelviMex.Basic;
using TelviMex.Basic.Helper;
using WebSocketApiController;

namespace Services
{
    /// <summary>
    /// Text optimisation through OpenAI. The reply is streamed to the caller's SignalR connection
    /// as "OpenAI" events, the last one with complete = true.
    /// </summary>
    public class OpenAiManager
    {
        private readonly IHubContext<WebSocketConnection> hub;

        public OpenAiManager(IHubContext<WebSocketConnection> hub, IConfiguration configuration)
        {
            this.hub = hub;
            // BaseDomain is static, so building this service sets it for every OpenAIHelper in the
            // process.
            OpenAIHelper.BaseDomain = configuration["OpenAI:BaseDomain"];
        }

        public async Task<QueryResponse<string>> ConvertProfessional(string text, string connectionId)
        {
            var helper = new OpenAIHelper();
            // Each piece is sent after the one before, so they arrive in order.
            Task sending = Task.CompletedTask;
            // Each handler call appends to the chain; Unwrap makes the chain wait for the SignalR
            // send itself, not only for starting it.
            helper.OnNewMessage += message => sending = sending.ContinueWith(_ => send(connectionId, message, false)).Unwrap();
            (bool success, string result) = await helper.WriteProfessional(text);
            // Waiting for the queued pieces keeps the complete message from overtaking them.
            await sending;
            await send(connectionId, result, true);
            // On failure the result text becomes the error message.
            return success
                ? new QueryResponse<string>(ResponseType.OK, result)
                : new QueryResponse<string>(false, ResponseType.ServerError, result);
        }

        public QueryResponse<TelviMex.Basic.DTO.Settings.OpenAI> GetOpenAISettings()
        {
            return new QueryResponse<TelviMex.Basic.DTO.Settings.OpenAI>(ResponseType.OK, PublicSettings.Instance.OpenAI);
        }

        private Task send(string connectionId, string message, bool complete)
        {
            if (string.IsNullOrEmpty(connectionId))
            {
                return Task.CompletedTask;
            }
            var data = new SocketMessageData<string> { data = message, eventName = "OpenAI", complete = complete };
            // The payload is serialised to a JSON string, so the client receives a string to
            // parse, not an object.
            return hub.Clients.Client(connectionId).SendAsync("OpenAI", JsonConvert.SerializeObject(data));
        }
    }
}
