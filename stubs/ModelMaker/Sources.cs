// Stand-in for the engine's link between the model and the workbook it writes: items with
// elements (dimensions), and each item's named ranges in a SpreadsheetGear workbook. Named-range
// convention: the item's ExcelNameName; "<name>.<elements>" per element combination;
// "<name>_Closing" for a corkscrew balance's closing row.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using SpreadsheetGear;

namespace ModelMakerEngine
{
    /// <summary>One element of each of an item's dimensions, e.g. "North,Retail".</summary>
    public sealed partial class MMElements : IEquatable<MMElements>
    {
        public MMElements(IEnumerable<string> elements) { Elements = elements.ToList(); }
        public IReadOnlyList<string> Elements { get; }
        /// <summary>Parses elements for the item; ArgumentOutOfRangeException when they are not the item's.</summary>
        public static MMElements FromString(IEquationNode node, string text)
        {
            var parts = (text ?? "").Trim('"').Split(',').Select(s => s.Trim()).ToList();
            var dims = node.Dimensions;
            if (parts.Count != dims.Count) throw new ArgumentOutOfRangeException(nameof(text), text, node.Name + " has " + dims.Count + " dimension(s)");
            var found = parts.Select((p, i) => dims[i].Elements.FirstOrDefault(e => e.Equals(p, StringComparison.OrdinalIgnoreCase))).ToList();
            if (found.Contains(null)) throw new ArgumentOutOfRangeException(nameof(text), text, "not an element of " + node.Name);
            return new MMElements(found);
        }
        public bool Equals(MMElements o) => o != null && Elements.SequenceEqual(o.Elements, StringComparer.OrdinalIgnoreCase);
        public override bool Equals(object o) => Equals(o as MMElements);
        public override int GetHashCode() => ToString().ToUpperInvariant().GetHashCode();
        public override string ToString() => string.Join(",", Elements);
    }

    public partial class MMDimension
    {
        public MMDimension(string name, IEnumerable<string> elements) { Name = name; Elements = elements.ToList(); }
        public string Name { get; }
        public List<string> Elements { get; }
    }

    public partial class MMDimensions : List<MMDimension>
    {
        public void Add(string name, params string[] elements) => Add(new MMDimension(name, elements));
        public IEnumerable<MMElements> AllCombinations =>
            Count == 0 ? Enumerable.Empty<MMElements>() :
            this.Aggregate((IEnumerable<List<string>>)new[] { new List<string>() }, (acc, d) => acc.SelectMany(a => d.Elements.Select(e => a.Concat(new[] { e }).ToList())))
                .Select(l => new MMElements(l)).ToList();
    }

    /// <summary>A workbook the model writes into.</summary>
    public partial interface IWorkbookExtended : IWorkbook { }
    public partial class WorkbookExtended : IWorkbookExtended
    {
        readonly IWorkbook b;
        public WorkbookExtended(IWorkbook workbook) { b = workbook; }
        public IWorkbookSet WorkbookSet => b.WorkbookSet;
        public IWorksheets Worksheets => b.Worksheets;
        public INames Names => b.Names;
        public string FullName => b.FullName;
        public string Name => b.Name;
        public void Save() => b.Save();
        public void SaveAs(string filename, FileFormat fileFormat) => b.SaveAs(filename, fileFormat);
        public void Close() => b.Close();
    }

    public partial interface ISourceModelVariable
    {
        string Name { get; }
        IEquationNode Node { get; }
        bool IsInput { get; }
        bool IsSumOfAbove { get; }
        bool IsMultiValueInput { get; }
        bool IsBalance { get; }
        bool IsBalanceButNotCorkscrew { get; }
        bool IsReportLine { get; }
        bool OnPrimaryTimeAxis { get; }
        bool HasDimensions { get; }
        MMDimensions Dimensions { get; }
        string SourceFormula { get; }
        string UnitsSource { get; }
        IEnumerable<MMElements> ElementCombinations();
        List<object> GetMultiValueInputs(MMElements elements);
        string ConstantValue(TimeAxis axis, MMElements elements);
        IName GetAssociatedNamedRange(MMElements elements);
        IName GetAssociatedNamedRangeClosing(MMElements elements);
        void ExtendVisibleNamedRanges(Dictionary<TimeAxis, TimePeriod> timePeriods);
    }

    /// <summary>The model's items by name, each bound to its named ranges in a workbook.</summary>
    public partial class SourceModelVariables : Dictionary<string, ISourceModelVariable>
    {
        public SourceModelVariables(IProject project, IWorkbook workbook) : base(StringComparer.OrdinalIgnoreCase)
        {
            foreach (var n in project.EquationNodes()) this[n.Name] = new SourceModelVariable(n, workbook);
        }
    }

    partial class SourceModelVariable : ISourceModelVariable
    {
        readonly IWorkbook wb;
        public SourceModelVariable(IEquationNode node, IWorkbook workbook) { Node = node; wb = workbook; }
        public IEquationNode Node { get; }
        public string Name => Node.Name;
        public bool IsInput => Node.IsInput;
        public bool IsSumOfAbove => Node.IsSumOfAbove;
        public bool IsMultiValueInput => Node.IsMultiValueInput;
        public bool IsBalance => Node.IsBalance;
        public bool IsBalanceButNotCorkscrew => Node.IsBalanceButNotCorkscrew;
        public bool IsReportLine => Node.IsReportLineItem;
        public bool OnPrimaryTimeAxis => Node.Axis == TimeAxis.Primary;
        public bool HasDimensions => Node.Dimensions.Count > 0;
        public MMDimensions Dimensions => Node.Dimensions;
        public string SourceFormula => Node.EquationDRATAREXInternal;
        public string UnitsSource => Node.Units?.ExternalRepresentation() ?? "";
        public IEnumerable<MMElements> ElementCombinations() => Node.Dimensions.AllCombinations;
        /// <summary>The values of a {list} input (the same for every element combination).</summary>
        public List<object> GetMultiValueInputs(MMElements elements) =>
            SourceFormula.Trim('{', '}').Split(',', ';').Select(s => s.Trim()).Select(s => s == "" ? null : double.TryParse(s, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var d) ? (object)d : s.Trim('"')).ToList();
        public string ConstantValue(TimeAxis axis, MMElements elements) => SourceFormula;
        string NameFor(MMElements e) => e == null ? Node.ExcelNameName : Node.ExcelNameNames.TryGetValue(e, out var n) ? n : null;
        IName Find(string name) => name == null ? null : wb.Names[name];
        public IName GetAssociatedNamedRange(MMElements elements) => Find(NameFor(elements));
        public IName GetAssociatedNamedRangeClosing(MMElements elements) => Find(NameFor(elements) + "_Closing");
        /// <summary>Widens each visible named range of this item to the periods of its time axis.</summary>
        public void ExtendVisibleNamedRanges(Dictionary<TimeAxis, TimePeriod> timePeriods)
        {
            if (timePeriods == null || !timePeriods.TryGetValue(Node.Axis, out var tp)) return;
            var combos = HasDimensions ? ElementCombinations().ToList() : new List<MMElements> { null };
            foreach (var n in combos.SelectMany(c => new[] { GetAssociatedNamedRange(c), GetAssociatedNamedRangeClosing(c) }))
            {
                var r = n?.RefersToRange;
                if (r == null || !n.Visible) continue;
                var wide = r.Worksheet.Cells[r.Row, r.Column, r.Row + r.RowCount - 1, r.Column + tp.NumberOfPeriods - 1];
                n.RefersTo = "='" + r.Worksheet.Name + "'!" + wide.GetAddress(true, true, ReferenceStyle.A1, false, null);
            }
        }
    }
}
