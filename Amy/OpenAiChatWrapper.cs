/*
 * Drives an OpenAI_API conversation for the assistant. GetResponse sends user text; when the reply
 * is a getSimilarFormulas function call, it looks up similar components through
 * ComponentEmbeddingManager, formats them with the static projectFactory, and sends that text back
 * through GetResponse. The blocking helpers wait up to maxAITimeout for such a task and return
 * fallback text when it has not finished. WriteFormulasBasedOnExamples rolls the conversation back
 * to its starting message count after its exchanges. projectFactory is static, so the last
 * constructed wrapper's factory serves every instance.
 */
using Amy;
using ComponentSuggester;
using ModelMakerEngine;
using Newtonsoft.Json;
using OpenAI_API;
using OpenAI_API.Chat;
using OpenAI_API.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;

internal sealed class OpenAiChatWrapper : AmyWrapperBase
{
    private OpenAIAPI openAIAPI;
    private Conversation conversation;
    /// <summary>
    /// Shared by all instances and replaced by each constructor.
    /// </summary>
    protected static Func<string, IProject> projectFactory;
    /// <summary>
    /// The field initializer runs before the constructor body, so the conversation is created with
    /// this 0.0 temperature.
    /// </summary>
    protected double temperature = 0.0;

    internal OpenAiChatWrapper(string apiKey, AmyType type, Func<string, IProject> loadComponent)
        : base(apiKey, type)
    {
        openAIAPI = GetOpenAIAPI(apiKey);
        // MaxTokens matches MaxResponseTokens (4000).
        this.conversation = this.openAIAPI.Chat.CreateConversation(
            new ChatRequest()
            {
                Model = Model.ChatGPTTurbo,
                Temperature = this.temperature,
                MaxTokens = 4000
            }
            );
        projectFactory = loadComponent;
        // The system prompt is the conversation's first message, so message counts and rollback
        // indexes include it.
        this.conversation.AppendSystemMessage(this.amySystemPrompt());

        this._inputTokensSoFar = 0;
        this._outputTokensSoFar = 0;
    }

    protected override double costPerInputToken
    {
        get { return 0.00001; }
    }

    protected override double costPerOutputToken
    {
        get { return 0.00001; }
    }

    public override string ConversationSoFar()
    {
        return this.conversation.MessagesText();
    }

    public override void AppendUserInput(string userInput, bool isDoc)
    {
        ChatMessage chatMessage = new ChatMessage(ChatMessageRole.User, userInput);
        this.conversation.AppendMessage(chatMessage);
        if (isDoc)
        {
            this._lastDocumentUploadedText = userInput;
        }
    }

    public override void AppendResponse(string response)
    {
        // Adds an assistant message locally without calling the API.
        this.conversation.AppendExampleChatbotOutput(response);
    }


    #region Private Methods

    public override async Task<string> GetResponse(string userInput, bool isDoc)
    {
        this.AppendUserInput(userInput, isDoc);
        // GetChatChoiceAsync also attaches any function_call, kept by FunctionCallKeeper for this
        // result, to the choice's message.
        ChatChoice choice = await this.conversation.GetChatChoiceAsync();
        string responseResult = "";

        switch (choice.FinishReason)
        {
            case "function_call":
                // The JSON of the attached function call is turned into a ToolCall whose NameEnum
                // selects the handler.
                ToolCall fc = JsonConvert.DeserializeObject<ToolCall>(choice.Message.FunctionCall().ToString());
                switch (fc.NameEnum)
                {
                    case FunctionKind.unknownFunction:
                        throw new NotImplementedException("This should not be reachable. There less than 100% probability that this will be hit");

                    case FunctionKind.getSimilarFormulas:
                        // Threshold 0 and 3 examples: up to three components with non-negative
                        // similarity are offered.
                        responseResult = this.getSimilarFormulasCode(fc, 0, 3);
                        break;

                    default:
                        // A known function without a handler, such as FunctionB, gives an empty
                        // response.
                        responseResult = "";
                        break;
                }
                break;

            case "stop":
                // A normal finish returns the choice's string form.
                responseResult = choice.ToString();
                break;

            default:
                // Any other finish reason, for example a length cut-off, throws with the reason as
                // the message.
                throw new AmyException(choice.FinishReason);
        }
        return responseResult;
    }

    private string el3fewShotCodes(string user_input, double threshold, int numberOfExamples)
    {
        // The instruction is added as an assistant message, so it precedes the user turn built
        // from the similar components.
        this.conversation.AppendExampleChatbotOutput("Find the answer for my question using the following similar EL3 model excerpts from similar models:");
        // This nested GetResponse can itself end in another function call and recurse.
        Task<string> task = this.GetResponse(FewShotComponents(user_input, threshold, numberOfExamples), false);
        // If the task faults, Wait rethrows its error as an AggregateException; if the timeout
        // passes, the fallback text is returned instead.
        task.Wait(maxAITimeout);
        if (task.IsCompleted)
        {
            return task.Result;
        }
        else
        {
            return "No Response";
        }
    }

    private string getSimilarFormulasCode(ToolCall fc, double threshold, int numberOfExamples)
    {
        // The function's arguments must include findCompTodescribe; otherwise that text is
        // returned as the response.
        Dictionary<string, string> arg = fc.ParseArguments();
        if (arg.ContainsKey("findCompTodescribe"))
        {
            return this.el3fewShotCodes(arg["findCompTodescribe"], threshold, numberOfExamples);
        }
        else
        {
            return "argument not found";
        }
    }

    #endregion Private Methods

    #region IAmy Methods

    public override string FewShotComponents(string description, double threshold, int numOfRetrievals)
    {
        // Gives an empty string when no scan has completed or nothing reaches the threshold.
        if (ComponentEmbeddingManager.ComponentsScanned)
        {
            List<string> similarCompDescriptions = ComponentEmbeddingManager.FindNearestComponents(description, threshold, numOfRetrievals);
            if (similarCompDescriptions.Any())
            {
                StringBuilder similarFunctionsSB = new StringBuilder();
                // The header states numOfRetrievals even when fewer matches were found.
                similarFunctionsSB.AppendLine($"Below are the top-{numOfRetrievals} similar components to your query. The following are the descriptions of the requested M block, and their corresponding DRATAREX:");
                for (int i = 0; i < similarCompDescriptions.Count; i++)
                {
                    // The description text is the key passed to the factory. A null result is
                    // skipped, but numbering keeps i + 1: with the second missing, the blocks are
                    // #1 and #3.
                    IProject component = projectFactory(similarCompDescriptions[i]);
                    if (component != null)
                    {
                        similarFunctionsSB.Append($"The description of the requested Model Block #{(i + 1)} in the query is: ");
                        similarFunctionsSB.AppendLine(component.Description + "\n");
                        similarFunctionsSB.AppendLine("DRATAREX of this Model Block is");
                        similarFunctionsSB.AppendLine(EquationNodes(component.EquationNodes()));
                    }
                }
                similarFunctionsSB.AppendLine("Please use this information in answering the query.");
                return similarFunctionsSB.ToString();
            }
            else
            {
                return "";
            }
        }
        else
        {
            return "";
        }
    }

    /// <summary>
    /// Lists, one line each, only the nodes that are neither inputs nor placeholders, with their
    /// name and DRATAREX text.
    /// </summary>
    static string EquationNodes(IEnumerable<IEquationNode> eqNodes)
    {
        StringBuilder sb = new StringBuilder();
        foreach (var node in eqNodes)
        {
            if (!node.IsInput)
            {
                if (!node.IsPlaceholder)
                {
                    sb.AppendLine($"  Equation Node {node.Name}. Dratarex: {node.EquationDRATAREXInternal}");
                }
            }
        }
        return sb.ToString();
    }

    public override void GetResponseAsync(string userInput)
    {
        // Bypasses AppendUserInput, so a streamed input is never recorded as an uploaded document.
        this.conversation.AppendUserInput(userInput);
        // Blocks until streaming ends; each chunk is passed on through AppendStreamedText.
        this.conversation.StreamResponseFromChatbotAsync(AppendStreamedText).Wait();
        this.AppendCompletionText(string.Empty, true);
    }

    public override string ListOfFormulas()
    {
        StringBuilder allResponsesText = new StringBuilder();
        List<string> allAssistantResponses = AllResponses();
        for (int i = 0; i < allAssistantResponses.Count; i++)
        {
            allResponsesText.AppendLine(allAssistantResponses[i].ToString());
        }
        // A separate conversation, so summarizing leaves the main history untouched.
        Conversation tempConvo = this.openAIAPI.Chat.CreateConversation(
            new ChatRequest()
            {
                Model = Model.ChatGPTTurbo,
                Temperature = 0.1,
                MaxTokens = this.MaxResponseTokens
            });
        tempConvo.AppendSystemMessage(sys_SummarizeAFormulaList);
        tempConvo.AppendUserInput($"Here is the model's answers:{allResponsesText}");
        // Only the latest reply of the temporary conversation is used; its string form is
        // returned.
        Task<ChatChoice> task = tempConvo.GetChatChoiceAsync();
        task.Wait(maxAITimeout);
        if (task.IsCompleted)
            return $"{task.Result}";
        else
            return "No response";
    }

    public override void UpdateCosts()
    {
        // Adds the usage of the most recent result only, so call it once after each new response
        // to avoid counting it twice.
        ChatUsage usage = this.conversation.MostRecentApiResult.Usage;
        this._inputTokensSoFar += usage.PromptTokens;
        this._outputTokensSoFar += usage.CompletionTokens;
    }

    public override string PreviousResponse()
    {
        IEnumerable<ChatMessage> assistantMessages = from message in this.conversation.Messages
                                                     where message.Role == ChatMessageRole.Assistant
                                                     select message;
        if (assistantMessages.Any())
            return assistantMessages.Last().TextContent;
        return string.Empty;
    }

    public override bool RemoveLastUpload()
    {
        // Searches from the newest message for the user message that matches the last document
        // text.
        for (int i = this.conversation.Messages.Count - 1; i >= 0; i--)
        {
            ChatMessage chatMessage = this.conversation.Messages[i];
            if (chatMessage.Role == ChatMessageRole.User)
            {
                // Note:
                // This check is a bit crude when there are multiple uploads with the same content
                // but it provides a way to track what has been uploaded.
                if (chatMessage.TextContent == this._lastDocumentUploadedText)
                {
                    // The document message and the message after it, usually its reply, are
                    // removed; clearing the tracked text makes a repeat call return false until
                    // another document is appended.
                    this.conversation.Messages.RemoveAt(i);
                    if (i < this.conversation.Messages.Count)
                    {
                        this.conversation.Messages.RemoveAt(i);
                    }
                    this._lastDocumentUploadedText = string.Empty;
                    return true;
                }
            }
        }
        return false;
    }

    public override void RollbackToResponse(int responseNumber)
    {
        // The number counts messages kept, system message included: 3 keeps the system message,
        // the first user input and its reply.
        this.conversation.RollBackToLineNumber(responseNumber);
    }

    public override List<string> AllResponses()
    {
        return this.conversation
            .Messages
            .Where(m => m.Role == ChatMessageRole.Assistant)
            .Select(m => m.Content)
            .ToList();
    }
    #endregion IAmy Methods

    internal static OpenAIAPI GetOpenAIAPI(string apiKey)
    {
        // Source: https://stackoverflow.com/a/70096772
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
        // FunctionCallKeeper as the HTTP client factory is what makes function calls readable
        // through GetChatChoiceAsync.
        OpenAIAPI api = new OpenAIAPI(new APIAuthentication(apiKey)) { HttpClientFactory = new FunctionCallKeeper() };
        // A configured URL format replaces the library's own; otherwise the default stays.
        api.ApiUrlFormat = ModelMakerOptions.ApiUrlFormat ?? api.ApiUrlFormat;
        return api;
    }

    public override string WriteFormulasBasedOnExamples(string description, List<string> responsesAndContext)
    {
        if (this.conversation == null || string.IsNullOrEmpty(description))
        {
            return string.Empty;
        }

        // The count before any exchange is recorded so everything added below can be dropped
        // afterwards.
        int messageNumber = this.conversation.Messages.Count;
        // The summary, not the description, becomes the query for the similar-component search.
        string question = this.GetRelevantSummary(description);
        this.conversation.AppendUserInput(
            PreWrittenPrompts.queryPrompt_fewShotExamples + description +
            @". My model includes the following equation nodes, and I want to write formulas for the equations or assumptions corresponding to them. " +
            description + " Here's the list:\n" + string.Join("\n", responsesAndContext)
        );
        string previousQuestionResponse = this.FewShotExamples(question);
        // Removes the summary exchange, the appended list and the few-shot exchange, leaving the
        // conversation as it was before the call.
        this.conversation.RollBackToLineNumber(messageNumber);
        return previousQuestionResponse;
    }

    public override string FewShotExamples(string responseContext)
    {
        return this.el3fewShotCodes(responseContext, 0, 3);
    }


    public override string GetRelevantSummary(string description)
    {
        string question = "Give a short summary of the model if you know it from a reasonably sized window of the previous conversation. " +
            "Include the name of model, listed activities, and other relevant observations in your summary. " +
            "The following is the description of the component for which I wanted to  write DRATAREX:\n " +
            "____" + description +
            "\n____";
        // The description is set between lines of underscores so the model can tell it apart from
        // the instructions.
        Task<string> task = this.GetResponse(question, false);
        task.Wait(maxAITimeout);
        if (task.IsCompleted)
        {
            return task.Result;
        }
        else
        {
            return "No response";
        }
    }

    public override void RemoveMessagesBetween(int startInclusive, int endInclusive)
    {
        this.conversation.RemoveMessagesBetween(startInclusive, endInclusive);
    }

    public override string WriteOneFormulaOrAssumptionFor(string whatElseisInDRATAREX, string nodeToBeWrittenFormulaFor)
    {
        // Sent as a normal user turn, so both the question and its answer stay in the
        // conversation.
        Task<string> task = this.GetResponse(
            "Ignore all the previous examples. Consider I am at a point where other equations are written in this order:\n" +
            nodeToBeWrittenFormulaFor +
            " is the left hand side of the next DRATAREX but I didnt see examples of DRATAREX to see how to write DRATAREX in EL3.\n" +
            "I want to write this DRATAREX based on the experience in the model so far.\n" +
            "Here are the other equation in the same order in the file so that you can write DRATAREX based on the following equations:\n____" + whatElseisInDRATAREX +
            "\n____\n please just write the formula for " +
            nodeToBeWrittenFormulaFor +
            " and nothing else for me.",
            false);
        task.Wait(maxAITimeout);
        if (task.IsCompleted)
        {
            return task.Result;
        }
        else
        {
            // The fallback text names the node so the caller can tell which formula is missing.
            return "running custom instruction failed to write formula for: " + nodeToBeWrittenFormulaFor;
        }
    }

    #region AmyWrapperBase Members

    /// <summary>
    /// Reports the id of the latest API result; setting it throws, so only the getter may be used
    /// for this wrapper.
    /// </summary>
    public override string LastResponseCode { get { return this.conversation.MostRecentApiResult.Id; } protected set { throw new InvalidOperationException(); } }

    public override int MaxResponseTokens
    {
        get
        {
            return 4000;
        }
    }

    public override int MessageCount
    {
        get
        {
            // Includes the system message and any example outputs, as well as user and assistant
            // messages.
            return this.conversation.Messages.Count;
        }
    }

    #region few shot examples set 1
    public override string CalmetoGetBasicTimeSettings
    {
        get
        {
            return "S_REFERENCE_TIME = 0.0\nT_SIMULATION_START = 0.0;\nT_SIMULATION_END = 35.0;\nT_REPORT_START = 0.0;\nDT_MACROMETIME = 1.0;\nDT_MAXIMUM = 1/256;\nDT_MINIMUM = 0;\n";
        }
    }

    public override string GetSensibleValuesFor
    {
        get { return "What do you think might be resonable values for the following from my previous questions?"; }
    }

    public override string DealWithUnusedBefore
    {
        get
        {
            // A prompt built as two joined literals; it asks the model to rate each example-based
            // DRATAREX as option A, B or C.
            return string.Concat(
                  "Instead of only citing a reference from the above example codes please point it out what you used them in writing the above DRATAREX did not get it from... It has to be resonable and I am free to change it. Is it possible that how they look is not what they should exactly be like? how likely is that? is it possible that they might be used as they are? how likely is that? Please do both of those approaches. For each ",
                  "DRATAREX that is written based on one of the examples, indicate whether it can merely be an example and a custom one might work better or being an example is fine as well. You have three options: A: Merely an example B: Both are possible, C: example is good enough."
              );
        }
    }

    public override string DealWithUnusedAfter
    {
        get
        {
            return "Please write your answer in two separate messages. First start with Part I of your answer where you suggest the likelihood of each of the above examples of being examples vs being common deciednt acts, and making decisions that are justified based on data and theory. Then write your second part that is a summary of Part I in 2 or 3 sentences, indicating the likelihood of being examples or decicive decitions and the percentage of being each of these two in a numeric format for each of the above reference card codes.";
        }
    }
    #endregion
    #endregion

    /// <summary>
    /// Passed as the streaming callback and called once per received chunk.
    /// </summary>
    private void AppendStreamedText(string text)
    {
        this.AppendCompletionText(text);
    }
}
