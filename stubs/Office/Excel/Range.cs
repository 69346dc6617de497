// Stand-in for Excel's Range and Font (NetOffice.ExcelApi): a block of cells on a ClosedXML sheet.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using ClosedXML.Excel;
using NetOffice.ExcelApi.Enums;
using NetOffice.Exceptions;

namespace NetOffice.ExcelApi
{
    public partial class Range : Microsoft.Office.Interop.Excel.Range, IEnumerable<Range>
    {
        internal Worksheet Sheet;
        internal int R1, C1, R2, C2;
        /// <summary>0: cells, 1: rows, 2: columns (what Count, Item and enumeration walk).</summary>
        internal int Kind;
        /// <summary>The blocks of a range of several areas (SpecialCells); null for one block.</summary>
        internal List<Range> AreaList;

        internal Range(Worksheet ws, int r1, int c1, int r2, int c2, int kind = 0)
        {
            if (r1 < 1 || c1 < 1 || r2 > XLHelper.MaxRowNumber || c2 > XLHelper.MaxColumnNumber) throw new NetOfficeCOMException("The range lies outside the sheet.");
            Sheet = ws; R1 = r1; C1 = c1; R2 = r2; C2 = c2; Kind = kind;
        }

        /// <summary>Wraps a range that came as a COM object (here: one of these ranges, or nothing).</summary>
        public Range(object factory, object parentObject, object comProxy)
        {
            if (comProxy is Range r) { Sheet = r.Sheet; R1 = r.R1; C1 = r.C1; R2 = r.R2; C2 = r.C2; Kind = r.Kind; }
        }

        internal IXLWorksheet X => Sheet.X;
        internal IXLCell Cell => X.Cell(R1, C1);
        IXLRange XR => X.Range(R1, C1, R2, C2);
        bool WholeColumns => R1 == 1 && R2 == XLHelper.MaxRowNumber;
        IEnumerable<IXLCell> CellsIn => Enumerable.Range(R1, R2 - R1 + 1).SelectMany(r => Enumerable.Range(C1, C2 - C1 + 1).Select(c => X.Cell(r, c)));

        public Application Application => Sheet.Application;
        public Worksheet Worksheet => Sheet;
        public int Row => R1;
        public int Column => C1;
        public int Count => AreaList != null ? AreaList.Sum(a => a.Count) : (int)Math.Min(int.MaxValue, Kind == 1 ? R2 - R1 + 1 : Kind == 2 ? C2 - C1 + 1 : (long)(R2 - R1 + 1) * (C2 - C1 + 1));
        public Range Cells => new Range(Sheet, R1, C1, R2, C2);
        public Range Rows => new Range(Sheet, R1, C1, R2, C2, 1);
        public Range Columns => new Range(Sheet, R1, C1, R2, C2, 2);
        public Range EntireColumn => new Range(Sheet, 1, C1, XLHelper.MaxRowNumber, C2);

        /// <summary>Item(row, column) counts from the range's top-left cell (1-based, may pass its edge);
        /// Item(n) walks cells row by row, or rows/columns of a Rows/Columns range.</summary>
        public Range this[object RowIndex, object ColumnIndex = null]
        {
            get
            {
                int i = Convert.ToInt32(RowIndex);
                if (ColumnIndex != null) { int r = R1 + i - 1, c = C1 + Convert.ToInt32(ColumnIndex) - 1; return new Range(Sheet, r, c, r, c); }
                if (Kind == 1) return new Range(Sheet, R1 + i - 1, C1, R1 + i - 1, C2);
                if (Kind == 2) return new Range(Sheet, R1, C1 + i - 1, R2, C1 + i - 1);
                int w = C2 - C1 + 1, rr = R1 + (i - 1) / w, cc = C1 + (i - 1) % w;
                return new Range(Sheet, rr, cc, rr, cc);
            }
        }

        public Range Offset(object RowOffset = null, object ColumnOffset = null)
        {
            int dr = Convert.ToInt32(RowOffset ?? 0), dc = Convert.ToInt32(ColumnOffset ?? 0);
            return new Range(Sheet, R1 + dr, C1 + dc, R2 + dr, C2 + dc);
        }

        public Range Resize(object RowSize = null, object ColumnSize = null) =>
            new Range(Sheet, R1, C1, RowSize == null ? R2 : R1 + Convert.ToInt32(RowSize) - 1, ColumnSize == null ? C2 : C1 + Convert.ToInt32(ColumnSize) - 1);

        /// <summary>One cell's value, or a 1-based object(,) for several. Setting takes a value for every
        /// cell or an array; text is read as Excel reads typing (=formula, number, else text).</summary>
        public object Value
        {
            get => Grid(ValueOf);
            set => Put(value, SetValue);
        }

        /// <summary>The A1 formula ("=..."), or the constant as text. Like Excel, a reference naming this workbook is kept without its name.</summary>
        public object Formula
        {
            get => Grid(FormulaOf);
            set => Put(value is string s ? s.Replace("[" + Sheet.Parent.Name + "]", "") : value, SetValue);
        }
        public object FormulaArray
        {
            get => FormulaOf(Cell);
            set { var s = Convert.ToString(value); XR.FormulaArrayA1 = s.StartsWith("=") ? s.Substring(1) : s; }
        }
        /// <summary>
        /// Formula2 here is the same as Formula, while in Excel it reads and writes dynamic-array
        /// formulas, which can differ from Formula.
        /// </summary>
        public object Formula2 { get => Formula; set => Formula = value; }

        /// <summary>The cells of the range that hold formulas (xlCellTypeFormulas) or constants, as blocks by row; none found is an error.</summary>
        public Range SpecialCells(XlCellType Type, object Value = null)
        {
            // The Value argument is ignored, and any Type but xlCellTypeFormulas picks constants,
            // where Excel filters by Value and has other types such as blanks. Each cell found
            // becomes its own one-cell area, where Excel joins neighbouring cells into larger
            // areas.
            var rows = (WholeColumns || (C1 == 1 && C2 == XLHelper.MaxColumnNumber) ? X.CellsUsed(XLCellsUsedOptions.AllContents) : XR.CellsUsed(XLCellsUsedOptions.AllContents))
                .Where(c => Type == XlCellType.xlCellTypeFormulas ? c.HasFormula : !c.HasFormula && !c.IsEmpty())
                .Where(c => c.Address.RowNumber >= R1 && c.Address.RowNumber <= R2 && c.Address.ColumnNumber >= C1 && c.Address.ColumnNumber <= C2)
                .Select(c => new Range(Sheet, c.Address.RowNumber, c.Address.ColumnNumber, c.Address.RowNumber, c.Address.ColumnNumber)).ToList();
            if (rows.Count == 0) throw new NetOfficeCOMException("No cells were found.");
            var first = rows[0];
            return new Range(Sheet, first.R1, first.C1, first.R2, first.C2) { AreaList = rows.Count == 1 ? null : rows };
        }

        /// <summary>The first cell's value as shown.</summary>
        public object Text => TextOf(Cell);

        /// <summary>
        /// For several cells the getter gives the first cell's format, where Excel gives null when
        /// the formats differ.
        /// </summary>
        public object NumberFormat { get => Cell.Style.NumberFormat.Format; set => Style(s => s.NumberFormat.Format = Convert.ToString(value)); }
        public object HorizontalAlignment
        {
            // Only left, right and centre are told apart here, so other alignments read and write
            // as general. For several cells this gives the first cell's alignment, where Excel
            // gives null when they differ.
            get => Cell.Style.Alignment.Horizontal == XLAlignmentHorizontalValues.Left ? XlHAlign.xlHAlignLeft : Cell.Style.Alignment.Horizontal == XLAlignmentHorizontalValues.Right ? XlHAlign.xlHAlignRight
                : Cell.Style.Alignment.Horizontal == XLAlignmentHorizontalValues.Center ? XlHAlign.xlHAlignCenter : XlHAlign.xlHAlignGeneral;
            set
            {
                var h = (XlHAlign)Convert.ToInt32(value);
                Style(s => s.Alignment.Horizontal = h == XlHAlign.xlHAlignLeft ? XLAlignmentHorizontalValues.Left : h == XlHAlign.xlHAlignRight ? XLAlignmentHorizontalValues.Right
                    : h == XlHAlign.xlHAlignCenter ? XLAlignmentHorizontalValues.Center : XLAlignmentHorizontalValues.General);
            }
        }
        public Font Font => new Font(this);
        /// <summary>Width of the first column in characters; setting sets every column of the range.</summary>
        public object ColumnWidth
        {
            // This gives the first column's width, where Excel gives null when the columns' widths
            // differ.
            get => X.Column(C1).Width;
            set { for (int c = C1; c <= C2; c++) X.Column(c).Width = Convert.ToDouble(value); }
        }

        /// <summary>Fits the widths of the range's columns to their contents.</summary>
        public object AutoFit() { X.Columns(C1, C2).AdjustToContents(); return true; }

        /// <summary>Sorts the rows of the range by one key column; the first row joins the sort unless Header is xlYes.
        /// Blanks go last, numbers before text, text compares without case; cells move with their formats.</summary>
        public object Sort(object Key1 = null, XlSortOrder Order1 = XlSortOrder.xlAscending, object Key2 = null, object Type = null, XlSortOrder Order2 = XlSortOrder.xlAscending,
            object Key3 = null, XlSortOrder Order3 = XlSortOrder.xlAscending, object Header = null)
        {
            // Key2, Key3, their orders and Type are ignored, and xlGuess counts as no header.
            // Excel sorts by up to three keys and guesses a header for xlGuess.
            int top = Header is XlYesNoGuess h && h == XlYesNoGuess.xlYes ? R1 + 1 : R1;
            if (top > R2) return true;
            int key = (Key1 is Range k ? k.C1 : C1), w = C2 - C1 + 1;
            var rows = Enumerable.Range(top, R2 - top + 1).ToList();
            var keys = rows.ToDictionary(r => r, r => X.Cell(r, key).Value);
            int Rank(XLCellValue v) => v.Type == XLDataType.Number || v.Type == XLDataType.DateTime || v.Type == XLDataType.TimeSpan ? 0 : v.Type == XLDataType.Text ? 1 : v.Type == XLDataType.Boolean ? 2 : 3;
            int Cmp(XLCellValue a, XLCellValue b) => Rank(a) != Rank(b) ? Rank(a).CompareTo(Rank(b)) : Rank(a) == 0 ? a.GetUnifiedNumber().CompareTo(b.GetUnifiedNumber())
                : Rank(a) == 1 ? string.Compare(a.GetText(), b.GetText(), StringComparison.CurrentCultureIgnoreCase) : Rank(a) == 2 ? a.GetBoolean().CompareTo(b.GetBoolean()) : 0;
            var filled = rows.Where(r => !keys[r].IsBlank).ToList();
            var order = filled.OrderBy(r => r, Comparer<int>.Create((a, b) => Order1 == XlSortOrder.xlDescending ? Cmp(keys[b], keys[a]) : Cmp(keys[a], keys[b])))
                .Concat(rows.Where(r => keys[r].IsBlank)).ToList();
            if (order.SequenceEqual(rows)) return true;
            var temp = X.Workbook.AddWorksheet("~sort" + Guid.NewGuid().ToString("N").Substring(0, 8));
            X.Range(top, C1, R2, C2).CopyTo(temp.Cell(1, 1));
            for (int i = 0; i < order.Count; i++) temp.Range(order[i] - top + 1, 1, order[i] - top + 1, w).CopyTo(X.Cell(top + i, C1));
            temp.Delete();
            return true;
        }

        /// <summary>With no destination the range goes to the clipboard (for a paste elsewhere); else its cells are copied there.</summary>
        public object Copy(object Destination = null)
        {
            // Without a destination the range is only kept in OfficeClipboard.Copied, and the
            // system clipboard is left as it was, unlike Excel.
            if (Destination is Range d) XR.CopyTo(d.Cell);
            else OfficeClipboard.Copied = this;
            return true;
        }

        /// <summary>The first cell's comment, or null.</summary>
        public Comment Comment => Cell.HasComment ? new Comment(this[1]) : null;

        /// <summary>Comments the first cell; a cell that has a comment already refuses.</summary>
        public Comment AddComment(object Text = null)
        {
            if (Cell.HasComment) throw new NetOfficeCOMException("The cell " + Address(false, false) + " already has a comment.");
            Cell.CreateComment().AddText(Convert.ToString(Text ?? ""));
            return new Comment(this[1]);
        }

        /// <summary>The table the first cell belongs to, or null.</summary>
        public ListObject ListObject
        {
            get
            {
                var t = X.Tables.FirstOrDefault(x => { var a = x.RangeAddress; return R1 >= a.FirstAddress.RowNumber && R1 <= a.LastAddress.RowNumber && C1 >= a.FirstAddress.ColumnNumber && C1 <= a.LastAddress.ColumnNumber; });
                return t == null ? null : new ListObject(Sheet, t);
            }
        }

        /// <summary>"$A$1", "$A$1:$B$2", "$A:$B"; External adds [Book]Sheet!; xlR1C1 gives R1C1, relative to RelativeTo (default A1).</summary>
        public string Address(object RowAbsolute = null, object ColumnAbsolute = null, object ReferenceStyle = null, object External = null, object RelativeTo = null)
        {
            bool ra = !(RowAbsolute is bool a && !a), ca = !(ColumnAbsolute is bool b && !b);
            bool r1c1 = ReferenceStyle != null && Convert.ToInt32(ReferenceStyle) == (int)XlReferenceStyle.xlR1C1;
            var rel = RelativeTo as Range;
            string Cell1(int r, int c, bool row, bool col)
            {
                if (!r1c1) return (col && c > 0 ? "$" : "") + (c > 0 ? XLHelper.GetColumnLetterFromNumber(c) : "") + (row && r > 0 ? "$" : "") + (r > 0 ? r.ToString() : "");
                string Part(string l, int v, bool abs, int baseV) => v <= 0 ? "" : abs ? l + v : v == baseV ? l : l + "[" + (v - baseV) + "]";
                return Part("R", r, row, rel?.R1 ?? 1) + Part("C", c, col, rel?.C1 ?? 1);
            }
            string s;
            if (WholeColumns) s = Cell1(0, C1, ra, ca) + ":" + Cell1(0, C2, ra, ca);
            else if (C1 == 1 && C2 == XLHelper.MaxColumnNumber) s = Cell1(R1, 0, ra, ca) + ":" + Cell1(R2, 0, ra, ca);
            else s = Cell1(R1, C1, ra, ca) + (R1 == R2 && C1 == C2 ? "" : ":" + Cell1(R2, C2, ra, ca));
            if (AreaList != null) s = string.Join(",", AreaList.Select(x => x.Address(RowAbsolute, ColumnAbsolute, ReferenceStyle, false, RelativeTo)));
            if (!(External is bool e && e)) return s;
            var sheet = "[" + Sheet.Parent.Name + "]" + Sheet.Name;
            return (sheet.Any(ch => !char.IsLetterOrDigit(ch) && ch != '_' && ch != '.' && ch != '[' && ch != ']') ? "'" + sheet.Replace("'", "''") + "'" : sheet) + "!" + s;
        }

        /// <summary>
        /// This only activates the sheet, while Excel also makes this range the selection.
        /// </summary>
        public object Select() { Sheet.Activate(); return true; }

        public IEnumerator<Range> GetEnumerator()
        {
            if (AreaList != null) { foreach (var c in AreaList.SelectMany(a => a)) yield return c; yield break; }
            for (int i = 1; i <= Count; i++) yield return this[i];
        }
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        void Style(Action<IXLStyle> set)
        {
            if (WholeColumns) set(X.Columns(C1, C2).Style); else set(XR.Style);
        }

        object Grid(Func<IXLCell, object> f)
        {
            if (R1 == R2 && C1 == C2) return f(Cell);
            var a = Array.CreateInstance(typeof(object), new[] { R2 - R1 + 1, C2 - C1 + 1 }, new[] { 1, 1 });
            for (int r = R1; r <= R2; r++) for (int c = C1; c <= C2; c++) a.SetValue(f(X.Cell(r, c)), r - R1 + 1, c - C1 + 1);
            return a;
        }

        void Put(object v, Action<IXLCell, object> set)
        {
            if (v is Array a && a.Rank == 2)
            {
                int lr = a.GetLowerBound(0), lc = a.GetLowerBound(1);
                for (int r = R1; r <= R2; r++) for (int c = C1; c <= C2; c++)
                    set(X.Cell(r, c), r - R1 < a.GetLength(0) && c - C1 < a.GetLength(1) ? a.GetValue(lr + r - R1, lc + c - C1) : null);
            }
            else foreach (var cell in CellsIn) set(cell, v);
        }

        static void SetValue(IXLCell c, object v)
        {
            if (v is string s)
            {
                if (s.StartsWith("=") && s.Length > 1) { c.FormulaA1 = s.Substring(1); return; }
                if (double.TryParse(s, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.CurrentCulture, out var d)) { c.Value = d; return; }
            }
            if (c.HasFormula) c.FormulaA1 = null;
            c.Value = v == null ? Blank.Value : XLCellValue.FromObject(v, CultureInfo.CurrentCulture);
        }

        internal static object ToObject(XLCellValue v)
        {
            switch (v.Type)
            {
                case XLDataType.Blank: return null;
                case XLDataType.Boolean: return v.GetBoolean();
                case XLDataType.Number: return v.GetNumber();
                case XLDataType.Text: return v.GetText();
                case XLDataType.DateTime: return v.GetDateTime();
                case XLDataType.TimeSpan: return v.GetTimeSpan().TotalDays;
                default: return ErrorCode(v.GetError());
            }
        }

        static int ErrorCode(XLError e)
        {
            switch (e)
            {
                case XLError.DivisionByZero: return -2146826281;
                case XLError.NameNotRecognized: return -2146826259;
                case XLError.NoValueAvailable: return -2146826246;
                case XLError.NumberInvalid: return -2146826252;
                case XLError.CellReference: return -2146826265;
                default: return -2146826273; // #VALUE!
            }
        }

        static object ValueOf(IXLCell c)
        {
            try { return ToObject(c.Value); } catch { return ErrorCode(XLError.NameNotRecognized); }
        }

        static object FormulaOf(IXLCell c)
        {
            if (c.HasFormula) return "=" + c.FormulaA1;
            var v = c.Value;
            switch (v.Type)
            {
                case XLDataType.Blank: return "";
                case XLDataType.Number: return v.GetNumber().ToString("R", CultureInfo.InvariantCulture);
                case XLDataType.Boolean: return v.GetBoolean() ? "TRUE" : "FALSE";
                case XLDataType.DateTime: return v.GetDateTime().ToOADate().ToString(CultureInfo.InvariantCulture);
                default: return v.ToString(CultureInfo.InvariantCulture);
            }
        }

        internal static string TextOf(IXLCell c)
        {
            try { return c.GetFormattedString(); } catch { return "#NAME?"; }
        }
    }

    public partial class Font
    {
        readonly Range _r;
        internal Font(Range r) { _r = r; }
        public object Bold
        {
            // This gives the first cell's boldness, where Excel gives null when the cells differ.
            get => _r.Cell.Style.Font.Bold;
            set { foreach (var c in _r.Cells.Cast<Range>()) c.Cell.Style.Font.Bold = Convert.ToBoolean(value); }
        }
    }
}
