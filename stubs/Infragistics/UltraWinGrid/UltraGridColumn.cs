// Stand-in for Infragistics (Infragistics.Win.UltraWinGrid): a grid column, its header and the
// band's column collection. Each column drives one column of the DataGridView the grid shows.
// Written for the program's callers; not the vendor's code.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Infragistics.Shared;

namespace Infragistics.Win.UltraWinGrid
{
    public class ColumnHeader
    {
        private readonly UltraGridColumn _column;
        private string _caption;

        internal ColumnHeader(UltraGridColumn column)
        {
            _column = column;
        }

        public string Caption
        {
            get { return _caption ?? _column.Key; }
            set { _caption = value; _column.Apply(); }
        }

        /// <summary>Position of the column among the band's columns on screen.</summary>
        public int VisiblePosition
        {
            get { return _column.ViewColumn.DisplayIndex; }
            set { if (_column.ViewColumn.DataGridView != null) _column.ViewColumn.DisplayIndex = Math.Max(0, Math.Min(value, _column.ViewColumn.DataGridView.Columns.Count - 1)); }
        }
    }

    public class UltraGridColumn : KeyedSubObjectBase
    {
        private readonly UltraGridBand _band;
        private readonly ColumnHeader _header;
        private readonly Appearance _cellAppearance = new Appearance();
        private DataGridViewColumn _viewColumn;
        private bool _hidden;
        private int _width = 100;
        private Activation _cellActivation = Activation.AllowEdit;
        private Type _dataType = typeof(string);
        private string _format = string.Empty;
        private string _formula = string.Empty;
        private ColumnStyle _style = ColumnStyle.Default;
        private int _maxLength;

        internal UltraGridColumn(UltraGridBand band, string key, bool fromSource)
            : base(key)
        {
            _band = band;
            FromSource = fromSource;
            _header = new ColumnHeader(this);
            _cellAppearance.Changed += delegate { Apply(); };
            FormulaErrorValue = "#ERR";
            AllowRowSummaries = AllowRowSummaries.Default;
            _viewColumn = CreateViewColumn();
        }

        public UltraGridBand Band { get { return _band; } }
        public ColumnHeader Header { get { return _header; } }
        public Appearance CellAppearance { get { return _cellAppearance; } }
        public int Index { get { return _band.Columns.IndexOf(this); } }

        public bool Hidden { get { return _hidden; } set { _hidden = value; Apply(); } }

        /// <summary>Width in pixels; 0 keeps the column off the screen.</summary>
        public int Width { get { return _width; } set { _width = Math.Max(0, value); Apply(); } }

        public Activation CellActivation { get { return _cellActivation; } set { _cellActivation = value; Apply(); } }

        /// <summary>Type of the column's values: the bound field's type, or string for an added column.</summary>
        public Type DataType
        {
            get { return _dataType; }
            set { _dataType = value ?? typeof(string); EnsureViewColumnKind(); Apply(); }
        }

        /// <summary>.NET format string the cells are shown with.</summary>
        public string Format { get { return _format; } set { _format = value ?? string.Empty; Apply(); } }

        /// <summary>Formula shown instead of the stored value: [column] references, + - * /, and sum/avg/min/max/count over a column.</summary>
        public string Formula { get { return _formula; } set { _formula = value ?? string.Empty; _band.Invalidate(); } }

        /// <summary>Text shown in place of a formula that cannot be worked out.</summary>
        public object FormulaErrorValue { get; set; }

        /// <summary>Smallest value a user may enter; null for none.</summary>
        public object MinValue { get; set; }

        /// <summary>Largest value a user may enter; null for none.</summary>
        public object MaxValue { get; set; }

        public int MaxLength { get { return _maxLength; } set { _maxLength = Math.Max(0, value); Apply(); } }

        public AllowRowSummaries AllowRowSummaries { get; set; }

        /// <summary>Whether cell text is translated through the program's language resources when exported.</summary>
        public bool SupportMultiLanguage { get; set; }

        public ColumnStyle Style { get { return _style; } set { _style = value; EnsureViewColumnKind(); Apply(); } }

        /// <summary>Editor that turns values into cell text; null shows values with Format.</summary>
        public EditorWithText Editor { get; set; }

        /// <summary>The next, previous, first or last column shown in the band, in screen order; null at the end.</summary>
        public UltraGridColumn GetRelatedVisibleColumn(VisibleRelation relation)
        {
            List<UltraGridColumn> shown = _band.VisibleColumnsInOrder();
            int index = shown.IndexOf(this);
            switch (relation)
            {
                case VisibleRelation.First: return shown.Count > 0 ? shown[0] : null;
                case VisibleRelation.Last: return shown.Count > 0 ? shown[shown.Count - 1] : null;
                case VisibleRelation.Next: return index >= 0 && index + 1 < shown.Count ? shown[index + 1] : null;
                default: return index > 0 ? shown[index - 1] : null;
            }
        }

        /// <summary>True for a column the grid made for a field of its data source, false for one added by the caller.</summary>
        internal bool FromSource { get; private set; }

        internal DataGridViewColumn ViewColumn { get { return _viewColumn; } }

        /// <summary>Shows the data source's field of the same name in this column.</summary>
        internal void AttachField(Type type)
        {
            Type underlying = Nullable.GetUnderlyingType(type);
            _dataType = underlying ?? type;
            _viewColumn.DataPropertyName = Key;
            EnsureViewColumnKind();
            Apply();
        }

        internal void DetachField()
        {
            _viewColumn.DataPropertyName = string.Empty;
        }

        private bool WantsCheckBox
        {
            get { return _style == ColumnStyle.CheckBox || (_style == ColumnStyle.Default && _dataType == typeof(bool)); }
        }

        private DataGridViewColumn CreateViewColumn()
        {
            DataGridViewColumn column = WantsCheckBox ? (DataGridViewColumn)new DataGridViewCheckBoxColumn() : new DataGridViewTextBoxColumn();
            column.Name = Key;
            column.HeaderText = Key;
            column.SortMode = DataGridViewColumnSortMode.Automatic;
            column.Tag = this;
            return column;
        }

        /// <summary>Swaps the view column for a check box or text column when the kind of value changes.</summary>
        private void EnsureViewColumnKind()
        {
            if (WantsCheckBox == (_viewColumn is DataGridViewCheckBoxColumn))
            {
                return;
            }
            DataGridViewColumn old = _viewColumn;
            _viewColumn = CreateViewColumn();
            _viewColumn.DataPropertyName = old.DataPropertyName;
            DataGridView view = old.DataGridView;
            if (view != null)
            {
                int index = old.Index;
                int display = old.DisplayIndex;
                view.Columns.RemoveAt(index);
                view.Columns.Insert(index, _viewColumn);
                _viewColumn.DisplayIndex = display;
            }
        }

        /// <summary>Takes over a width the user dragged the column to.</summary>
        internal void KeepWidth(int width)
        {
            _width = width;
        }

        internal void Apply()
        {
            DataGridViewColumn c = _viewColumn;
            c.HeaderText = _header.Caption;
            c.Visible = !_hidden && _width > 0;
            if (_width > 0)
            {
                c.Width = Math.Max(_width, c.MinimumWidth);
            }
            c.ReadOnly = _cellActivation != Activation.AllowEdit;
            DataGridViewCellStyle style = c.DefaultCellStyle;
            style.Format = _format;
            style.Alignment = ToAlignment(_cellAppearance.TextHAlign, _dataType);
            style.BackColor = _cellAppearance.BackColor;
            style.ForeColor = _cellActivation == Activation.Disabled ? SystemColors.GrayText : _cellAppearance.ForeColor;
            DataGridViewTextBoxColumn text = c as DataGridViewTextBoxColumn;
            if (text != null)
            {
                text.MaxInputLength = _maxLength > 0 ? _maxLength : 32767;
            }
            if (string.IsNullOrEmpty(c.DataPropertyName))
            {
                c.ValueType = _dataType;
            }
        }

        private static DataGridViewContentAlignment ToAlignment(HAlign align, Type type)
        {
            switch (align)
            {
                case HAlign.Left: return DataGridViewContentAlignment.MiddleLeft;
                case HAlign.Center: return DataGridViewContentAlignment.MiddleCenter;
                case HAlign.Right: return DataGridViewContentAlignment.MiddleRight;
                default:
                    return type == typeof(decimal) || type == typeof(double) || type == typeof(int) || type == typeof(float) || type == typeof(long)
                        ? DataGridViewContentAlignment.MiddleRight : DataGridViewContentAlignment.MiddleLeft;
            }
        }
    }

    /// <summary>The columns of a band, by position or key (keys compare without regard to case).</summary>
    public class ColumnsCollection : IEnumerable
    {
        private readonly List<UltraGridColumn> _list = new List<UltraGridColumn>();
        private readonly UltraGridBand _band;

        internal ColumnsCollection(UltraGridBand band)
        {
            _band = band;
        }

        public int Count { get { return _list.Count; } }

        public UltraGridColumn this[int index] { get { return _list[index]; } }

        /// <summary>The column with this key; a missing key throws, as with the real grid.</summary>
        public UltraGridColumn this[string key]
        {
            get
            {
                UltraGridColumn column = Find(key);
                if (column == null)
                {
                    throw new ArgumentException("Key not found: " + key, "key");
                }
                return column;
            }
        }

        public bool Exists(string key)
        {
            return Find(key) != null;
        }

        /// <summary>Adds an unbound column; an existing key returns that column.</summary>
        public UltraGridColumn Add(string key)
        {
            return Add(key, key);
        }

        public UltraGridColumn Add(string key, string caption)
        {
            UltraGridColumn column = Find(key);
            if (column == null)
            {
                column = new UltraGridColumn(_band, key, false);
                Insert(column);
                Type fieldType = _band.FieldType(key);
                if (fieldType != null)
                {
                    column.AttachField(fieldType);
                }
            }
            column.Header.Caption = caption;
            return column;
        }

        public void Remove(UltraGridColumn column)
        {
            if (_list.Remove(column))
            {
                _band.OnColumnRemoved(column);
            }
        }

        public int IndexOf(UltraGridColumn column)
        {
            return _list.IndexOf(column);
        }

        public IEnumerator GetEnumerator()
        {
            return _list.ToArray().GetEnumerator();
        }

        internal UltraGridColumn Find(string key)
        {
            return _list.Find(c => string.Equals(c.Key, key, StringComparison.OrdinalIgnoreCase));
        }

        internal void Insert(UltraGridColumn column)
        {
            _list.Add(column);
            _band.OnColumnAdded(column);
        }

        internal List<UltraGridColumn> ToList()
        {
            return new List<UltraGridColumn>(_list);
        }
    }
}
