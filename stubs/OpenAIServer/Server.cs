// Stand-in for the OpenAI API: chat completions (streamed and not) and embeddings on 127.0.0.1,
// each answer computed from the request. The reply restates the last user message; a user message
// "call <function> <json arguments>" is answered with a function_call; usage counts the tokens
// (words and signs) of the messages and of the reply; an embedding counts the words of the text
// in 256 hashed buckets, scaled to length 1.
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace OpenAIServer
{
    public sealed partial class Server : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();

        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 5005;
            using (Server server = new Server(port))
            {
                Console.WriteLine($"OpenAI stand-in on http://127.0.0.1:{port}/ (ApiUrlFormat http://127.0.0.1:{port}/{{0}}/{{1}}); Ctrl+C stops it.");
                Thread.Sleep(Timeout.Infinite);
            }
        }

        public Server(int port)
        {
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Start();
            new Thread(Listen) { IsBackground = true }.Start();
        }

        public void Dispose() => listener.Close();

        private void Listen()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try { context = listener.GetContext(); } catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Answer(context));
            }
        }

        private void Answer(HttpListenerContext context)
        {
            HttpListenerResponse response = context.Response;
            try
            {
                string path = context.Request.Url.AbsolutePath.TrimEnd('/');
                // No API key or Authorization header is checked here; the OpenAI API answers 401
                // to a request without a valid key.
                JObject request = JObject.Parse(new StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd());
                if (path.EndsWith("/chat/completions")) Chat(request, response);
                else if (path.EndsWith("/embeddings")) Send(response, 200, Embeddings(request));
                else Send(response, 404, Error("No such endpoint: " + path));
            }
            catch (Exception ex)
            {
                try { Send(response, 400, Error(ex.Message)); } catch (Exception) { }
            }
        }

        private static void Chat(JObject request, HttpListenerResponse response)
        {
            JArray messages = (JArray)request["messages"];
            string model = (string)request["model"];
            string id = "chatcmpl-" + Guid.NewGuid().ToString("N");
            string asked = messages.LastOrDefault(m => (string)m["role"] == "user") is JToken user ? Text(user["content"]) : "";
            int promptTokens = messages.Sum(m => Tokens(Text(m["content"])).Length);

            Match call = Regex.Match(asked.Trim(), @"^call\s+(\w+)\s*(\{.*\})$", RegexOptions.Singleline);
            if (call.Success)
            {
                JObject functionCall = new JObject { ["name"] = call.Groups[1].Value, ["arguments"] = call.Groups[2].Value };
                // No "content": OpenAI 1.11.0 cannot read a null one.
                JObject message = new JObject { ["role"] = "assistant", ["function_call"] = functionCall };
                Send(response, 200, Result(id, model, message, "function_call", promptTokens, Tokens(functionCall.ToString()).Length));
                return;
            }

            string[] words = ("You asked: " + asked).Split(' ');
            int maxTokens = (int?)request["max_tokens"] ?? int.MaxValue;
            string reply = "";
            int replyTokens = 0;
            foreach (string word in words)
            {
                int count = Tokens(word).Length;
                if (replyTokens + count > maxTokens) break;
                reply += (reply.Length > 0 ? " " : "") + word;
                replyTokens += count;
            }
            string finish = replyTokens < Tokens(string.Join(" ", words)).Length ? "length" : "stop";

            if ((bool?)request["stream"] != true)
            {
                Send(response, 200, Result(id, model, new JObject { ["role"] = "assistant", ["content"] = reply }, finish, promptTokens, replyTokens));
                return;
            }
            response.ContentType = "text/event-stream";
            using (StreamWriter writer = new StreamWriter(response.OutputStream, new UTF8Encoding(false)))
            {
                // Word by word, then the finish reason. Each delta names its role: OpenAI 1.11.0 reads a
                // delta without one as the user's.
                string[] pieces = Regex.Split(reply, @"(?<= )");
                for (int i = 0; i <= pieces.Length; i++)
                {
                    JObject delta = new JObject { ["role"] = "assistant" };
                    if (i < pieces.Length) delta["content"] = pieces[i];
                    JObject chunk = new JObject
                    {
                        ["id"] = id, ["object"] = "chat.completion.chunk", ["created"] = Now(), ["model"] = model,
                        ["choices"] = new JArray(new JObject { ["index"] = 0, ["delta"] = delta, ["finish_reason"] = i == pieces.Length ? finish : null })
                    };
                    // Usage rides on the finish chunk even when not asked for; OpenAI streams
                    // usage only when stream_options.include_usage is set, and then in an extra
                    // chunk with empty choices.
                    if (i == pieces.Length) chunk["usage"] = Usage(promptTokens, replyTokens);
                    writer.Write("data: " + chunk.ToString(Formatting.None) + "\n\n");
                    writer.Flush();
                }
                writer.Write("data: [DONE]\n\n");
            }
            response.Close();
        }

        private static JObject Result(string id, string model, JObject message, string finish, int promptTokens, int completionTokens) => new JObject
        {
            ["id"] = id, ["object"] = "chat.completion", ["created"] = Now(), ["model"] = model,
            ["choices"] = new JArray(new JObject { ["index"] = 0, ["message"] = message, ["finish_reason"] = finish }),
            ["usage"] = Usage(promptTokens, completionTokens)
        };

        private static JObject Usage(int promptTokens, int completionTokens) =>
            new JObject { ["prompt_tokens"] = promptTokens, ["completion_tokens"] = completionTokens, ["total_tokens"] = promptTokens + completionTokens };

        private static JObject Embeddings(JObject request)
        {
            JToken input = request["input"];
            string[] texts = input is JArray list ? list.Select(t => (string)t).ToArray() : new[] { (string)input };
            JArray data = new JArray(texts.Select((t, i) => new JObject { ["object"] = "embedding", ["index"] = i, ["embedding"] = new JArray(Embed(t)) }));
            int tokens = texts.Sum(t => Tokens(t).Length);
            return new JObject { ["object"] = "list", ["data"] = data, ["model"] = request["model"], ["usage"] = new JObject { ["prompt_tokens"] = tokens, ["total_tokens"] = tokens } };
        }

        // The words of the text counted in hashed buckets, scaled to length 1.
        public static float[] Embed(string text)
        {
            // Always 256 numbers here, whatever the model; OpenAI's embedding models return longer
            // vectors, such as 1536 for text-embedding-ada-002.
            float[] v = new float[256];
            foreach (Match word in Regex.Matches(text.ToLowerInvariant(), @"\w+"))
            {
                uint hash = 2166136261;
                foreach (char c in word.Value) hash = (hash ^ c) * 16777619;
                v[hash % 256] += 1;
            }
            double length = Math.Sqrt(v.Sum(x => x * x));
            return length == 0 ? v : v.Select(x => (float)(x / length)).ToArray();
        }

        /// <summary>
        /// Counts words and single signs, so "Hello, world!" gives 4 here; OpenAI counts tokens
        /// with its byte-pair tokenizer, so usage numbers differ from its own.
        /// </summary>
        private static string[] Tokens(string text) => Regex.Matches(text ?? "", @"\w+|[^\w\s]").Cast<Match>().Select(m => m.Value).ToArray();

        // Message content is a string, or a list of parts of which the text parts count.
        private static string Text(JToken content) => content is JArray parts
            ? string.Join("\n", parts.Where(p => (string)p["type"] == "text").Select(p => (string)p["text"]))
            : (string)content;

        private static long Now() => DateTimeOffset.UtcNow.ToUnixTimeSeconds();

        private static JObject Error(string message) => new JObject { ["error"] = new JObject { ["message"] = message, ["type"] = "invalid_request_error" } };

        private static void Send(HttpListenerResponse response, int status, JObject body)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(body.ToString(Formatting.None));
            response.StatusCode = status;
            response.ContentType = "application/json";
            response.ContentLength64 = bytes.Length;
            response.OutputStream.Write(bytes, 0, bytes.Length);
            response.Close();
        }
    }
}
