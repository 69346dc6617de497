// Stand-in for Excel as the add-in's host. Opens the workbooks given in the Excel stand-in
// (stubs/Office), loads the add-in modules of MisaNix.dll as Excel would (construct, hand over the
// host application, raise the start-up events), then reads commands from standard input, one a line:
//   buttons                      list the ribbon buttons
//   click <caption>              click a ribbon button
//   select [Sheet!]A1[:B2]       select a range
//   sheets <name> [<name> ...]   select sheets
//   udf <name> [<arg> ...]       call a worksheet function (UDF) of an Excel automation add-in
//   com <member> [<arg> ...]     call a member of the add-in's COM automation object
//   quit                         raise the shut-down events and leave (so does the end of input)
// Arguments with spaces go in double quotes. Excel's UI thread is this program's main thread, with a
// message loop; commands run on it one at a time, as Excel's do.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using AddinExpress.MSO;
using Excel = NetOffice.ExcelApi;

namespace ExcelHost
{
    public static class Program
    {
        static Excel.Application app;
        static List<ADXModuleBase> modules;
        static Control ui;

        [STAThread]
        public static int Main(string[] args)
        {
            // An error in the add-in's code while a form of it is shown goes to the add-in and is printed, as Excel reports it.
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException);
            Application.ThreadException += (s, e) =>
            {
                foreach (var m in modules ?? new List<ADXModuleBase>()) m.ReportError(e.Exception);
                Console.WriteLine("error: " + e.Exception.Message);
            };
            app = new Excel.Application();
            foreach (var f in args) app.Workbooks.Open(f);
            ui = new Control(); ui.CreateControl();
            var handle = ui.Handle;
            ModelMaker.UIGlobals.HostUI = ui; // the model window opens on this thread, as all of the add-in's forms do
            SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());

            var addin = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MisaNix.dll"));
            modules = addin.GetTypes().Where(t => typeof(ADXModuleBase).IsAssignableFrom(t) && !t.IsAbstract)
                .OrderBy(t => typeof(ADXAddinModule).IsAssignableFrom(t) ? 0 : 1)
                .Select(t => (ADXModuleBase)Activator.CreateInstance(t)).ToList();
            foreach (var m in modules) { m.OnConnection(app); Console.WriteLine("loaded " + m.GetType().FullName); }
            foreach (var m in modules) m.OnStartupComplete();
            Console.WriteLine("ready");

            new Thread(() =>
            {
                string line;
                while ((line = Console.ReadLine()) != null)
                {
                    if (line.Trim() == "quit") break;
                    if (line.Trim() != "") ui.Invoke((Action)(() => Run(line)));
                }
                ui.BeginInvoke((Action)Application.ExitThread);
            }) { IsBackground = true }.Start();
            Application.Run();

            foreach (var m in modules) m.OnBeginShutdown();
            foreach (var m in modules) m.OnDisconnection();
            app.Quit();
            Console.WriteLine("shut down");
            // Excel's process ends here, whatever threads the add-in left running.
            Environment.Exit(0);
            return 0;
        }

        static void Run(string line)
        {
            var words = Regex.Matches(line, "\"([^\"]*)\"|(\\S+)").Cast<Match>().Select(m => m.Groups[1].Success ? m.Groups[1].Value : m.Groups[2].Value).ToList();
            var rest = words.Skip(1).ToArray();
            try
            {
                switch (words[0])
                {
                    case "buttons":
                        foreach (var b in AddinModules.SelectMany(m => m.RibbonButtons)) Console.WriteLine(b.Caption);
                        break;
                    case "click":
                        var caption = string.Join(" ", rest);
                        var button = AddinModules.SelectMany(m => m.RibbonButtons).FirstOrDefault(b => string.Equals(b.Caption, caption, StringComparison.OrdinalIgnoreCase))
                            ?? throw new ArgumentException("No ribbon button " + caption);
                        button.Click();
                        Console.WriteLine("clicked " + button.Caption);
                        break;
                    case "select":
                        var r = RangeOf(rest[0]);
                        r.Select(); app.Selection = r;
                        Console.WriteLine("selected " + r.Address(false, false, null, true));
                        break;
                    case "sheets":
                        var wb = app.ActiveWorkbook ?? throw new InvalidOperationException("No workbook is open");
                        for (int i = 0; i < rest.Length; i++) ((Excel.Worksheet)wb.Worksheets[rest[i]]).Select(i == 0);
                        Console.WriteLine("selected sheets " + string.Join(", ", rest));
                        break;
                    case "udf":
                        var udf = modules.OfType<ADXExcelAddinModule>().Select(m => (m, f: m.GetType().GetMethod(rest[0], BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase)))
                            .FirstOrDefault(x => x.f != null);
                        if (udf.f == null) throw new ArgumentException("#NAME? No function " + rest[0]);
                        Console.WriteLine(Format(udf.f.Invoke(udf.m, Arguments(udf.f, rest.Skip(1).ToArray()))));
                        break;
                    case "com":
                        var api = AddinModules.Select(m => m.AddinAutomationObject).FirstOrDefault(o => o != null)
                            ?? throw new InvalidOperationException("The add-in has no COM automation object");
                        var member = api.GetType().GetMember(rest[0], BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase).FirstOrDefault()
                            ?? throw new ArgumentException("No member " + rest[0]);
                        Console.WriteLine(Format(member is PropertyInfo p ? p.GetValue(api)
                            : ((MethodInfo)member).Invoke(api, Arguments((MethodInfo)member, rest.Skip(1).ToArray()))));
                        break;
                    default:
                        Console.WriteLine("error: unknown command " + words[0] + " (buttons, click, select, sheets, udf, com, quit)");
                        break;
                }
            }
            catch (Exception ex)
            {
                if (ex is TargetInvocationException && ex.InnerException != null) ex = ex.InnerException;
                Console.WriteLine("error: " + ex.Message);
            }
        }

        static IEnumerable<ADXAddinModule> AddinModules => modules.OfType<ADXAddinModule>();

        static Excel.Range RangeOf(string reference)
        {
            var wb = app.ActiveWorkbook ?? throw new InvalidOperationException("No workbook is open");
            var bang = reference.LastIndexOf('!');
            var sheet = bang < 0 ? wb.ActiveSheet : (Excel.Worksheet)wb.Worksheets[reference.Substring(0, bang).Trim('\'')];
            return sheet.Range(reference.Substring(bang + 1));
        }

        /// <summary>Typed arguments from text, as Excel converts cell values; missing optional ones take their defaults.</summary>
        static object[] Arguments(MethodInfo f, string[] given)
        {
            var ps = f.GetParameters();
            if (given.Length > ps.Length) throw new ArgumentException($"{f.Name} takes at most {ps.Length} arguments");
            return ps.Select((p, i) => i < given.Length ? Convert.ChangeType(given[i], Nullable.GetUnderlyingType(p.ParameterType) ?? p.ParameterType, System.Globalization.CultureInfo.InvariantCulture)
                : p.IsOptional ? p.DefaultValue : throw new ArgumentException($"{f.Name} needs {p.Name}")).ToArray();
        }

        static string Format(object o) => o == null ? "" : Convert.ToString(o, System.Globalization.CultureInfo.InvariantCulture);
    }
}
