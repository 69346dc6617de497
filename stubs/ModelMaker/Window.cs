// Stand-in for the engine's model window and its UI thread: each AppContainer runs a plain
// WinForms window (the model's formulas, problems and focus tree) on the host's UI thread when the
// host names one (UIGlobals.HostUI), else on its own STA thread; work for the model is marshalled to
// the window's thread. Messaging shows alerts unless suppressed.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using ModelMakerEngine;

namespace ModelMaker
{
    public enum UserMessageType { ModelBeingReplacedMustBeClosed }
    public enum AppContainerState { Idle, Run, Closing, Closed }

    public static partial class Messaging
    {
        public static MsgBoxResult ShowAlert(string message, MsgBoxStyle style = MsgBoxStyle.Exclamation) => Show(message, style);
        public static MsgBoxResult ShowInfo(string message) => Show(message, MsgBoxStyle.Information);
        public static MsgBoxResult ShowAlertWithButton(string message, MsgBoxStyle buttons) => Show(message, buttons);
        /// <summary>An alert the user may hide for good (ModelMakerOptions.HiddenAlerts): a hidden one answers OK.</summary>
        public static MsgBoxResult ShowAlertAllowHideAlways(UserMessageType type, object owner)
        {
            if (ModelMakerOptions.HiddenAlerts.Split(',').Any(s => s.Trim().Equals(type.ToString(), StringComparison.OrdinalIgnoreCase))) return MsgBoxResult.Ok;
            return Show(type == UserMessageType.ModelBeingReplacedMustBeClosed ? "The open model has unsaved changes. Close it and replace it?" : type.ToString(), MsgBoxStyle.OkCancel | MsgBoxStyle.Question);
        }

        /// <summary>Shows the alert, or when UIGlobals.SuppressAlerts is set answers with the default button.</summary>
        static MsgBoxResult Show(string message, MsgBoxStyle style)
        {
            Console.Error.WriteLine("[Calmeto] " + message + (UIGlobals.SuppressAlerts ? " (alert not shown: alerts suppressed)" : ""));
            if (!UIGlobals.SuppressAlerts) return Interaction.MsgBox(message, style, "Calmeto");
            var second = (style & MsgBoxStyle.DefaultButton2) != 0;
            switch ((int)style & 7)
            {
                case 1: return second ? MsgBoxResult.Cancel : MsgBoxResult.Ok;
                case 2: return second ? MsgBoxResult.Retry : MsgBoxResult.Abort;
                case 3: case 4: return second ? MsgBoxResult.No : MsgBoxResult.Yes;
                case 5: return second ? MsgBoxResult.Cancel : MsgBoxResult.Retry;
                default: return MsgBoxResult.Ok;
            }
        }
    }

    /// <summary>Runs work on a model window's UI thread.</summary>
    public partial class ModelDispatcher
    {
        internal Control Window;
        public bool CheckAccess() => Window != null && !Window.InvokeRequired;
        Control Live => Window != null && !Window.IsDisposed && Window.IsHandleCreated ? Window : throw new InvalidOperationException("The Calmeto model window is not running");
        public void Invoke(Action work) { if (CheckAccess()) work(); else Live.Invoke(work); }
        public void BeginInvoke(Action work) => Live.BeginInvoke(work);
    }

    public partial class AppContainer
    {
        public static AppContainer ActiveContainer { get; internal set; }
        internal AppContainer(object excelApp) { ExcelApp = excelApp; MainScreen = new MainScreen(new Project()); }
        public object ExcelApp { get; }
        public MainScreen MainScreen { get; }
        public ModelDispatcher UIDispatcher { get; } = new ModelDispatcher();
        public AppContainerState State { get; set; } = AppContainerState.Idle;
        volatile bool shown;
        public bool IsRunning => shown && State != AppContainerState.Closed && State != AppContainerState.Closing;
        public void Invoke(Action work) => UIDispatcher.Invoke(work);
        public void BeginInvoke(Action work) => UIDispatcher.BeginInvoke(work);

        void Closed()
        {
            shown = false; State = AppContainerState.Closed;
            if (ActiveContainer == this) ActiveContainer = null;
        }

        ModelWindow Open()
        {
            var w = new ModelWindow(MainScreen);
            MainScreen.Window = w; UIDispatcher.Window = w;
            return w;
        }

        internal void Start()
        {
            // Mono's WinForms has one X11 driver with one caret for the whole process: a window painting on a
            // second UI thread redraws the caret that a dialog on the host's thread frees (a native crash).
            // So where the host names its UI thread the window opens there; else on a thread of its own.
            var host = UIGlobals.HostUI;
            if (host != null)
            {
                void show()
                {
                    try { var w = Open(); w.FormClosed += (s, e) => Closed(); w.Show(); shown = true; }
                    catch (Exception ex) { Telemetry.SubmitException(ex); Closed(); }
                }
                if (host.InvokeRequired) host.BeginInvoke((Action)show); else show();
                return;
            }
            var t = new Thread(() =>
            {
                try
                {
                    var w = Open();
                    w.Shown += (s, e) => shown = true;
                    Application.Run(w);
                }
                catch (Exception ex) { Telemetry.SubmitException(ex); }
                Closed();
            }) { IsBackground = true, Name = "Calmeto model window" };
            t.SetApartmentState(ApartmentState.STA);
            t.Start();
        }
    }

    public static partial class UIGlobals
    {
        /// <summary>A control on the host's UI thread (Excel's main thread), set by the host: model windows open on that thread.</summary>
        public static Control HostUI { get; set; }
    }

    public static partial class AppContainerManager
    {
        /// <summary>A new container with a blank model; it becomes the active one.</summary>
        public static AppContainer CreateAppContainer(object excelApp) => AppContainer.ActiveContainer = new AppContainer(excelApp);
        public static bool TryRunAppContainer(AppContainer container)
        {
            try { container.Start(); return true; } catch (Exception ex) { Telemetry.SubmitException(ex); return false; }
        }
        /// <summary>Closes the active container's window, asking first about unsaved changes when askToSave is set.</summary>
        public static bool TryCloseAppContainer(bool askToSave, bool async)
        {
            var c = AppContainer.ActiveContainer;
            if (c == null) return true;
            if (askToSave && c.MainScreen.Project.Dirty && Messaging.ShowAlertWithButton("Close the model without saving it?", MsgBoxStyle.YesNo) != MsgBoxResult.Yes) return false;
            AppContainer.ActiveContainer = null;
            c.State = AppContainerState.Closing;
            try { if (async) c.BeginInvoke(c.MainScreen.Window.Close); else c.Invoke(c.MainScreen.Window.Close); }
            catch (Exception) { c.State = AppContainerState.Closed; }
            return true;
        }
    }

    /// <summary>The model's commands, over the model and its window (when it has one).</summary>
    public partial class MainScreen
    {
        public MainScreen(IProject project) { Project = project; SchematicReportHandler = new SchematicReportHandler(project); }
        public IProject Project { get; }
        public SchematicReportHandler SchematicReportHandler { get; }
        internal ModelWindow Window;

        List<IProblem> validate() => new DiagramValidator().ValidateDiagram(Project, SchematicReportHandler, ModelMakerOptions.Instance,
            ModelMakerOptions.Instance.CalcSheetLayout == LayoutOption.MultiSheet, true, false, false);

        /// <summary>Validates, works out the calculation order and shows it as the preview.</summary>
        public List<IProblem> CreatePreviewModel()
        {
            var res = validate();
            res.AddRange(DiagramValidator.Circularities(Project));
            var order = new List<IEquationNode>();
            void Visit(IEquationNode n, HashSet<IEquationNode> seen)
            {
                if (order.Contains(n) || !seen.Add(n)) return;
                foreach (var r in NativeParser.References(n.EquationDRATAREXInternal, true)) { var c = Project.FindEqnNodeByName(r, false); if (c != null) Visit(c, seen); }
                order.Add(n);
            }
            foreach (var n in Project.EquationNodes()) Visit(n, new HashSet<IEquationNode>());
            Window?.ShowLines("Preview: calculation order, then problems", order.Select((n, i) => (i + 1) + ". [" + n.Name + "] = " + n.EquationDRATAREXInternal).Concat(res.Select(p => p.ToString())));
            return res;
        }

        public void cmdDiagramValidation(ContentsPageHandler contents)
        {
            var res = validate();
            Project.ProblemsFound = res;
            NodeLevelFindings.Append(Project, res);
            contents.Text = res.Count + " problem(s) found" + string.Concat(res.Select(p => Environment.NewLine + p));
            Window?.ShowLines("Validation: " + res.Count + " problem(s)", res.Select(p => p.ToString()));
            Messaging.ShowInfo(res.Count + " problem(s) found in the model.");
        }

        /// <summary>Shows each item no other item uses, with the items its formula depends on beneath it.</summary>
        public void ShowFocusTree()
        {
            if (Window == null) throw new InvalidOperationException("The Calmeto model window is not open");
            var nodes = Project.EquationNodes().ToList();
            var used = new HashSet<string>(nodes.SelectMany(n => NativeParser.References(n.EquationDRATAREXInternal)), StringComparer.OrdinalIgnoreCase);
            // An item met again below itself (a balance's BEG() loop) is shown without its children.
            TreeNode build(ISmartNode n, List<string> above)
            {
                var t = new TreeNode(n.Name);
                if (!above.Contains(n.Name)) foreach (var c in n.Children) t.Nodes.Add(build(c, above.Concat(new[] { n.Name }).ToList()));
                return t;
            }
            var roots = nodes.Where(n => !used.Contains(n.Name)).Select(n => build(n, new List<string>())).ToArray();
            Window.Invoke((Action)(() => Window.ShowTree(roots)));
        }

        public void CmdChangeToBalance(List<INode> nodes) { foreach (var n in nodes.OfType<IEquationNode>()) ((Project)Project).Convert(n, true); }
        public void CmdChangeToFlow(List<INode> nodes) { foreach (var n in nodes.OfType<IEquationNode>()) ((Project)Project).Convert(n, false); }
        public void UpdateTime(IProject project, Dictionary<TimeAxis, ITimeNode> axes, bool askUser)
        {
            foreach (var kv in axes) project.TimeAxes[kv.Key] = kv.Value;
            project.Dirty = true;
        }
    }

    /// <summary>The model window: the model as DRATAREX text, its problems and the focus tree.</summary>
    partial class ModelWindow : Form
    {
        readonly MainScreen screen;
        readonly TreeView tree = new TreeView { Dock = DockStyle.Left, Width = 220 };
        readonly TextBox text = new TextBox { Dock = DockStyle.Fill, Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Both, Font = new Font(FontFamily.GenericMonospace, 9) };
        readonly ListBox problems = new ListBox { Dock = DockStyle.Bottom, Height = 120 };
        readonly Label status = new Label { Dock = DockStyle.Top, Height = 20 };
        int shownVersion = -1;
        List<IProblem> shownProblems;

        internal ModelWindow(MainScreen screen)
        {
            this.screen = screen;
            Text = "Calmeto model";
            Size = new Size(900, 600);
            Controls.AddRange(new Control[] { text, tree, problems, status });
            var timer = new System.Windows.Forms.Timer { Interval = 500, Enabled = true };
            timer.Tick += (s, e) => refresh();
            refresh();
        }

        void refresh()
        {
            var p = screen.Project;
            if (p.ProblemsFound != null && p.ProblemsFound != shownProblems) ShowLines((shownProblems = p.ProblemsFound).Count + " problem(s) found", shownProblems.Select(x => x.ToString()));
            if (p.Version == shownVersion) return;
            shownVersion = p.Version;
            text.Text = Commands.CopyFormulasCommand.ToText(p).Replace("\n", Environment.NewLine);
            status.Text = p.EquationNodes().Count() + " item(s), " + p.Reports.Count + " report(s)";
        }

        internal void ShowLines(string title, IEnumerable<string> lines)
        {
            var items = lines.Cast<object>().ToArray();
            void show() { status.Text = title; problems.Items.Clear(); problems.Items.AddRange(items); }
            if (InvokeRequired) Invoke((Action)show); else show();
        }

        internal void ShowTree(TreeNode[] roots) { tree.Nodes.Clear(); tree.Nodes.AddRange(roots); tree.ExpandAll(); if (roots.Length > 0) roots[0].EnsureVisible(); status.Text = "Focus tree"; }
    }
}
