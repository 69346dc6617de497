// Example of Amy: a wrapper made by AIWrapperFactory chats with the OpenAI stand-in server
// (stubs/OpenAIServer), which computes each reply from what it is asked. Argument: the server's
// address format (default http://127.0.0.1:5005/{0}/{1}).
using Amy;
using ComponentSuggester;
using ModelMakerEngine;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

internal static class Program
{
    /// <summary>
    /// Both LoadComponent and ScanComponentsAsync read this folder beside the executable, so it
    /// must exist there with its .txt descriptions and .model files.
    /// </summary>
    private static readonly string folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "components");

    private static async Task Main(string[] args)
    {
        // A command-line argument wins, then any format already set in the options, then the local
        // default; with no arguments FirstOrDefault gives null and the chain falls through.
        ModelMakerOptions.ApiUrlFormat = args.FirstOrDefault() ?? ModelMakerOptions.ApiUrlFormat ?? "http://127.0.0.1:5005/{0}/{1}";
        const string key = "example-key";
        Console.WriteLine("Server: " + ModelMakerOptions.ApiUrlFormat);

        AIWrapperFactory.SetAPIKey(LLMToUse.Gpt4o, key);
        // If the factory rejects this model and type with NotSupportedException, the message is
        // printed and the run goes on to the next model.
        try { AIWrapperFactory.AI(AmyType.FromDocument, LoadComponent); }
        catch (NotSupportedException ex) { Show("Gpt4o", ex.Message); }

        // Scanning runs once with the same key before the Claude wrapper is made, and the count
        // printed next shows how many components were read.
        await ComponentEmbeddingManager.ScanComponentsAsync(folder, key);
        Show("Components scanned", ComponentEmbeddingManager.ComponentsScanned.ToString());

        AIWrapperFactory.SetAPIKey(LLMToUse.ClaudeSonnet4_5, key);
        // LoadComponent is handed over as the way to turn a component description into a project.
        AmyWrapperBase amy = AIWrapperFactory.AI(AmyType.FromDocument, LoadComponent);
        Show("Wrapper", amy.GetType().Name + ", messages: " + amy.MessageCount);

        Show("GetResponse", await amy.GetResponse("Revenue is units sold times price: [Revenue] = [Units sold] * [Price]", false));
        // UpdateCosts runs before each read of CostSoFar, and "0.00000" prints the total to five
        // decimals.
        amy.UpdateCosts();
        Show("CostSoFar after one answer", amy.CostSoFar.ToString("0.00000"));
        // plan.txt must sit beside the executable, or ReadAllText throws before the document
        // request is sent.
        string plan = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "plan.txt"));
        Show("GetResponse for a document", await amy.GetResponse(plan, true));
        amy.UpdateCosts();
        Show("CostSoFar after two answers", amy.CostSoFar.ToString("0.00000"));

        Console.WriteLine("== GetResponseAsync (streamed; each NewCompletionText):");
        // The handler is attached before the streamed call so every piece of completion text is
        // printed as it arrives.
        amy.NewCompletionText += (sender, e) => Console.WriteLine("   [" + e.Text + "]");
        amy.GetResponseAsync("Please list the staff cost formulas: [Staff costs] = [Staff] * [Salary] and [Salary] = 2100 {EUR}");

        amy.UpdateCosts();
        Show("After the stream: PreviousResponse, CostSoFar", amy.PreviousResponse() + Environment.NewLine + amy.CostSoFar.ToString("0.00000"));
        Show("ListOfFormulas", amy.ListOfFormulas());
        Show("FewShotComponents", amy.FewShotComponents("staff salary costs per person", 0.2, 2));
        Show("GetRelevantSummary", amy.GetRelevantSummary("Revenue"));
        Show("WriteOneFormulaOrAssumptionFor", amy.WriteOneFormulaOrAssumptionFor("[Units sold] = 2000\n[Price] = 3.2", "Revenue"));
        // The count is taken just before the call so the line after it can show the change in
        // messages.
        int before = amy.MessageCount;
        Show("WriteFormulasBasedOnExamples", amy.WriteFormulasBasedOnExamples("Staff costs", new List<string> { "Staff costs", "Number of staff" }));
        Show("Messages before and after (rolled back)", before + " -> " + amy.MessageCount);

        Show("Function call (getSimilarFormulas)", await amy.GetResponse("call function_a {\"findCompTodescribe\":\"the price and units sold give the revenue\"}", false));
        amy.RollbackToResponse(5);
        Show("RollbackToResponse(5)", "messages: " + amy.MessageCount);
        // Each removal prints the message count after it, so the effect on the conversation can be
        // seen.
        Show("RemoveLastUpload", amy.RemoveLastUpload() + ", messages: " + amy.MessageCount);
        // A second call shows the result once the last upload has already been removed.
        Show("RemoveLastUpload again", amy.RemoveLastUpload().ToString());
        Show("ConversationSoFar", amy.ConversationSoFar());
        amy.RemoveMessagesBetween(1, 2);
        Show("RemoveMessagesBetween(1, 2)", "messages: " + amy.MessageCount);
        Show("AllResponses", string.Join(Environment.NewLine, amy.AllResponses()));
    }

    private static void Show(string what, string result) => Console.WriteLine("== " + what + ":" + Environment.NewLine + result);

    // A component's model: the lines "Name = formula" of the .model file beside its description.
    private static IProject LoadComponent(string description)
    {
        // Only a file whose whole trimmed text equals the description matches, and the first match
        // in directory order is taken; with no match the callback returns null.
        string file = Directory.GetFiles(folder, "*.txt").FirstOrDefault(f => File.ReadAllText(f).Trim() == description);
        if (file == null) return null;
        Project project = new Project { Description = description };
        // The .model file must sit beside the matching .txt file or ReadAllLines throws, and lines
        // without '=' are skipped.
        foreach (string line in File.ReadAllLines(Path.ChangeExtension(file, ".model")).Where(l => l.Contains("=")))
        {
            IEquationNode node = project.AddNewVariable();
            // Splitting at the first '=' turns "[Revenue] = [Units] * [Price]" into the name
            // "[Revenue]" and the equation "[Units] * [Price]".
            node.Name = line.Substring(0, line.IndexOf('=')).Trim();
            node.EquationLocal = line.Substring(line.IndexOf('=') + 1).Trim();
        }
        return project;
    }
}
