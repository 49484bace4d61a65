// Stand-in for SourceGrid2 (SourceGrid2.Cells and SourceGrid2.Cells.Real): the cells a Grid
// holds; a cell keeps a value and may span several rows or columns. Written for the program's
// callers; not the vendor's code.
using System;
using SourceGrid2.VisualModels;

namespace SourceGrid2.Cells
{
    public interface ICellVirtual
    {
        IVisualModel VisualModel { get; set; }
    }

    public interface ICell : ICellVirtual
    {
        object Value { get; set; }
        int RowSpan { get; set; }
        int ColumnSpan { get; set; }
        string DisplayText { get; }
    }
}

namespace SourceGrid2.Cells.Real
{
    public class Cell : ICell
    {
        private int _rowSpan = 1;
        private int _columnSpan = 1;

        public Cell() : this(null)
        {
        }

        public Cell(object value)
        {
            Value = value;
            VisualModel = Common.Default;
        }

        public object Value { get; set; }
        public IVisualModel VisualModel { get; set; }

        /// <summary>Rows the cell covers; values below 1 count as 1.</summary>
        public int RowSpan { get { return _rowSpan; } set { _rowSpan = Math.Max(1, value); } }

        /// <summary>Columns the cell covers; values below 1 count as 1.</summary>
        public int ColumnSpan { get { return _columnSpan; } set { _columnSpan = Math.Max(1, value); } }

        public virtual string DisplayText { get { return Value == null ? string.Empty : Value.ToString(); } }
    }

    /// <summary>A column header; a click sorts the rows by its column while EnableSort is on and the grid sorts itself.</summary>
    public class ColumnHeader : Cell
    {
        public ColumnHeader() : this(null)
        {
        }

        public ColumnHeader(object value) : base(value)
        {
            VisualModel = Header.DefaultHeader;
            EnableSort = true;
        }

        public bool EnableSort { get; set; }
    }

    /// <summary>A row header, showing nothing but the header look.</summary>
    public class RowHeader : Cell
    {
        public RowHeader() : base(null)
        {
            VisualModel = Header.DefaultHeader;
        }
    }
}
