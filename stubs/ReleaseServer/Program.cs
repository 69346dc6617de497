// Stand-in for the release server the add-in's update check asks (GET /releases/latest). A small
// HTTP server on 127.0.0.1 that answers from a folder of release descriptions (*.json: name,
// version, platform, channel, productId, notes, published, files with name and url) and serves the
// files under /files/. A relative file url is made absolute against this server.
// Usage: mono ReleaseServer.exe <release-folder> [port]   (port 0 or none: a free one)
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Newtonsoft.Json.Linq;

namespace ReleaseServer
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 1 || !Directory.Exists(args[0]))
            {
                Console.Error.WriteLine("Usage: ReleaseServer.exe <release-folder> [port]");
                return 2;
            }
            var folder = Path.GetFullPath(args[0]);
            int port = args.Length > 1 ? int.Parse(args[1]) : 0;
            if (port == 0) { var l = new TcpListener(IPAddress.Loopback, 0); l.Start(); port = ((IPEndPoint)l.LocalEndpoint).Port; l.Stop(); }
            var prefix = $"http://127.0.0.1:{port}/";
            var listener = new HttpListener();
            listener.Prefixes.Add(prefix);
            listener.Start();
            Console.WriteLine("Release server listening on " + prefix + " serving " + folder);
            while (true)
            {
                var ctx = listener.GetContext();
                try { Handle(ctx, folder, prefix); }
                catch (Exception ex) { Send(ctx, 500, "text/plain", Encoding.UTF8.GetBytes(ex.Message)); }
            }
        }

        static void Handle(HttpListenerContext ctx, string folder, string prefix)
        {
            var path = ctx.Request.Url.AbsolutePath;
            var q = ctx.Request.QueryString;
            Console.WriteLine($"{ctx.Request.HttpMethod} {path} platform={q["platform"]} channel={q["channel"]} productId={q["productId"]}");
            if (path == "/releases/latest")
            {
                if (string.IsNullOrEmpty(q["platform"]) || string.IsNullOrEmpty(q["productId"]))
                { Json(ctx, 400, new JObject { ["message"] = "platform and productId are required" }); return; }
                var latest = Latest(folder, q["platform"], q["channel"], q["productId"]);
                if (latest == null) { Json(ctx, 404, new JObject { ["message"] = "No release found" }); return; }
                foreach (var f in latest["files"] ?? new JArray())
                    if (f["url"] != null && !Uri.IsWellFormedUriString((string)f["url"], UriKind.Absolute))
                        f["url"] = new Uri(new Uri(prefix), (string)f["url"]).ToString();
                Json(ctx, 200, latest);
            }
            else if (path.StartsWith("/files/"))
            {
                var name = Path.GetFileName(Uri.UnescapeDataString(path.Substring(7)));
                var file = Path.Combine(folder, "files", name);
                if (name == "" || !File.Exists(file)) { Json(ctx, 404, new JObject { ["message"] = "No file " + name }); return; }
                Send(ctx, 200, "application/octet-stream", File.ReadAllBytes(file));
            }
            else Json(ctx, 404, new JObject { ["message"] = "Not found" });
        }

        /// <summary>The published release of the highest version matching the query; a field a description leaves out matches any value.</summary>
        static JObject Latest(string folder, string platform, string channel, string productId)
        {
            bool match(JObject r, string field, string value) =>
                r[field] == null || string.IsNullOrEmpty(value) || string.Equals((string)r[field], value, StringComparison.OrdinalIgnoreCase);
            return Directory.GetFiles(folder, "*.json")
                .Select(f => JObject.Parse(File.ReadAllText(f)))
                .Where(r => (bool?)r["published"] != false && match(r, "platform", platform) && match(r, "channel", channel) && match(r, "productId", productId))
                .OrderByDescending(r => new Version((string)r["version"]))
                .FirstOrDefault();
        }

        static void Json(HttpListenerContext ctx, int status, JToken body) =>
            Send(ctx, status, "application/json", Encoding.UTF8.GetBytes(body.ToString()));

        static void Send(HttpListenerContext ctx, int status, string type, byte[] body)
        {
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = type;
            ctx.Response.ContentLength64 = body.Length;
            ctx.Response.OutputStream.Write(body, 0, body.Length);
            ctx.Response.Close();
        }
    }
}
