// Stand-in for the modelling engine's model: a plain in-memory project of groups, equation nodes
// (flows and balances), reports, units and time axes.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace ModelMakerEngine
{
    public enum timeStep { Monthly, Quarterly, HalfYearly, Annual }
    public enum TimeAxis { Primary, Secondary }

    public partial interface ITimeNode { DateTime StartDate { get; set; } timeStep TimeStep { get; set; } int NumberOfPeriods { get; set; } }
    partial class TimeNode : ITimeNode { public DateTime StartDate { get; set; } public timeStep TimeStep { get; set; } public int NumberOfPeriods { get; set; } }

    /// <summary>The periods of one time axis that the model's named ranges span.</summary>
    public partial class TimePeriod
    {
        public TimePeriod(int numberOfPeriods) { NumberOfPeriods = numberOfPeriods; }
        public int NumberOfPeriods { get; }
    }

    public sealed partial class NodeFactory
    {
        public static NodeFactory Instance { get; } = new NodeFactory();
        public ITimeNode TimeNode() => new TimeNode { StartDate = new DateTime(DateTime.Today.Year, 1, 1), TimeStep = timeStep.Monthly, NumberOfPeriods = 12 };
    }

    public partial interface IUnit { string ExternalRepresentation(); bool IsPercent { get; } }
    public partial class Unit : IUnit
    {
        readonly string text;
        public Unit(string text) { this.text = (text ?? "").Trim(); }
        public string ExternalRepresentation() => text;
        public bool IsPercent => text == "%" || text.Equals("percent", StringComparison.OrdinalIgnoreCase) || text.Equals("percentage", StringComparison.OrdinalIgnoreCase);
        public override string ToString() => text;
    }

    public partial interface INodeMeaning { string FullName { get; } }
    public partial class NodeMeaning : INodeMeaning { public NodeMeaning(string fullName) { FullName = fullName; } public string FullName { get; } }

    public partial interface INode { string Name { get; set; } IGroupNode Group { get; set; } }
    public partial interface ISmartNode : INode { IList<ISmartNode> Children { get; } }
    public partial interface IGroupNode : INode
    {
        string FullyQualifiedName { get; }
        IEnumerable<INode> Children { get; }
        bool IsInputsGroup { get; set; }
        bool IsModelConstantsGroup { get; set; }
        bool IsTopLevelNode { get; }
        IGroupNode AddGroup(string name);
    }
    public partial interface IEquationNode : ISmartNode
    {
        /// <summary>The formula as the user writes it.</summary>
        string EquationLocal { get; set; }
        /// <summary>The formula in the engine's own (invariant) form.</summary>
        string EquationDRATAREXInternal { get; set; }
        string Comment { get; set; }
        IUnit Units { get; set; }
        INodeMeaning StandardDescription { get; set; }
        bool IsInput { get; }
        bool IsPlaceholder { get; }
        bool IsMultiValueInput { get; }
        bool IsBalance { get; }
        bool IsReportLineItem { get; }
        bool IsSumOfAbove { get; set; }
        bool IsConstant { get; set; }
        bool IsDate { get; set; }
        bool IsOpeningBalance { get; set; }
        bool IsBalanceButNotCorkscrew { get; set; }
        TimeAxis Axis { get; set; }
        MMDimensions Dimensions { get; }
        string ExcelNameName { get; }
        IDictionary<MMElements, string> ExcelNameNames { get; }
        List<IProblem> Findings { get; }
    }
    public partial interface IStockNode : IEquationNode { }

    public partial interface IReportLine
    {
        string Name { get; }
        string UnNegatedName { get; }
        bool IsNegated { get; }
        bool IsSumOfAbove { get; }
        IEquationNode AssociatedSchematicNode { get; }
    }
    public partial interface IReport { string Title { get; set; } IList<IReportLine> ReportLines { get; } IReportLine AddLine(string name); }

    public partial interface IProject
    {
        IEnumerable<IEquationNode> EquationNodes();
        IEquationNode AddNewVariable();
        IEquationNode AddNewBalance();
        IEquationNode FindEqnNodeByName(string name, bool caseSensitive);
        IEnumerable<IGroupNode> TopLevelGroups { get; }
        IGroupNode AddGroup(string name);
        IList<IReport> Reports { get; }
        IReport AddReport(string title);
        Dictionary<TimeAxis, ITimeNode> TimeAxes { get; }
        string FilePath { get; set; }
        string Description { get; set; }
        bool Dirty { get; set; }
        /// <summary>Counts changes, so a view can tell when to redraw.</summary>
        int Version { get; }
        List<IProblem> ProblemsFound { get; set; }
        List<IProblem> Findings { get; }
    }

    public partial class Project : IProject
    {
        internal readonly List<EquationNode> Nodes = new List<EquationNode>();
        internal readonly List<GroupNode> Groups = new List<GroupNode>();
        readonly List<IReport> reports = new List<IReport>();
        public Project()
        {
            AddGroup("Inputs").IsInputsGroup = true;
            AddGroup("Calculations");
            TimeAxes[TimeAxis.Primary] = NodeFactory.Instance.TimeNode();
            Dirty = false;
        }
        internal void Touch() { Version++; Dirty = true; }
        public int Version { get; private set; }
        public bool Dirty { get; set; }
        public string FilePath { get; set; } = "";
        public string Description { get; set; } = "";
        public List<IProblem> ProblemsFound { get; set; } = new List<IProblem>();
        public List<IProblem> Findings { get; } = new List<IProblem>();
        public Dictionary<TimeAxis, ITimeNode> TimeAxes { get; } = new Dictionary<TimeAxis, ITimeNode>();
        public IEnumerable<IEquationNode> EquationNodes() => Nodes.ToList();
        public IEnumerable<IGroupNode> TopLevelGroups => Groups.Where(g => g.Group == null).ToList();
        public IList<IReport> Reports => reports;
        public IGroupNode AddGroup(string name) => NewGroup(name, null);
        internal GroupNode NewGroup(string name, IGroupNode parent)
        {
            var g = new GroupNode(this) { Name = name, Group = parent };
            Groups.Add(g); Touch(); return g;
        }
        internal IGroupNode GroupNamed(string name) => Groups.FirstOrDefault(g => g.Name == name && g.Group == null) ?? AddGroup(name);
        public IEquationNode AddNewVariable() => Add(new EquationNode(), "Calculations");
        public IEquationNode AddNewBalance() => Add(new StockNode(), "Calculations");
        EquationNode Add(EquationNode n, string group)
        {
            n.P = this; n.D.Group = GroupNamed(group);
            var i = 1; while (FindEqnNodeByName("Item " + i, false) != null) i++;
            n.D.Name = "Item " + i;
            Nodes.Add(n); Touch(); return n;
        }
        public IEquationNode FindEqnNodeByName(string name, bool caseSensitive) =>
            Nodes.FirstOrDefault(n => string.Equals(n.Name, name?.Trim(), caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase));
        public IReport AddReport(string title) { var r = new Report(this) { Title = title }; reports.Add(r); Touch(); return r; }

        /// <summary>Turns a flow into a balance or back; the old handle keeps sharing the node's data.</summary>
        internal void Convert(IEquationNode node, bool toBalance)
        {
            var old = node as EquationNode;
            var i = Nodes.FindIndex(n => n.D == old?.D);
            if (i < 0 || (Nodes[i] is StockNode) == toBalance) return;
            var nw = toBalance ? new StockNode() : new EquationNode();
            nw.D = old.D; nw.P = this; Nodes[i] = nw; Touch();
        }
    }

    partial class NodeData
    {
        internal string Name = "", Formula = "", Comment = "";
        internal IUnit Units = new Unit("");
        internal INodeMeaning Meaning;
        internal IGroupNode Group;
        internal bool SumOfAbove, Constant, Date, OpeningBalance, NotCorkscrew;
        internal TimeAxis Axis;
        internal MMDimensions Dims = new MMDimensions();
        internal List<IProblem> Findings = new List<IProblem>();
    }

    public partial class EquationNode : IEquationNode
    {
        internal NodeData D = new NodeData();
        internal Project P;
        static readonly Regex constant = new Regex(@"^\s*(-?[\d,]*\.?\d+(e[+-]?\d+)?%?|\{[^{}\[\]]*\}|TRUE|FALSE)\s*$", RegexOptions.IgnoreCase);
        T Set<T>(T v) { P?.Touch(); return v; }
        public string Name { get => D.Name; set => D.Name = Set((value ?? "").Trim()); }
        public IGroupNode Group { get => D.Group; set => D.Group = Set(value); }
        public string EquationLocal { get => D.Formula; set => D.Formula = Set((value ?? "").Trim()); }
        public string EquationDRATAREXInternal { get => D.Formula; set => EquationLocal = value; }
        public string Comment { get => D.Comment; set => D.Comment = Set(value ?? ""); }
        public IUnit Units { get => D.Units; set => D.Units = Set(value ?? new Unit("")); }
        public INodeMeaning StandardDescription { get => D.Meaning; set => D.Meaning = Set(value); }
        public bool IsInput => D.Formula != "" && constant.IsMatch(D.Formula);
        public bool IsPlaceholder => D.Formula == "" && !D.SumOfAbove;
        public bool IsMultiValueInput => D.Formula.StartsWith("{") && IsInput;
        public bool IsBalance => P?.Nodes.FirstOrDefault(n => n.D == D) is IStockNode || (P == null && this is IStockNode);
        public bool IsReportLineItem => P != null && P.Reports.Any(r => r.ReportLines.Any(l => string.Equals(l.UnNegatedName, Name, StringComparison.OrdinalIgnoreCase)));
        public bool IsSumOfAbove { get => D.SumOfAbove; set => D.SumOfAbove = Set(value); }
        public bool IsConstant { get => D.Constant; set => D.Constant = Set(value); }
        public bool IsDate { get => D.Date; set => D.Date = Set(value); }
        public bool IsOpeningBalance { get => D.OpeningBalance; set => D.OpeningBalance = Set(value); }
        public bool IsBalanceButNotCorkscrew { get => D.NotCorkscrew; set => D.NotCorkscrew = Set(value); }
        public TimeAxis Axis { get => D.Axis; set => D.Axis = Set(value); }
        public MMDimensions Dimensions => D.Dims;
        public List<IProblem> Findings => D.Findings;
        public string ExcelNameName => SafeName(Name);
        public IDictionary<MMElements, string> ExcelNameNames => D.Dims.AllCombinations.ToDictionary(e => e, e => ExcelNameName + "." + SafeName(e.ToString()));
        /// <summary>The items this formula refers to that the model holds.</summary>
        public IList<ISmartNode> Children => NativeParser.References(D.Formula).Select(r => (ISmartNode)P?.FindEqnNodeByName(r, false)).Where(n => n != null).ToList();
        internal static string SafeName(string s)
        {
            var r = Regex.Replace(s ?? "", @"[^\w.]", "_");
            return r.Length > 0 && char.IsDigit(r[0]) ? "_" + r : r;
        }
        public override string ToString() => Name;
    }
    public partial class StockNode : EquationNode, IStockNode { }

    public partial class GroupNode : IGroupNode
    {
        readonly Project p;
        internal GroupNode(Project p) { this.p = p; }
        public string Name { get; set; }
        public IGroupNode Group { get; set; }
        public bool IsInputsGroup { get; set; }
        public bool IsModelConstantsGroup { get; set; }
        public bool IsTopLevelNode => Group == null;
        public string FullyQualifiedName => Group == null ? Name : Group.FullyQualifiedName + "/" + Name;
        public IEnumerable<INode> Children => p.Nodes.Where(n => n.Group == this).Cast<INode>().Concat(p.Groups.Where(g => g.Group == this)).ToList();
        public IGroupNode AddGroup(string name) => p.NewGroup(name, this);
        public override string ToString() => FullyQualifiedName;
    }

    public partial class Report : IReport
    {
        readonly Project p;
        internal Report(Project p) { this.p = p; }
        public string Title { get; set; }
        public IList<IReportLine> ReportLines { get; } = new List<IReportLine>();
        public IReportLine AddLine(string name) { var l = new ReportLine(p, name); ReportLines.Add(l); p.Touch(); return l; }
    }

    /// <summary>A report line; a leading "-" shows the item negated.</summary>
    public partial class ReportLine : IReportLine
    {
        readonly Project p;
        internal ReportLine(Project p, string name) { this.p = p; Name = (name ?? "").Trim(); }
        public string Name { get; }
        public bool IsNegated => Name.StartsWith("-");
        public string UnNegatedName => IsNegated ? Name.Substring(1).Trim() : Name;
        public IEquationNode AssociatedSchematicNode => p.FindEqnNodeByName(UnNegatedName, false);
        public bool IsSumOfAbove => AssociatedSchematicNode?.IsSumOfAbove == true;
    }
}
