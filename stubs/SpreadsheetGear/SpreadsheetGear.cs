// Stand-in for SpreadsheetGear (commercial workbook engine, not served): workbook sets whose
// workbooks are read from and written to .xlsx/.xlsm files through ClosedXML, so files written by
// the Excel stand-in open here. Rows and columns are zero-based, as in SpreadsheetGear.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using ClosedXML.Excel;

namespace SpreadsheetGear
{
    public enum FileFormat { OpenXMLWorkbook, OpenXMLWorkbookMacroEnabled }
    public enum ReferenceStyle { A1, R1C1 }

    public static partial class Factory
    {
        public static IWorkbookSet GetWorkbookSet() => new WorkbookSet();
        public static IWorkbook GetWorkbook() => GetWorkbookSet().Workbooks.Add();
    }

    public partial interface IWorkbookSet
    {
        IWorkbooks Workbooks { get; }
        void GetLock();
        void ReleaseLock();
    }

    public partial interface IWorkbooks
    {
        IWorkbook Add();
        IWorkbook Open(string filename);
        IWorkbook Open(string filename, string password);
        void Close();
    }

    public partial interface IWorkbook
    {
        IWorkbookSet WorkbookSet { get; }
        IWorksheets Worksheets { get; }
        INames Names { get; }
        string FullName { get; }
        string Name { get; }
        void Save();
        void SaveAs(string filename, FileFormat fileFormat);
        void Close();
    }

    public partial interface IWorksheets : IEnumerable
    {
        IWorksheet this[int index] { get; }
        IWorksheet this[string name] { get; }
        IWorksheet Add();
    }

    public partial interface IWorksheet
    {
        string Name { get; set; }
        IWorkbook Workbook { get; }
        IRange Cells { get; }
        IRange Range { get; }
        IRange UsedRange { get; }
        object EvaluateValue(string formula);
    }

    public partial interface IRange
    {
        IRange this[int row, int column] { get; }
        IRange this[int row1, int column1, int row2, int column2] { get; }
        IRange this[string address] { get; }
        IRange Cells { get; }
        IWorksheet Worksheet { get; }
        int Row { get; }
        int Column { get; }
        int RowCount { get; }
        int ColumnCount { get; }
        int CellCount { get; }
        string Address { get; }
        string GetAddress(bool rowAbsolute, bool columnAbsolute, ReferenceStyle referenceStyle, bool external, IRange relativeTo);
        string Formula { get; set; }
        string FormulaR1C1 { get; set; }
        string FormulaArray { get; set; }
        object Value { get; set; }
        string Text { get; }
        bool HasFormula { get; }
        bool HasArray { get; }
        IRange CurrentArray { get; }
        IRange CurrentRegion { get; }
        IRange EntireColumn { get; }
        void Clear();
        void AutoFilter();
        void AutoFit();
    }

    public partial interface INames
    {
        IName this[string name] { get; }
        IName Add(string name, string refersTo);
    }

    public partial interface IName
    {
        string Name { get; }
        string RefersTo { get; set; }
        IRange RefersToRange { get; }
        bool Visible { get; set; }
    }

    partial class WorkbookSet : IWorkbookSet, IWorkbooks
    {
        readonly List<Workbook> books = new List<Workbook>();
        readonly object gate = new object();
        public IWorkbooks Workbooks => this;
        public void GetLock() => Monitor.Enter(gate);
        public void ReleaseLock() { if (Monitor.IsEntered(gate)) Monitor.Exit(gate); }

        public IWorkbook Add()
        {
            var xl = new XLWorkbook();
            xl.AddWorksheet("Sheet1");
            return Track(new Workbook(this, xl, null));
        }

        public IWorkbook Open(string filename) => Open(filename, null);

        public IWorkbook Open(string filename, string password)
        {
            // The file is read whole into memory, so it is not held open (the callers delete it).
            // ClosedXML neither writes nor reads encrypted files, so the password has nothing to open.
            var xl = new XLWorkbook(new MemoryStream(File.ReadAllBytes(filename)));
            return Track(new Workbook(this, xl, Path.GetFullPath(filename)));
        }

        Workbook Track(Workbook b) { books.Add(b); return b; }
        internal void Remove(Workbook b) => books.Remove(b);
        public void Close() { foreach (var b in books.ToList()) b.Close(); }
    }

    partial class Workbook : IWorkbook, IWorksheets
    {
        internal readonly XLWorkbook Xl;
        readonly WorkbookSet set;
        readonly Dictionary<IXLWorksheet, Worksheet> sheets = new Dictionary<IXLWorksheet, Worksheet>();
        string path;

        internal Workbook(WorkbookSet set, XLWorkbook xl, string path) { this.set = set; Xl = xl; this.path = path; }

        public IWorkbookSet WorkbookSet => set;
        public IWorksheets Worksheets => this;
        public INames Names => new DefinedNames(this);
        public string FullName => path ?? Name;
        public string Name => path == null ? "Book1" : Path.GetFileName(path);
        public void Save() => SaveAs(path, FileFormat.OpenXMLWorkbook);
        /// <summary>
        /// The format argument is ignored in this stub, while SpreadsheetGear writes the file in
        /// the format it is given.
        /// </summary>
        public void SaveAs(string filename, FileFormat fileFormat) { Xl.SaveAs(filename); path = Path.GetFullPath(filename); }
        public void Close() => set.Remove(this);

        internal Worksheet Wrap(IXLWorksheet ws)
        {
            if (!sheets.TryGetValue(ws, out var w)) sheets[ws] = w = new Worksheet(this, ws);
            return w;
        }

        public IWorksheet this[int index] => Wrap(Xl.Worksheet(index + 1));
        public IWorksheet this[string name] => Xl.TryGetWorksheet(name, out var ws) ? Wrap(ws) : null;
        public IEnumerator GetEnumerator() => Xl.Worksheets.Select(Wrap).ToList().GetEnumerator();

        public IWorksheet Add()
        {
            int n = Xl.Worksheets.Count + 1;
            while (Xl.Worksheets.Contains("Sheet" + n)) n++;
            return Wrap(Xl.AddWorksheet("Sheet" + n));
        }
    }

    partial class Worksheet : IWorksheet
    {
        internal readonly IXLWorksheet Xl;
        readonly Workbook book;
        internal Worksheet(Workbook book, IXLWorksheet xl) { this.book = book; Xl = xl; }

        public string Name { get => Xl.Name; set => Xl.Name = value; }
        public IWorkbook Workbook => book;
        public IRange Cells => new CellRange(this, 0, 0, XLHelper.MaxRowNumber - 1, XLHelper.MaxColumnNumber - 1);
        public IRange Range => Cells;

        public IRange UsedRange
        {
            get
            {
                var u = Xl.RangeUsed(XLCellsUsedOptions.Contents);
                if (u == null) return new CellRange(this, 0, 0, 0, 0);
                return new CellRange(this, u.RangeAddress.FirstAddress.RowNumber - 1, u.RangeAddress.FirstAddress.ColumnNumber - 1,
                    u.RangeAddress.LastAddress.RowNumber - 1, u.RangeAddress.LastAddress.ColumnNumber - 1);
            }
        }

        public object EvaluateValue(string formula) => CellRange.ToObject(Xl.Evaluate(formula.TrimStart('=')));

        internal CellRange Wrap(IXLRangeBase r) => new CellRange(this, r.RangeAddress.FirstAddress.RowNumber - 1, r.RangeAddress.FirstAddress.ColumnNumber - 1,
            r.RangeAddress.LastAddress.RowNumber - 1, r.RangeAddress.LastAddress.ColumnNumber - 1);
    }

    partial class CellRange : IRange
    {
        readonly Worksheet sheet;
        readonly int r1, c1, r2, c2;

        internal CellRange(Worksheet sheet, int r1, int c1, int r2, int c2)
        {
            if (r1 < 0 || c1 < 0 || r2 < r1 || c2 < c1) throw new ArgumentOutOfRangeException(nameof(r1), "Invalid range.");
            this.sheet = sheet; this.r1 = r1; this.c1 = c1; this.r2 = r2; this.c2 = c2;
        }

        IXLCell Cell => sheet.Xl.Cell(r1 + 1, c1 + 1);
        IXLRange Xl => sheet.Xl.Range(r1 + 1, c1 + 1, r2 + 1, c2 + 1);

        public IRange this[int row, int column] => new CellRange(sheet, r1 + row, c1 + column, r1 + row, c1 + column);
        public IRange this[int row1, int column1, int row2, int column2] => new CellRange(sheet, r1 + row1, c1 + column1, r1 + row2, c1 + column2);
        public IRange this[string address]
        {
            get
            {
                var a = sheet.Xl.Range(address).RangeAddress;
                return new CellRange(sheet, r1 + a.FirstAddress.RowNumber - 1, c1 + a.FirstAddress.ColumnNumber - 1,
                    r1 + a.LastAddress.RowNumber - 1, c1 + a.LastAddress.ColumnNumber - 1);
            }
        }

        public IRange Cells => this;
        public IWorksheet Worksheet => sheet;
        public int Row => r1;
        public int Column => c1;
        public int RowCount => r2 - r1 + 1;
        public int ColumnCount => c2 - c1 + 1;
        public int CellCount => RowCount * ColumnCount;
        public string Address => GetAddress(true, true, ReferenceStyle.A1, false, null);

        public string GetAddress(bool rowAbsolute, bool columnAbsolute, ReferenceStyle referenceStyle, bool external, IRange relativeTo)
        {
            int orow = relativeTo?.Row ?? 0, ocol = relativeTo?.Column ?? 0;
            string One(int r, int c) => referenceStyle == ReferenceStyle.R1C1
                ? (rowAbsolute ? "R" + (r + 1) : "R[" + (r - orow) + "]") + (columnAbsolute ? "C" + (c + 1) : "C[" + (c - ocol) + "]")
                : (columnAbsolute ? "$" : "") + XLHelper.GetColumnLetterFromNumber(c + 1) + (rowAbsolute ? "$" : "") + (r + 1);
            string a = One(r1, c1) + (CellCount > 1 ? ":" + One(r2, c2) : "");
            if (!external) return a;
            string q = "[" + sheet.Workbook.Name + "]" + sheet.Name;
            return (q.Any(ch => !char.IsLetterOrDigit(ch) && ch != '_' && ch != '[' && ch != ']' && ch != '.') ? "'" + q.Replace("'", "''") + "'" : q) + "!" + a;
        }

        // A formula starts with "="; anything else is a constant (a number when it reads as one).
        public string Formula
        {
            get => Cell.HasFormula ? "=" + Cell.FormulaA1 : Text0(Cell);
            set { foreach (var c in Xl.Cells()) Set(c, value, f => c.FormulaA1 = f); }
        }

        public string FormulaR1C1
        {
            get => Cell.HasFormula ? "=" + Cell.FormulaR1C1 : Text0(Cell);
            set { foreach (var c in Xl.Cells()) Set(c, value, f => c.FormulaR1C1 = f); }
        }

        public string FormulaArray
        {
            get => Formula;
            set => Xl.FormulaArrayA1 = value.TrimStart('=').Trim();
        }

        static void Set(IXLCell c, string value, Action<string> formula)
        {
            if (value != null && value.StartsWith("=")) formula(value.Substring(1).Trim());
            else if (double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out var d)) c.Value = d;
            else c.Value = value ?? "";
        }

        static string Text0(IXLCell c) => c.Value.IsNumber ? c.Value.GetNumber().ToString(CultureInfo.InvariantCulture) : c.Value.ToString(CultureInfo.InvariantCulture);

        /// <summary>
        /// A range of more than one cell reads only its top-left cell here and sets every cell to
        /// the same value, while SpreadsheetGear gets and takes an array of values for such a
        /// range.
        /// </summary>
        public object Value
        {
            get => ToObject(Cell.Value);
            // ClosedXML takes a leading apostrophe as Excel's text prefix; a value is stored as given.
            set { foreach (var c in Xl.Cells()) c.Value = XLCellValue.FromObject(value is string s && s.StartsWith("'") ? "'" + s : value, CultureInfo.InvariantCulture); }
        }

        internal static object ToObject(XLCellValue v)
        {
            switch (v.Type)
            {
                case XLDataType.Blank: return null;
                case XLDataType.Boolean: return v.GetBoolean();
                case XLDataType.Number: return v.GetNumber();
                case XLDataType.Text: return v.GetText();
                case XLDataType.DateTime: return v.GetUnifiedNumber();
                case XLDataType.TimeSpan: return v.GetUnifiedNumber();
                default: return v.ToString(CultureInfo.InvariantCulture);
            }
        }

        public string Text => Cell.GetFormattedString(CultureInfo.InvariantCulture);
        public bool HasFormula => Cell.HasFormula;
        public bool HasArray => Cell.FormulaReference != null;
        public IRange CurrentArray => HasArray ? sheet.Wrap(sheet.Xl.Range(Cell.FormulaReference)) : null;
        public IRange CurrentRegion => sheet.Wrap(Cell.CurrentRegion);
        public IRange EntireColumn => new CellRange(sheet, 0, c1, XLHelper.MaxRowNumber - 1, c2);
        public void Clear() => Xl.Clear();
        public void AutoFilter() => Xl.SetAutoFilter();
        public void AutoFit() => sheet.Xl.Columns(c1 + 1, c2 + 1).AdjustToContents();
    }

    partial class DefinedNames : INames
    {
        readonly Workbook book;
        internal DefinedNames(Workbook book) { this.book = book; }
        public IName this[string name] => book.Xl.DefinedNames.TryGetValue(name, out var n) ? new DefinedName(book, n) : null;
        public IName Add(string name, string refersTo) => new DefinedName(book, book.Xl.DefinedNames.Add(name, refersTo.TrimStart('=')));
    }

    partial class DefinedName : IName
    {
        readonly Workbook book;
        readonly IXLDefinedName xl;
        internal DefinedName(Workbook book, IXLDefinedName xl) { this.book = book; this.xl = xl; }

        public string Name => xl.Name;
        public string RefersTo { get => "=" + xl.RefersTo; set => xl.RefersTo = value.TrimStart('='); }
        public bool Visible { get => xl.Visible; set => xl.Visible = value; }

        public IRange RefersToRange
        {
            get
            {
                // A name over more than one area gives null in this stub, while SpreadsheetGear
                // returns a range made of those areas.
                if (!xl.IsValid || xl.Ranges.Count != 1) return null;
                var r = xl.Ranges.First();
                return book.Wrap(r.Worksheet).Wrap(r);
            }
        }
    }
}
