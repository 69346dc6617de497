// Stand-in for Excel's Worksheet, Comment(s), ListObject and Chart (NetOffice.ExcelApi), over ClosedXML.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using ClosedXML.Excel;
using NetOffice.ExcelApi.Enums;
using NetOffice.Exceptions;

namespace NetOffice.ExcelApi
{
    public partial class Worksheet : Microsoft.Office.Interop.Excel.Worksheet
    {
        internal IXLWorksheet X;
        internal Worksheet(Workbook wb, IXLWorksheet x) { Parent = wb; X = x; }

        public Workbook Parent { get; private set; }
        public Application Application => Parent.Application;
        public string Name { get => X.Name; set => X.Name = value; }
        public Range Cells => new Range(this, 1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber);
        /// <summary>From the first to the last cell in use ($A$1 on an empty sheet).</summary>
        public Range UsedRange
        {
            get
            {
                var u = X.RangeUsed(XLCellsUsedOptions.AllContents);
                if (u == null) return new Range(this, 1, 1, 1, 1);
                var a = u.RangeAddress;
                return new Range(this, a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber);
            }
        }
        public Comments Comments => new Comments(X.CellsUsed(XLCellsUsedOptions.Comments).Where(c => c.HasComment).Select(c => new Comment(new Range(this, c.Address.RowNumber, c.Address.ColumnNumber, c.Address.RowNumber, c.Address.ColumnNumber))).ToList());

        Microsoft.Office.Interop.Excel.Range Microsoft.Office.Interop.Excel.Worksheet.get_Range(object Cell1, object Cell2) => Range(Cell1, Cell2);

        /// <summary>A1 references ("B2", "A1:C3", "A:B", "3:4"), structured references ("Table1[Region]",
        /// "Table1[[#Headers],[Region]]"), workbook names, or the block between two ranges.</summary>
        public Range Range(object Cell1, object Cell2 = null)
        {
            if (Cell1 is Range a)
            {
                var b = Cell2 as Range ?? a;
                return new Range(this, Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2));
            }
            var s = Convert.ToString(Cell1).Trim().Replace("$", "");
            if (Cell2 != null) s += ":" + Convert.ToString(Cell2).Replace("$", "");
            var m = Regex.Match(s, @"^([A-Za-z]{1,3})?(\d+)?(?::([A-Za-z]{1,3})?(\d+)?)?$");
            if (s.Length > 0 && m.Success && (m.Groups[1].Success || m.Groups[2].Success))
            {
                int r1 = m.Groups[2].Success ? int.Parse(m.Groups[2].Value) : 1, c1 = m.Groups[1].Success ? XLHelper.GetColumnNumberFromLetter(m.Groups[1].Value) : 1;
                bool pair = s.Contains(":");
                int r2 = pair ? (m.Groups[4].Success ? int.Parse(m.Groups[4].Value) : XLHelper.MaxRowNumber) : m.Groups[2].Success ? r1 : XLHelper.MaxRowNumber;
                int c2 = pair ? (m.Groups[3].Success ? XLHelper.GetColumnNumberFromLetter(m.Groups[3].Value) : XLHelper.MaxColumnNumber) : m.Groups[1].Success ? c1 : XLHelper.MaxColumnNumber;
                return new Range(this, Math.Min(r1, r2), Math.Min(c1, c2), Math.Max(r1, r2), Math.Max(c1, c2));
            }
            var t = Regex.Match(s, @"^([^\[\]]+)\[(.*)\]$");
            if (t.Success) return TableRange(t.Groups[1].Value, t.Groups[2].Value);
            var n = Parent.Names.FirstOrDefault(x => string.Equals(x.Name, s, StringComparison.OrdinalIgnoreCase));
            if (n != null) return n.RefersToRange;
            throw new NetOfficeCOMException("'" + Cell1 + "' is not a valid reference.");
        }

        Range TableRange(string table, string spec)
        {
            var lo = Parent.SheetList.SelectMany(w => w.X.Tables.Select(t => new ListObject(w, t))).FirstOrDefault(l => string.Equals(l.Name, table, StringComparison.OrdinalIgnoreCase))
                ?? throw new NetOfficeCOMException("No table named '" + table + "'.");
            var parts = spec.Trim('[', ']').Split(new[] { "],[", "], [" }, StringSplitOptions.None).Select(p => p.Trim('[', ']', ' ')).ToList();
            var area = parts.FirstOrDefault(p => p.StartsWith("#"))?.ToLowerInvariant();
            var all = lo.Range;
            Range rows = area == "#all" ? all : area == "#headers" ? lo.HeaderRowRange : area == "#totals" ? lo.TotalsRowRange : lo.DataBodyRange;
            if (rows == null) throw new NetOfficeCOMException("The table has no such part: " + spec);
            var cols = parts.Where(p => p.Length > 0 && !p.StartsWith("#")).ToList();
            if (cols.Count == 0) return rows;
            var heads = lo.X.Fields.Select(f => f.Name).ToList();
            int ci = heads.FindIndex(h => string.Equals(h, cols[0], StringComparison.OrdinalIgnoreCase));
            if (ci < 0) throw new NetOfficeCOMException("The table has no column '" + cols[0] + "'.");
            return new Range(lo.Sheet, rows.R1, all.C1 + ci, rows.R2, all.C1 + ci);
        }

        public void Activate() { Parent.ActiveSheet = this; Parent.Activate(); }
        public void Select(object Replace = null)
        {
            if (Replace is bool r && !r) { if (!Parent.Selected.Contains(this)) Parent.Selected.Add(this); }
            else Activate();
        }

        /// <summary>Removes the sheet; names that pointed at it become #REF!. The last sheet cannot go.</summary>
        public void Delete()
        {
            if (Parent.SheetList.Count <= 1) throw new NetOfficeCOMException("A workbook must contain at least one visible worksheet.");
            var quoted = "'" + Name.Replace("'", "''") + "'!";
            foreach (var d in Parent.X.DefinedNames.ToList())
                if (d.RefersTo.IndexOf(Name + "!", StringComparison.OrdinalIgnoreCase) >= 0 || d.RefersTo.IndexOf(quoted, StringComparison.OrdinalIgnoreCase) >= 0)
                    d.RefersTo = "#REF!";
            Parent.Selected.Remove(this);
            X.Delete();
        }

        /// <summary>Moves the sheet before the given sheet, also into another workbook; a workbook left without sheets closes.</summary>
        public void Move(object Before = null, object After = null)
        {
            // A call with neither Before nor After throws here, where Excel moves the sheet into a
            // new workbook.
            var target = (Before ?? After) as Worksheet ?? throw new NetOfficeCOMException("Move needs a sheet to go before or after.");
            int pos = target.X.Position + (After != null ? 1 : 0);
            if (target.Parent == Parent) { X.Position = pos; return; }
            var from = Parent;
            var name = Name;
            var taken = new HashSet<string>(target.Parent.SheetList.Select(s => s.Name), StringComparer.OrdinalIgnoreCase);
            for (int i = 2; taken.Contains(name); i++) name = Name + " (" + i + ")";
            var copy = X.CopyTo(target.Parent.X, name, pos);
            if (from.SheetList.Count <= 1) from.Close(false); else X.Delete();
            X = copy; Parent = target.Parent;
            Activate();
        }

        /// <summary>Writes the used range as CSV (xlCSV) or saves the workbook under the new name.</summary>
        public void SaveAs(string Filename, object FileFormat = null)
        {
            if (FileFormat is XlFileFormat f && f == XlFileFormat.xlCSV) { Activate(); Parent.SaveAs(Filename, XlFileFormat.xlCSV); }
            else Parent.SaveAs(Filename, FileFormat);
        }

        internal void WriteCsv(string path)
        {
            var sb = new StringBuilder();
            var u = X.RangeUsed(XLCellsUsedOptions.AllContents);
            if (u != null)
                foreach (var row in u.Rows())
                    sb.Append(string.Join(",", row.Cells().Select(c => Csv(NetOffice.ExcelApi.Range.TextOf(c))))).Append("\r\n");
            System.IO.File.WriteAllText(path, sb.ToString());
        }

        static string Csv(string s) => s.IndexOfAny(new[] { ',', '"', '\r', '\n' }) >= 0 ? "\"" + s.Replace("\"", "\"\"") + "\"" : s;
    }

    public partial class Comments : IEnumerable<Comment>
    {
        readonly List<Comment> _l;
        internal Comments(List<Comment> l) { _l = l; }
        public int Count => _l.Count;
        public Comment this[int Index] => _l[Index - 1];
        public IEnumerator<Comment> GetEnumerator() => _l.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class Comment
    {
        internal Comment(Range cell) { Parent = cell; }
        /// <summary>The cell the comment is on.</summary>
        public Range Parent { get; }
        public string Text(object Text = null, object Start = null, object Overwrite = null)
        {
            var c = Parent.Cell.GetComment();
            // Start and Overwrite are ignored, so a given Text always replaces the whole comment,
            // where Excel uses them to place text at a position.
            if (Text != null) { c.ClearText(); c.AddText(Convert.ToString(Text)); }
            return c.Text;
        }
    }

    /// <summary>A table on a sheet: its whole range, header row, data body and totals row.</summary>
    public partial class ListObject
    {
        internal readonly Worksheet Sheet;
        internal readonly IXLTable X;
        internal ListObject(Worksheet ws, IXLTable t) { Sheet = ws; X = t; }
        public string Name => X.Name;
        public Range Range { get { var a = X.RangeAddress; return new Range(Sheet, a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber); } }
        public Range HeaderRowRange => X.ShowHeaderRow ? Range.Resize(1) : null;
        public Range TotalsRowRange => X.ShowTotalsRow ? Range.Offset(Range.R2 - Range.R1, 0).Resize(1) : null;
        public Range DataBodyRange
        {
            get
            {
                var a = Range;
                int r1 = a.R1 + (X.ShowHeaderRow ? 1 : 0), r2 = a.R2 - (X.ShowTotalsRow ? 1 : 0);
                return r1 > r2 ? null : new Range(Sheet, r1, a.C1, r2, a.C2);
            }
        }
    }

    /// <summary>A chart sheet (files read through ClosedXML bring none).</summary>
    public partial class Chart
    {
        public string Name { get; set; }
        public Application Application { get; internal set; }
        /// <summary>
        /// This does nothing here, where Excel removes the chart.
        /// </summary>
        public void Delete() { }
    }
}
