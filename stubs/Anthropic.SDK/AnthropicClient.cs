// Stand-in for Anthropic.SDK (not served): only what ClaudeChatWrapper calls. The completion is
// one HTTP POST of the prompt and sampling parameters; the reply's completion and stop reason come back.
using Anthropic.SDK.Completions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace Anthropic.SDK
{
    public partial class AnthropicClient
    {
        public AnthropicClient(string apiKey) { Completions = new CompletionsEndpoint(apiKey); }

        public CompletionsEndpoint Completions { get; }
    }
}

namespace Anthropic.SDK.Constants
{
    public static partial class AnthropicModels
    {
        public const string Claude_v2 = "claude-2";
    }
}

namespace Anthropic.SDK.Completions
{
    public partial class SamplingParameters
    {
        [JsonProperty("prompt")] public string Prompt { get; set; }
        [JsonProperty("max_tokens_to_sample")] public int MaxTokensToSample { get; set; }
        [JsonProperty("temperature")] public decimal Temperature { get; set; }
        [JsonProperty("stop_sequences")] public string[] StopSequences { get; set; }
        [JsonProperty("stream")] public bool Stream { get; set; }
        [JsonProperty("model")] public string Model { get; set; }
    }

    public partial class CompletionResponse
    {
        [JsonProperty("completion")] public string Completion { get; set; }
        [JsonProperty("stop_reason")] public string StopReason { get; set; }
    }

    public partial class CompletionsEndpoint
    {
        private const string Url = "https://api.anthropic.com/v1/complete";
        private static readonly HttpClient http = new HttpClient();
        private readonly string apiKey;

        internal CompletionsEndpoint(string apiKey) { this.apiKey = apiKey; }

        public async Task<CompletionResponse> GetClaudeCompletionAsync(SamplingParameters parameters)
        {
            HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Post, Url)
            {
                Content = new StringContent(JsonConvert.SerializeObject(parameters), Encoding.UTF8, "application/json")
            };
            request.Headers.Add("x-api-key", apiKey);
            request.Headers.Add("anthropic-version", "2023-06-01");
            HttpResponseMessage response = await http.SendAsync(request);
            string body = await response.Content.ReadAsStringAsync();
            if (!response.IsSuccessStatusCode) throw new HttpRequestException((string)JObject.Parse(body).SelectToken("error.message") ?? body);
            return JsonConvert.DeserializeObject<CompletionResponse>(body);
        }
    }
}
