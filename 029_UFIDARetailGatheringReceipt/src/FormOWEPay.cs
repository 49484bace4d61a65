/*
 * Turns the shared payment form into the credit-sale collection form. The constructor flags the
 * base form, shows the credit-customer panel and hooks the customer picker's fill and clear
 * events. Picking a customer loads its OweCustomer record and narrows the retail-voucher picker to
 * that customer's vouchers. Clearing the picker drops the record, lifts the filter and resets the
 * form through ClearVar, so voucher lookups are filtered only while a customer is selected.
 */
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 赊销收款：先选赊销客户，再选该客户的赊销零售单收款。只能用一种普通结算方式（不能用礼券、储值卡），
    /// 收款界面中按 FormOWEPay 区分的规则都在 FormPay 里。
    /// </summary>
    public class FormOWEPay : FormPay
    {
        public FormOWEPay(Form oMain, string initXml)
            : base(oMain, initXml)
        {
            this.isOwePayForm = true;
            this.palOweCustomer.Visible = true;
            // Under Mono the customer box, made while its panel was hidden, is not drawn in the shown panel until put in again.
            this.palOweCustomer.Controls.Remove(this.refOweCustomer);
            this.palOweCustomer.Controls.Add(this.refOweCustomer);
            this.refOweCustomer.FillControl += new CustomEventHandler(this.refOweCustomer_FillControl);
            this.refOweCustomer.ContentClear += new CustomEventHandler(this.refOweCustomer_ContentClear);
        }

        /// <summary>
        /// 选中赊销客户后，只能参照该客户的赊销零售单
        /// </summary>
        private void refOweCustomer_FillControl(object sender, gerenalEventAgrs e)
        {
            string strOweCustID = this.refOweCustomer.RefID;
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
                "SELECT fchrOCTID,fchrOweCust,fchrOweCustName,fchrOweCustID,fbitControl FROM OweCustomer WITH(NOLOCK) WHERE fchrOweCustID=@fchrOweCustID",
                new SqlParameter("@fchrOweCustID", strOweCustID));
            // When no matching customer row is found, oweCustomer and the voucher filter are left
            // as they were, so an earlier selection stays in effect.
            if (ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count == 0)
            {
                return;
            }
            DataRow row = ds.Tables[0].Rows[0];
            // A fresh OweCustomer replaces any earlier one; its ID comes from the picker and the
            // other fields from the row, converted to string and bool.
            this.oweCustomer = new OweCustomer();
            this.oweCustomer.OweCustID = strOweCustID;
            this.oweCustomer.OCTID = Tools.GetStringColumnValue(row["fchrOCTID"]);
            this.oweCustomer.OCTCode = Tools.GetStringColumnValue(row["fchrOweCust"]);
            this.oweCustomer.OCTName = Tools.GetStringColumnValue(row["fchrOweCustName"]);
            this.oweCustomer.IsControl = Tools.GetBoolColumnValue(row["fbitControl"]);
            // The filter is a raw SQL condition, so single quotes in the ID are doubled: an ID of
            // O'1 becomes fchrOweCustID='O''1'.
            this.refRetailVouch.CustomWhereCondition = "fchrOweCustID='" + strOweCustID.Replace("'", "''") + "'";
        }

        private void refOweCustomer_ContentClear(object sender, gerenalEventAgrs e)
        {
            // Clearing undoes everything FillControl set, then the base form's ClearVar runs.
            this.oweCustomer = null;
            this.refRetailVouch.CustomWhereCondition = null;
            this.ClearVar();
        }
    }
}
