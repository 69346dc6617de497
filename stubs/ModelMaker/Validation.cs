// Stand-in for the engine's diagram validation: problems computed from the model (placeholders
// with no formula, invalid formulas, names the model lacks, balances not written as BEG() + ...,
// repeated names, report lines naming missing items, sheet names too long for a multi-sheet
// layout; the preview adds circular references).
using System;
using System.Collections.Generic;
using System.Linq;
using ModelMakerEngine;

namespace ModelMakerEngine
{
    public enum Severity { Info, Warn, Error, ModelError }

    public partial interface IProblem
    {
        Severity Severity { get; }
        /// <summary>Short fixed name of the rule, e.g. "UnknownItem".</summary>
        string Code { get; }
        string Message { get; }
        /// <summary>The item the problem is on, or "" for the whole model.</summary>
        string ItemName { get; }
    }
    public partial class Problem : IProblem
    {
        public Problem(Severity severity, string code, string itemName, string message) { Severity = severity; Code = code; ItemName = itemName ?? ""; Message = message; }
        public Severity Severity { get; }
        public string Code { get; }
        public string Message { get; }
        public string ItemName { get; }
        public override string ToString() => Severity + ": " + Message;
    }

    public partial interface IDiagramValidator { bool EquationConsistentWithDiagram(IEquationNode variable); }

    /// <summary>Records each problem on its item (or on the project when it names none).</summary>
    public static partial class NodeLevelFindings
    {
        public static void Append(IProject project, IEnumerable<IProblem> problems)
        {
            foreach (var n in project.EquationNodes()) n.Findings.Clear();
            project.Findings.Clear();
            foreach (var p in problems ?? Enumerable.Empty<IProblem>())
                (project.FindEqnNodeByName(p.ItemName, false)?.Findings ?? project.Findings).Add(p);
        }
    }
}

namespace ModelMaker
{
    public partial class SchematicReportHandler
    {
        public SchematicReportHandler(IProject project) { Project = project; }
        public IProject Project { get; }
        public IEnumerable<IReport> Reports => Project.Reports;
    }

    /// <summary>Where a validation run with UI shows its summary.</summary>
    public partial class ContentsPageHandler { public string Text { get; internal set; } = ""; }

    public partial class DiagramValidator : IDiagramValidator
    {
        public List<IProblem> ValidateDiagram(IProject project, SchematicReportHandler reports, ModelMakerOptions options, bool multiSheet, bool includeWarnings, bool showResults, bool stopAtFirstError)
        {
            var res = new List<IProblem>();
            var nodes = project.EquationNodes().ToList();
            foreach (var n in nodes) res.AddRange(Check(project, n));
            foreach (var g in nodes.GroupBy(n => n.Name, StringComparer.OrdinalIgnoreCase).Where(g => g.Count() > 1))
                res.Add(new Problem(Severity.ModelError, "DuplicateName", g.Key, "[" + g.Key + "] is defined " + g.Count() + " times"));
            foreach (var r in reports?.Reports ?? project.Reports)
                foreach (var l in r.ReportLines.Where(l => l.AssociatedSchematicNode == null))
                    res.Add(new Problem(Severity.Error, "UnknownReportItem", "", "Report '" + r.Title + "' lists " + l.UnNegatedName + ", which is not in the model"));
            if (multiSheet)
                foreach (var g in nodes.Select(n => n.Group).Where(g => g != null).Distinct().Where(g => g.FullyQualifiedName.Length > 31))
                    res.Add(new Problem(Severity.Warn, "SheetNameTooLong", "", "Group '" + g.FullyQualifiedName + "' is longer than the 31 characters a sheet name may have"));
            if (!includeWarnings) res.RemoveAll(p => p.Severity < Severity.Error);
            if (stopAtFirstError) res = res.Where(p => p.Severity >= Severity.Error).Take(1).ToList();
            return res;
        }

        public bool EquationConsistentWithDiagram(IEquationNode variable) => variable.P() == null || !Check(variable.P(), variable).Any(p => p.Severity >= Severity.Error);

        internal static IEnumerable<IProblem> Check(IProject project, IEquationNode n)
        {
            var f = n.EquationDRATAREXInternal;
            var name = n.Name;
            if (string.IsNullOrEmpty(f))
            {
                if (!n.IsSumOfAbove) yield return new Problem(Severity.Warn, "EmptyPlaceholder", name, "[" + name + "] is a placeholder with no formula");
                yield break;
            }
            if (!NativeParser.IsValidDRATAREXFormula(f)) yield return new Problem(Severity.Error, "InvalidFormula", name, "[" + name + "] has an invalid formula: " + f);
            foreach (var r in NativeParser.References(f).Where(r => project.FindEqnNodeByName(r, false) == null && !NativeParser.BuiltInItems.Contains(r)))
                yield return new Problem(Severity.Error, "UnknownItem", name, "[" + name + "] refers to [" + r + "], which is not in the model");
            if (n.IsBalance && !f.Replace(" ", "").StartsWith("BEG()", StringComparison.OrdinalIgnoreCase))
                yield return new Problem(Severity.Warn, "BalanceWithoutBEG", name, "[" + name + "] is a balance but its formula does not start with BEG()");
        }

        /// <summary>Items whose formulas depend on themselves in the same period (BEG, PREVIOUSVALUE and DELAY break a loop).</summary>
        internal static IEnumerable<IProblem> Circularities(IProject project)
        {
            var done = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            var inLoop = new List<string>();
            var path = new List<string>();
            void Visit(IEquationNode n)
            {
                var at = path.FindIndex(x => x.Equals(n.Name, StringComparison.OrdinalIgnoreCase));
                if (at >= 0) { inLoop.AddRange(path.Skip(at).Where(x => !inLoop.Contains(x))); return; }
                if (!done.Add(n.Name)) return;
                path.Add(n.Name);
                foreach (var r in NativeParser.References(n.EquationDRATAREXInternal, true))
                {
                    var c = project.FindEqnNodeByName(r, false);
                    if (c != null) Visit(c);
                }
                path.RemoveAt(path.Count - 1);
            }
            foreach (var n in project.EquationNodes()) Visit(n);
            return inLoop.Select(x => new Problem(Severity.ModelError, "Circular", x, "[" + x + "] is part of a circular calculation")).ToList();
        }
    }

    static partial class NodeExt
    {
        internal static IProject P(this IEquationNode n) => (n as EquationNode)?.P;
    }
}
