// Stand-in for SourceGrid2 (SourceGrid2.Grid): a grid of cells drawn on WinForms, with fixed
// header rows and columns, spanning cells, row selection, a copy menu and self-sizing columns.
// Written for the program's callers; not the vendor's code.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using SourceGrid2.Cells;
using SourceGrid2.Cells.Real;
using ColumnHeader = SourceGrid2.Cells.Real.ColumnHeader;
using SourceGrid2.VisualModels;

namespace SourceGrid2
{
    [Flags]
    public enum ContextMenuStyle
    {
        None = 0,
        CopyPaste = 1,
        ClipboardTab = 2
    }

    public enum GridSelectionMode
    {
        Cell,
        Row,
        Column
    }

    public class Selection
    {
        internal Selection()
        {
            SelectionMode = GridSelectionMode.Cell;
            Row = -1;
            Column = -1;
        }

        public GridSelectionMode SelectionMode { get; set; }

        /// <summary>Selected row, or -1.</summary>
        public int Row { get; internal set; }

        /// <summary>Selected column, or -1.</summary>
        public int Column { get; internal set; }
    }

    public class ColumnInfo
    {
        private readonly Grid _grid;
        private int _width = 80;

        internal ColumnInfo(Grid grid)
        {
            _grid = grid;
        }

        public int Width { get { return _width; } set { _width = Math.Max(0, value); _grid.UpdateExtent(); } }
    }

    public class RowInfo
    {
        private readonly Grid _grid;
        private int _height = 20;

        internal RowInfo(Grid grid)
        {
            _grid = grid;
        }

        public int Height { get { return _height; } set { _height = Math.Max(0, value); _grid.UpdateExtent(); } }
    }

    public class InfoCollection<T>
    {
        internal readonly List<T> Items = new List<T>();

        public int Count { get { return Items.Count; } }

        public T this[int index] { get { return Items[index]; } }
    }

    public class Grid : Panel
    {
        private ICell[,] _cells = new ICell[0, 0];
        private readonly InfoCollection<ColumnInfo> _columns = new InfoCollection<ColumnInfo>();
        private readonly InfoCollection<RowInfo> _rows = new InfoCollection<RowInfo>();
        private readonly Selection _selection = new Selection();
        private ContextMenuStyle _contextMenuStyle;

        public Grid()
        {
            AutoScroll = true;
            DoubleBuffered = true;
            SetStyle(ControlStyles.ResizeRedraw | ControlStyles.Selectable, true);
            BackColor = SystemColors.Window;
        }

        public InfoCollection<ColumnInfo> Columns { get { return _columns; } }
        public InfoCollection<RowInfo> Rows { get { return _rows; } }
        public Selection Selection { get { return _selection; } }
        public int FixedRows { get; set; }
        public int FixedColumns { get; set; }
        public bool AutoStretchColumnsToFitWidth { get; set; }
        /// <summary>
        /// This flag is stored but never read here, so rows are never stretched to the grid's
        /// height, unlike SourceGrid2, which stretches them when it is set.
        /// </summary>
        public bool AutoStretchRowsToFitHeight { get; set; }

        /// <summary>True when the caller sorts: header clicks then do not sort the rows.</summary>
        public bool CustomSort { get; set; }

        public ContextMenuStyle ContextMenuStyle
        {
            get { return _contextMenuStyle; }
            set
            {
                _contextMenuStyle = value;
                // The CopyPaste flag builds a menu here with a single Copy item and nothing to
                // paste, unlike SourceGrid2's menu for that flag, which also pastes. ClipboardTab
                // is stored but changes nothing.
                if ((value & ContextMenuStyle.CopyPaste) != 0)
                {
                    ContextMenuStrip menu = new ContextMenuStrip();
                    menu.Items.Add("Copy", null, delegate { CopySelection(); });
                    ContextMenuStrip = menu;
                }
                else
                {
                    ContextMenuStrip = null;
                }
            }
        }

        public ICell this[int row, int column]
        {
            get { return _cells[row, column]; }
            set { _cells[row, column] = value; Invalidate(); }
        }

        /// <summary>Sets the number of rows and columns, keeping the cells that still fit.</summary>
        public void Redim(int rows, int columns)
        {
            ICell[,] cells = new ICell[rows, columns];
            for (int r = 0; r < Math.Min(rows, _cells.GetLength(0)); r++)
            {
                for (int c = 0; c < Math.Min(columns, _cells.GetLength(1)); c++)
                {
                    cells[r, c] = _cells[r, c];
                }
            }
            _cells = cells;
            ResizeList(_columns.Items, columns, () => new ColumnInfo(this));
            ResizeList(_rows.Items, rows, () => new RowInfo(this));
            _selection.Row = -1;
            UpdateExtent();
            Invalidate();
        }

        private static void ResizeList<T>(List<T> list, int count, Func<T> create)
        {
            while (list.Count > count) list.RemoveAt(list.Count - 1);
            while (list.Count < count) list.Add(create());
        }

        /// <summary>Sizes every column and row to its cells' text (a spanning cell is not measured).</summary>
        public new void AutoSize()
        {
            using (Graphics g = CreateGraphics())
            {
                int[] widths = new int[_columns.Count];
                int[] heights = new int[_rows.Count];
                for (int r = 0; r < _rows.Count; r++)
                {
                    for (int c = 0; c < _columns.Count; c++)
                    {
                        ICell cell = _cells[r, c];
                        if (cell == null || cell.ColumnSpan > 1 || cell.RowSpan > 1)
                        {
                            continue;
                        }
                        SizeF size = g.MeasureString(cell.DisplayText, FontOf(cell));
                        widths[c] = Math.Max(widths[c], (int)size.Width + 8);
                        heights[r] = Math.Max(heights[r], (int)size.Height + 6);
                    }
                }
                for (int c = 0; c < widths.Length; c++) _columns[c].Width = Math.Max(widths[c], 20);
                for (int r = 0; r < heights.Length; r++) _rows[r].Height = Math.Max(heights[r], 20);
            }
            if (AutoStretchColumnsToFitWidth)
            {
                StretchColumns();
            }
        }

        private void StretchColumns()
        {
            int total = 0;
            foreach (ColumnInfo c in _columns.Items) total += c.Width;
            int room = ClientSize.Width - total;
            if (room > 0 && _columns.Count > 0)
            {
                foreach (ColumnInfo c in _columns.Items) c.Width += room / _columns.Count;
            }
        }

        internal void UpdateExtent()
        {
            int width = 0, height = 0;
            foreach (ColumnInfo c in _columns.Items) width += c.Width;
            foreach (RowInfo r in _rows.Items) height += r.Height;
            AutoScrollMinSize = new Size(width, height);
            Invalidate();
        }

        private Font FontOf(ICell cell)
        {
            return cell.VisualModel != null && cell.VisualModel.Font != null ? cell.VisualModel.Font : Font;
        }

        private int Left(int column)
        {
            int x = 0;
            for (int c = 0; c < column; c++) x += _columns[c].Width;
            return column < FixedColumns ? x : x + AutoScrollPosition.X;
        }

        private int Top(int row)
        {
            int y = 0;
            for (int r = 0; r < row; r++) y += _rows[r].Height;
            return row < FixedRows ? y : y + AutoScrollPosition.Y;
        }

        private Rectangle CellRect(int row, int column, ICell cell)
        {
            int width = 0, height = 0;
            for (int c = column; c < Math.Min(_columns.Count, column + cell.ColumnSpan); c++) width += _columns[c].Width;
            for (int r = row; r < Math.Min(_rows.Count, row + cell.RowSpan); r++) height += _rows[r].Height;
            return new Rectangle(Left(column), Top(row), width, height);
        }

        /// <summary>Cells covered by another cell's span are not drawn.</summary>
        private bool[,] Covered()
        {
            bool[,] covered = new bool[_rows.Count, _columns.Count];
            for (int r = 0; r < _rows.Count; r++)
            {
                for (int c = 0; c < _columns.Count; c++)
                {
                    ICell cell = _cells[r, c];
                    if (cell == null || covered[r, c]) continue;
                    for (int rr = r; rr < Math.Min(_rows.Count, r + cell.RowSpan); rr++)
                        for (int cc = c; cc < Math.Min(_columns.Count, c + cell.ColumnSpan); cc++)
                            if (rr != r || cc != c) covered[rr, cc] = true;
                }
            }
            return covered;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            bool[,] covered = Covered();
            // Scrolling cells first, then the fixed ones over them.
            for (int pass = 0; pass < 2; pass++)
            {
                for (int r = 0; r < _rows.Count; r++)
                {
                    for (int c = 0; c < _columns.Count; c++)
                    {
                        bool isFixed = r < FixedRows || c < FixedColumns;
                        if ((pass == 0) == isFixed || covered[r, c] || _cells[r, c] == null) continue;
                        DrawCell(e.Graphics, r, c, _cells[r, c]);
                    }
                }
            }
        }

        private void DrawCell(Graphics g, int row, int column, ICell cell)
        {
            Rectangle rect = CellRect(row, column, cell);
            if (rect.Width <= 0 || rect.Height <= 0) return;
            IVisualModel model = cell.VisualModel ?? Common.Default;
            // Only Row mode is drawn as selected. A Cell or Column selection is recorded by a
            // click but shows no highlight, unlike SourceGrid2, which highlights the selected
            // cells.
            bool selected = _selection.SelectionMode == GridSelectionMode.Row && row == _selection.Row && !model.IsHeader;
            using (Brush back = new SolidBrush(selected ? SystemColors.Highlight : model.BackColor))
            {
                g.FillRectangle(back, rect);
            }
            g.DrawRectangle(SystemPens.ControlDark, rect.X, rect.Y, rect.Width - 1, rect.Height - 1);
            TextFormatFlags flags = TextFormatFlags.NoPrefix | (model.WordWrap ? TextFormatFlags.WordBreak : TextFormatFlags.SingleLine | TextFormatFlags.EndEllipsis);
            flags |= Align(model.TextAlignment);
            TextRenderer.DrawText(g, cell.DisplayText, FontOf(cell), Rectangle.Inflate(rect, -3, -1), selected ? SystemColors.HighlightText : model.ForeColor, flags);
        }

        private static TextFormatFlags Align(ContentAlignment a)
        {
            TextFormatFlags f = 0;
            if (a == ContentAlignment.TopCenter || a == ContentAlignment.MiddleCenter || a == ContentAlignment.BottomCenter) f |= TextFormatFlags.HorizontalCenter;
            if (a == ContentAlignment.TopRight || a == ContentAlignment.MiddleRight || a == ContentAlignment.BottomRight) f |= TextFormatFlags.Right;
            if (a == ContentAlignment.MiddleLeft || a == ContentAlignment.MiddleCenter || a == ContentAlignment.MiddleRight) f |= TextFormatFlags.VerticalCenter;
            if (a == ContentAlignment.BottomLeft || a == ContentAlignment.BottomCenter || a == ContentAlignment.BottomRight) f |= TextFormatFlags.Bottom;
            return f;
        }

        private bool HitTest(Point pt, out int row, out int column)
        {
            row = column = -1;
            for (int r = 0; r < _rows.Count; r++)
            {
                int top = Top(r);
                if (pt.Y >= top && pt.Y < top + _rows[r].Height) { row = r; break; }
            }
            for (int c = 0; c < _columns.Count; c++)
            {
                int left = Left(c);
                if (pt.X >= left && pt.X < left + _columns[c].Width) { column = c; break; }
            }
            return row >= 0 && column >= 0;
        }

        /// <summary>
        /// A click here only selects a row or sorts by a header, and no cell is ever edited, unlike
        /// SourceGrid2, where a cell with an editor can be changed in place.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            Focus();
            int row, column;
            if (!HitTest(e.Location, out row, out column))
            {
                return;
            }
            ColumnHeader header = _cells[row, column] as ColumnHeader;
            if (header != null && e.Button == MouseButtons.Left)
            {
                if (header.EnableSort && !CustomSort)
                {
                    SortRows(column);
                }
                return;
            }
            if (row >= FixedRows)
            {
                _selection.Row = row;
                _selection.Column = column;
                Invalidate();
            }
        }

        private bool _sortDescending;

        private void SortRows(int column)
        {
            int rows = _rows.Count - FixedRows;
            if (rows <= 1) return;
            List<ICell[]> lines = new List<ICell[]>();
            for (int r = FixedRows; r < _rows.Count; r++)
            {
                ICell[] line = new ICell[_columns.Count];
                for (int c = 0; c < _columns.Count; c++) line[c] = _cells[r, c];
                lines.Add(line);
            }
            _sortDescending = !_sortDescending;
            lines.Sort((a, b) =>
            {
                string x = a[column] == null ? string.Empty : a[column].DisplayText;
                string y = b[column] == null ? string.Empty : b[column].DisplayText;
                decimal dx, dy;
                int order = decimal.TryParse(x, out dx) && decimal.TryParse(y, out dy) ? dx.CompareTo(dy) : string.CompareOrdinal(x, y);
                return _sortDescending ? -order : order;
            });
            for (int r = 0; r < lines.Count; r++)
                for (int c = 0; c < _columns.Count; c++)
                    _cells[FixedRows + r, c] = lines[r][c];
            Invalidate();
        }

        /// <summary>Copies the selected row (or the whole grid) as tab-separated text.</summary>
        private void CopySelection()
        {
            StringBuilder text = new StringBuilder();
            int first = _selection.Row >= 0 ? _selection.Row : 0;
            int last = _selection.Row >= 0 ? _selection.Row : _rows.Count - 1;
            for (int r = first; r <= last; r++)
            {
                for (int c = 0; c < _columns.Count; c++)
                {
                    if (c > 0) text.Append('\t');
                    if (_cells[r, c] != null) text.Append(_cells[r, c].DisplayText);
                }
                text.AppendLine();
            }
            if (text.Length > 0)
            {
                Clipboard.SetText(text.ToString());
            }
        }

        protected override void OnResize(EventArgs eventargs)
        {
            base.OnResize(eventargs);
            Invalidate();
        }
    }
}
