// Stand-in for Word (NetOffice.WordApi): an in-memory Word with one running instance, like COM, so
// that a later `New Application` finds the documents an earlier caller left open. Documents hold
// paragraphs and tables; .docx files are read through DocumentFormat.OpenXml.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using NetOffice.Exceptions;
using NetOffice.WordApi.Enums;

namespace NetOffice.WordApi
{
    public partial class Application
    {
        /// <summary>What the running Word holds; gone after Quit.</summary>
        internal partial class State
        {
            internal readonly List<Document> Docs = new List<Document>();
            internal bool Visible;
            internal readonly Options Options = new Options();
        }
        static State _running;
        readonly State _s;

        /// <summary>Attaches to the running Word, starting one if none runs.</summary>
        public Application() { _s = _running ?? (_running = new State()); Documents = new Documents(this); }
        internal State S => _s;
        public Documents Documents { get; }
        public bool Visible { get => _s.Visible; set => _s.Visible = value; }
        public Options Options => _s.Options;
        /// <summary>
        /// Does nothing here; in Word it activates the application window.
        /// </summary>
        public void Activate() { }
        /// <summary>
        /// SaveChanges is ignored here and open documents are dropped unsaved, while Word saves or
        /// prompts as SaveChanges asks.
        /// </summary>
        public void Quit(object SaveChanges = null) { _s.Docs.Clear(); if (_running == _s) _running = null; }
    }

    public partial class Documents : IEnumerable<Document>
    {
        readonly Application _app;
        internal Documents(Application app) { _app = app; }
        public int Count => _app.S.Docs.Count;
        public Document this[object Index] => Index is string n ? _app.S.Docs.First(d => d.Name == n) : _app.S.Docs[Convert.ToInt32(Index) - 1];
        public Document Add(object Template = null)
        {
            // Template is ignored here; Word bases the new document on the template it is given.
            var d = new Document(_app) { Name = "Document" + (_app.S.Docs.Count + 1) };
            _app.S.Docs.Add(d);
            return d;
        }

        /// <summary>Opens a .docx: its paragraphs' text and its tables.</summary>
        public Document Open(object FileName, object ConfirmConversions = null, object ReadOnly = null)
        {
            var path = System.IO.Path.GetFullPath(Convert.ToString(FileName));
            var d = new Document(_app) { Name = System.IO.Path.GetFileName(path) };
            try
            {
                // Only the top-level paragraphs and tables of a .docx body are read, and
                // ConfirmConversions and ReadOnly are ignored; Word also opens other file formats.
                using (var w = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(path, false))
                    foreach (var e in w.MainDocumentPart.Document.Body.ChildElements)
                        if (e is DocumentFormat.OpenXml.Wordprocessing.Table t)
                            d.Blocks.Add(new Table(t.Elements<DocumentFormat.OpenXml.Wordprocessing.TableRow>().Select(r => r.Elements<DocumentFormat.OpenXml.Wordprocessing.TableCell>().Select(c => c.InnerText).ToArray()).ToList()));
                        else if (e is DocumentFormat.OpenXml.Wordprocessing.Paragraph p) d.Blocks.Add(p.InnerText);
            }
            catch (Exception e) { throw new NetOfficeCOMException("Word cannot open '" + FileName + "': " + e.Message); }
            _app.S.Docs.Add(d);
            return d;
        }
        public IEnumerator<Document> GetEnumerator() => _app.S.Docs.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class Document
    {
        readonly Application _app;
        /// <summary>Paragraphs (string) and tables (Table), in order.</summary>
        internal readonly List<object> Blocks = new List<object>();
        internal Document(Application app) { _app = app; }
        public string Name { get; internal set; }
        public PageSetup PageSetup { get; } = new PageSetup();
        public ParagraphFormat ParagraphFormat { get; } = new ParagraphFormat();
        /// <summary>
        /// Start and End are ignored here, so every range is the whole document; in Word they bound
        /// the range.
        /// </summary>
        public Range Range(object Start = null, object End = null) => new Range(this);
        public Range Content => new Range(this);
        public Tables Tables => new Tables(Blocks.OfType<Table>().ToList());
        public void Close(object SaveChanges = null) => _app.S.Docs.Remove(this);
    }

    public partial class PageSetup { public WdOrientation Orientation { get; set; } = WdOrientation.wdOrientPortrait; }
    public partial class ParagraphFormat { public float SpaceAfter { get; set; } = 8; }

    /// <summary>The whole of a document.</summary>
    public partial class Range
    {
        readonly Document _d;
        internal Range(Document d) { _d = d; }
        /// <summary>Paragraphs end in "\r"; a table row's cells are joined by "\t".</summary>
        public string Text => string.Concat(_d.Blocks.Select(b => b is Table t ? string.Concat(t.Cells.Select(r => string.Join("\t", r) + "\r")) : b + "\r"));
        public ParagraphFormat ParagraphFormat => _d.ParagraphFormat;

        /// <summary>Pastes the Excel range on the clipboard as a table of the cells' shown text.</summary>
        public void PasteExcelTable(bool LinkedToExcel, bool WordFormatting, bool RTF)
        {
            var r = OfficeClipboard.Copied as NetOffice.ExcelApi.Range ?? throw new NetOfficeCOMException("The clipboard holds no Excel range.");
            // LinkedToExcel, WordFormatting and RTF are ignored; only the cells' shown text is
            // pasted, with no link to Excel and no Excel formatting.
            _d.Blocks.Add(new Table(r.Rows.Cast<NetOffice.ExcelApi.Range>().Select(row => row.Cells.Cast<NetOffice.ExcelApi.Range>().Select(c => Convert.ToString(c.Text)).ToArray()).ToList()));
        }
    }

    public partial class Tables : IEnumerable<Table>
    {
        readonly List<Table> _l;
        internal Tables(List<Table> l) { _l = l; }
        public int Count => _l.Count;
        public Table this[int Index] => _l[Index - 1];
        public IEnumerator<Table> GetEnumerator() => _l.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class Table
    {
        internal readonly List<string[]> Cells;
        readonly Dictionary<WdBorderType, Border> _borders = new Dictionary<WdBorderType, Border>();
        internal Table(List<string[]> cells) { Cells = cells; }
        public Rows Rows => new Rows { Count = Cells.Count };
        public Columns Columns => new Columns { Count = Cells.Count == 0 ? 0 : Cells.Max(r => r.Length) };
        /// <summary>
        /// Each call builds a new cell from the stored string, so setting its Range.Text changes no
        /// table here, unlike Word, where it changes the cell.
        /// </summary>
        public Cell Cell(int Row, int Column) => new Cell(Cells[Row - 1][Column - 1]);
        public Borders Borders => new Borders(_borders);
        /// <summary>wdAutoFitWindow stretches the table to the page: preferred width 100 percent.</summary>
        public WdPreferredWidthType PreferredWidthType { get; set; } = WdPreferredWidthType.wdPreferredWidthAuto;
        public float PreferredWidth { get; set; }
        public void AutoFitBehavior(WdAutoFitBehavior Behavior)
        {
            if (Behavior == WdAutoFitBehavior.wdAutoFitWindow) { PreferredWidthType = WdPreferredWidthType.wdPreferredWidthPercent; PreferredWidth = 100; }
            else { PreferredWidthType = WdPreferredWidthType.wdPreferredWidthAuto; PreferredWidth = 0; }
        }
    }

    public partial class Rows { public int Count { get; internal set; } }
    public partial class Columns { public int Count { get; internal set; } }
    public partial class Cell
    {
        internal Cell(string text) { Range = new CellRange { Text = text }; }
        public CellRange Range { get; }
    }
    public partial class CellRange { public string Text { get; set; } }

    public partial class Borders
    {
        readonly Dictionary<WdBorderType, Border> _d;
        internal Borders(Dictionary<WdBorderType, Border> d) { _d = d; }
        public Border this[WdBorderType Index] => _d.TryGetValue(Index, out var b) ? b : _d[Index] = new Border();
    }

    public partial class Border
    {
        public WdLineStyle LineStyle { get; set; } = WdLineStyle.wdLineStyleNone;
        public WdLineWidth LineWidth { get; set; } = WdLineWidth.wdLineWidth050pt;
        public WdColor Color { get; set; } = WdColor.wdColorAutomatic;
    }

    /// <summary>Word's options: the default table border.</summary>
    public partial class Options
    {
        public WdLineStyle DefaultBorderLineStyle { get; set; } = WdLineStyle.wdLineStyleSingle;
        public WdLineWidth DefaultBorderLineWidth { get; set; } = WdLineWidth.wdLineWidth050pt;
        public WdColor DefaultBorderColor { get; set; } = WdColor.wdColorAutomatic;
    }
}

namespace NetOffice.WordApi.Enums
{
    public enum WdOrientation { wdOrientPortrait = 0, wdOrientLandscape = 1 }
    public enum WdAutoFitBehavior { wdAutoFitFixed = 0, wdAutoFitContent = 1, wdAutoFitWindow = 2 }
    public enum WdBorderType { wdBorderTop = -1, wdBorderLeft = -2, wdBorderBottom = -3, wdBorderRight = -4, wdBorderHorizontal = -5, wdBorderVertical = -6 }
    public enum WdLineStyle { wdLineStyleNone = 0, wdLineStyleSingle = 1 }
    public enum WdLineWidth { wdLineWidth025pt = 2, wdLineWidth050pt = 4, wdLineWidth075pt = 6 }
    public enum WdColor { wdColorAutomatic = -16777216, wdColorBlack = 0 }
    public enum WdPreferredWidthType { wdPreferredWidthAuto = 1, wdPreferredWidthPercent = 2, wdPreferredWidthPoints = 3 }
}
