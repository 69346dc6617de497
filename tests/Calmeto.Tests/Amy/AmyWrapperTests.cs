/*
 * Tests the AI wrapper against a local server whose replies, as the tests expect them, echo the
 * prompt as "You asked: …". The class fixture starts that server on a free port and points
 * ModelMakerOptions.ApiUrlFormat at it. It then writes and scans three component descriptions, so
 * the embedding search has data before any test runs. Dispose stops the server and deletes the
 * folder. Each test builds a new wrapper through AIWrapperFactory and checks replies, cost totals,
 * history edits, component search, function calls and streaming.
 */
using Amy;
using ComponentSuggester;
using ModelMakerEngine;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using Xunit;

namespace Calmeto.Tests.Amy
{
    // Starts the OpenAI stand-in on a free 127.0.0.1 port and scans three component descriptions.
    public sealed class AmyServerFixture : IDisposable
    {
        private readonly OpenAIServer.Server server;
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "amy-components-" + Guid.NewGuid().ToString("N"));

        public AmyServerFixture()
        {
            // Binding to port 0 lets the system choose a free port. The probe is stopped so the
            // server can use that port.
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            server = new OpenAIServer.Server(port);
            ModelMakerOptions.ApiUrlFormat = $"http://127.0.0.1:{port}/{{0}}/{{1}}";
            Directory.CreateDirectory(Folder);
            File.WriteAllText(Path.Combine(Folder, "a.txt"), "Revenue from units sold and the price per unit");
            File.WriteAllText(Path.Combine(Folder, "b.txt"), "Staff costs from the number of staff and the salary of each");
            File.WriteAllText(Path.Combine(Folder, "c.txt"), "Senior debt balance with drawdowns and repayments");
            // Wait blocks until the scan has finished, so FindNearestComponents has all three
            // descriptions to search.
            ComponentEmbeddingManager.ScanComponentsAsync(Folder, "test-key").Wait();
        }

        public void Dispose()
        {
            server.Dispose();
            Directory.Delete(Folder, true);
        }
    }

    public class AmyWrapperTests : IClassFixture<AmyServerFixture>
    {
        /// <summary>
        /// Taking the fixture makes xUnit build it once for the whole class. The tests rely on its
        /// effects, not its members.
        /// </summary>
        public AmyWrapperTests(AmyServerFixture fixture) { }

        private static AmyWrapperBase NewAmy()
        {
            AIWrapperFactory.SetAPIKey(LLMToUse.ClaudeSonnet4_5, "test-key");
            return AIWrapperFactory.AI(AmyType.FromDocument, description => new Project { Description = description });
        }

        [Fact]
        public async Task GetResponse_AnswersFromTheServer_AndEachUpdateAddsTheLatestUsage()
        {
            AmyWrapperBase amy = NewAmy();
            Assert.Equal("You asked: What is [Revenue]?", await amy.GetResponse("What is [Revenue]?", false));
            // CostSoFar stays 0 until UpdateCosts is called.
            Assert.Equal(0, amy.CostSoFar);
            amy.UpdateCosts();
            double once = amy.CostSoFar;
            Assert.True(once > 0);
            amy.UpdateCosts();
            // Each UpdateCosts call adds the latest usage again, so two calls give twice the cost
            // of one. The values are compared to 10 decimal places.
            Assert.Equal(2 * once, amy.CostSoFar, 10);
        }

        [Fact]
        public async Task Rollback_KeepsTheFirstMessages_AndRemoveBetweenDropsBothEnds()
        {
            AmyWrapperBase amy = NewAmy();
            await amy.GetResponse("first", false);
            await amy.GetResponse("second", false);
            // Two exchanges make five messages, one more than the two question–answer pairs.
            Assert.Equal(5, amy.MessageCount);
            // Keeping the first three messages leaves only the first reply.
            amy.RollbackToResponse(3);
            Assert.Equal(new[] { "You asked: first" }, amy.AllResponses());
            // Removing between 1 and 2 leaves a single message, so both ends of the span are
            // removed. The count stays at one after WriteFormulasBasedOnExamples.
            amy.RemoveMessagesBetween(1, 2);
            Assert.Equal(1, amy.MessageCount);
            amy.WriteFormulasBasedOnExamples("Revenue", new List<string> { "Revenue" });
            Assert.Equal(1, amy.MessageCount);
        }

        [Fact]
        public async Task RemoveLastUpload_RemovesTheDocumentAndItsReplyOnce()
        {
            AmyWrapperBase amy = NewAmy();
            await amy.GetResponse("a question", false);
            // Nothing has been uploaded yet, so there is nothing to remove.
            Assert.False(amy.RemoveLastUpload());
            await amy.GetResponse("the uploaded document", true);
            await amy.GetResponse("a later question", false);
            Assert.True(amy.RemoveLastUpload());
            // Seven messages (3 + upload pair + later pair) minus the upload and its reply leaves
            // 5.
            Assert.Equal(5, amy.MessageCount);
            string left = amy.ConversationSoFar();
            Assert.DoesNotContain("the uploaded document", left);
            Assert.Contains("user: a later question", left);
            Assert.Contains("assistant: You asked: a later question", left);
            // Only the latest upload is removed, and only once.
            Assert.False(amy.RemoveLastUpload());
        }

        /// <summary>
        /// With minimum 0 and count 3, all three descriptions come back, nearest first by cosine
        /// similarity. Count 1 keeps only the nearest, and minimum 0.5 keeps only Staff. Each
        /// description is identified by its first word.
        /// </summary>
        [Theory]
        [InlineData("salary of the staff", 0.0, 3, "Staff,Revenue,Senior")]
        [InlineData("salary of the staff", 0.0, 1, "Staff")]
        [InlineData("salary of the staff", 0.5, 3, "Staff")]
        public void FindNearestComponents_OrdersByCosine_AboveTheMinimum_UpToCount(string query, double min, int count, string firstWords)
        {
            List<string> found = ComponentEmbeddingManager.FindNearestComponents(query, min, count);
            Assert.Equal(firstWords, string.Join(",", found.Select(d => d.Split(' ')[0])));
        }

        /// <summary>
        /// Each prompt leads to a function call that the wrapper runs. function_a, given
        /// findCompTodescribe, answers with the nearest component's description; function_b gives
        /// an empty answer.
        /// </summary>
        [Theory]
        [InlineData("call function_a {\"findCompTodescribe\":\"salary of the staff\"}", "Staff costs from the number of staff")]
        [InlineData("call function_b {}", "")]
        public async Task FunctionCall_RunsTheNamedFunction(string ask, string expected)
        {
            string answer = await NewAmy().GetResponse(ask, false);
            // This checks emptiness in both directions, because Contains with "" always passes.
            Assert.Equal(expected == "", answer == "");
            Assert.Contains(expected, answer);
        }

        [Fact]
        public async Task FunctionCall_ToAnUnknownFunction_Throws()
        {
            // A function name the wrapper does not know makes GetResponse throw
            // NotImplementedException.
            await Assert.ThrowsAsync<NotImplementedException>(() => NewAmy().GetResponse("call nothing {}", false));
        }

        [Fact]
        public void InitialAmyGreeting_IsTheGreetingOfTheType()
        {
            AIWrapperFactory.SetAPIKey(LLMToUse.ClaudeSonnet4_5, "test-key");
            Assert.Equal("I'm here today to review the current Calmeto model.", AIWrapperFactory.AI(AmyType.ReviewModel, d => new Project()).InitialAmyGreeting);
        }

        [Fact]
        public void GetResponseAsync_StreamsTheAnswerInPieces_AndKeepsItWhole()
        {
            AmyWrapperBase amy = NewAmy();
            List<string> pieces = new List<string>();
            amy.NewCompletionText += (sender, e) => pieces.Add(e.Text);
            const string ask = "please write [Revenue] = [Units sold] * [Price per unit] and [Costs] = [Staff costs] + [Rent] for me";
            // The call is not awaited. The checks right after it expect every NewCompletionText
            // piece to have arrived already.
            amy.GetResponseAsync(ask);
            // The long reply arrives in more than one piece. Joined, the pieces equal the whole
            // reply, which PreviousResponse also returns.
            Assert.True(pieces.Count > 1);
            Assert.Equal("You asked: " + ask, string.Concat(pieces));
            Assert.Equal("You asked: " + ask, amy.PreviousResponse());
        }
    }
}
