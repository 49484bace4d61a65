// Stand-in for Infragistics (Infragistics.Win.UltraWinGrid): the grid's rows, cells and
// selection, each a view of a DataGridView row. Written for the program's callers; not the
// vendor's code.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Infragistics.Win.UltraWinGrid
{
    public class UltraGridRow
    {
        private readonly UltraGridBase _grid;
        private readonly DataGridViewRow _viewRow;
        private readonly CellsCollection _cells;

        internal UltraGridRow(UltraGridBase grid, DataGridViewRow viewRow)
        {
            _grid = grid;
            _viewRow = viewRow;
            _cells = new CellsCollection(this);
        }

        internal UltraGridBase Grid { get { return _grid; } }
        internal DataGridViewRow ViewRow { get { return _viewRow; } }

        /// <summary>
        /// This is always band 0, unlike the library, where a row of a child band returns that
        /// band.
        /// </summary>
        public UltraGridBand Band { get { return _grid.DisplayLayout.Bands[0]; } }

        /// <summary>Position of the row in the grid.</summary>
        public int Index { get { return _viewRow.Index; } }

        /// <summary>Position of the row's item in the bound list.</summary>
        public int ListIndex { get { return _viewRow.Index; } }

        /// <summary>The bound item (a DataRowView for a table).</summary>
        public object ListObject { get { return _viewRow.DataBoundItem; } }

        public CellsCollection Cells { get { return _cells; } }

        public bool Selected
        {
            get { return _viewRow.Selected; }
            set { _viewRow.Selected = value; }
        }

        public bool Hidden
        {
            get { return !_viewRow.Visible; }
            set { _viewRow.Visible = !value; }
        }

        /// <summary>Makes this the active row (its first shown cell becomes current).</summary>
        public void Activate()
        {
            _grid.ActiveRow = this;
        }
    }

    public class UltraGridCell
    {
        private readonly UltraGridRow _row;
        private readonly UltraGridColumn _column;

        internal UltraGridCell(UltraGridRow row, UltraGridColumn column)
        {
            _row = row;
            _column = column;
        }

        public UltraGridRow Row { get { return _row; } }
        public UltraGridColumn Column { get { return _column; } }

        private DataGridViewCell ViewCell { get { return _row.ViewRow.Cells[_column.ViewColumn.Index]; } }

        public object Value
        {
            get { return ViewCell.Value; }
            set { ViewCell.Value = value; }
        }

        /// <summary>The text the cell shows.</summary>
        public string Text
        {
            get { return Convert.ToString(ViewCell.FormattedValue); }
        }

        public Activation Activation { get { return _column.CellActivation; } }

        public void Activate()
        {
            _row.Grid.View.CurrentCell = ViewCell;
        }
    }

    public class CellsCollection : IEnumerable
    {
        private readonly UltraGridRow _row;

        internal CellsCollection(UltraGridRow row)
        {
            _row = row;
        }

        public int Count { get { return _row.Band.Columns.Count; } }

        public UltraGridCell this[int index] { get { return new UltraGridCell(_row, _row.Band.Columns[index]); } }

        public UltraGridCell this[string key] { get { return new UltraGridCell(_row, _row.Band.Columns[key]); } }

        public UltraGridCell this[UltraGridColumn column] { get { return new UltraGridCell(_row, column); } }

        public IEnumerator GetEnumerator()
        {
            List<UltraGridCell> cells = new List<UltraGridCell>();
            foreach (UltraGridColumn column in _row.Band.Columns)
            {
                cells.Add(new UltraGridCell(_row, column));
            }
            return cells.GetEnumerator();
        }
    }

    /// <summary>The grid's rows, in grid order.</summary>
    public class RowsCollection : IEnumerable
    {
        private readonly UltraGridBase _grid;

        internal RowsCollection(UltraGridBase grid)
        {
            _grid = grid;
        }

        public int Count
        {
            get { return _grid.View.Rows.Count - (_grid.View.AllowUserToAddRows ? 1 : 0); }
        }

        public UltraGridRow this[int index]
        {
            get
            {
                if (index < 0 || index >= Count)
                {
                    throw new ArgumentOutOfRangeException("index");
                }
                return _grid.RowFor(_grid.View.Rows[index]);
            }
        }

        /// <summary>The row showing the list item at that position, or null.</summary>
        public UltraGridRow GetRowWithListIndex(int listIndex)
        {
            // The listIndex is taken as a grid position, because ListIndex here is the row's grid
            // index. Once the grid is sorted this need not match the item's position in the bound
            // list, which is what the library uses.
            return listIndex >= 0 && listIndex < Count ? this[listIndex] : null;
        }

        /// <summary>The band's summaries worked out over these rows.</summary>
        public SummaryValuesCollection SummaryValues
        {
            get { return new SummaryValuesCollection(_grid); }
        }

        public IEnumerator GetEnumerator()
        {
            List<UltraGridRow> rows = new List<UltraGridRow>();
            for (int i = 0; i < Count; i++)
            {
                rows.Add(this[i]);
            }
            return rows.GetEnumerator();
        }
    }

    /// <summary>What is selected in the grid.</summary>
    public class Selected
    {
        private readonly SelectedRowsCollection _rows;

        internal Selected(UltraGridBase grid)
        {
            _rows = new SelectedRowsCollection(grid);
        }

        public SelectedRowsCollection Rows { get { return _rows; } }
    }

    /// <summary>The selected rows, in grid order.</summary>
    public class SelectedRowsCollection : IEnumerable
    {
        private readonly UltraGridBase _grid;

        internal SelectedRowsCollection(UltraGridBase grid)
        {
            _grid = grid;
        }

        private List<UltraGridRow> Rows
        {
            get
            {
                List<UltraGridRow> rows = new List<UltraGridRow>();
                foreach (DataGridViewRow viewRow in _grid.View.SelectedRows)
                {
                    if (!viewRow.IsNewRow)
                    {
                        rows.Add(_grid.RowFor(viewRow));
                    }
                }
                rows.Sort((a, b) => a.Index.CompareTo(b.Index));
                return rows;
            }
        }

        public int Count { get { return Rows.Count; } }

        public UltraGridRow this[int index] { get { return Rows[index]; } }

        public void Add(UltraGridRow row)
        {
            row.Selected = true;
        }

        public void Remove(UltraGridRow row)
        {
            row.Selected = false;
        }

        public bool Contains(UltraGridRow row)
        {
            return row.Selected;
        }

        public void Clear()
        {
            _grid.View.ClearSelection();
        }

        public IEnumerator GetEnumerator()
        {
            return Rows.GetEnumerator();
        }
    }
}
