// Stand-in for DevComponents DotNetBar's AdvTree (DevComponents.AdvTree) and its element styles
// (DevComponents.DotNetBar), which this machine can't have: a WinForms TreeView whose nodes carry
// cells. A node's first cell is its own text; the other cells are drawn in the columns' places
// after it. Styles, connectors and the licence key are kept as set and not drawn.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public enum eStyleBorderType { None, Solid, Dash, Dot, DashDot, DashDotDot, Double, Etched, Raised, Inset }

    public class ElementStyle
    {
        public string Name { get; set; }
        public string Class { get; set; }
        public string Description { get; set; }
        public Color BackColor { get; set; }
        public Color BackColor2 { get; set; }
        public int BackColorGradientAngle { get; set; }
        public Color TextColor { get; set; }
        public Color BorderColor { get; set; }
        public eStyleBorderType BorderBottom { get; set; }
        public eStyleBorderType BorderLeft { get; set; }
        public eStyleBorderType BorderRight { get; set; }
        public eStyleBorderType BorderTop { get; set; }
        public int BorderBottomWidth { get; set; }
        public int BorderLeftWidth { get; set; }
        public int BorderRightWidth { get; set; }
        public int BorderTopWidth { get; set; }
        public int CornerDiameter { get; set; }
        public int PaddingBottom { get; set; }
        public int PaddingLeft { get; set; }
        public int PaddingRight { get; set; }
        public int PaddingTop { get; set; }
    }
}

namespace DevComponents.AdvTree
{
    using DevComponents.DotNetBar;

    public enum eSelectionStyle { HighlightCells, FullRowSelect, NodeMarker }
    public enum eTreeAction { Code, Mouse, Keyboard, Expand, Collapse }

    public class ColumnWidth
    {
        public int Absolute { get; set; } = 100;
    }

    public class ColumnHeader
    {
        public string Name { get; set; }
        public string Text { get; set; }
        public ColumnWidth Width { get; } = new ColumnWidth();
    }

    public class Cell
    {
        private string msText = "";
        internal Node Owner;

        public virtual string Text
        {
            get { return msText; }
            set { msText = value ?? ""; Owner?.Refresh(); }
        }
    }

    /// <summary>The node's own text as its first cell.</summary>
    internal class NodeTextCell : Cell
    {
        public override string Text
        {
            get { return Owner.Text; }
            set { Owner.Text = value; }
        }
    }

    public class CellCollection : List<Cell>
    {
        private readonly Node moOwner;

        internal CellCollection(Node oOwner)
        {
            moOwner = oOwner;
            base.Add(new NodeTextCell { Owner = oOwner });
        }

        public new void Add(Cell oCell)
        {
            oCell.Owner = moOwner;
            base.Add(oCell);
            moOwner.Refresh();
        }
    }

    public class Node : TreeNode
    {
        public Node()
        {
            Cells = new CellCollection(this);
        }

        public CellCollection Cells { get; }
        public object DataKey { get; set; }

        public bool Expanded
        {
            get { return IsExpanded; }
            set { if (value) Expand(); else Collapse(); }
        }

        public new Node Parent => base.Parent as Node;
        public new Node NextNode => base.NextNode as Node;
        public new Node PrevNode => base.PrevNode as Node;

        internal void Refresh()
        {
            TreeView?.Invalidate();
        }
    }

    public class AdvTree : TreeView, System.ComponentModel.ISupportInitialize
    {
        /// <summary>The designer's BeginInit/EndInit around the settings: nothing to defer here.</summary>
        public void BeginInit() { }
        public void EndInit() { }

        public AdvTree()
        {
            DrawMode = TreeViewDrawMode.OwnerDrawText;
            FullRowSelect = true;
            HideSelection = false;
        }

        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public ElementStyle CellStyleSelected { get; set; }
        public ElementStyle NodeStyle { get; set; }
        public List<ElementStyle> Styles { get; } = new List<ElementStyle>();
        public List<ColumnHeader> Columns { get; } = new List<ColumnHeader>();
        public NodeConnector NodesConnector { get; set; }
        public int ExpandWidth { get; set; }
        public bool GridColumnLines { get; set; }
        public string LicenseKey { get; set; }
        public bool SelectionBox { get; set; }
        public eSelectionStyle SelectionBoxStyle { get; set; }
        /// <summary>
        /// SuspendPaint is only stored here, and the tree keeps painting while it is true; in
        /// DotNetBar's AdvTree, setting it to true holds off painting until it is set back to
        /// false.
        /// </summary>
        public bool SuspendPaint { get; set; }

        public new Node SelectedNode
        {
            get { return base.SelectedNode as Node; }
            set { base.SelectedNode = value; }
        }

        public void SelectNode(Node oNode, eTreeAction nAction)
        {
            // nAction is ignored here. Setting the selection from code makes WinForms raise
            // AfterSelect with TreeViewAction.Unknown. DotNetBar's AdvTree instead passes the
            // given eTreeAction on to its node selection events.
            base.SelectedNode = oNode;
        }

        /// <summary>The first node of that name, at any depth; null when none.</summary>
        public Node FindNodeByName(string sName)
        {
            TreeNode[] aoFound = Nodes.Find(sName, true);
            return aoFound.Length > 0 ? aoFound[0] as Node : null;
        }

        /// <summary>
        /// The node's text in the first column, each further cell at the left edge of its column.
        /// </summary>
        protected override void OnDrawNode(DrawTreeNodeEventArgs e)
        {
            e.DrawDefault = true;
            base.OnDrawNode(e);
            Node oNode = e.Node as Node;
            if (oNode == null || e.Bounds.IsEmpty) return;
            int nLeft = 0;
            for (int i = 0; i < oNode.Cells.Count; i++)
            {
                if (i > 0 && !string.IsNullOrEmpty(oNode.Cells[i].Text))
                    TextRenderer.DrawText(e.Graphics, oNode.Cells[i].Text, Font, new Point(nLeft, e.Bounds.Top), ForeColor);
                nLeft += i < Columns.Count ? Columns[i].Width.Absolute : 75;
            }
        }
    }

    public class NodeConnector
    {
        public Color LineColor { get; set; }
    }
}
