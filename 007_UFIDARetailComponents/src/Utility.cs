/*
 * Static helpers for grids and rows: one picks the grid shown by an init object's main form, and
 * the other maps a visible-row position to its index in the underlying DataTable.
 */
namespace UFIDA.Retail.Components
{
	using System;

	using System.Data;

	/// <summary>
	/// 定义单据操作类所用到的数据类型，函数等。
	/// </summary>
	public class Utility
	{
		/// <summary>
		/// 获取DataGrid对象。
		/// </summary>
		/// <param name="clsInit">对应的初始化表对象。</param>
		public static ExUltraGrid GetDataGrid(Init clsInit)
		{
			if ( clsInit != null && clsInit.MainForm != null)
			{
				ExUltraGrid objDGrid = null;
				{
					//获取本窗口的DataGrid。
					if ( clsInit.MainForm.GetType().Name == "frmList")
					{
						// List forms expose their grid through the paging wrapper rather than
						// through DGrid.
						objDGrid = ((ExPageGrid)clsInit.ListGrid ).DBGrid;
					}
					else
					{
						objDGrid =  clsInit.DGrid;
					}
				}
				
				return objDGrid;
			}
			else
			{
				return null;
			}
		}
		/// <summary>
		/// <para>获取当前可见行对应表格行。</para>
		/// <para>行集中当前行与表格中当前行不是一定相等的，
		/// 当通过过滤虚拟一些行时，他们就不一定相等了。
		/// 另外记录集不一定和表格中记录一一对应。
		/// </para>
		/// <para>为了找到与表格中行一一对应的可见行，
		/// 此函数从头部开始一行一行往后计算可见行数（跳过已删除和已分离的行），
		/// 直到找到与表格中的行对应。</para>
		/// </summary>
		public static int GetCurrentTableRowIndex( DataTable objTDetail , int selectIndex )
		{
			// Example: for rows Added, Deleted, Unchanged and selectIndex 1, the result is 2,
			// because the deleted row is not counted; if selectIndex is never reached, it is
			// returned unchanged.
			int n = selectIndex;//行集中当前行还是正确的。对应的表格行
			int j = -1;
			for ( int i = 0 ;i < objTDetail.Rows.Count ; i++)
			{
				if ( objTDetail.Rows[i].RowState != DataRowState.Deleted 
					&& objTDetail.Rows[i].RowState != DataRowState.Detached )
				{
					j++ ;
				}
				if ( j.Equals( n ))
				{
					n = i;
					break;
				}
				// If every row is deleted or detached, the result is the row count minus two.
				if (i == objTDetail.Rows.Count - 1 && j == -1)
				{
					n = i - 1;
				}
			}
			return n;
		}
	}
}
