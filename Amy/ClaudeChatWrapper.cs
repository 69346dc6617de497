/*
 * Keeps a chat as a list of role-tagged messages and sends it as one flat prompt of Human and
 * Assistant turns. Each GetResponse appends the user text and an empty assistant message, renders
 * the whole list with ToPromptText, and fills that empty message with the completion. The list
 * therefore always holds the full history that is sent again on every call.
 */
using Amy;
using Anthropic.SDK;
using Anthropic.SDK.Completions;
using Anthropic.SDK.Constants;
using OpenAI_API.Chat;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;

internal abstract class ClaudeChatWrapper : AmyWrapperBase
{
    /// <summary>
    /// The Human salutation is also the stop sequence, so a completion ends where the model would
    /// begin a new human turn.
    /// </summary>
    private const string HumanSalutation = "\n\nHuman:";
    private const string AssistantSalutation = "\n\nAssistant:";
    private string lastResponseCode;
    private AnthropicClient client;
    private SamplingParameters parameters;
    /// <summary>
    /// Starts with the system prompt as its first message; every later message is appended, and
    /// none is removed here.
    /// </summary>
    private List<ChatMessage> Messages = new List<ChatMessage>();

    internal ClaudeChatWrapper(string apiKey, AmyType type) : base(apiKey, type)
    {
        this.client = new AnthropicClient(apiKey);
        this.Messages.Add(new ChatMessage(ChatMessageRole.System, this.amySystemPrompt()));

        // These settings are reused for every request; only Prompt is replaced before each call.
        this.parameters = new SamplingParameters()
        {
            MaxTokensToSample = 100000,
            Temperature = 0.1m,
            StopSequences = new[] { HumanSalutation },
            Stream = false,
            Model = AnthropicModels.Claude_v2,
        };
    }

    protected override double costPerInputToken
    {
        get { return 0.0; }
    }

    protected override double costPerOutputToken => 0.0;

    public override string LastResponseCode { get { return lastResponseCode; } protected set { lastResponseCode = value; } }

    public override void AppendResponse(string response)
    {
        this.Messages.Add(new ChatMessage(ChatMessageRole.Assistant, response));
    }

    public override void AppendUserInput(string userInput, bool isDoc)
    {
        ChatMessage chatMessage = new ChatMessage(ChatMessageRole.User, userInput);
        this.Messages.Add(chatMessage);
        if (isDoc)
        {
            this._lastDocumentUploadedText = userInput;
        }
    }

    public override string ConversationSoFar()
    {
        return ToPromptText(this.Messages);
    }

    public override async Task<string> GetResponse(string userInput, bool isDoc)
    {
        this.AppendUserInput(userInput, isDoc);
        // The empty assistant message makes the rendered prompt end with the Assistant salutation,
        // so the model continues as the assistant; AppendToLastAssistantResponse later fills this
        // same message.
        this.AppendResponse(""); // for prompting the assistant
        this.parameters.Prompt = ToPromptText(this.Messages);
        CompletionResponse completion = await this.client.Completions.GetClaudeCompletionAsync(this.parameters);
        string completionText = completion.Completion;
        // The completion's stop reason, such as hitting the stop sequence, becomes the response
        // code.
        this.LastResponseCode = completion.StopReason;

        this.AppendToLastAssistantResponse(completionText);
        return completionText;
    }

    private void AppendToLastAssistantResponse(string response)
    {
        // Requires the last message to be an assistant message, which GetResponse guarantees by
        // appending the empty one just before the call.
        ChatMessage message = this.Messages.Last();
        if (message.Role == ChatMessageRole.Assistant)
        {
            message.Content += response;
        }
        else
        {
            throw new InvalidOperationException("The previous message is not an assistant response. Its role is " + message.Role);
        }
    }

    /// <summary>
    /// Roles are compared by their string forms. For [System S, User Q, Assistant ""] the text is
    /// the Human salutation with S, then Q on its own line with no new salutation, then the
    /// Assistant salutation with empty content. A user message joins the preceding human turn
    /// unless an assistant reply came right before it.
    /// </summary>
    private static string ToPromptText(List<ChatMessage> messages)
    {
        StringBuilder sb = new StringBuilder();
        for (int i = 0; i < messages.Count; i++)
        {
            ChatMessage message = messages[i];
            string role = message.Role.ToString();
            if (role == ChatMessageRole.System.ToString())
            {
                sb.Append($"{HumanSalutation} ");
                sb.AppendLine(message.Content);
            }
            else if (role == ChatMessageRole.User.ToString())
            {
                // After a reply the user's text opens a new human turn.
                if (i > 0 && messages[i - 1].Role == ChatMessageRole.Assistant)
                    sb.Append($"{HumanSalutation} ");
                sb.AppendLine(message.Content);
            }
            else if (role == ChatMessageRole.Assistant.ToString())
            {
                sb.Append($"{AssistantSalutation} ");
                sb.AppendLine(message.Content);
            }
            else
            {
                // Any role other than system, user or assistant stops the rendering with an
                // exception.
                throw new InvalidOperationException("The last message has an unsupported role: " + message.Role);
            }
        }
        return sb.ToString();
    }

    public override List<string> AllResponses()
    {
        return this.Messages
            .Where(m => m.Role == ChatMessageRole.Assistant)
            .Select(m => m.Content)
            .ToList();
    }


    public override void UpdateCosts()
    {
    }

    /// <summary>
    /// The text of the latest assistant message, or an empty string when the chat has none yet.
    /// </summary>
    public override string PreviousResponse()
    {
        IEnumerable<ChatMessage> assistantMessages = from message in this.Messages
                                                     where message.Role == ChatMessageRole.Assistant
                                                     select message;
        if (assistantMessages.Any())
            return assistantMessages.Last().TextContent;
        return string.Empty;
    }
}
