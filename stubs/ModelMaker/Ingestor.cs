// Stand-in for the engine's sheet ingestor: the labels of a column range become items of the open
// model (with their row's numbers as values and their comment); labels met more than once are
// reported with where they are.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using ModelMaker;
using ModelMakerEngine;
using SpreadsheetGear;

namespace Ingestor
{
    /// <summary>A row of a sheet; the label sits in column A.</summary>
    public partial class SheetRowRef
    {
        public SheetRowRef(string worksheetName, int rowNumber) { WorksheetName = worksheetName; RowNumber = rowNumber; }
        public string WorksheetName { get; }
        /// <summary>One-based.</summary>
        public int RowNumber { get; }
        /// <summary>The sheet-qualified address, e.g. 'Sheet 1'!A5.</summary>
        public string workbookLevelAddress => "'" + WorksheetName.Replace("'", "''") + "'!A" + RowNumber;
        /// <summary>The in-workbook hyperlink location, e.g. #'Sheet 1'!A5.</summary>
        public override string ToString() => "#" + workbookLevelAddress;
    }

    public partial class IngestorManager
    {
        readonly object excelApp;
        readonly bool createWindow;
        readonly Dictionary<string, List<SheetRowRef>> seen = new Dictionary<string, List<SheetRowRef>>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, int> reported = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);

        public IngestorManager(object excelApp, bool createWindowIfNone) { this.excelApp = excelApp; createWindow = createWindowIfNone; }

        /// <summary>Labels met more than once, with the places not yet given by an earlier call.</summary>
        public Dictionary<string, List<SheetRowRef>> DuplicateNames { get; private set; } = new Dictionary<string, List<SheetRowRef>>();

        /// <summary>Puts each label of the column range into the open model as an item of the sheet's group.</summary>
        public void Ingest(IRange labels, ModelMakerOptions options, string sheetName, string workbookFullName, Dictionary<string, string> comments)
        {
            var c = AppContainer.ActiveContainer;
            if (c == null && createWindow)
            {
                c = AppContainerManager.CreateAppContainer(excelApp);
                AppContainerManager.TryRunAppContainer(c);
                for (int i = 0; i < 120 && !c.IsRunning; i++) Thread.Sleep(250);
            }
            if (c == null || !c.IsRunning) throw new InvalidOperationException("There is no Calmeto model window to import into");

            var ws = labels.Worksheet;
            var used = ws.UsedRange;
            var lastCol = used.Column + used.ColumnCount - 1;
            var rows = new List<(string label, string values, SheetRowRef where)>();
            for (int r = labels.Row; r < labels.Row + labels.RowCount; r++)
            {
                var label = ws.Cells[r, labels.Column].Text?.Trim();
                if (string.IsNullOrEmpty(label)) continue;
                var nums = new List<string>();
                for (int col = labels.Column + 1; col <= lastCol; col++)
                    if (ws.Cells[r, col].Value is double d) nums.Add(d.ToString(CultureInfo.InvariantCulture));
                rows.Add((label, nums.Count == 0 ? "" : nums.Count == 1 ? nums[0] : "{" + string.Join(",", nums) + "}", new SheetRowRef(sheetName, r + 1)));
            }

            var dup = new Dictionary<string, List<SheetRowRef>>();
            c.Invoke(() =>
            {
                var p = c.MainScreen.Project;
                var group = p.TopLevelGroups.FirstOrDefault(g => g.Name == sheetName) ?? p.AddGroup(sheetName);
                foreach (var (label, values, where) in rows)
                {
                    var first = !seen.TryGetValue(label, out var places);
                    if (first) seen[label] = places = new List<SheetRowRef>();
                    places.Add(where);
                    if (!first) continue;
                    var n = p.FindEqnNodeByName(label, false) ?? p.AddNewVariable();
                    n.Name = label;
                    n.Group = group;
                    if (values != "") n.EquationLocal = values;
                    if (comments != null && comments.TryGetValue(label, out var cm)) n.Comment = cm;
                }
            });
            foreach (var kv in seen.Where(kv => kv.Value.Count > 1))
            {
                reported.TryGetValue(kv.Key, out var done);
                if (done < kv.Value.Count) dup[kv.Key] = kv.Value.Skip(done).ToList();
                reported[kv.Key] = kv.Value.Count;
            }
            DuplicateNames = dup;
        }
    }
}
