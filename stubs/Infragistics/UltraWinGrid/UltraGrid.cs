// Stand-in for Infragistics (Infragistics.Win.UltraWinGrid.UltraGrid): a data grid on the
// WinForms DataGridView. It binds a data source (a DataSet with a member name, a table or a view),
// shows the first band's columns as its layout sets them, works out formula columns, checks
// entered values against a column's range and shows the band's summaries in a footer line.
// Written for the program's callers; not the vendor's code.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Infragistics.Win.UltraWinCalcManager;
using Infragistics.Win.UltraWinEditors;
using Infragistics.Win.UltraWinToolTip;

namespace Infragistics.Win.UltraWinGrid
{
    public class UltraGridBase : Control, ISupportInitialize
    {
        private readonly DataGridView _view;
        private readonly SummaryFooter _footer;
        private readonly UltraGridLayout _layout;
        private readonly RowsCollection _rows;
        private readonly Selected _selected;
        private readonly ColScrollRegion _colScrollRegion;
        private readonly ConditionalWeakTable<DataGridViewRow, UltraGridRow> _rowWrappers = new ConditionalWeakTable<DataGridViewRow, UltraGridRow>();
        private object _dataSource;
        private string _dataMember = string.Empty;
        private IBindingList _boundList;
        private int _activeRowIndex = -1;
        private int _dirtyRowIndex = -1;
        private EventArgs _pendingClick;

        public event InitializeLayoutEventHandler InitializeLayout;
        public event ClickCellEventHandler ClickCell;
        public event DoubleClickRowEventHandler DoubleClickRow;
        public event CellEventHandler AfterCellUpdate;
        public event RowEventHandler AfterRowInsert;
        public event RowEventHandler AfterRowUpdate;
        public event EventHandler AfterRowActivate;
        public event EventHandler AfterCellActivate;
        public event EventHandler AfterSelectChange;

        public UltraGridBase()
        {
            _view = new DataGridView();
            _view.Dock = DockStyle.Fill;
            _view.AutoGenerateColumns = false;
            _view.AllowUserToAddRows = false;
            _view.AllowUserToDeleteRows = false;
            _view.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            _view.MultiSelect = true;
            _view.BackgroundColor = SystemColors.Window;
            _view.RowHeadersWidth = 24;
            _view.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2;
            _layout = new UltraGridLayout(this);
            _rows = new RowsCollection(this);
            _selected = new Selected(this);
            _colScrollRegion = new ColScrollRegion(this);
            _footer = new SummaryFooter(this);
            _footer.Dock = DockStyle.Bottom;
            _footer.Visible = false;
            Controls.Add(_view);
            Controls.Add(_footer);
            WireView();
        }

        internal DataGridView View { get { return _view; } }

        /// <summary>Designer code brackets the grid's settings with these; the settings apply as they are made.</summary>
        public void BeginInit() { }

        public void EndInit() { }

        /// <summary>The list shown: a DataSet (with DataMember, else its first table), a DataTable, a DataView or any list.</summary>
        [DefaultValue(null)]
        public object DataSource
        {
            get { return _dataSource; }
            set { _dataSource = value; Bind(); }
        }

        [DefaultValue("")]
        public string DataMember
        {
            get { return _dataMember; }
            set { _dataMember = value ?? string.Empty; Bind(); }
        }

        public void SetDataBinding(object dataSource, string dataMember)
        {
            _dataSource = dataSource;
            _dataMember = dataMember ?? string.Empty;
            Bind();
        }

        /// <summary>Binds the data source again, picking up changes in its fields.</summary>
        public void DataBind()
        {
            Bind();
        }

        public UltraGridLayout DisplayLayout { get { return _layout; } }
        public RowsCollection Rows { get { return _rows; } }
        public Selected Selected { get { return _selected; } }
        public ColScrollRegion ActiveColScrollRegion { get { return _colScrollRegion; } }

        /// <summary>The row holding the current cell, or null.</summary>
        public UltraGridRow ActiveRow
        {
            get
            {
                DataGridViewRow row = _view.CurrentRow;
                return row == null || row.IsNewRow ? null : RowFor(row);
            }
            set
            {
                if (value == null)
                {
                    _view.CurrentCell = null;
                    return;
                }
                // The first shown column by display order (Mono's GetFirstColumn answers null).
                DataGridViewColumn first = null;
                foreach (DataGridViewColumn column in _view.Columns)
                {
                    if (column.Visible && (first == null || column.DisplayIndex < first.DisplayIndex))
                    {
                        first = column;
                    }
                }
                // Activating a row here also makes its first shown cell the current cell, so
                // ActiveCell stops being null, whereas the real grid can hold an active row with
                // no active cell; when no column is shown, setting a row changes nothing.
                if (first != null)
                {
                    _view.CurrentCell = value.ViewRow.Cells[first.Index];
                }
            }
        }

        /// <summary>The current cell, or null.</summary>
        public UltraGridCell ActiveCell
        {
            get
            {
                DataGridViewCell cell = _view.CurrentCell;
                if (cell == null || cell.OwningRow.IsNewRow)
                {
                    return null;
                }
                UltraGridColumn column = cell.OwningColumn.Tag as UltraGridColumn;
                return column == null ? null : new UltraGridCell(RowFor(cell.OwningRow), column);
            }
            set
            {
                if (value == null)
                {
                    _view.CurrentCell = null;
                }
                else
                {
                    value.Activate();
                }
            }
        }

        internal UltraGridRow RowFor(DataGridViewRow viewRow)
        {
            return _rowWrappers.GetValue(viewRow, r => new UltraGridRow(this, r));
        }

        private void Bind()
        {
            if (_boundList != null)
            {
                _boundList.ListChanged -= BoundList_ListChanged;
                _boundList = null;
            }
            string member = _dataMember;
            DataSet dataSet = _dataSource as DataSet;
            if (dataSet != null && member.Length == 0 && dataSet.Tables.Count > 0)
            {
                member = dataSet.Tables[0].TableName;
            }
            IList list = ResolveList(_dataSource, member);
            PropertyDescriptorCollection fields = FieldsOf(list);
            _view.DataSource = null;
            _layout.Bands[0].SetFields(member, fields);
            // The view is bound to the resolved list itself (a DataSource then a DataMember set on
            // an unbound DataGridView shows no rows under Mono).
            _view.DataMember = string.Empty;
            _view.DataSource = list;
            _view.ClearSelection();
            _boundList = list as IBindingList;
            if (_boundList != null)
            {
                _boundList.ListChanged += BoundList_ListChanged;
            }
            _activeRowIndex = -1;
            _dirtyRowIndex = -1;
            if (InitializeLayout != null)
            {
                InitializeLayout(this, new InitializeLayoutEventArgs(_layout));
            }
            RefreshDisplay();
        }

        /// <summary>The list a data source and member name stand for: a table's default view, or the source's own list.</summary>
        private static IList ResolveList(object dataSource, string member)
        {
            DataSet dataSet = dataSource as DataSet;
            if (dataSet != null)
            {
                return member.Length > 0 && dataSet.Tables.Contains(member) ? dataSet.Tables[member].DefaultView : null;
            }
            DataTable table = dataSource as DataTable;
            if (table != null)
            {
                return table.DefaultView;
            }
            IListSource source = dataSource as IListSource;
            return source != null ? source.GetList() : dataSource as IList;
        }

        private static PropertyDescriptorCollection FieldsOf(IList list)
        {
            ITypedList typed = list as ITypedList;
            if (typed != null)
            {
                return typed.GetItemProperties(null);
            }
            if (list != null && list.Count > 0 && list[0] != null)
            {
                return TypeDescriptor.GetProperties(list[0]);
            }
            return null;
        }

        private void BoundList_ListChanged(object sender, ListChangedEventArgs e)
        {
            RefreshDisplay();
        }

        internal void RefreshDisplay()
        {
            _footer.Visible = _layout.Bands[0].Summaries.Count > 0;
            _footer.Invalidate();
            _view.Invalidate();
        }

        /// <summary>The value of a column (or, failing that, a field of the bound item) in one row.</summary>
        internal object RowValue(int rowIndex, string key)
        {
            UltraGridColumn column = _layout.Bands[0].Columns.Find(key);
            DataGridViewRow row = _view.Rows[rowIndex];
            if (column != null)
            {
                return row.Cells[column.ViewColumn.Index].Value;
            }
            DataRowView item = row.DataBoundItem as DataRowView;
            if (item != null && item.Row.Table.Columns.Contains(key))
            {
                return item[key];
            }
            throw new ArgumentException("Unknown column in formula: " + key);
        }

        internal IEnumerable<object> ColumnValues(string key)
        {
            int count = _rows.Count;
            for (int i = 0; i < count; i++)
            {
                yield return RowValue(i, key);
            }
        }

        private UltraGridColumn ColumnAt(int viewColumnIndex)
        {
            return viewColumnIndex < 0 ? null : _view.Columns[viewColumnIndex].Tag as UltraGridColumn;
        }

        private void WireView()
        {
            _view.CellFormatting += View_CellFormatting;
            _view.CellValidating += View_CellValidating;
            _view.CellEndEdit += delegate (object s, DataGridViewCellEventArgs e) { _view.Rows[e.RowIndex].ErrorText = string.Empty; };
            _view.DataError += View_DataError;
            _view.CellClick += delegate (object s, DataGridViewCellEventArgs e)
            {
                UltraGridColumn column = ColumnAt(e.ColumnIndex);
                if (ClickCell != null && e.RowIndex >= 0 && column != null)
                {
                    ClickCell(this, new ClickCellEventArgs(new UltraGridCell(RowFor(_view.Rows[e.RowIndex]), column)));
                }
            };
            _view.CellDoubleClick += delegate (object s, DataGridViewCellEventArgs e)
            {
                if (DoubleClickRow != null && e.RowIndex >= 0)
                {
                    DoubleClickRow(this, new DoubleClickRowEventArgs(RowFor(_view.Rows[e.RowIndex])));
                }
            };
            _view.CellValueChanged += delegate (object s, DataGridViewCellEventArgs e)
            {
                UltraGridColumn column = ColumnAt(e.ColumnIndex);
                if (e.RowIndex < 0 || column == null)
                {
                    return;
                }
                _dirtyRowIndex = e.RowIndex;
                if (AfterCellUpdate != null)
                {
                    AfterCellUpdate(this, new CellEventArgs(new UltraGridCell(RowFor(_view.Rows[e.RowIndex]), column)));
                }
                _footer.Invalidate();
            };
            _view.RowValidated += delegate (object s, DataGridViewCellEventArgs e) { RowLeft(e.RowIndex); };
            // Mono's DataGridView raises no RowValidated; its RowLeave comes once the edit is in the row.
            _view.RowLeave += delegate (object s, DataGridViewCellEventArgs e) { RowLeft(e.RowIndex); };
            _view.RowsRemoved += delegate (object s, DataGridViewRowsRemovedEventArgs e) { if (_dirtyRowIndex >= e.RowIndex) _dirtyRowIndex = -1; };
            _view.UserAddedRow += delegate (object s, DataGridViewRowEventArgs e)
            {
                if (AfterRowInsert != null)
                {
                    AfterRowInsert(this, new RowEventArgs(RowFor(e.Row)));
                }
            };
            _view.CurrentCellChanged += delegate
            {
                if (AfterCellActivate != null)
                {
                    AfterCellActivate(this, EventArgs.Empty);
                }
                int rowIndex = _view.CurrentCell == null ? -1 : _view.CurrentCell.RowIndex;
                if (rowIndex != _activeRowIndex)
                {
                    _activeRowIndex = rowIndex;
                    if (AfterRowActivate != null)
                    {
                        AfterRowActivate(this, EventArgs.Empty);
                    }
                }
            };
            _view.SelectionChanged += delegate
            {
                if (AfterSelectChange != null)
                {
                    AfterSelectChange(this, EventArgs.Empty);
                }
            };
            // As with the real grid, binding selects no row; only the caller or the user does.
            _view.DataBindingComplete += delegate (object s, DataGridViewBindingCompleteEventArgs e)
            {
                if (e.ListChangedType == ListChangedType.Reset)
                {
                    _view.ClearSelection();
                }
            };
            _view.Scroll += delegate { _footer.Invalidate(); };
            _view.ColumnWidthChanged += delegate (object s, DataGridViewColumnEventArgs e)
            {
                UltraGridColumn column = e.Column.Tag as UltraGridColumn;
                if (column != null && e.Column.Visible)
                {
                    column.KeepWidth(e.Column.Width);
                }
                _footer.Invalidate();
            };
            _view.ColumnDisplayIndexChanged += delegate { _footer.Invalidate(); };
            // Click reaches the callers at the mouse up, once the cell has taken the click: Mono's DataGridView raises
            // Click before a check box cell ticks, which then turned a caller's own toggle of that value back.
            _view.Click += delegate (object s, EventArgs e) { _pendingClick = e; };
            _view.DoubleClick += delegate (object s, EventArgs e) { OnDoubleClick(e); };
            _view.MouseDown += delegate (object s, MouseEventArgs e) { OnMouseDown(e); };
            _view.MouseUp += delegate (object s, MouseEventArgs e)
            {
                EventArgs click = _pendingClick;
                _pendingClick = null;
                if (click != null)
                {
                    OnClick(click);
                }
                OnMouseUp(e);
            };
            _view.KeyDown += delegate (object s, KeyEventArgs e) { OnKeyDown(e); };
            _view.KeyUp += delegate (object s, KeyEventArgs e) { OnKeyUp(e); };
            _view.KeyPress += delegate (object s, KeyPressEventArgs e) { OnKeyPress(e); };
        }

        /// <summary>Raises AfterRowUpdate once for a row that was edited and is now left.</summary>
        private void RowLeft(int rowIndex)
        {
            if (rowIndex == _dirtyRowIndex && rowIndex >= 0 && rowIndex < _rows.Count)
            {
                _dirtyRowIndex = -1;
                if (AfterRowUpdate != null)
                {
                    AfterRowUpdate(this, new RowEventArgs(RowFor(_view.Rows[rowIndex])));
                }
            }
        }

        private void View_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            UltraGridColumn column = ColumnAt(e.ColumnIndex);
            if (column == null || e.RowIndex < 0 || column.ViewColumn is DataGridViewCheckBoxColumn)
            {
                return;
            }
            // The grid works a formula out itself, each time the cell is painted, and only for
            // display; in Infragistics a column's Formula takes effect only when the grid is tied
            // to an UltraCalcManager.
            if (column.Formula.Length > 0)
            {
                int rowIndex = e.RowIndex;
                try
                {
                    object value = FormulaEvaluator.Evaluate(column.Formula, key => RowValue(rowIndex, key), ColumnValues);
                    IFormattable formattable = value as IFormattable;
                    e.Value = formattable != null && column.Format.Length > 0 ? formattable.ToString(column.Format, CultureInfo.CurrentCulture) : Convert.ToString(value, CultureInfo.CurrentCulture);
                }
                catch (Exception)
                {
                    e.Value = Convert.ToString(column.FormulaErrorValue, CultureInfo.CurrentCulture);
                }
                e.FormattingApplied = true;
            }
            else if (column.Editor != null)
            {
                e.Value = column.Editor.GetDisplayText(e.Value, column.Format);
                e.FormattingApplied = true;
            }
        }

        private void View_CellValidating(object sender, DataGridViewCellValidatingEventArgs e)
        {
            UltraGridColumn column = ColumnAt(e.ColumnIndex);
            if (column == null || e.RowIndex < 0 || !_view.IsCurrentCellInEditMode)
            {
                return;
            }
            string problem = CellValueChecker.Check(column, Convert.ToString(e.FormattedValue, CultureInfo.CurrentCulture));
            if (problem != null)
            {
                _view.Rows[e.RowIndex].ErrorText = problem;
                e.Cancel = true;
            }
        }

        private void View_DataError(object sender, DataGridViewDataErrorEventArgs e)
        {
            // A value the bound field rejects leaves only an error mark on the row here, while the
            // real grid raises its Error event and by default shows a message box.
            e.ThrowException = false;
            if (e.RowIndex >= 0 && e.RowIndex < _view.Rows.Count)
            {
                _view.Rows[e.RowIndex].ErrorText = e.Exception == null ? string.Empty : e.Exception.Message;
            }
        }

        /// <summary>The line under the rows that shows the band's summaries under their columns.</summary>
        private sealed class SummaryFooter : Control
        {
            private readonly UltraGridBase _grid;
            private readonly SummaryToolTip _tips;

            public SummaryFooter(UltraGridBase grid)
            {
                _grid = grid;
                _tips = new SummaryToolTip(this);
                Height = 22;
                SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw, true);
            }

            private IEnumerable<KeyValuePair<Rectangle, SummaryValue>> Cells()
            {
                foreach (SummaryValue value in _grid.Rows.SummaryValues)
                {
                    UltraGridColumn column = value.SummarySettings.SourceColumn;
                    if (column == null || !column.ViewColumn.Visible || column.ViewColumn.DataGridView == null)
                    {
                        continue;
                    }
                    Rectangle shown = _grid.View.GetColumnDisplayRectangle(column.ViewColumn.Index, false);
                    if (shown.Width > 0)
                    {
                        yield return new KeyValuePair<Rectangle, SummaryValue>(new Rectangle(shown.X, 0, shown.Width, Height), value);
                    }
                }
            }

            protected override void OnPaint(PaintEventArgs e)
            {
                e.Graphics.Clear(SystemColors.Control);
                foreach (KeyValuePair<Rectangle, SummaryValue> cell in Cells())
                {
                    e.Graphics.DrawRectangle(SystemPens.ControlDark, cell.Key.X, 0, cell.Key.Width - 1, Height - 1);
                    TextRenderer.DrawText(e.Graphics, cell.Value.SummaryText, Font, Rectangle.Inflate(cell.Key, -2, 0), ForeColor,
                        TextFormatFlags.Right | TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine | TextFormatFlags.EndEllipsis);
                }
            }

            protected override void OnMouseMove(MouseEventArgs e)
            {
                base.OnMouseMove(e);
                string tip = null;
                foreach (KeyValuePair<Rectangle, SummaryValue> cell in Cells())
                {
                    if (cell.Key.Contains(e.Location))
                    {
                        tip = cell.Value.SummarySettings.Key + ": " + cell.Value.SummaryText;
                    }
                }
                _tips.Show(tip);
            }

            protected override void Dispose(bool disposing)
            {
                if (disposing)
                {
                    _tips.Dispose();
                }
                base.Dispose(disposing);
            }
        }
    }

    /// <summary>The grid control.</summary>
    public class UltraGrid : UltraGridBase
    {
    }
}
