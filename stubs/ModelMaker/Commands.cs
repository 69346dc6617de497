// Stand-in for the engine's model commands: the model as DRATAREX text, and a model built from a
// plain blueprint (ModelMakerEngine.ModelBP).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using ModelMakerEngine;
using ModelMakerEngine.ModelBP;

namespace ModelMakerEngine.ModelBP
{
    /// <summary>A model to build: items (with their group), reports and the time axis.</summary>
    public partial class ModelBluePrint
    {
        public string Description { get; set; }
        public DateTime? StartDate { get; set; }
        public int? Periods { get; set; }
        public timeStep? TimeStep { get; set; }
        public List<BluePrintItem> Items { get; set; } = new List<BluePrintItem>();
        public List<BluePrintReport> Reports { get; set; } = new List<BluePrintReport>();
    }
    public partial class BluePrintItem
    {
        public string Name { get; set; }
        public string Formula { get; set; }
        public string Units { get; set; }
        public string Group { get; set; }
        public string Comment { get; set; }
        public bool IsBalance { get; set; }
    }
    public partial class BluePrintReport { public string Title { get; set; } public List<string> Lines { get; set; } = new List<string>(); }
}

namespace ModelMaker.Commands
{
    /// <summary>Copies the model as DRATAREX text: "[Name] = formula {units}" lines, then each report as "&lt;r&gt;item, item&lt;/r&gt;".</summary>
    public partial class CopyFormulasCommand
    {
        readonly IProject project;
        public CopyFormulasCommand(IProject project) { this.project = project; }
        public string LastModel { get; private set; }
        public void Execute(object parameter) => LastModel = project == null ? "" : ToText(project);

        public static string ToText(IProject p)
        {
            var sb = new StringBuilder();
            foreach (var n in p.EquationNodes().OrderBy(n => p.TopLevelGroups.ToList().IndexOf(Top(n.Group))))
            {
                var u = n.Units?.ExternalRepresentation();
                sb.Append("[" + n.Name + "] =" + (n.EquationDRATAREXInternal == "" ? "" : " " + n.EquationDRATAREXInternal) + (string.IsNullOrEmpty(u) ? "" : " {" + u + "}") + "\n");
            }
            foreach (var r in p.Reports) sb.Append("<r>" + string.Join(", ", r.ReportLines.Select(l => l.Name)) + "</r>\n");
            return sb.ToString();
        }
        static IGroupNode Top(IGroupNode g) => g?.Group == null ? g : Top(g.Group);
    }

    /// <summary>Builds the blueprint's model into the active model window's model (run it on that window's UI thread).</summary>
    public partial class MakeModelCommand
    {
        readonly object excelApp;
        public MakeModelCommand(object excelApp) { this.excelApp = excelApp; }
        public IProject Execute(ModelBluePrint blueprint)
        {
            if (blueprint == null) throw new ArgumentNullException(nameof(blueprint));
            var ms = AppContainer.ActiveContainer?.MainScreen ?? throw new InvalidOperationException("There is no Calmeto model window to build the model in");
            var p = ms.Project;
            if (!string.IsNullOrEmpty(blueprint.Description)) p.Description = blueprint.Description;
            foreach (var it in blueprint.Items.Where(i => !string.IsNullOrWhiteSpace(i.Name)))
            {
                var balance = it.IsBalance || (it.Formula ?? "").Replace(" ", "").StartsWith("BEG()", StringComparison.OrdinalIgnoreCase);
                var n = p.FindEqnNodeByName(it.Name, false) ?? (balance ? p.AddNewBalance() : p.AddNewVariable());
                if (balance != n.IsBalance) (balance ? (Action<List<INode>>)ms.CmdChangeToBalance : ms.CmdChangeToFlow)(new List<INode> { n });
                n.Name = it.Name;
                n.EquationLocal = it.Formula ?? "";
                if (it.Units != null) n.Units = new Unit(it.Units);
                if (it.Comment != null) n.Comment = it.Comment;
                var g = string.IsNullOrWhiteSpace(it.Group) ? (n.IsInput ? "Inputs" : null) : it.Group.Trim();
                if (g != null) n.Group = p.TopLevelGroups.FirstOrDefault(x => x.Name.Equals(g, StringComparison.OrdinalIgnoreCase)) ?? p.AddGroup(g);
            }
            foreach (var r in blueprint.Reports)
            {
                var rep = p.AddReport(r.Title ?? "Report " + (p.Reports.Count + 1));
                foreach (var l in r.Lines) rep.AddLine(l);
            }
            if (blueprint.StartDate != null || blueprint.Periods != null || blueprint.TimeStep != null)
            {
                var t = p.TimeAxes[TimeAxis.Primary];
                var axis = NodeFactory.Instance.TimeNode();
                axis.StartDate = blueprint.StartDate ?? t.StartDate; axis.NumberOfPeriods = blueprint.Periods ?? t.NumberOfPeriods; axis.TimeStep = blueprint.TimeStep ?? t.TimeStep;
                ms.UpdateTime(p, new Dictionary<TimeAxis, ITimeNode> { { TimeAxis.Primary, axis } }, false);
            }
            return p;
        }
    }
}
