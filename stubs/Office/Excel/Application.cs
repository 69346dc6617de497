// Stand-in for Excel's Application and Workbooks (NetOffice.ExcelApi): an in-memory Excel whose
// workbooks are read from and written to .xlsx/.xlsm files through ClosedXML.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using NetOffice.ExcelApi.Enums;
using NetOffice.Exceptions;

namespace NetOffice.ExcelApi
{
    public partial class Application : Microsoft.Office.Interop.Excel._Application, IDisposable
    {
        public Application() { Workbooks = new Workbooks(this); }
        public Workbooks Workbooks { get; }
        public Workbook ActiveWorkbook { get; internal set; }
        public Window ActiveWindow => ActiveWorkbook?.Window;
        public bool ScreenUpdating { get; set; } = true;
        public bool DisplayAlerts { get; set; } = true;
        public bool EnableEvents { get; set; } = true;
        public bool Interactive { get; set; } = true;
        public XlCalculation Calculation { get; set; } = XlCalculation.xlCalculationAutomatic;
        /// <summary>False gives the status bar back to Excel.</summary>
        public object StatusBar { get; set; } = false;
        public string DecimalSeparator { get; set; } = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;
        public string ThousandsSeparator { get; set; } = CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator;
        public string UserName { get; set; } = Environment.UserName;
        public LanguageSettings LanguageSettings { get; } = new LanguageSettings();
        public AddIns AddIns { get; } = new AddIns();
        /// <summary>The selected range; the host's "select" command sets it.</summary>
        public object Selection { get; set; }
        public bool UseSystemSeparators { get; set; } = true;

        /// <summary>The common part of the ranges, or null when they share no cell (or one is null).</summary>
        public Range Intersect(Range Arg1, Range Arg2, params Range[] more)
        {
            Range r = Arg1;
            foreach (var b in new[] { Arg2 }.Concat(more ?? new Range[0]))
            {
                if (r == null || b == null || r.Sheet != b.Sheet) return null;
                int r1 = Math.Max(r.R1, b.R1), c1 = Math.Max(r.C1, b.C1), r2 = Math.Min(r.R2, b.R2), c2 = Math.Min(r.C2, b.C2);
                if (r1 > r2 || c1 > c2) return null;
                r = new Range(r.Sheet, r1, c1, r2, c2);
            }
            return r;
        }

        /// <summary>Evaluates a formula (without or with "=") against the active sheet.</summary>
        public object Evaluate(object Name)
        {
            var ws = ActiveWorkbook?.ActiveSheet ?? throw new NetOfficeCOMException("No active sheet.");
            var s = Convert.ToString(Name, CultureInfo.InvariantCulture);
            if (s.StartsWith("=")) s = s.Substring(1);
            try { return Range.ToObject(ws.X.Evaluate(s)); }
            catch (Exception e) when (!(e is NetOfficeCOMException)) { return (int)-2146826259; } // #NAME?
        }

        /// <summary>
        /// Open workbooks are closed without saving and without asking, even when DisplayAlerts is
        /// true, whereas Excel's Quit asks about unsaved changes unless alerts are off.
        /// </summary>
        public void Quit() { foreach (var wb in Workbooks.ToList()) wb.Close(false); }
        /// <summary>
        /// Does nothing in this stub, unlike NetOffice, whose Dispose releases the COM proxies it
        /// holds.
        /// </summary>
        public void Dispose() { }
    }

    public partial class Workbooks : IEnumerable<Workbook>
    {
        internal readonly List<Workbook> List = new List<Workbook>();
        readonly Application _app;
        int _added;
        internal Workbooks(Application app) { _app = app; }
        public int Count => List.Count;
        public Workbook this[object Index] => Index is string n ? List.FirstOrDefault(w => string.Equals(w.Name, n, StringComparison.OrdinalIgnoreCase)) ?? throw new PropertyGetCOMException("No workbook " + n)
            : List[Convert.ToInt32(Index) - 1];

        /// <summary>
        /// The Template argument is ignored: the new workbook is always blank with one sheet,
        /// whereas Excel can base it on a file or a sheet type.
        /// </summary>
        public Workbook Add(object Template = null)
        {
            var wb = new Workbook(_app, new ClosedXML.Excel.XLWorkbook(), null, "Book" + ++_added);
            wb.X.AddWorksheet("Sheet1");
            return Register(wb);
        }

        /// <summary>Opens a workbook file (or returns it if already open) and makes it active.</summary>
        public Workbook Open(string Filename, object UpdateLinks = null, object ReadOnly = null, object Format = null, object Password = null)
        {
            var full = System.IO.Path.GetFullPath(Filename);
            var open = List.FirstOrDefault(w => string.Equals(w.FullName, full, StringComparison.OrdinalIgnoreCase));
            if (open != null) { open.Activate(); return open; }
            if (!System.IO.File.Exists(full)) throw new NetOfficeCOMException("'" + Filename + "' could not be found.");
            ClosedXML.Excel.XLWorkbook x;
            try { x = new ClosedXML.Excel.XLWorkbook(full); }
            catch (Exception e) { throw new NetOfficeCOMException("Excel cannot open the file '" + Filename + "': " + e.Message); }
            // UpdateLinks and Format are ignored and Password is only stored, not used to open the
            // file, whereas Excel acts on all three.
            var wb = new Workbook(_app, x, full, null) { ReadOnly = ReadOnly is bool b && b, Password = Password };
            return Register(wb);
        }

        Workbook Register(Workbook wb) { List.Add(wb); _app.ActiveWorkbook = wb; return wb; }
        public IEnumerator<Workbook> GetEnumerator() => List.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class Window
    {
        internal Window(Workbook wb) { Workbook = wb; }
        internal Workbook Workbook;
        /// <summary>The selected sheets of the window's workbook (the active one unless several were selected).</summary>
        public Sheets SelectedSheets => new Sheets(Workbook, () => Workbook.Selected.Where(s => Workbook.SheetList.Contains(s)).DefaultIfEmpty(Workbook.ActiveSheet));
    }

    public partial class LanguageSettings
    {
        /// <summary>
        /// The Id argument is ignored here, so install, UI and help languages all give the current
        /// UI culture.
        /// </summary>
        public int LanguageID(NetOffice.OfficeApi.Enums.MsoAppLanguageID Id) => CultureInfo.CurrentUICulture.LCID;
    }

    public partial class AddIns : IEnumerable<AddIn>
    {
        internal readonly List<AddIn> List = new List<AddIn>();
        public int Count => List.Count;
        public IEnumerator<AddIn> GetEnumerator() => List.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class AddIn
    {
        public string Name { get; set; }
        public string FullName { get; set; }
    }
}
