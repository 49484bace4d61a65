/*
 * Warns when the count in the second result table is greater than one, clears the rows of the
 * first table, and then returns the data set.
 */
using System;
using System.Data;
using UFIDA.Retail.Report;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.VipDoWith
{
	public class VIPReportConsumeDetail
	{
		#region 报表事件
		/// <summary>
		/// 如果查询到的信息不一致，则提示弹出框
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		/// <returns></returns>
		public DataSet CheckVIPCount(object sender, ReportEventArgs e)
		{
			DataTable selectTable = e.DataSource.Tables[1];

			int count = Convert.ToInt32(selectTable.Rows[0][0]);

			if (count > 1)
			{
				RetailMessageBox.ShowWarning(UFIDA_Retail_VipDoWith.RES_STR_INFO_0003);
				e.DataSource.Tables[0].Rows.Clear();
			}
			return e.DataSource;
		}
		#endregion
	}
}
