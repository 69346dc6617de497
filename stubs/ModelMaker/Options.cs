// Stand-in for the modelling engine's options, telemetry and COM helpers. Each option can be set
// by an environment variable CALMETO_<Name> (or in code) and has a working default.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Exceptionless;

namespace ModelMakerEngine
{
    public enum LayoutOption { SingleSheet, MultiSheet }

    public partial class ModelMakerOptions
    {
        static readonly Dictionary<string, object> set = new Dictionary<string, object>();
        public static ModelMakerOptions Instance { get; } = new ModelMakerOptions();

        /// <summary>Value set in code, else the environment variable CALMETO_name, else the default.</summary>
        internal static T Opt<T>(string name, T def)
        {
            lock (set) if (set.TryGetValue(name, out var v)) return (T)v;
            var env = Environment.GetEnvironmentVariable("CALMETO_" + name);
            if (string.IsNullOrEmpty(env)) return def;
            var t = typeof(T);
            return t.IsEnum ? (T)Enum.Parse(t, env, true) : (T)Convert.ChangeType(env, t, CultureInfo.InvariantCulture);
        }
        internal static void Put(string name, object value) { lock (set) set[name] = value; }

        /// <summary>The shipped library folder: "library" beside the running add-in assembly (where it was loaded from, not a shadow copy).</summary>
        public static string LibraryLocation
        {
            get => Opt(nameof(LibraryLocation), Path.Combine(Path.GetDirectoryName(new Uri(typeof(ModelMakerOptions).Assembly.CodeBase).LocalPath), "library"));
            set => Put(nameof(LibraryLocation), value);
        }
        public static string ReleaseChannel { get => Opt(nameof(ReleaseChannel), "stable"); set => Put(nameof(ReleaseChannel), value); }
        /// <summary>The release server the add-in's update check asks.</summary>
        public static string ReleaseServerURL { get => Opt(nameof(ReleaseServerURL), "https://api.eu.cryptlex.com/v3"); set => Put(nameof(ReleaseServerURL), value); }
        /// <summary>OpenAI API address format ({0} version, {1} endpoint), e.g. http://127.0.0.1:5005/{0}/{1}; unset keeps the library's own.</summary>
        public static string ApiUrlFormat { get => Opt(nameof(ApiUrlFormat), (string)null); set => Put(nameof(ApiUrlFormat), value); }
        public static string DefaultAIBotURL { get => Opt(nameof(DefaultAIBotURL), "https://www.product-site.example/ai-bot/"); set => Put(nameof(DefaultAIBotURL), value); }
        public static string OverriddenDefaultAIURL { get => Opt(nameof(OverriddenDefaultAIURL), ""); set => Put(nameof(OverriddenDefaultAIURL), value); }
        public static bool DRATAREXValuesToNamedRange { get => Opt(nameof(DRATAREXValuesToNamedRange), true); set => Put(nameof(DRATAREXValuesToNamedRange), value); }
        public static bool AllowReportUserName { get => Opt(nameof(AllowReportUserName), false); set => Put(nameof(AllowReportUserName), value); }
        /// <summary>Comma-separated UserMessageType names whose alert the user chose to hide (answered OK).</summary>
        public static string HiddenAlerts { get => Opt(nameof(HiddenAlerts), ""); set => Put(nameof(HiddenAlerts), value); }
        /// <summary>Start value of UIGlobals.SuppressAlerts (e.g. for unattended runs).</summary>
        public static bool SuppressAlerts { get => Opt(nameof(SuppressAlerts), false); set => Put(nameof(SuppressAlerts), value); }

        /// <summary>This installation's id: a hash of machine and user names unless set.</summary>
        public static string UniqueID
        {
            get
            {
                using (var md5 = MD5.Create())
                    return Opt(nameof(UniqueID), new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName + "|" + Environment.UserName))).ToString());
            }
            set => Put(nameof(UniqueID), value);
        }

        /// <summary>Zero-based column holding the input names.</summary>
        public int InputNameColumn { get => Opt(nameof(InputNameColumn), 0); set => Put(nameof(InputNameColumn), value); }
        /// <summary>Row where the input names start.</summary>
        public int FirstInputFunctionRow { get => Opt(nameof(FirstInputFunctionRow), 1); set => Put(nameof(FirstInputFunctionRow), value); }
        public LayoutOption CalcSheetLayout { get => Opt(nameof(CalcSheetLayout), LayoutOption.MultiSheet); set => Put(nameof(CalcSheetLayout), value); }
    }

    /// <summary>Telemetry of the engine, forwarded to Exceptionless.</summary>
    public static partial class Telemetry
    {
        static string With(string text, object data) => data == null ? text : text + " | data: " + data;
        public static void SubmitException(Exception ex, object data = null)
        {
            ExceptionlessClient.Default.SubmitException(ex);
            if (data != null) ExceptionlessClient.Default.SubmitLog(With("exception data", data));
        }
        public static void SubmitIssue(string issue, object data = null) => ExceptionlessClient.Default.SubmitLog(With("issue: " + issue, data));
        public static void SubmitLog(string message) => ExceptionlessClient.Default.SubmitLog(message);
        public static void LogUserAction(string action, object data = null) => ExceptionlessClient.Default.SubmitFeatureUsage(With(action, data));
        public static void SetTag(string tag) => ExceptionlessClient.Default.Configuration.DefaultTags.Add(tag);
    }

    /// <summary>Releases COM objects; plain .NET objects (the Office stand-ins) need nothing.</summary>
    public static partial class DummyMarshal
    {
        public static void ReleaseCOMObject(object o)
        {
            if (o != null && System.Runtime.InteropServices.Marshal.IsComObject(o)) System.Runtime.InteropServices.Marshal.ReleaseComObject(o);
        }
    }

    /// <summary>An Office application that does not respond.</summary>
    public partial class OfficeException : Exception
    {
        public OfficeException(Exception inner, string message) : base(message, inner) { }
    }
}

namespace ModelMaker
{
    public static partial class UIGlobals
    {
        /// <summary>When set, alerts are not shown: each answers with its default button.</summary>
        public static bool SuppressAlerts { get; set; } = ModelMakerEngine.ModelMakerOptions.SuppressAlerts;
    }
}
