/*
 * A voucher is deleted through a HandleEvent, and member points are adjusted when a receipt is
 * deleted. Both points helpers add a fchrInOutVouchID column to DTDetail whose default is
 * exceptionID. They hide that column in the grid and call the points service's DeleteReceipt.
 * After that call they remove the column and accept changes; they differ only in the service class
 * and the warning text.
 */
using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.VipDoWith;
using UFIDA.Retail.Business;
using UFIDA.Retail.Utility;
using System.Collections.Generic;
using UFIDA.Retail.DataExchange.Front;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// 输入条码数据主类
    /// 确认的功能在此类中，处理Validating事件
    /// </summary>
    public partial class InputBarCodeData
    {
        //删除单据：删除单据，并删除相关的货位管理数据。     
        public void deleteReceipt(object sender, ExternalMethodCallArgs args, string templeName)
        {
            // The sender must be a button placed on a frmList, whose Init object builds the
            // HandleEvent that deletes the voucher named by templeName.
            ExButton button = sender as ExButton;
            frmList frmList1 = button.FindForm() as frmList;
            HandleEvent handleEvent = new HandleEvent(frmList1.Init);
            handleEvent.DeleteVoucher(templeName);
        }

        /// <summary>
        /// 会员积分在线调整(删除单据) 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        private void vipPointOnline(object sender, ExternalMethodCallArgs args, System.Data.DataSet ds, ExUltraGrid ParentGrid, string exceptionID)
        {
            VipPointCashOnline vipPointOnline = new VipPointCashOnline();
            try
            {
                // A column added with a DefaultValue gives every existing DTDetail row that value,
                // so each row carries exceptionID while the points service runs.
                DataColumn column = new DataColumn();
                column.ColumnName = "fchrInOutVouchID";
                column.DefaultValue = exceptionID;
                // A column left over under the same name is dropped first, since adding a
                // duplicate column name throws.
                if (ds.Tables["DTDetail"].Columns.Contains("fchrInOutVouchID"))
                {
                    ds.Tables["DTDetail"].Columns.Remove("fchrInOutVouchID");
                }
                ds.Tables["DTDetail"].Columns.Add(column);
                // AcceptChanges commits every pending change in the whole DataSet, not only the
                // new column.
                ds.AcceptChanges();
                // Band 0 must already list the new column, or this lookup fails and the catch
                // reports it.
                ParentGrid.DisplayLayout.Bands[0].Columns["fchrInOutVouchID"].Hidden = true;
                vipPointOnline.DeleteReceipt(sender, args);
                // On failure the catch only warns and logs, so this removal is skipped and the
                // column stays in DTDetail.
                ds.Tables["DTDetail"].Columns.Remove(column);
                ds.AcceptChanges();
            }
            catch(Exception error)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0072 + error.Message);
                Logger.WriteLine("[vipPointOnline]" + error.ToString());
            }
        }
        /// <summary>
        /// 会员积分离线调整(退换货时会用到)
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        private void vipPoint(object sender, ExternalMethodCallArgs args, System.Data.DataSet ds, ExUltraGrid ParentGrid, string exceptionID)
        {
            // The same column steps as vipPointOnline are followed here, but the offline
            // VipPointCash service is called and RES_STR_INFO_0165 is shown on failure.
            VipPointCash vipPointCash = new VipPointCash();
            try
            {
                DataColumn column = new DataColumn();
                column.ColumnName = "fchrInOutVouchID";
                column.DefaultValue = exceptionID;
                if (ds.Tables["DTDetail"].Columns.Contains("fchrInOutVouchID"))
                {
                    ds.Tables["DTDetail"].Columns.Remove("fchrInOutVouchID");
                }
                ds.Tables["DTDetail"].Columns.Add(column);
                ds.AcceptChanges();
                ParentGrid.DisplayLayout.Bands[0].Columns["fchrInOutVouchID"].Hidden = true;
                vipPointCash.DeleteReceipt(sender, args);
                ds.Tables["DTDetail"].Columns.Remove(column);
                ds.AcceptChanges();
            }
            catch (Exception error)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0165 + error.Message);
                Logger.WriteLine("[vipPoint]" + error.ToString());
            }
        }
    }
}
