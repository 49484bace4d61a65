/*
 * DataGrid that keeps the current row highlighted. After each cell change or mouse-up it selects
 * the last valid row again, and it selects row 0 when the binding context changes. It forwards the
 * RowChanged events of the bound DataSet table through its own DataTableRowChanged event. The
 * colouring properties only store row numbers and colours for IColorableDataGrid; nothing in this
 * class reads them.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Drawing;
using System.Security.Permissions;
using System.Collections;

namespace UFIDA.Retail.Components
{
	/// <summary>
	/// Summary description for ScrollableDataGrid.
	/// </summary>
	public class ScrollableDataGrid:DataGrid,UFIDA.Retail.Interfaces.IColorableDataGrid
	{
		/// <summary>
		/// Last non-negative CurrentRowIndex. It is kept when the grid reports -1, so the previous
		/// row is selected again.
		/// </summary>
		private int indexRow =-1;
		public event EventHandler DataTableRowChanged;
		private Hashtable _coloredRowNums;
		private Color _coloredRowBackColor;
		private Color _coloredRowForeColor;
		private Color _coloredRowSelectedForeCore;

        /// <summary>
        /// 构造函数
        /// </summary>
		public ScrollableDataGrid()
		{
			// Subscribed in the constructor so that every later data source change attaches the
			// row-changed forwarding.
			DataSourceChanged += new EventHandler(ScrollableDataGrid_DataSourceChanged);
		}

        /// <summary>
        /// 选择行Hashtable
        /// </summary>
		public Hashtable ColoredRowNums
		{
			get{return _coloredRowNums;}
			set{_coloredRowNums = value;}
		}

        /// <summary>
        /// 选择行背景色
        /// </summary>
		public Color ColoredRowBackColor
		{
			get{return _coloredRowBackColor;}
			set{_coloredRowBackColor = value;}
		}

        /// <summary>
        /// 选择行前景色
        /// </summary>
		public Color ColoredRowForeColor
		{
			get{return _coloredRowForeColor;}
			set{_coloredRowForeColor = value;}
		}

        /// <summary>
        /// 选择行选中前景色
        /// </summary>
		public Color ColoredRowSelectedForeCore
		{
			get{return _coloredRowSelectedForeCore;}
			set{_coloredRowSelectedForeCore = value;}
		}

        /// <summary>
        /// 滚动事件
        /// </summary>
        /// <param name="row"></param>
		public void ScrollTo(int row)
		{
			if(this.DataSource != null)
			{
				// Simulates a vertical scroll with row as the new scroll value, passed to
				// DataGrid's protected scroll handler. Nothing happens without a data source.
				System.Windows.Forms.ScrollEventArgs e = new ScrollEventArgs(ScrollEventType.LargeIncrement,row);
				this.GridVScrolled(this, e);
			}
		}

        #region "改变行" overwrite

        /// <summary>
        /// 改变行事件
        /// </summary>
        /// <param name="e"></param>
		protected override void OnCurrentCellChanged(EventArgs e) 
		{
			base.OnCurrentCellChanged(e);

			if(CurrentRowIndex >=0)
				indexRow = CurrentRowIndex;
			// Selects the row after every cell change, so the whole current row stays highlighted
			// while the user moves between cells.
			Select(indexRow);
		}

        /// <summary>
        /// 鼠标点击事件【点击时改变行】
        /// </summary>
        /// <param name="e"></param>
		protected override void OnMouseUp(MouseEventArgs e)
		{
			base.OnMouseUp (e);
			if(CurrentRowIndex >=0)
				indexRow = this.CurrentRowIndex;
			Select(indexRow);
		}

        /// <summary>
        /// 绑定上下文改变时选中第一行
        /// </summary>
        /// <param name="e"></param>
		protected override void OnBindingContextChanged(EventArgs e)
		{
			base.OnBindingContextChanged (e);
          
			// Selects the first row only when columns are visible.
			if (this.VisibleColumnCount>0)
				this.Select(0);
		}


        #endregion "改变行" overwrite


        #region 

        /// <summary>
        /// 数据源改变事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
		private void ScrollableDataGrid_DataSourceChanged(object sender, EventArgs e) 
		{
			DataSet ds = this.DataSource as DataSet;
			// Only a DataSet source is handled, and DataMember is used as the table name. Other
			// source types get no forwarding.
			if (ds != null && ds.Tables[this.DataMember]!=null)
			{
				DataTable dt=ds.Tables[this.DataMember];
				dt.RowChanged+=new DataRowChangeEventHandler(dtSource_RowChanged);
			}
		}

        #endregion

        /// <summary>
        /// 行改变事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
		private void dtSource_RowChanged(object sender, DataRowChangeEventArgs e) 
		{
			if(DataTableRowChanged != null) 
			{
				// Raised with the grid as sender and the original DataRowChangeEventArgs, so
				// handlers can cast e to read the row and the action.
				DataTableRowChanged(this, e);
			}
		}
	}
}
