// Stand-in for the ComponentOne FlexGrid control (namespace C1.Win.C1FlexGrid), which cannot be had
// here. A small working WinForms grid with only the members this project calls: cells with fixed
// rows/columns, checkbox cells toggled by click or Space, an outline tree whose nodes collapse and
// expand, per-cell styles, horizontal merging of equal cells, a vertical scroll bar and a text editor.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid
{
    /// <summary>
    /// A small WinForms grid: each row keeps its cells in a dictionary keyed by Column objects, and
    /// the layout (ShownRows, RowLayout, ColLayout) is worked out again on every paint, hit test
    /// and key press from the counts, tree levels and scroll position. Property setters call
    /// Repaint, which only invalidates while no BeginUpdate is pending. Mouse and key handlers move
    /// the cursor through Select, toggle checkbox cells, or open a TextBox editor whose text
    /// FinishEdit writes back before raising AfterEdit.
    /// </summary>
    public enum CheckEnum { None = 0, Checked = 1, Unchecked = 2, Grayed = 6 }
    public enum AllowMergingEnum { None, Free }
    public enum AllowSortingEnum { None }
    public enum HighLightEnum { Never, Always, WithFocus }
    public enum SelectionModeEnum { Cell }
    [Flags] public enum TreeStyleFlags { None = 0, SimpleLeaf = 1 }
    public enum TextAlignEnum { LeftCenter, CenterCenter }
    public enum ImageAlignEnum { LeftCenter, CenterCenter }

    public class RowColEventArgs : EventArgs
    {
        public RowColEventArgs(int row, int col) { Row = row; Col = col; }
        public int Row { get; }
        public int Col { get; }
    }

    public delegate void RowColEventHandler(object sender, RowColEventArgs e);

    /// <summary>Colours and image alignment of a cell; Color.Empty inherits from Styles.Normal.</summary>
    public class CellStyle
    {
        readonly C1FlexGrid grid;
        Color fore, back;
        ImageAlignEnum imageAlign;
        internal CellStyle(C1FlexGrid grid, Color fore, Color back) { this.grid = grid; this.fore = fore; this.back = back; }
        public Color ForeColor { get => fore; set { fore = value; grid.Repaint(); } }
        public Color BackColor { get => back; set { back = value; grid.Repaint(); } }
        public ImageAlignEnum ImageAlign { get => imageAlign; set { imageAlign = value; grid.Repaint(); } }
    }

    public class CellStyleCollection
    {
        internal CellStyleCollection(C1FlexGrid g)
        {
            Normal = new CellStyle(g, SystemColors.WindowText, SystemColors.Window);
            Focus = new CellStyle(g, SystemColors.HighlightText, SystemColors.Highlight);
            Editor = new CellStyle(g, SystemColors.WindowText, SystemColors.Window);
        }
        public CellStyle Normal { get; }
        public CellStyle Focus { get; }
        public CellStyle Editor { get; }
    }

    public class GridTree
    {
        readonly C1FlexGrid grid;
        TreeStyleFlags style;
        int column = -1;
        internal GridTree(C1FlexGrid grid) { this.grid = grid; }
        public TreeStyleFlags Style { get => style; set { style = value; grid.Repaint(); } }
        public int Column { get => column; set { column = value; grid.Repaint(); } }
    }

    internal class Cell
    {
        public object Value;
        public CellStyle Style;
        public CheckEnum Check;
    }

    public class Node
    {
        readonly C1FlexGrid grid;
        int level;
        bool collapsed;
        internal Node(C1FlexGrid grid) { this.grid = grid; }
        public int Level { get => level; set { level = value; grid.Repaint(); } }
        public bool Collapsed { get => collapsed; set { collapsed = value; grid.Repaint(); } }
    }

    public class Row
    {
        readonly C1FlexGrid grid;
        internal readonly Node OwnNode;
        internal readonly Dictionary<Column, Cell> Cells = new Dictionary<Column, Cell>();
        bool isNode;
        internal Row(C1FlexGrid grid) { this.grid = grid; OwnNode = new Node(grid); }
        public object UserData { get; set; }
        public bool AllowMerging { get; set; }
        public bool IsNode { get => isNode; set { isNode = value; grid.Repaint(); } }
        /// <summary>The row's own node, or for a row that is no node the node of the nearest node row above it.</summary>
        public Node Node
        {
            get
            {
                if (isNode) return OwnNode;
                for (int i = grid.Rows.Items.IndexOf(this) - 1; i >= 0; i--)
                    if (grid.Rows.Items[i].isNode) return grid.Rows.Items[i].OwnNode;
                return null;
            }
        }
    }

    public class Column
    {
        readonly C1FlexGrid grid;
        int width = -1;
        bool visible = true;
        internal Column(C1FlexGrid grid) { this.grid = grid; }
        public int Width { get => width < 0 ? grid.Cols.DefaultSize : width; set { width = value; grid.Repaint(); } }
        public bool Visible { get => visible; set { visible = value; grid.Repaint(); } }
        public TextAlignEnum TextAlignFixed { get; set; }
    }

    public abstract class RowColCollection<T>
    {
        internal readonly C1FlexGrid Grid;
        internal readonly List<T> Items = new List<T>();
        readonly Func<T> make;
        int defaultSize;
        internal RowColCollection(C1FlexGrid grid, Func<T> make, int fixedCount, int defaultSize)
        {
            Grid = grid; this.make = make; Fixed = fixedCount; this.defaultSize = defaultSize;
        }
        public int Count
        {
            get => Items.Count;
            set
            {
                if (value < Items.Count) Items.RemoveRange(value, Items.Count - value);
                while (Items.Count < value) Items.Add(make());
                Grid.Repaint();
            }
        }
        public int Fixed { get; internal set; }
        public int DefaultSize { get => defaultSize; set { defaultSize = value; Grid.Repaint(); } }
        public T this[int index] => Items[index];
    }

    public class RowCollection : RowColCollection<Row>
    {
        internal RowCollection(C1FlexGrid g) : base(g, () => new Row(g), 1, 18) { }
    }

    public class ColumnCollection : RowColCollection<Column>
    {
        internal ColumnCollection(C1FlexGrid g) : base(g, () => new Column(g), 1, 90) { }
    }

    /// <summary>A block of cells (r1..r2, c1..c2).</summary>
    public struct CellRange
    {
        readonly C1FlexGrid grid;
        readonly int r1, c1, r2, c2;
        internal CellRange(C1FlexGrid grid, int r1, int c1, int r2, int c2)
        {
            this.grid = grid; this.r1 = Math.Min(r1, r2); this.c1 = Math.Min(c1, c2); this.r2 = Math.Max(r1, r2); this.c2 = Math.Max(c1, c2);
        }
        IEnumerable<Cell> Cells()
        {
            for (int r = r1; r <= r2; r++)
                for (int c = c1; c <= c2; c++) yield return grid.CellAt(r, c, true);
        }
        public CheckEnum Checkbox
        {
            get => grid.GetCellCheck(r1, c1);
            set { foreach (var cell in Cells()) cell.Check = value; grid.Repaint(); }
        }
        /// <summary>The top-left cell's own style; null when it has none.</summary>
        public CellStyle Style => grid.CellAt(r1, c1, false)?.Style;
        /// <summary>The top-left cell's own style (made if missing), given to every cell of the range.</summary>
        public CellStyle StyleNew
        {
            get
            {
                var s = Style ?? new CellStyle(grid, Color.Empty, Color.Empty);
                foreach (var cell in Cells()) cell.Style = s;
                grid.Repaint();
                return s;
            }
        }
    }

    public class C1FlexGrid : Control, ISupportInitialize
    {
        const int Indent = 16;
        /// <summary>
        /// Only a vertical scroll bar exists here, so columns wider than the control are cut off,
        /// whereas C1FlexGrid also scrolls horizontally.
        /// </summary>
        readonly VScrollBar scroll = new VScrollBar { Dock = DockStyle.Right, Visible = false, SmallChange = 1 };
        int row, col, updating;
        TextBox editor;
        int editRow, editCol;
        AllowMergingEnum allowMerging;
        HighLightEnum highLight = HighLightEnum.WithFocus;
        bool extendLastCol;

        public C1FlexGrid()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw |
                     ControlStyles.UserPaint | ControlStyles.Selectable | ControlStyles.StandardDoubleClick, true);
            Styles = new CellStyleCollection(this);
            Tree = new GridTree(this);
            Rows = new RowCollection(this);
            Cols = new ColumnCollection(this);
            Cols.Count = 10;
            Rows.Count = 50;
            row = Rows.Fixed; col = Cols.Fixed;
            scroll.ValueChanged += (s, e) => Invalidate();
            Controls.Add(scroll);
        }

        public event RowColEventHandler AfterEdit;
        public event EventHandler RowColChange;

        public RowCollection Rows { get; }
        public ColumnCollection Cols { get; }
        public CellStyleCollection Styles { get; }
        public GridTree Tree { get; }
        public bool AllowEditing { get; set; } = true;
        /// <summary>
        /// The value is only stored and the grid never sorts, unlike C1FlexGrid, which by default
        /// sorts when a column header is clicked.
        /// </summary>
        public AllowSortingEnum AllowSorting { get; set; }
        public bool AutoResize { get; set; }
        public SelectionModeEnum SelectionMode { get; set; }
        public AllowMergingEnum AllowMerging { get => allowMerging; set { allowMerging = value; Repaint(); } }
        public HighLightEnum HighLight { get => highLight; set { highLight = value; Repaint(); } }
        public bool ExtendLastCol { get => extendLastCol; set { extendLastCol = value; Repaint(); } }
        public int MouseRow { get; private set; } = -1;
        public int MouseCol { get; private set; } = -1;
        public int Col { get => col; set => Select(row, value); }

        /// <summary>"count,fixed,_,_,_,defaultWidth,Columns:" as written by the designer.</summary>
        public string ColumnInfo
        {
            get => $"{Cols.Count},{Cols.Fixed},0,0,0,{Cols.DefaultSize},Columns:";
            set
            {
                // Only the count, fixed count and default width are read, so per-column settings
                // after "Columns:" are ignored here, while C1FlexGrid applies them.
                var f = value.Split(',');
                Cols.Count = int.Parse(f[0]);
                Cols.Fixed = int.Parse(f[1]);
                if (f.Length > 5 && int.TryParse(f[5], out int w)) Cols.DefaultSize = w;
                col = Cols.Fixed;
            }
        }

        public object this[int row, int col]
        {
            get => CellAt(row, col, false)?.Value;
            set { CellAt(row, col, true).Value = value; Repaint(); }
        }

        public CellRange GetCellRange(int row, int col) => new CellRange(this, row, col, row, col);
        public CellRange GetCellRange(int r1, int c1, int r2, int c2) => new CellRange(this, r1, c1, r2, c2);
        public CheckEnum GetCellCheck(int row, int col) => CellAt(row, col, false)?.Check ?? CheckEnum.None;

        /// <summary>Inserts an empty row at index and fills its cells from column 0 with the TAB-separated text.</summary>
        public Row AddItem(string item, int index)
        {
            var r = new Row(this);
            Rows.Items.Insert(index, r);
            var parts = (item ?? "").Split('\t');
            for (int c = 0; c < parts.Length && c < Cols.Count; c++)
                if (parts[c].Length > 0) this[index, c] = parts[c];
            Repaint();
            return r;
        }

        public void RemoveItem(int index) { Rows.Items.RemoveAt(index); Repaint(); }

        /// <summary>First row from rowStart (going round to row 0 when wrap) whose text in col equals, or with
        /// fullMatch False starts with, text; -1 when none.</summary>
        public int FindRow(string text, int rowStart, int col, bool caseSensitive, bool fullMatch, bool wrap)
        {
            var cmp = caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            int n = Rows.Count;
            for (int k = 0, r = rowStart; k < n; k++, r++)
            {
                if (r >= n) { if (!wrap) break; r = 0; }
                if (r < 0) continue;
                string s = Convert.ToString(this[r, col]) ?? "";
                if (fullMatch ? string.Equals(s, text, cmp) : s.StartsWith(text, cmp)) return r;
            }
            return -1;
        }

        public void BeginUpdate() => updating++;
        public void EndUpdate() { if (updating > 0) updating--; Repaint(); }
        void ISupportInitialize.BeginInit() => BeginUpdate();
        void ISupportInitialize.EndInit() => EndUpdate();

        internal void Repaint() { if (updating == 0) Invalidate(); }

        internal Cell CellAt(int r, int c, bool create)
        {
            if (r < 0 || r >= Rows.Count || c < 0 || c >= Cols.Count) throw new IndexOutOfRangeException($"cell ({r},{c}) is outside the grid");
            var cells = Rows.Items[r].Cells;
            var column = Cols.Items[c];
            if (!cells.TryGetValue(column, out var cell) && create) cells[column] = cell = new Cell();
            return cell;
        }

        void Select(int r, int c)
        {
            if (r == row && c == col) return;
            row = r; col = c;
            EnsureVisible(r);
            Repaint();
            RowColChange?.Invoke(this, EventArgs.Empty);
        }

        // ---- layout -------------------------------------------------------------------------------

        int Level(int r)
        {
            var rw = Rows.Items[r];
            return rw.IsNode ? rw.OwnNode.Level : (rw.Node?.Level + 1 ?? 0);
        }

        bool NodeHasChildren(int r) => r + 1 < Rows.Count && (!Rows.Items[r + 1].IsNode || Rows.Items[r + 1].OwnNode.Level > Rows.Items[r].OwnNode.Level);

        /// <summary>The scrollable rows not hidden under a collapsed node.</summary>
        List<int> ShownRows()
        {
            var list = new List<int>();
            int collapsedLevel = -1;
            for (int i = Rows.Fixed; i < Rows.Count; i++)
            {
                var r = Rows.Items[i];
                if (collapsedLevel >= 0 && r.IsNode && r.OwnNode.Level <= collapsedLevel) collapsedLevel = -1;
                if (collapsedLevel >= 0) continue;
                list.Add(i);
                if (r.IsNode && r.OwnNode.Collapsed) collapsedLevel = r.OwnNode.Level;
            }
            return list;
        }

        int DataWidth => ClientSize.Width - (scroll.Visible ? scroll.Width : 0);
        int PageRows => Math.Max(1, (ClientSize.Height - Rows.Fixed * Rows.DefaultSize) / Math.Max(1, Rows.DefaultSize));

        /// <summary>Displayed rows with their top y: the fixed rows, then the shown rows from the scroll position.</summary>
        List<(int row, int y)> RowLayout()
        {
            var list = new List<(int, int)>();
            // Every row is laid out at Rows.DefaultSize because rows here have no height of their
            // own, unlike C1FlexGrid, where each Row has its own Height.
            int h = Rows.DefaultSize, y = 0;
            for (int i = 0; i < Math.Min(Rows.Fixed, Rows.Count); i++, y += h) list.Add((i, y));
            var shown = ShownRows();
            for (int k = scroll.Visible ? scroll.Value : 0; k < shown.Count && y < ClientSize.Height; k++, y += h) list.Add((shown[k], y));
            return list;
        }

        /// <summary>Displayed columns with x and width; the last one extends to the edge with ExtendLastCol.</summary>
        List<(int col, int x, int w)> ColLayout()
        {
            var list = new List<(int, int, int)>();
            int x = 0;
            for (int c = 0; c < Cols.Count; c++)
                if (Cols.Items[c].Visible && Cols.Items[c].Width > 0) { list.Add((c, x, Cols.Items[c].Width)); x += Cols.Items[c].Width; }
            if (extendLastCol && list.Count > 0 && x < DataWidth)
            {
                var last = list[list.Count - 1];
                list[list.Count - 1] = (last.Item1, last.Item2, last.Item3 + DataWidth - x);
            }
            return list;
        }

        void UpdateScroll()
        {
            int n = ShownRows().Count, page = PageRows;
            scroll.Visible = n > page;
            scroll.Maximum = Math.Max(0, n - 1);
            scroll.LargeChange = page;
            if (scroll.Value > Math.Max(0, n - page)) scroll.Value = Math.Max(0, n - page);
        }

        void EnsureVisible(int r)
        {
            UpdateScroll();
            int k = ShownRows().IndexOf(r);
            if (k < 0 || !scroll.Visible) return;
            if (k < scroll.Value) scroll.Value = k;
            else if (k >= scroll.Value + PageRows) scroll.Value = Math.Min(scroll.Maximum, k - PageRows + 1);
        }

        /// <summary>The cell under p (-1 when none) and whether p is on the cell's tree glyph.</summary>
        (int row, int col, bool glyph) HitTest(Point p)
        {
            int r = -1, c = -1, x0 = 0;
            foreach (var rl in RowLayout()) if (p.Y >= rl.y && p.Y < rl.y + Rows.DefaultSize) r = rl.row;
            foreach (var cl in ColLayout()) if (p.X >= cl.x && p.X < cl.x + cl.w) { c = cl.col; x0 = cl.x; }
            bool glyph = r >= Rows.Fixed && c == Tree.Column && Tree.Style != TreeStyleFlags.None && Rows.Items[r].IsNode &&
                         NodeHasChildren(r) && p.X >= x0 + Level(r) * Indent && p.X < x0 + (Level(r) + 1) * Indent;
            return (r, c, glyph);
        }

        // ---- painting -----------------------------------------------------------------------------

        protected override void OnPaint(PaintEventArgs e)
        {
            UpdateScroll();
            var g = e.Graphics;
            g.Clear(SystemColors.AppWorkspace);
            var cols = ColLayout();
            foreach (var (r, y) in RowLayout())
            {
                for (int k = 0; k < cols.Count; k++)
                {
                    var (c, x, w) = cols[k];
                    // Equal texts side by side in a merging row are drawn as one cell.
                    string text = Convert.ToString(this[r, c]) ?? "";
                    // Merging here runs only along a row whose AllowMerging is set; C1FlexGrid
                    // also merges equal cells down columns whose AllowMerging is set.
                    if (allowMerging != AllowMergingEnum.None && Rows.Items[r].AllowMerging && c >= Cols.Fixed && text.Length > 0)
                        while (k + 1 < cols.Count && Convert.ToString(this[r, cols[k + 1].col]) == text) { w += cols[k + 1].w; k++; }
                    DrawCell(g, r, c, new Rectangle(x, y, w, Rows.DefaultSize), text);
                }
            }
            base.OnPaint(e);
        }

        void DrawCell(Graphics g, int r, int c, Rectangle rc, string text)
        {
            var cell = CellAt(r, c, false);
            bool isFixed = r < Rows.Fixed || c < Cols.Fixed;
            bool cursor = r == row && c == col && (highLight == HighLightEnum.Always || highLight == HighLightEnum.WithFocus && Focused);
            Color back = cursor ? Styles.Focus.BackColor : cell?.Style != null && !cell.Style.BackColor.IsEmpty ? cell.Style.BackColor
                       : isFixed ? SystemColors.Control : Styles.Normal.BackColor;
            Color fore = cursor ? Styles.Focus.ForeColor : cell?.Style != null && !cell.Style.ForeColor.IsEmpty ? cell.Style.ForeColor
                       : isFixed ? SystemColors.ControlText : Styles.Normal.ForeColor;
            using (var b = new SolidBrush(back)) g.FillRectangle(b, rc);
            g.DrawRectangle(isFixed ? SystemPens.ControlDark : SystemPens.ControlLight, rc.X, rc.Y, rc.Width - 1, rc.Height - 1);
            var inner = Rectangle.Inflate(rc, -2, 0);
            if (!isFixed && c == Tree.Column && Tree.Style != TreeStyleFlags.None)
            {
                int indent = Level(r) * Indent;
                if (Rows.Items[r].IsNode && NodeHasChildren(r))
                {
                    var box = new Rectangle(inner.X + indent + 3, rc.Y + (rc.Height - 9) / 2, 8, 8);
                    g.FillRectangle(Brushes.White, box);
                    g.DrawRectangle(Pens.Gray, box);
                    g.DrawLine(Pens.Black, box.X + 2, box.Y + 4, box.Right - 2, box.Y + 4);
                    if (Rows.Items[r].OwnNode.Collapsed) g.DrawLine(Pens.Black, box.X + 4, box.Y + 2, box.X + 4, box.Bottom - 2);
                }
                inner = new Rectangle(inner.X + indent + Indent, inner.Y, Math.Max(0, inner.Width - indent - Indent), inner.Height);
            }
            var check = cell?.Check ?? CheckEnum.None;
            if (check != CheckEnum.None)
            {
                int s = Math.Min(13, rc.Height - 2);
                bool centre = cell.Style?.ImageAlign == ImageAlignEnum.CenterCenter && text.Length == 0;
                var box = new Rectangle(centre ? rc.X + (rc.Width - s) / 2 : inner.X, rc.Y + (rc.Height - s) / 2, s, s);
                if (check == CheckEnum.Grayed) ControlPaint.DrawMixedCheckBox(g, box, ButtonState.Checked | ButtonState.Flat);
                else ControlPaint.DrawCheckBox(g, box, (check == CheckEnum.Checked ? ButtonState.Checked : ButtonState.Normal) | ButtonState.Flat);
                inner = new Rectangle(box.Right + 3, inner.Y, Math.Max(0, inner.Right - box.Right - 3), inner.Height);
            }
            var flags = TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine | TextFormatFlags.NoPrefix | TextFormatFlags.EndEllipsis |
                        (isFixed && Cols.Items[c].TextAlignFixed == TextAlignEnum.CenterCenter ? TextFormatFlags.HorizontalCenter : TextFormatFlags.Left);
            TextRenderer.DrawText(g, text, Font, inner, fore, flags);
        }

        // ---- mouse and keyboard -------------------------------------------------------------------

        protected override void OnMouseMove(MouseEventArgs e)
        {
            (MouseRow, MouseCol, _) = HitTest(e.Location);
            base.OnMouseMove(e);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            FinishEdit(true);
            Focus();
            var hit = HitTest(e.Location);
            (MouseRow, MouseCol) = (hit.row, hit.col);
            if (e.Button == MouseButtons.Left && hit.row >= Rows.Fixed && hit.col >= Cols.Fixed)
            {
                if (hit.glyph) Rows.Items[hit.row].OwnNode.Collapsed = !Rows.Items[hit.row].OwnNode.Collapsed;
                Select(hit.row, hit.col);
                if (!hit.glyph) ToggleCheck();
            }
            base.OnMouseDown(e);
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            if (scroll.Visible) scroll.Value = Math.Max(0, Math.Min(scroll.Maximum - scroll.LargeChange + 1, scroll.Value - Math.Sign(e.Delta) * 3));
            base.OnMouseWheel(e);
        }

        protected override void OnDoubleClick(EventArgs e)
        {
            base.OnDoubleClick(e);
            if (MouseRow == row && MouseCol == col) StartEdit();
        }

        protected override void OnEnter(EventArgs e) { base.OnEnter(e); Invalidate(); }
        protected override void OnLeave(EventArgs e) { base.OnLeave(e); Invalidate(); }

        protected override bool IsInputKey(Keys keyData) =>
            (keyData & Keys.KeyCode) is Keys.Up or Keys.Down or Keys.Left or Keys.Right or Keys.PageUp or Keys.PageDown || base.IsInputKey(keyData);

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            var shown = ShownRows();
            int k = Math.Max(0, shown.IndexOf(row)), c = col;
            switch (e.KeyCode)
            {
                case Keys.Up: k--; break;
                case Keys.Down: k++; break;
                case Keys.PageUp: k -= PageRows; break;
                case Keys.PageDown: k += PageRows; break;
                case Keys.Left: do c--; while (c >= Cols.Fixed && !Cols.Items[c].Visible); break;
                case Keys.Right: do c++; while (c < Cols.Count && !Cols.Items[c].Visible); break;
                case Keys.Space: ToggleCheck(); return;
                // Only F2 and a double-click on the cursor cell open the editor here; in
                // C1FlexGrid, typing a character also starts editing.
                case Keys.F2: StartEdit(); return;
                default: return;
            }
            if (shown.Count == 0 || c < Cols.Fixed || c >= Cols.Count) return;
            Select(shown[Math.Max(0, Math.Min(shown.Count - 1, k))], c);
        }

        /// <summary>Flips the checkbox of the cursor cell where editing is allowed and raises AfterEdit.</summary>
        void ToggleCheck()
        {
            if (!AllowEditing || row < Rows.Fixed || row >= Rows.Count || col >= Cols.Count) return;
            var cell = CellAt(row, col, false);
            if (cell == null || cell.Check == CheckEnum.None) return;
            cell.Check = cell.Check == CheckEnum.Checked ? CheckEnum.Unchecked : CheckEnum.Checked;
            Repaint();
            AfterEdit?.Invoke(this, new RowColEventArgs(row, col));
        }

        /// <summary>Opens a text box on the cursor cell where editing is allowed and the cell has no checkbox.</summary>
        void StartEdit()
        {
            if (editor != null || !AllowEditing || row < Rows.Fixed || row >= Rows.Count || col < Cols.Fixed || col >= Cols.Count ||
                GetCellCheck(row, col) != CheckEnum.None) return;
            var y = RowLayout().Find(t => t.row == row);
            var x = ColLayout().Find(t => t.col == col);
            if (x.w == 0 || (y.row != row)) return;
            (editRow, editCol) = (row, col);
            editor = new TextBox
            {
                Bounds = new Rectangle(x.x, y.y, x.w, Rows.DefaultSize), Text = Convert.ToString(this[row, col]),
                BackColor = Styles.Editor.BackColor, ForeColor = Styles.Editor.ForeColor, BorderStyle = BorderStyle.None
            };
            editor.KeyDown += (s, e) => { if (e.KeyCode is Keys.Enter or Keys.Escape) { FinishEdit(e.KeyCode == Keys.Enter); Focus(); } };
            editor.LostFocus += (s, e) => FinishEdit(true);
            Controls.Add(editor);
            editor.Focus();
        }

        void FinishEdit(bool commit)
        {
            var ed = editor;
            if (ed == null) return;
            editor = null;
            Controls.Remove(ed);
            if (commit && editRow < Rows.Count)
            {
                this[editRow, editCol] = ed.Text;
                AfterEdit?.Invoke(this, new RowColEventArgs(editRow, editCol));
            }
            ed.Dispose();
        }
    }
}
