using System;
using System.Linq;
using Newtonsoft.Json.Linq;
using OpenAI_API.Chat;
using System.Collections.Concurrent;
using System.Net.Http;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;

// What OpenAiChatWrapper calls on a conversation and the served OpenAI 1.11.0 lacks, made from the
// conversation's Messages and MostRecentApiResult.
internal static class ConversationExtensions
{
    private static readonly ConditionalWeakTable<ChatMessage, JToken> functionCalls = new ConditionalWeakTable<ChatMessage, JToken>();

    // Keeps the first lineNumber messages.
    internal static void RollBackToLineNumber(this Conversation conversation, int lineNumber)
    {
        while (conversation.Messages.Count > lineNumber) conversation.Messages.RemoveAt(lineNumber);
    }

    // The messages, one a line with its role.
    internal static string MessagesText(this Conversation conversation) =>
        string.Join(Environment.NewLine, conversation.Messages.Select(m => $"{m.Role}: {m.TextContent}"));

    internal static void RemoveMessagesBetween(this Conversation conversation, int startInclusive, int endInclusive)
    {
        for (int i = endInclusive; i >= startInclusive; i--) conversation.Messages.RemoveAt(i);
    }

    // The chat choice of the latest result, its function call (if any) attached to its message.
    internal static async Task<ChatChoice> GetChatChoiceAsync(this Conversation conversation)
    {
        await conversation.GetResponseFromChatbotAsync();
        ChatChoice choice = conversation.MostRecentApiResult.Choices[0];
        if (FunctionCallKeeper.Calls.TryRemove(conversation.MostRecentApiResult.Id, out JToken call)) functionCalls.Add(choice.Message, call);
        return choice;
    }

    internal static JToken FunctionCall(this ChatMessage message) => functionCalls.TryGetValue(message, out JToken call) ? call : null;
}

// The HTTP client factory given to OpenAIAPI: keeps the function_call of each reply (by result id),
// which OpenAI 1.11.0 does not read.
internal sealed class FunctionCallKeeper : DelegatingHandler, IHttpClientFactory
{
    internal static readonly ConcurrentDictionary<string, JToken> Calls = new ConcurrentDictionary<string, JToken>();

    internal FunctionCallKeeper() : base(new HttpClientHandler()) { }

    public HttpClient CreateClient(string name) => new HttpClient(this, false);

    protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
    {
        HttpResponseMessage response = await base.SendAsync(request, cancellationToken);
        if (response.Content?.Headers.ContentType?.MediaType == "application/json")
        {
            JToken body = JToken.Parse(await response.Content.ReadAsStringAsync());
            JToken call = body.SelectToken("choices[0].message.function_call");
            if (call != null) Calls[(string)body["id"]] = call;
        }
        return response;
    }
}
