// Stand-in for the Office shared libraries: NetOffice.Exceptions, NetOffice.OfficeApi.Enums,
// Microsoft.Office.Core (SmartArt, command bars, tri-state) and stdole. Written from the callers.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;

namespace NetOffice
{
    /// <summary>The in-process clipboard: what Range.Copy() left for a paste.</summary>
    internal static partial class OfficeClipboard
    {
        internal static object Copied;
    }
}

namespace NetOffice.Exceptions
{
    public partial class NetOfficeCOMException : COMException
    {
        public NetOfficeCOMException(string message) : base(message, unchecked((int)0x800A03EC)) { }
    }

    public partial class PropertyGetCOMException : NetOfficeCOMException
    {
        public PropertyGetCOMException(string message) : base(message) { }
    }
}

namespace NetOffice.OfficeApi.Enums
{
    public enum MsoAppLanguageID { msoLanguageIDInstall = 1, msoLanguageIDUI = 2, msoLanguageIDHelp = 3 }
}

namespace stdole
{
    [Guid("00000000-0000-0000-C000-000000000046")]
    public partial interface IUnknown { }
}

namespace Microsoft.Office.Core
{
    public enum MsoTriState { msoTrue = -1, msoFalse = 0, msoCTrue = 1, msoTriStateMixed = -2, msoTriStateToggle = -3 }
    public enum MsoSmartArtNodePosition { msoSmartArtNodeDefault = 1, msoSmartArtNodeAfter = 2, msoSmartArtNodeBefore = 3, msoSmartArtNodeAbove = 4, msoSmartArtNodeBelow = 5 }
    public enum MsoSmartArtNodeType { msoSmartArtNodeTypeDefault = 1, msoSmartArtNodeTypeAssistant = 2 }

    /// <summary>Ribbon commands: none is enabled in a PowerPoint without a window.</summary>
    public partial class CommandBars
    {
        /// <summary>
        /// In this stub GetEnabledMso answers false for every idMso and ExecuteMso always throws,
        /// unlike Office, which reports whether the named command is enabled and runs it when it
        /// is.
        /// </summary>
        public bool GetEnabledMso(string idMso) => false;
        public void ExecuteMso(string idMso) => throw new COMException("The command " + idMso + " is not enabled.");
    }

    public partial class SmartArt
    {
        internal readonly SmartArtNode Root = new SmartArtNode(null);
        /// <summary>Every node, depth first, 1-based.</summary>
        public SmartArtNodes AllNodes { get { var l = new List<SmartArtNode>(); Root.Collect(l); l.RemoveAt(0); return new SmartArtNodes(l); } }
    }

    public partial class SmartArtNodes : IEnumerable<SmartArtNode>
    {
        readonly List<SmartArtNode> _l;
        internal SmartArtNodes(List<SmartArtNode> l) { _l = l; }
        public int Count => _l.Count;
        public SmartArtNode this[object Index] => _l[Convert.ToInt32(Index) - 1];
        public IEnumerator<SmartArtNode> GetEnumerator() => _l.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _l.GetEnumerator();
    }

    public partial class SmartArtNode
    {
        internal SmartArtNode Parent;
        internal readonly List<SmartArtNode> Children = new List<SmartArtNode>();
        internal SmartArtNode(SmartArtNode parent) { Parent = parent; }
        public TextFrame2 TextFrame2 { get; } = new TextFrame2();
        public SmartArtNodes Nodes => new SmartArtNodes(Children);
        /// <summary>
        /// The Type argument is ignored here, and msoSmartArtNodeAbove is handled like After,
        /// adding a sibling behind this node, whereas in Office an assistant type and the Above
        /// position change what is added.
        /// </summary>
        public SmartArtNode AddNode(MsoSmartArtNodePosition Position = MsoSmartArtNodePosition.msoSmartArtNodeDefault, MsoSmartArtNodeType Type = MsoSmartArtNodeType.msoSmartArtNodeTypeDefault)
        {
            var below = Position == MsoSmartArtNodePosition.msoSmartArtNodeBelow;
            var owner = below ? this : Parent ?? throw new ArgumentException("The node has no parent.");
            var n = new SmartArtNode(owner);
            int at = owner.Children.IndexOf(this);
            if (below) owner.Children.Add(n);
            else owner.Children.Insert(Position == MsoSmartArtNodePosition.msoSmartArtNodeBefore ? at : at + 1, n);
            return n;
        }
        public void Delete() { Parent?.Children.Remove(this); Parent = null; }
        internal void Collect(List<SmartArtNode> l) { l.Add(this); foreach (var c in Children) c.Collect(l); }
    }

    public partial class TextFrame2 { public TextRange2 TextRange { get; } = new TextRange2(); }
    public partial class TextRange2 { public string Text { get; set; } = ""; }
}
