// Stand-in for Excel's Workbook, Sheets, Names and document properties (NetOffice.ExcelApi), over ClosedXML.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ClosedXML.Excel;
using NetOffice.ExcelApi.Enums;
using NetOffice.Exceptions;

namespace NetOffice.ExcelApi
{
    public partial class Workbook : Microsoft.Office.Interop.Excel.Workbook
    {
        internal readonly XLWorkbook X;
        readonly Dictionary<IXLWorksheet, Worksheet> _wrappers = new Dictionary<IXLWorksheet, Worksheet>();
        string _fullName, _name;
        Worksheet _active;
        internal List<Worksheet> Selected = new List<Worksheet>();
        internal Window Window;

        internal Workbook(Application app, XLWorkbook x, string fullName, string name)
        {
            Application = app; X = x; _fullName = fullName; _name = name; Window = new Window(this);
        }

        public Application Application { get; }
        public string FullName => _fullName ?? _name;
        public string Name => _fullName == null ? _name : System.IO.Path.GetFileName(_fullName);
        /// <summary>The folder of the file, "" for a workbook never saved.</summary>
        public string Path => _fullName == null ? "" : System.IO.Path.GetDirectoryName(_fullName);
        public bool ReadOnly { get; internal set; }
        public object Password { get; set; }
        public bool HasPassword => !string.IsNullOrEmpty(Password as string);
        public bool ProtectStructure => X.IsProtected;
        public XlFileFormat FileFormat => FormatOf(_fullName);

        internal List<Worksheet> SheetList => X.Worksheets.OrderBy(w => w.Position).Select(Wrap).ToList();
        internal Worksheet Wrap(IXLWorksheet w)
        {
            if (!_wrappers.TryGetValue(w, out var s)) _wrappers[w] = s = new Worksheet(this, w);
            return s;
        }

        public Sheets Worksheets => new Sheets(this, () => SheetList);
        Microsoft.Office.Interop.Excel.Sheets Microsoft.Office.Interop.Excel.Workbook.Worksheets => Worksheets;
        public Sheets Sheets => Worksheets;
        public Worksheet ActiveSheet
        {
            get { if (_active == null || !SheetList.Contains(_active)) _active = SheetList.FirstOrDefault(); return _active; }
            internal set { _active = value; Selected = new List<Worksheet> { value }; }
        }
        public Names Names => new Names(this);
        /// <summary>
        /// Only these eleven properties are offered, while Excel's collection holds more.
        /// </summary>
        public object BuiltinDocumentProperties => new DocumentProperties(new Dictionary<string, object>
        {
            ["Title"] = X.Properties.Title, ["Subject"] = X.Properties.Subject, ["Author"] = X.Properties.Author,
            ["Keywords"] = X.Properties.Keywords, ["Comments"] = X.Properties.Comments, ["Last Author"] = X.Properties.LastModifiedBy,
            ["Creation Date"] = X.Properties.Created, ["Last Save Time"] = X.Properties.Modified, ["Category"] = X.Properties.Category,
            ["Manager"] = X.Properties.Manager, ["Company"] = X.Properties.Company,
        });

        public void Activate() => Application.ActiveWorkbook = this;

        public void Save()
        {
            if (_fullName == null) throw new NetOfficeCOMException(Name + " has never been saved; use SaveAs.");
            SaveAs(_fullName);
        }

        /// <summary>Writes the workbook (.xlsx, .xlsm) or, for xlCSV, its active sheet; the workbook then bears the new name.</summary>
        public void SaveAs(object Filename = null, object FileFormat = null, object Password = null)
        {
            // Any FileFormat but xlCSV is ignored, and ClosedXML writes by the file's extension.
            // Password is only stored and the file is not encrypted, while Excel writes the format
            // given and encrypts with the password.
            var full = System.IO.Path.GetFullPath(Convert.ToString(Filename));
            if (FileFormat is XlFileFormat f && f == XlFileFormat.xlCSV) ActiveSheet.WriteCsv(full);
            else
            {
                X.Properties.Modified = DateTime.Now;
                X.Properties.LastModifiedBy = Application.UserName;
                try { X.SaveAs(full); }
                catch (Exception e) when (!(e is NetOfficeCOMException)) { throw new NetOfficeCOMException("Cannot save '" + full + "': " + e.Message); }
            }
            _fullName = full;
            if (Password != null) this.Password = Password;
        }

        public void SaveCopyAs(object Filename)
        {
            var keep = _fullName;
            SaveAs(Filename);
            _fullName = keep;
        }

        public void Close(object SaveChanges = null, object Filename = null)
        {
            // With SaveChanges left out nothing is saved and no prompt appears, where Excel asks
            // the user when alerts are on.
            if (SaveChanges is bool b && b) { if (Filename != null) SaveAs(Filename); else Save(); }
            Application.Workbooks.List.Remove(this);
            if (Application.ActiveWorkbook == this) Application.ActiveWorkbook = Application.Workbooks.List.LastOrDefault();
            X.Dispose();
        }

        internal static XlFileFormat FormatOf(string path)
        {
            switch (System.IO.Path.GetExtension(path ?? "").ToLowerInvariant())
            {
                case ".xlsm": return XlFileFormat.xlOpenXMLWorkbookMacroEnabled;
                case ".xls": return XlFileFormat.xlExcel8;
                case ".xlsb": return XlFileFormat.xlExcel12;
                case ".csv": return XlFileFormat.xlCSV;
                default: return XlFileFormat.xlOpenXMLWorkbook;
            }
        }
    }

    /// <summary>A workbook's sheets (all of them, or a selection): 1-based or by name.</summary>
    public partial class Sheets : IEnumerable, Microsoft.Office.Interop.Excel.Sheets
    {
        readonly Workbook _wb;
        readonly Func<IEnumerable<Worksheet>> _list;
        internal Sheets(Workbook wb, Func<IEnumerable<Worksheet>> list) { _wb = wb; _list = list; }
        public int Count => _list().Count();
        public object this[object Index]
        {
            get
            {
                var l = _list().ToList();
                if (Index is string n) return l.FirstOrDefault(s => string.Equals(s.Name, n, StringComparison.OrdinalIgnoreCase)) ?? throw new PropertyGetCOMException("No sheet named '" + n + "'.");
                int i = Convert.ToInt32(Index);
                if (i < 1 || i > l.Count) throw new PropertyGetCOMException("No sheet number " + i + ".");
                return l[i - 1];
            }
        }

        /// <summary>Adds a sheet before the active one (or before/after the sheet given) and activates it.</summary>
        public Worksheet Add(object Before = null, object After = null, object Count = null, object Type = null)
        {
            var names = new HashSet<string>(_wb.SheetList.Select(s => s.Name), StringComparer.OrdinalIgnoreCase);
            int n = 1;
            while (names.Contains("Sheet" + n)) n++;
            // Count and Type are ignored, so one worksheet is added, while Excel adds Count
            // sheets.
            int pos = After is Worksheet a ? a.X.Position + 1 : Before is Worksheet b ? b.X.Position : _wb.ActiveSheet?.X.Position ?? 1;
            var ws = _wb.Wrap(_wb.X.Worksheets.Add("Sheet" + n, pos));
            _wb.ActiveSheet = ws;
            return ws;
        }

        public IEnumerator GetEnumerator() => _list().ToList().GetEnumerator();
    }

    public partial class Names : IEnumerable<Name>
    {
        readonly Workbook _wb;
        internal Names(Workbook wb) { _wb = wb; }
        public int Count => _wb.X.DefinedNames.Count();
        public IEnumerator<Name> GetEnumerator() => _wb.X.DefinedNames.Select(d => new Name(_wb, d)).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>Holds Name.Name (C# lets no member bear its own class's name).</summary>
    public abstract partial class NameBase
    {
        internal IXLDefinedName D;
        public string Name => D.Name;
    }

    public partial class Name : NameBase
    {
        readonly Workbook _wb;
        internal Name(Workbook wb, IXLDefinedName d) { _wb = wb; D = d; }
        public bool Visible { get => D.Visible; set => D.Visible = value; }
        /// <summary>The formula the name stands for, with its leading "=".</summary>
        public object RefersTo { get => "=" + D.RefersTo; set => D.RefersTo = Convert.ToString(value).TrimStart('='); }
        public Range RefersToRange
        {
            get
            {
                var r = D.Ranges.FirstOrDefault() ?? throw new PropertyGetCOMException("'" + D.Name + "' does not refer to a range.");
                var a = r.RangeAddress;
                return new Range(_wb.Wrap(r.Worksheet), a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber);
            }
        }
        public void Delete() => D.Delete();
    }

    /// <summary>Built-in document properties, read by late binding: Count, Item(i) (1-based), Name, Value.</summary>
    public partial class DocumentProperties
    {
        readonly List<DocumentProperty> _l;
        internal DocumentProperties(Dictionary<string, object> d) { _l = d.Select(kv => new DocumentProperty { Name = kv.Key, Value = kv.Value }).ToList(); }
        public int Count => _l.Count;
        public DocumentProperty this[object Index] => Index is string n ? _l.First(p => p.Name == n) : _l[Convert.ToInt32(Index) - 1];
    }

    public partial class DocumentProperty
    {
        public string Name { get; internal set; }
        public object Value { get; internal set; }
    }
}
