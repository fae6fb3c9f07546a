// Stand-in for the Outline ActiveX control (MSOUTL.OCX) in its Windows Forms wrapper
// (AxMSOutl.AxOutline), which this machine can't have (no ActiveX): a plain WinForms control that
// keeps the outline's rows (text, indent level from 1, expanded) and draws the rows whose parents
// are all expanded. Only the members the parts call; the OCX's designer state (OcxState) is
// kept, not read.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace AxMSOutl
{
    public class OutlineEvents_CollapseEvent
    {
        public short listIndex;
        public OutlineEvents_CollapseEvent(short listIndex) { this.listIndex = listIndex; }
    }

    public class OutlineEvents_ExpandEvent
    {
        public short listIndex;
        public OutlineEvents_ExpandEvent(short listIndex) { this.listIndex = listIndex; }
    }

    /// <summary>button: 1 left, 2 right, 4 middle; shift: 1 Shift, 2 Ctrl, 4 Alt; x, y in pixels.</summary>
    public class OutlineEvents_MouseDownEvent
    {
        public short button, shift;
        public int x, y;
        public OutlineEvents_MouseDownEvent(short button, short shift, int x, int y) { this.button = button; this.shift = shift; this.x = x; this.y = y; }
    }

    public class OutlineEvents_MouseMoveEvent : OutlineEvents_MouseDownEvent
    {
        public OutlineEvents_MouseMoveEvent(short button, short shift, int x, int y) : base(button, shift, x, y) { }
    }

    public class OutlineEvents_MouseUpEvent : OutlineEvents_MouseDownEvent
    {
        public OutlineEvents_MouseUpEvent(short button, short shift, int x, int y) : base(button, shift, x, y) { }
    }

    public delegate void OutlineEvents_CollapseEventHandler(object sender, OutlineEvents_CollapseEvent e);
    public delegate void OutlineEvents_ExpandEventHandler(object sender, OutlineEvents_ExpandEvent e);
    public delegate void OutlineEvents_MouseDownEventHandler(object sender, OutlineEvents_MouseDownEvent e);
    public delegate void OutlineEvents_MouseMoveEventHandler(object sender, OutlineEvents_MouseMoveEvent e);
    public delegate void OutlineEvents_MouseUpEventHandler(object sender, OutlineEvents_MouseUpEvent e);

    /// <summary>A per-row property of the outline, as Indent(i), List(i) = ... read and write it.</summary>
    public sealed class OutlineRowValues<T>
    {
        private readonly Func<short, T> getter;
        private readonly Action<short, T> setter;
        internal OutlineRowValues(Func<short, T> getter, Action<short, T> setter) { this.getter = getter; this.setter = setter; }
        public T this[short Index]
        {
            get { return getter(Index); }
            set { setter(Index, value); }
        }
    }

    public class AxOutline : ScrollableControl, ISupportInitialize
    {
        private class Row
        {
            public string Text;
            public short Indent = 1;
            public bool Expanded;
        }

        private const int LevelWidth = 16;
        private readonly List<Row> rows = new List<Row>();
        private short listIndex = -1;
        private bool revealSelection;

        public event OutlineEvents_CollapseEventHandler Collapse;
        public event OutlineEvents_ExpandEventHandler ExpandEvent;
        public event OutlineEvents_MouseDownEventHandler MouseDownEvent;
        public event OutlineEvents_MouseMoveEventHandler MouseMoveEvent;
        public event OutlineEvents_MouseUpEventHandler MouseUpEvent;

        public AxOutline()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
            BackColor = SystemColors.Window;
            AutoScroll = true;
            PathSeparator = "\\";
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public AxHost.State OcxState { get; set; }
        public MSOutl.MousePointerConstants MousePointer { get; set; }
        public string PathSeparator { get; set; }
        public void BeginInit() { }
        public void EndInit() { }

        public short ListCount { get { return (short)rows.Count; } }

        /// <summary>The selected row, -1 for none; it follows its row when rows are added above it.</summary>
        public short ListIndex
        {
            get { return listIndex; }
            set { listIndex = value; revealSelection = true; Invalidate(); }
        }

        /// <summary>Inserts a row at Index (at the end when it is left out), at level 1.</summary>
        public void AddItem(string Item, object Index = null)
        {
            int nIndex = Index == null ? rows.Count : Convert.ToInt32(Index);
            rows.Insert(nIndex, new Row { Text = Item });
            if (listIndex >= nIndex) listIndex++;
            Invalidate();
        }

        /// <summary>Removes the row and the rows under it.</summary>
        public void RemoveItem(short Index)
        {
            int nCount = 1;
            while (Index + nCount < rows.Count && rows[Index + nCount].Indent > rows[Index].Indent) nCount++;
            rows.RemoveRange(Index, nCount);
            if (listIndex >= Index + nCount) listIndex = (short)(listIndex - nCount);
            else if (listIndex >= Index) listIndex = -1;
            Invalidate();
        }

        public void Clear()
        {
            rows.Clear();
            listIndex = -1;
            Invalidate();
        }

        public short get_Indent(short Index) { return rows[Index].Indent; }
        public void set_Indent(short Index, short Value) { rows[Index].Indent = Value; Invalidate(); }
        public OutlineRowValues<short> Indent { get { return new OutlineRowValues<short>(get_Indent, set_Indent); } }

        public string get_List(short Index) { return rows[Index].Text; }
        public void set_List(short Index, string Value) { rows[Index].Text = Value; Invalidate(); }
        public OutlineRowValues<string> List { get { return new OutlineRowValues<string>(get_List, set_List); } }

        public bool get_Expand(short Index) { return rows[Index].Expanded; }
        public void set_Expand(short Index, bool Value) { rows[Index].Expanded = Value; Invalidate(); }
        public OutlineRowValues<bool> Expand { get { return new OutlineRowValues<bool>(get_Expand, set_Expand); } }

        /// <summary>A row has sub-items when the next row lies deeper.</summary>
        public bool get_HasSubItems(short Index) { return Index + 1 < rows.Count && rows[Index + 1].Indent > rows[Index].Indent; }

        /// <summary>The texts of the row's parents and the row, joined by PathSeparator.</summary>
        public string get_FullPath(short Index)
        {
            string sPath = rows[Index].Text;
            short nIndent = rows[Index].Indent;
            for (int i = Index - 1; i >= 0; i--)
            {
                if (rows[i].Indent < nIndent)
                {
                    sPath = rows[i].Text + PathSeparator + sPath;
                    nIndent = rows[i].Indent;
                }
            }
            return sPath;
        }
        public OutlineRowValues<string> FullPath { get { return new OutlineRowValues<string>(get_FullPath, (i, v) => { throw new NotSupportedException(); }); } }

        /// <summary>The rows shown: those whose parents are all expanded.</summary>
        private List<int> VisibleRows()
        {
            List<int> anVisible = new List<int>();
            int nHiddenBelow = int.MaxValue;
            for (int i = 0; i < rows.Count; i++)
            {
                if (rows[i].Indent > nHiddenBelow) continue;
                anVisible.Add(i);
                nHiddenBelow = rows[i].Expanded ? int.MaxValue : rows[i].Indent;
            }
            return anVisible;
        }

        private int RowHeight { get { return Font.Height + 2; } }

        private int RowAt(int nY)
        {
            List<int> anVisible = VisibleRows();
            int nRow = (nY - AutoScrollPosition.Y) / RowHeight;
            return nY >= AutoScrollPosition.Y && nRow < anVisible.Count ? anVisible[nRow] : -1;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            List<int> anVisible = VisibleRows();
            Size oMinSize = new Size(0, anVisible.Count * RowHeight);
            if (AutoScrollMinSize != oMinSize) AutoScrollMinSize = oMinSize;
            int nSelected = anVisible.IndexOf(listIndex);
            if (revealSelection && nSelected >= 0)
            {
                int nTop = nSelected * RowHeight;
                if (nTop < -AutoScrollPosition.Y || nTop + RowHeight > -AutoScrollPosition.Y + ClientSize.Height)
                    AutoScrollPosition = new Point(0, nTop);
            }
            revealSelection = false;
            e.Graphics.Clear(BackColor);
            using (StringFormat oFormat = new StringFormat(StringFormatFlags.NoWrap))
            {
                oFormat.SetTabStops(0, new float[] { 8 * Font.Size });
                for (int n = 0; n < anVisible.Count; n++)
                {
                    int i = anVisible[n];
                    Rectangle rRow = new Rectangle(0, n * RowHeight + AutoScrollPosition.Y, ClientSize.Width, RowHeight);
                    if (!e.ClipRectangle.IntersectsWith(rRow)) continue;
                    int nX = (rows[i].Indent - 1) * LevelWidth;
                    if (get_HasSubItems((short)i))
                    {
                        Rectangle rBox = new Rectangle(nX + 3, rRow.Top + (RowHeight - 9) / 2, 8, 8);
                        e.Graphics.DrawRectangle(SystemPens.GrayText, rBox);
                        e.Graphics.DrawLine(SystemPens.WindowText, rBox.Left + 2, rBox.Top + 4, rBox.Right - 2, rBox.Top + 4);
                        if (!rows[i].Expanded) e.Graphics.DrawLine(SystemPens.WindowText, rBox.Left + 4, rBox.Top + 2, rBox.Left + 4, rBox.Bottom - 2);
                    }
                    Rectangle rText = new Rectangle(nX + LevelWidth, rRow.Top, Math.Max(0, rRow.Width - nX - LevelWidth), RowHeight);
                    bool bSelected = i == listIndex;
                    if (bSelected) e.Graphics.FillRectangle(SystemBrushes.Highlight, rText);
                    e.Graphics.DrawString(rows[i].Text, Font, bSelected ? SystemBrushes.HighlightText : SystemBrushes.WindowText, rText, oFormat);
                }
            }
            base.OnPaint(e);
        }

        private void Toggle(int nRow)
        {
            rows[nRow].Expanded = !rows[nRow].Expanded;
            Invalidate();
            if (rows[nRow].Expanded)
            {
                if (ExpandEvent != null) ExpandEvent(this, new OutlineEvents_ExpandEvent((short)nRow));
            }
            else if (Collapse != null) Collapse(this, new OutlineEvents_CollapseEvent((short)nRow));
        }

        private static short Button(MouseButtons nButtons)
        {
            return (short)(((nButtons & MouseButtons.Left) != 0 ? 1 : 0) | ((nButtons & MouseButtons.Right) != 0 ? 2 : 0) | ((nButtons & MouseButtons.Middle) != 0 ? 4 : 0));
        }

        private static short Shift()
        {
            return (short)(((ModifierKeys & Keys.Shift) != 0 ? 1 : 0) | ((ModifierKeys & Keys.Control) != 0 ? 2 : 0) | ((ModifierKeys & Keys.Alt) != 0 ? 4 : 0));
        }

        /// <summary>
        /// A left press selects the row under it, and on the plus/minus box expands or collapses
        /// it; then MouseDownEvent.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            int nRow = RowAt(e.Y);
            if (e.Button == MouseButtons.Left && nRow >= 0)
            {
                listIndex = (short)nRow;
                Invalidate();
                if (e.X < rows[nRow].Indent * LevelWidth && get_HasSubItems((short)nRow)) Toggle(nRow);
            }
            if (MouseDownEvent != null) MouseDownEvent(this, new OutlineEvents_MouseDownEvent(Button(e.Button), Shift(), e.X, e.Y));
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (MouseMoveEvent != null) MouseMoveEvent(this, new OutlineEvents_MouseMoveEvent(Button(e.Button), Shift(), e.X, e.Y));
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if (MouseUpEvent != null) MouseUpEvent(this, new OutlineEvents_MouseUpEvent(Button(e.Button), Shift(), e.X, e.Y));
        }

        /// <summary>A double click on the text of a row with sub-items expands or collapses it.</summary>
        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            int nRow = RowAt(e.Y);
            if (nRow >= 0 && e.X >= rows[nRow].Indent * LevelWidth && get_HasSubItems((short)nRow)) Toggle(nRow);
        }
    }
}
