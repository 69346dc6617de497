// Stand-in for the Exceptionless telemetry client (the service is not to be had here): every
// submitted event and every tag is appended as one line to a local log file, whose path is the
// environment variable CALMETO_TelemetryLog (default: <temp>/calmeto-telemetry.log).
using System;
using System.Collections.Generic;
using System.IO;

namespace Exceptionless
{
    public partial class ExceptionlessClient
    {
        static readonly object gate = new object();
        public static ExceptionlessClient Default { get; } = new ExceptionlessClient();
        public ExceptionlessConfiguration Configuration { get; } = new ExceptionlessConfiguration();

        public static string LogPath
        {
            get
            {
                var p = Environment.GetEnvironmentVariable("CALMETO_TelemetryLog");
                return string.IsNullOrEmpty(p) ? Path.Combine(Path.GetTempPath(), "calmeto-telemetry.log") : p;
            }
        }

        public void SubmitException(Exception exception) =>
            Write("exception", exception == null ? "(null)" : exception.GetType().FullName + ": " + exception.Message);
        public void SubmitLog(string message) => Write("log", message);
        public void SubmitFeatureUsage(string feature) => Write("feature", feature);

        internal void Write(string kind, string text)
        {
            var line = DateTime.UtcNow.ToString("o") + "\t" + kind + "\t" + (text ?? "").Replace("\r", " ").Replace("\n", " ");
            lock (gate)
            {
                try { File.AppendAllText(LogPath, line + Environment.NewLine); } catch (IOException) { } catch (UnauthorizedAccessException) { }
            }
        }
    }

    public partial class ExceptionlessConfiguration
    {
        public TagSet DefaultTags { get; } = new TagSet();
    }

    /// <summary>Tags sent with every event; each new tag is written to the log.</summary>
    public partial class TagSet : HashSet<string>
    {
        public new bool Add(string tag)
        {
            var added = base.Add(tag);
            if (added) ExceptionlessClient.Default.Write("tag", tag);
            return added;
        }
    }
}
