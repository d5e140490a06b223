/*
 * Sends text to a chat-completion service through the Betalgo OpenAI client and streams the reply
 * back. Both public methods build a new client per call from the key and organization in
 * PublicSettings.Instance.OpenAI and the static BaseDomain. They request a streamed completion
 * with a fixed model and an 800-token limit, then concatenate the streamed pieces into one string.
 * Each successful piece is also raised through OnNewMessage and written to the console, so
 * listeners see the text grow before the method returns.
 */
using TelviMex.Basic.DTO;
using TelviMex.Basic.DTO.Settings;
using Betalgo.Ranul.OpenAI;
using Betalgo.Ranul.OpenAI.Managers;
using Betalgo.Ranul.OpenAI.ObjectModels;
using Betalgo.Ranul.OpenAI.ObjectModels.RequestModels;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace TelviMex.Basic.Helper
{
    public class OpenAIHelper
    {
        /// <summary>
        /// Signature for OnNewMessage listeners; the argument is one streamed piece of the reply,
        /// not the text accumulated so far.
        /// </summary>
        public delegate void NewMessageHandler(string message);

        /// <summary>
        /// Raised once per successful streamed piece by both methods, in arrival order; if no error
        /// piece occurs, joining the arguments of one call gives the text that call returns.
        /// </summary>
        public event NewMessageHandler? OnNewMessage;

        /// <summary>Address of the chat API; null keeps the client's default.</summary>
        public static string? BaseDomain { get; set; }

        /// <summary>
        /// Returns (true, text) when every streamed piece succeeded, and (false, text) when any
        /// piece carried an error; the text then holds the received content plus "Code: Message"
        /// for each error. A missing key or any exception, including a failed piece without error
        /// details, yields false with a message.
        /// </summary>
        public async Task<(bool, string)> WriteProfessional(string message)
        {
            try
            {
                // Checked before the client is built, so a missing key gives a readable message
                // instead of a failure inside the client.
                if (PublicSettings.Instance.OpenAI == null || PublicSettings.Instance.OpenAI.ApiKey == null)
                {
                    return (false, "OpenAI ApiKey not set");
                }

                var openAiService = new OpenAIService(new OpenAIOptions()
                {
                    ApiKey = PublicSettings.Instance.OpenAI.ApiKey,
                    Organization = PublicSettings.Instance.OpenAI.OrganizationId,
                    BaseDomain = BaseDomain ?? new OpenAIOptions().BaseDomain
                });

                // The message is appended directly after a fixed German instruction asking for a
                // short, professional rewrite, and both are sent together as a single user
                // message.
                var completionResultAsync = openAiService.ChatCompletion.CreateCompletionAsStream(
                    new ChatCompletionCreateRequest
                    {
                        Messages = new List<ChatMessage>
                        {
                            ChatMessage.FromUser("Schreibe die Nachricht professionell und kurz:"+ message),
                        },
                        Model = Models.ChatGpt3_5Turbo,
                        MaxTokens = 800
                    });

                string ergebnis = "";
                // Set by any error piece; the loop keeps reading, so later pieces are still
                // collected into the result.
                bool fehler = false;

                await foreach (var completionResult in completionResultAsync)
                {
                    if (completionResult.Successful)
                    {
                        // A successful piece may carry no choice or no content; the resulting null
                        // adds nothing to the string but is still passed to listeners.
                        string? msg = completionResult.Choices.FirstOrDefault()?.Message.Content;

                        ergebnis += msg;
                        OnNewMessage?.Invoke(msg);
                        Console.Write(msg);
                    }
                    else
                    {
                        if (completionResult.Error == null)
                        {
                            // A failure without error details ends the stream, and the catch below
                            // returns (false, "Unknown Error").
                            throw new Exception("Unknown Error");
                        }

                        ergebnis += $"{completionResult.Error.Code}: {completionResult.Error.Message}";
                        Console.WriteLine($"{completionResult.Error.Code}: {completionResult.Error.Message}");
                        fehler = true;
                    }
                }

                if (fehler == false)
                {
                    return (true, ergebnis);
                } else
                {
                    return (false, ergebnis);
                }
            }
            catch (Exception ex)
            {
                return (false, ex.Message);
            }
        }

        /// <summary>
        /// Replays a conversation and returns the assistant's streamed answer. Only FromUser and
        /// FromAssistant entries are sent, in their given order, and others are dropped. Error
        /// pieces are appended to the text as "Code: Message" without any flag, and any exception
        /// yields an empty string.
        /// </summary>
        public async Task<string> GetHelpFromAssistant(OpenAPIMessage[] messages)
        {
            try
            {
                // No settings check precedes this, so a missing OpenAI group throws here and the
                // method returns an empty string.
                var openAiService = new OpenAIService(new OpenAIOptions()
                {
                    ApiKey = PublicSettings.Instance.OpenAI.ApiKey,
                    Organization = PublicSettings.Instance.OpenAI.OrganizationId,
                    BaseDomain = BaseDomain ?? new OpenAIOptions().BaseDomain
                });

                List<ChatMessage> chatMessages = new List<ChatMessage>();

                foreach (var cmessage in messages)
                {
                    if (cmessage.Type == OpenAPIMessage.MessageType.FromUser)
                    {
                        chatMessages.Add(ChatMessage.FromUser(cmessage.Message));
                    }

                    if (cmessage.Type == OpenAPIMessage.MessageType.FromAssistant)
                    {
                        chatMessages.Add(ChatMessage.FromAssistant(cmessage.Message));
                    }
                }

                var completionResultAsync = openAiService.ChatCompletion.CreateCompletionAsStream(
                    new ChatCompletionCreateRequest
                    {
                        Messages = chatMessages,
                        Model = Models.ChatGpt3_5Turbo,
                        MaxTokens = 800
                    });

                string ergebnis = "";

                await foreach (var completionResult in completionResultAsync)
                {
                    if (completionResult.Successful)
                    {
                        string? msg = completionResult.Choices.FirstOrDefault()?.Message.Content;

                        ergebnis += msg;
                        OnNewMessage?.Invoke(msg);
                        Console.Write(msg);
                    }
                    else
                    {
                        if (completionResult.Error == null)
                        {
                            throw new Exception("Unknown Error");
                        }

                        ergebnis += ($"{completionResult.Error.Code}: {completionResult.Error.Message}");

                        Console.WriteLine($"{completionResult.Error.Code}: {completionResult.Error.Message}");
                    }
                }

                return ergebnis;
            }
            catch (Exception)
            {
                // The exception text is not returned; an empty string stands for any failure.
                return "";
            }
        }
    }
}
