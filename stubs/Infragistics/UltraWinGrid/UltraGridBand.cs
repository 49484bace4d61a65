// Stand-in for Infragistics (Infragistics.Win.UltraWinGrid): the grid's layout, its bands and the
// column scroll region. The grid shows one band: the list its data source and member name.
// Written for the program's callers; not the vendor's code.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using Infragistics.Shared;

namespace Infragistics.Win.UltraWinGrid
{
    public class UltraGridLayout
    {
        private readonly BandsCollection _bands;

        internal UltraGridLayout(UltraGridBase grid)
        {
            Grid = grid;
            _bands = new BandsCollection(this);
        }

        public BandsCollection Bands { get { return _bands; } }

        public UltraGridBase Grid { get; private set; }
    }

    public class BandsCollection : IEnumerable
    {
        private readonly List<UltraGridBand> _list = new List<UltraGridBand>();

        internal BandsCollection(UltraGridLayout layout)
        {
            _list.Add(new UltraGridBand(layout, string.Empty));
        }

        public int Count { get { return _list.Count; } }

        public UltraGridBand this[int index] { get { return _list[index]; } }

        public UltraGridBand this[string key]
        {
            // A key that matches no band gives null in this stub, while the real grid's keyed
            // collections throw for a missing key.
            get { return _list.Find(b => string.Equals(b.Key, key, StringComparison.OrdinalIgnoreCase)); }
        }

        public IEnumerator GetEnumerator()
        {
            return _list.GetEnumerator();
        }
    }

    /// <summary>The horizontally scrolled area the columns are shown in.</summary>
    public class ColScrollRegion
    {
        private readonly UltraGridBase _grid;

        internal ColScrollRegion(UltraGridBase grid)
        {
            _grid = grid;
        }

        /// <summary>Horizontal scroll offset in pixels.</summary>
        public int Position
        {
            get { return _grid.View.HorizontalScrollingOffset; }
            set { _grid.View.HorizontalScrollingOffset = Math.Max(0, value); }
        }
    }

    public class UltraGridBand : KeyedSubObjectBase
    {
        private readonly UltraGridLayout _layout;
        private readonly ColumnsCollection _columns;
        private readonly SummarySettingsCollection _summaries;
        private PropertyDescriptorCollection _fields;

        internal UltraGridBand(UltraGridLayout layout, string key)
            : base(key)
        {
            _layout = layout;
            _columns = new ColumnsCollection(this);
            _summaries = new SummarySettingsCollection(this);
        }

        public UltraGridLayout Layout { get { return _layout; } }
        public ColumnsCollection Columns { get { return _columns; } }
        public SummarySettingsCollection Summaries { get { return _summaries; } }

        /// <summary>
        /// The first column shown, in screen order; with includeNonActivable false a leading
        /// column whose cells are disabled is passed over.
        /// </summary>
        public UltraGridColumn GetFirstVisibleCol(ColScrollRegion colScrollRegion, bool includeNonActivable)
        {
            foreach (UltraGridColumn column in VisibleColumnsInOrder())
            {
                if (includeNonActivable || column.CellActivation != Activation.Disabled)
                {
                    return column;
                }
            }
            return null;
        }

        internal List<UltraGridColumn> VisibleColumnsInOrder()
        {
            List<UltraGridColumn> shown = _columns.ToList().FindAll(c => !c.Hidden);
            shown.Sort((a, b) => a.ViewColumn.DisplayIndex.CompareTo(b.ViewColumn.DisplayIndex));
            return shown;
        }

        internal Type FieldType(string key)
        {
            PropertyDescriptor field = _fields == null ? null : _fields.Find(key, true);
            return field == null ? null : field.PropertyType;
        }

        /// <summary>Matches the columns to the fields of a newly bound list: fields get columns, columns of dropped fields go.</summary>
        internal void SetFields(string key, PropertyDescriptorCollection fields)
        {
            Key = key ?? string.Empty;
            _fields = fields;
            foreach (UltraGridColumn column in _columns.ToList())
            {
                PropertyDescriptor field = fields == null ? null : fields.Find(column.Key, true);
                if (field != null)
                {
                    column.AttachField(field.PropertyType);
                }
                else if (column.FromSource)
                {
                    _columns.Remove(column);
                }
                else
                {
                    column.DetachField();
                }
            }
            if (fields == null)
            {
                return;
            }
            foreach (PropertyDescriptor field in fields)
            {
                // Fields holding lists are skipped because this stub has only one band, while the
                // real grid shows such fields as child bands.
                if (typeof(IList).IsAssignableFrom(field.PropertyType) || typeof(IListSource).IsAssignableFrom(field.PropertyType))
                {
                    continue;
                }
                if (_columns.Find(field.Name) == null)
                {
                    UltraGridColumn column = new UltraGridColumn(this, field.Name, true);
                    _columns.Insert(column);
                    column.AttachField(field.PropertyType);
                }
            }
        }

        internal void OnColumnAdded(UltraGridColumn column)
        {
            _layout.Grid.View.Columns.Add(column.ViewColumn);
            column.Apply();
        }

        internal void OnColumnRemoved(UltraGridColumn column)
        {
            DataGridView view = column.ViewColumn.DataGridView;
            if (view != null)
            {
                view.Columns.Remove(column.ViewColumn);
            }
            _summaries.RemoveFor(column);
        }

        internal void Invalidate()
        {
            _layout.Grid.RefreshDisplay();
        }
    }
}
