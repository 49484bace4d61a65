/*
 * Fills the presale section of the payment form for a presale voucher. FormPay must be set before
 * Initialize is called. Initialize shows or hides the presale panels and, for a presale voucher,
 * reads the voucher's gathered money, shipment dates and summed detail amount from the database
 * into the form's fields.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 预订单收款：收预订单的款时，在表格上方显示预订单的总金额、已收金额和计划/实际出货日期；
    /// 其他单据收款时不显示这两栏。
    /// </summary>
    public class PresellBillPay
    {
        private FormPay objFormPay;

        /// <summary>
        /// 收款界面对象
        /// </summary>
        public FormPay FormPay
        {
            set { this.objFormPay = value; }
        }

        /// <summary>
        /// 初始化预订单收款信息
        /// </summary>
        public void Initialize()
        {
            // Presale mode needs both a positive PresellType and a voucher ID; e.g. PresellType 1
            // with an empty ID hides both panels.
            bool isPresell = objFormPay.PresellType > 0 && !string.IsNullOrEmpty(objFormPay.RetailVouchID);
            objFormPay.plPresell.Visible = isPresell;
            objFormPay.PlShipmentDateTime.Visible = isPresell;
            if (!isPresell)
            {
                return;
            }

            // The subquery totals flotMoney over all detail rows of the voucher; both uses of
            // @fchrRetailVouchID share the one parameter.
            string strSql = "SELECT fdtmPlanShipmentDate,fdtmShipmentDate,flotGatheringMoney,"
                + "(SELECT SUM(flotMoney) FROM RetailVouchDetail WITH(NOLOCK) WHERE fchrRetailVouchID=@fchrRetailVouchID) AS flotMoney "
                + "FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID=@fchrRetailVouchID";
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSql,
                new SqlParameter("@fchrRetailVouchID", objFormPay.RetailVouchID));
            // With no voucher row the panels stay visible but their fields keep earlier values.
            if (ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count == 0)
            {
                return;
            }
            DataRow row = ds.Tables[0].Rows[0];
            // Both amounts are shown in the system money format.
            objFormPay.txtAllFactSellMoney.ControlValue = Tools.GetDblColumnValue(row["flotMoney"]).ToString(SysPara.FormatMoney());
            objFormPay.txtGatheringMoney.ControlValue = Tools.GetDblColumnValue(row["flotGatheringMoney"]).ToString(SysPara.FormatMoney());
            // Null dates are skipped, leaving the fields as they were; set dates appear as
            // yyyy-MM-dd, the planned one through the PlanShipmentDate property and the actual one
            // straight into the text box.
            if (row["fdtmPlanShipmentDate"] != DBNull.Value)
            {
                objFormPay.PlanShipmentDate = Tools.GetDateTime(row["fdtmPlanShipmentDate"]).ToString("yyyy-MM-dd");
            }
            if (row["fdtmShipmentDate"] != DBNull.Value)
            {
                objFormPay.txtShipmentDate.ControlValue = Tools.GetDateTime(row["fdtmShipmentDate"]).ToString("yyyy-MM-dd");
            }
        }
    }
}
