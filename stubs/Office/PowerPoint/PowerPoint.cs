// Stand-in for PowerPoint (Microsoft.Office.Interop.PowerPoint, NetOffice.PowerPointApi): a plain
// in-memory PowerPoint. A template .pptx is read through DocumentFormat.OpenXml far enough to know
// its slides and their shapes (name, text, position, tables, SmartArt nodes).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Office.Core;
using P = DocumentFormat.OpenXml.Presentation;
using A = DocumentFormat.OpenXml.Drawing;

namespace Microsoft.Office.Interop.PowerPoint
{
    public enum PpWindowState { ppWindowNormal = 1, ppWindowMinimized = 2, ppWindowMaximized = 3 }
    public enum PpMouseActivation { ppMouseClick = 1, ppMouseOver = 2 }
    public enum PpActionType { ppActionNone = 0, ppActionHyperlink = 7 }
    public enum PpSlideLayout { ppLayoutTitle = 1, ppLayoutText = 2, ppLayoutTitleOnly = 11, ppLayoutBlank = 12, ppLayoutSectionHeader = 33 }

    public partial class Application
    {
        public Application() { Presentations = new Presentations(this); }
        public Presentations Presentations { get; }
        public MsoTriState Visible { get; set; } = MsoTriState.msoFalse;
        /// <summary>No window here.</summary>
        public int HWND => 0;
        public PpWindowState WindowState { get; set; } = PpWindowState.ppWindowNormal;
        public CommandBars CommandBars { get; } = new CommandBars();
        /// <summary>No process runs here, so there is nothing to end.</summary>
        public void Quit() { }
    }

    public partial class Presentations
    {
        readonly Application _app;
        internal Presentations(Application app) { _app = app; }

        /// <summary>Reads the slides of a .pptx (slide size, shapes with names, text, positions, tables and SmartArt).</summary>
        public Presentation Open(string FileName, MsoTriState ReadOnly = MsoTriState.msoFalse, MsoTriState Untitled = MsoTriState.msoFalse, MsoTriState WithWindow = MsoTriState.msoTrue)
        {
            var pres = new Presentation(_app);
            // ReadOnly, Untitled and WithWindow are ignored here, whereas PowerPoint opens the
            // presentation read-only, untitled or without a window as they ask.
            using (var doc = DocumentFormat.OpenXml.Packaging.PresentationDocument.Open(FileName, false))
            {
                var pp = doc.PresentationPart;
                var size = pp.Presentation.SlideSize;
                if (size != null) { pres.PageSetup.SlideWidth = size.Cx.Value / 12700f; pres.PageSetup.SlideHeight = size.Cy.Value / 12700f; }
                foreach (var id in pp.Presentation.SlideIdList?.Elements<P.SlideId>() ?? Enumerable.Empty<P.SlideId>())
                {
                    var part = (DocumentFormat.OpenXml.Packaging.SlidePart)pp.GetPartById(id.RelationshipId);
                    var slide = pres.Slides.New((int)id.Id.Value);
                    // Only sp shapes and graphic frames become shapes here, so pictures, group
                    // shapes and connectors in the shape tree are skipped; PowerPoint's Shapes
                    // lists every one of them.
                    foreach (var e in part.Slide.CommonSlideData.ShapeTree.ChildElements)
                        if (e is P.Shape sp) slide.Shapes.List.Add(ShapeOf(slide, sp.NonVisualShapeProperties.NonVisualDrawingProperties.Name, sp.ShapeProperties?.Transform2D?.Offset, sp.ShapeProperties?.Transform2D?.Extents, sp.TextBody));
                        else if (e is P.GraphicFrame gf)
                        {
                            // A graphic frame that holds a table gets no Table and no text here,
                            // unlike PowerPoint, where its Table gives the cells read from the
                            // file.
                            var s = ShapeOf(slide, gf.NonVisualGraphicFrameProperties.NonVisualDrawingProperties.Name, gf.Transform?.Offset, gf.Transform?.Extents, null);
                            if (gf.Descendants<A.GraphicData>().Any(g => g.Uri == "http://schemas.openxmlformats.org/drawingml/2006/diagram")) s.SmartArtOf = SmartArtOf(part, gf);
                            slide.Shapes.List.Add(s);
                        }
                }
            }
            return pres;
        }

        static Shape ShapeOf(Slide slide, string name, A.Offset off, A.Extents ext, DocumentFormat.OpenXml.OpenXmlElement text) => new Shape(slide)
        {
            Name = name, HasText = text != null,
            Left = (off?.X ?? 0) / 12700f, Top = (off?.Y ?? 0) / 12700f, Width = (ext?.Cx ?? 0) / 12700f, Height = (ext?.Cy ?? 0) / 12700f,
            TextFrame = { TextRange = { Text = text == null ? "" : string.Join("\r", text.Elements<A.Paragraph>().Select(p => p.InnerText)) } },
        };

        /// <summary>The SmartArt's nodes from its data model: points joined by parent-of connections.</summary>
        static SmartArt SmartArtOf(DocumentFormat.OpenXml.Packaging.SlidePart part, P.GraphicFrame gf)
        {
            var sa = new SmartArt();
            var relId = gf.Descendants<DocumentFormat.OpenXml.Drawing.Diagrams.RelationshipIds>().FirstOrDefault()?.DataPart?.Value;
            var data = relId == null ? null : (part.GetPartById(relId) as DocumentFormat.OpenXml.Packaging.DiagramDataPart)?.DataModelRoot;
            if (data == null) return sa;
            var pts = data.PointList.Elements<DocumentFormat.OpenXml.Drawing.Diagrams.Point>().ToList();
            var nodes = new Dictionary<string, SmartArtNode>();
            var doc = pts.FirstOrDefault(p => p.Type?.Value == DocumentFormat.OpenXml.Drawing.Diagrams.PointValues.Document);
            if (doc != null) nodes[doc.ModelId] = sa.Root;
            foreach (var c in data.ConnectionList?.Elements<DocumentFormat.OpenXml.Drawing.Diagrams.Connection>().Where(c => c.Type == null || c.Type.Value == DocumentFormat.OpenXml.Drawing.Diagrams.ConnectionValues.ParentOf).OrderBy(c => c.SourcePosition?.Value ?? 0) ?? Enumerable.Empty<DocumentFormat.OpenXml.Drawing.Diagrams.Connection>())
            {
                if (!nodes.TryGetValue(c.SourceId, out var parent)) continue;
                var pt = pts.FirstOrDefault(p => p.ModelId == c.DestinationId && (p.Type == null || p.Type.Value == DocumentFormat.OpenXml.Drawing.Diagrams.PointValues.Node));
                if (pt == null) continue;
                var n = parent.AddNode(MsoSmartArtNodePosition.msoSmartArtNodeBelow);
                n.TextFrame2.TextRange.Text = pt.TextBody == null ? "" : string.Join("\r", pt.TextBody.Elements<A.Paragraph>().Select(p => p.InnerText));
                nodes[c.DestinationId] = n;
            }
            return sa;
        }
    }

    public partial class Presentation
    {
        internal Presentation(Application app) { Application = app; Slides = new Slides(this); }
        public Application Application { get; }
        public Slides Slides { get; }
        public SectionProperties SectionProperties { get; } = new SectionProperties();
        public PageSetup PageSetup { get; } = new PageSetup();
        /// <summary>
        /// Close only empties the slide list here, and the Presentation object stays usable;
        /// PowerPoint closes the presentation, after which its objects can no longer be used.
        /// </summary>
        public void Close() => Slides.List.Clear();
    }

    public partial class PageSetup
    {
        public float SlideWidth { get; set; } = 720;
        public float SlideHeight { get; set; } = 540;
    }

    /// <summary>Section names in order, each with the index of its first slide.</summary>
    public partial class SectionProperties
    {
        internal readonly List<KeyValuePair<string, int>> List = new List<KeyValuePair<string, int>>();
        public int AddBeforeSlide(int SlideIndex, string sectionName) { int at = List.Count(s => s.Value < SlideIndex); List.Insert(at, new KeyValuePair<string, int>(sectionName, SlideIndex)); return at + 1; }
        public int AddSection(int sectionIndex, string sectionName) { List.Insert(Math.Min(sectionIndex - 1, List.Count), new KeyValuePair<string, int>(sectionName, 1)); return sectionIndex; }
    }

    public partial class Slides : IEnumerable<Slide>
    {
        internal readonly List<Slide> List = new List<Slide>();
        readonly Presentation _pres;
        internal Slides(Presentation pres) { _pres = pres; }
        internal Slide New(int id, int at = -1)
        {
            var s = new Slide(_pres, id) { Name = "Slide" + id };
            List.Insert(at < 0 ? List.Count : at, s);
            return s;
        }
        public int Count => List.Count;
        public Slide this[object Index] => Index is string n ? List.First(s => s.Name == n) : List[Convert.ToInt32(Index) - 1];

        /// <summary>A new slide at Index (1-based) with the layout's placeholders: a title, and a text box unless title-only or blank.</summary>
        public Slide Add(int Index, PpSlideLayout Layout)
        {
            if (Index < 1 || Index > List.Count + 1) throw new System.Runtime.InteropServices.COMException("Slides.Add: index out of range.");
            var s = New(List.Count == 0 ? 256 : List.Max(x => x.SlideID) + 1, Index - 1);
            if (Layout == PpSlideLayout.ppLayoutBlank) return s;
            // Placeholder sizes are fixed numbers here, 36 pt in from each side, so the title is
            // 648 pt wide on the default 720 pt slide; PowerPoint takes placeholder geometry from
            // the slide layout.
            s.Shapes.List.Add(new Shape(s) { Name = "Title 1", Left = 36, Top = 30, Width = _pres.PageSetup.SlideWidth - 72, Height = 90 });
            if (Layout != PpSlideLayout.ppLayoutTitleOnly) s.Shapes.List.Add(new Shape(s) { Name = "Text Placeholder 2", Left = 36, Top = 130, Width = _pres.PageSetup.SlideWidth - 72, Height = _pres.PageSetup.SlideHeight - 170 });
            return s;
        }
        public IEnumerator<Slide> GetEnumerator() => List.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class Slide
    {
        readonly Presentation _pres;
        internal Slide(Presentation pres, int id) { _pres = pres; SlideID = id; Shapes = new Shapes(this); }
        public string Name { get; set; }
        public int SlideID { get; }
        public int SlideIndex => _pres.Slides.List.IndexOf(this) + 1;
        public Shapes Shapes { get; }
        /// <summary>A copy of the slide right after it, with a new id.</summary>
        public SlideRange Duplicate()
        {
            var copy = _pres.Slides.New(_pres.Slides.List.Max(s => s.SlideID) + 1, SlideIndex);
            // Only name, position, text, font size and SmartArt nodes are copied here, so a table
            // shape's copy has no Table; PowerPoint duplicates every shape in full.
            foreach (var sh in Shapes.List) copy.Shapes.List.Add(sh.CopyTo(copy));
            return new SlideRange(new List<Slide> { copy });
        }
        public void Select() => _pres.Selected = this;
        public void Delete() => _pres.Slides.List.Remove(this);
    }

    public partial class Presentation { internal Slide Selected; }

    public partial class SlideRange
    {
        readonly List<Slide> _l;
        internal SlideRange(List<Slide> l) { _l = l; }
        public Slide this[object Index] => _l[Convert.ToInt32(Index) - 1];
    }

    public partial class Shapes : IEnumerable<Shape>
    {
        internal readonly List<Shape> List = new List<Shape>();
        readonly Slide _slide;
        internal Shapes(Slide slide) { _slide = slide; }
        public int Count => List.Count;
        public Shape this[object Index] => Index is string n ? List.First(s => s.Name == n) : List[Convert.ToInt32(Index) - 1];
        public Shape AddTable(int NumRows, int NumColumns, float Left = 0, float Top = 0, float Width = 0, float Height = 0)
        {
            var s = new Shape(_slide) { Name = "Table " + (List.Count + 1), Left = Left, Top = Top, Width = Width, Height = Height };
            s.Table = new Table(s, NumRows, NumColumns, Width);
            List.Add(s);
            return s;
        }
        public IEnumerator<Shape> GetEnumerator() => List.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class Shape
    {
        internal Slide Slide;
        internal bool HasText = true;
        internal SmartArt SmartArtOf;
        internal Shape(Slide slide) { Slide = slide; }
        public string Name { get; set; }
        public float Left { get; set; }
        public float Top { get; set; }
        public float Width { get; set; }
        public float Height { get; set; }
        public MsoTriState HasTextFrame => HasText ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        public MsoTriState HasSmartArt => SmartArtOf != null ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        public TextFrame TextFrame { get; } = new TextFrame();
        public SmartArt SmartArt => SmartArtOf ?? throw new InvalidOperationException("The shape has no SmartArt.");
        public Table Table { get; internal set; }
        /// <summary>A SmartArt's node shapes, one for each node, depth first.</summary>
        public GroupShapes GroupItems => new GroupShapes(SmartArt.AllNodes.Select(n => NodeShape(n)).ToList());
        readonly Dictionary<SmartArtNode, Shape> _nodeShapes = new Dictionary<SmartArtNode, Shape>();
        Shape NodeShape(SmartArtNode n)
        {
            if (!_nodeShapes.TryGetValue(n, out var s)) _nodeShapes[n] = s = new Shape(Slide) { Name = Name + " node" };
            s.TextFrame.TextRange.Text = n.TextFrame2.TextRange.Text;
            return s;
        }
        public void Delete() => Slide.Shapes.List.Remove(this);
        internal Shape CopyTo(Slide slide)
        {
            var s = new Shape(slide) { Name = Name, Left = Left, Top = Top, Width = Width, Height = Height, HasText = HasText };
            s.TextFrame.TextRange.Text = TextFrame.TextRange.Text;
            s.TextFrame.TextRange.Font.Size = TextFrame.TextRange.Font.Size;
            if (SmartArtOf != null) { s.SmartArtOf = new SmartArt(); CopyNodes(SmartArtOf.Root, s.SmartArtOf.Root); }
            return s;
        }
        static void CopyNodes(SmartArtNode from, SmartArtNode to)
        {
            foreach (var c in from.Children) { var n = to.AddNode(MsoSmartArtNodePosition.msoSmartArtNodeBelow); n.TextFrame2.TextRange.Text = c.TextFrame2.TextRange.Text; CopyNodes(c, n); }
        }
    }

    public partial class GroupShapes : IEnumerable<Shape>
    {
        readonly List<Shape> _l;
        internal GroupShapes(List<Shape> l) { _l = l; }
        public int Count => _l.Count;
        public IEnumerator<Shape> GetEnumerator() => _l.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class TextFrame { public TextRange TextRange { get; } = new TextRange(); }

    public partial class TextRange
    {
        readonly Dictionary<PpMouseActivation, ActionSetting> _actions = new Dictionary<PpMouseActivation, ActionSetting>();
        public string Text { get; set; } = "";
        public Font Font { get; } = new Font();
        public ActionSettings ActionSettings => new ActionSettings(_actions);
    }

    public partial class Font { public float Size { get; set; } = 18; }

    public partial class ActionSettings
    {
        readonly Dictionary<PpMouseActivation, ActionSetting> _d;
        internal ActionSettings(Dictionary<PpMouseActivation, ActionSetting> d) { _d = d; }
        public ActionSetting this[PpMouseActivation Index] => _d.TryGetValue(Index, out var a) ? a : _d[Index] = new ActionSetting();
    }

    public partial class ActionSetting
    {
        public PpActionType Action { get; set; } = PpActionType.ppActionNone;
        public Hyperlink Hyperlink { get; } = new Hyperlink();
    }

    public partial class Hyperlink
    {
        public string SubAddress { get; set; } = "";
    }

    public partial class Table
    {
        readonly Shape[,] _cells;
        internal Table(Shape owner, int rows, int cols, float width)
        {
            _cells = new Shape[rows, cols];
            for (int r = 0; r < rows; r++) for (int c = 0; c < cols; c++) _cells[r, c] = new Shape(owner.Slide) { Name = "Cell" };
            Columns = new Columns(Enumerable.Range(0, cols).Select(i => new Column { Width = width / cols }).ToList());
        }
        public Cell Cell(int Row, int Column) => new Cell(_cells[Row - 1, Column - 1]);
        public bool FirstRow { get; set; } = true;
        public bool FirstCol { get; set; }
        public Columns Columns { get; }
    }

    public partial class Cell
    {
        internal Cell(Shape s) { Shape = s; }
        public Shape Shape { get; }
    }

    public partial class Columns
    {
        readonly List<Column> _l;
        internal Columns(List<Column> l) { _l = l; }
        public Column this[int Index] => _l[Index - 1];
    }

    public partial class Column { public float Width { get; set; } }
}

namespace NetOffice.PowerPointApi
{
    public partial class Application { }

    public partial class Presentation
    {
        public Presentation(Application application) { Application = application; }
        public Application Application { get; }
    }
}
