/*
 * Runs the payment step for a retail bill and later writes its payment records inside the caller's
 * transaction. GetGatherData stores the given bill model and payment DataSet. If ReceiveMethod is
 * not 2, it raises GatherHandler at once. Otherwise it fills FormPay with an XML header and the
 * bill state, subscribes to its pay and cancel events and shows it modelessly. Either event
 * unsubscribes, records the outcome in IsCancelPay, ObjBillData and GatheringMoney, then raises
 * GatherHandler, so callers read those values from the handler on. SaveGatheringVouch,
 * GiftTokenSave and AdjustStock log and return false when they fail.
 */
using System;
using System.Data;
using System.Globalization;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 零售单收款：先结算后销售（ReceiveMethod=2）时打开收款界面，收款完成或取消后发出 GatherHandler；
    /// 其他方式由收银台另行收款，零售单直接保存，立即发出 GatherHandler。
    /// </summary>
    public class GatherOperator
    {
        public delegate void GatherDelegate(object sender, EventArgs e);

        /// <summary>
        /// 收款完成（或取消）
        /// </summary>
        public event GatherDelegate GatherHandler;

        private MDLSellBill objMDLSellBill;
        /// <summary>
        /// An empty DataSet until GetGatherData replaces it with the caller's, and later with
        /// FormPay's.
        /// </summary>
        private DataSet objBillData = new DataSet();
        private FormPay formPay;
        /// <summary>
        /// Cleared at the start of every GetGatherData, and set when the payment form is cancelled
        /// or reports no success.
        /// </summary>
        private bool isCancelPay;

        /// <summary>
        /// 收款后的单据网售记录（收款金额）
        /// </summary>
        public MDLSellBill ObjMDLSellBill
        {
            get { return objMDLSellBill; }
        }

        /// <summary>
        /// 收款单数据（Main 收款单、Detail 收款明细）
        /// </summary>
        public DataSet ObjBillData
        {
            get { return objBillData; }
        }

        /// <summary>
        /// 收款界面被取消
        /// </summary>
        public bool IsCancelPay
        {
            get { return isCancelPay; }
        }

        /// <summary>
        /// 取得收款数据
        /// </summary>
        public void GetGatherData(ModelRetailVouch objMdlRetailVouch, ItemData objDetailData, ref MDLSellBill objSellBill,
                                  ref DataSet billData, ref FormPay objFormPay)
        {
            // Stored before the branch, so the path without a payment form still exposes the
            // caller's objects unchanged through the properties.
            this.objMDLSellBill = objSellBill;
            this.objBillData = billData;
            this.isCancelPay = false;
            // On every value other than 2, GatherHandler fires synchronously before this method
            // returns, with IsCancelPay false.
            if (Tools.GetIntSysPara("ReceiveMethod") != 2)
            {
                // 收银台收款：零售单不带收款单保存
                RaiseGather(EventArgs.Empty);
                return;
            }

            // 收款在零售单保存之前：新单先取得 ID，收款单记在该单上，保存时零售单用同一 ID
            if (string.IsNullOrEmpty(objMdlRetailVouch.RetailVouchID))
            {
                // An ID is generated only for a new bill, so an existing bill keeps its ID and the
                // payment is recorded against it.
                objMdlRetailVouch.RetailVouchID = Guid.NewGuid().ToString();
            }
            formPay = FormPay.Instance;
            objFormPay = formPay;
            XmlDocument initXml = new XmlDocument();
            XmlElement root = initXml.CreateElement("Root");
            initXml.AppendChild(root);
            root.SetAttribute("单据类型", objSellBill.IsAllBackItem ? "退货单" : "零售单");
            root.SetAttribute("收款类型", "直接收款");
            root.SetAttribute("单据ID", objMdlRetailVouch.RetailVouchID);
            // InvariantCulture keeps a dot as the decimal separator on any system locale, e.g.
            // 12.5 rather than 12,5.
            root.SetAttribute("OwnMoney", objSellBill.FactSellMoneyTotal.ToString(CultureInfo.InvariantCulture));
            root.SetAttribute("QuantityTotal", objDetailData.QuantityTotal.ToString(CultureInfo.InvariantCulture));
            root.SetAttribute("IsOweSale", objMdlRetailVouch.HasOweCustomer ? "1" : "0");
            root.SetAttribute("IsOtherStore", objSellBill.IsOtherStore ? "1" : "0");
            root.SetAttribute("IsAllowStoreCard", objMdlRetailVouch.IsAllowStoreCard.ToString());
            root.SetAttribute("IsAllowGiftToken", objMdlRetailVouch.IsAllowGiftToken.ToString());
            formPay.LoadInitXML(initXml.OuterXml);

            // Reset before showing, so a true value left from an earlier payment is not taken as
            // this one's success.
            formPay.IsSuccess = false;
            formPay.BillDate = objMdlRetailVouch.Date;
            formPay.IsAllBackItem = objSellBill.IsAllBackItem;
            formPay.IsExistBackItem = objSellBill.IsExistBackItem;
            formPay.PresellBillState = objSellBill.PresellBillState;
            formPay.PresellState = objMdlRetailVouch.PresellState;
            formPay.PresellType = objMdlRetailVouch.PreSellType;
            formPay.oweCustomer = objMdlRetailVouch.oweCustomer;
            formPay.VipConsumerID = objMdlRetailVouch.vipConsumerID;
            formPay.VipCardCode = objMdlRetailVouch.VipCardCode;
            formPay.WechatID = objMdlRetailVouch.WechatID;
            // IsECOrder is an int, and only the value 1 (YesOrNoEnum.Yes) counts as an e-commerce
            // order.
            formPay.isECOrder = objMdlRetailVouch.IsECOrder == (int)YesOrNoEnum.Yes;
            formPay.RetailItemData = objDetailData;
            // Subscribed before the modeless Show, so this method returns while payment is still
            // open and the result arrives only through these events.
            formPay.PayHandler += new FormPay.PayDelegate(formPay_PayHandler);
            formPay.CancelHandler += new FormPay.CancelDelegate(formPay_CancelHandler);
            formPay.StartPosition = FormStartPosition.CenterScreen;
            formPay.Show();
        }

        private void formPay_PayHandler(object sender, EventArgs e)
        {
            // Both subscriptions are removed first, so a FormPay object shown again later does not
            // call back into this operator.
            Detach();
            // A pay event without success is treated like a cancel, and the bill data and
            // GatheringMoney stay as they were passed in.
            if (!formPay.IsSuccess)
            {
                isCancelPay = true;
            }
            else
            {
                // Only the field is replaced, not the caller's billData variable, so the collected
                // data must be read through ObjBillData.
                objBillData = formPay.BillData;
                objMDLSellBill.GatheringMoney = formPay.GatheringMoney;
            }
            RaiseGather(e);
        }

        private void formPay_CancelHandler(object sender, EventArgs e)
        {
            Detach();
            isCancelPay = true;
            RaiseGather(e);
        }

        private void Detach()
        {
            formPay.PayHandler -= new FormPay.PayDelegate(formPay_PayHandler);
            formPay.CancelHandler -= new FormPay.CancelDelegate(formPay_CancelHandler);
        }

        private void RaiseGather(EventArgs e)
        {
            if (GatherHandler != null)
            {
                GatherHandler(this, e);
            }
        }

        /// <summary>
        /// 在事务中保存收款单（收款单数据的 Main、Detail）
        /// </summary>
        public bool SaveGatheringVouch(IDbTransaction transaction, DataSet billData, ref MDLSellBill objSellBill, ref bool IsSubsequent)
        {
            // No Main table or no Main rows means there is nothing to save, so it returns true
            // without using the transaction.
            if (billData == null || !billData.Tables.Contains("Main") || billData.Tables["Main"].Rows.Count == 0)
            {
                return true;
            }
            GatheringSession session = new GatheringSession();
            session.billData = billData;
            session.retailVouchID = objSellBill.fchrRetailVouchID;
            session.retailVouchNo = objSellBill.fchrCode;
            // Only the first Main row is read for the gathering voucher ID.
            session.gatheringVouchID = Tools.GetStringColumnValue(billData.Tables["Main"].Rows[0]["fchrGatheringVouchID"]);
            session.billDate = objSellBill.BillDate;
            session.oweCustomer = objSellBill.OweCustomer;
            session.receiptType = objSellBill.IsAllBackItem ? "退货单" : "零售单";
            session.PresellBillState = objSellBill.PresellBillState;
            session.IsAllBackItem = objSellBill.IsAllBackItem;
            session.isExistBackItem = objSellBill.IsExistBackItem;
            session.GatheringMoney = objSellBill.GatheringMoney;
            session.TotalRealMoney = objSellBill.GatheringMoney;
            session.TotalOweMoney = objSellBill.FactSellMoneyTotal;
            session.isForOtherStore = objSellBill.IsOtherStore;
            session.dtGridView = billData.Tables.Contains("Detail") ? billData.Tables["Detail"] : null;
            string message = string.Empty;
            bool isContinue = false;
            bool ret = new GatheringDataHelper().SaveVouch(session, transaction, ref isContinue, ref message);
            if (ret)
            {
                // Copied back from the session after saving, so any ID that SaveVouch set there is
                // what the bill keeps.
                objSellBill.fchrGatheringVouchID = session.gatheringVouchID;
            }
            else
            {
                // IsSubsequent is only ever set to true here, never cleared, so a flag raised by
                // an earlier step survives.
                IsSubsequent = true;
                Logger.WriteLine("[GatherOperator][SaveGatheringVouch]" + message);
            }
            return ret;
        }

        /// <summary>
        /// 保存收款明细中的礼券
        /// </summary>
        public bool GiftTokenSave(IDbTransaction transaction, string fchrGatheringVouchID, DataTable detail, MDLSellBill objSellBill, ref bool IsSubsequent)
        {
            string message = string.Empty;
            // IsSubsequent is passed through to SaveGiftToken, and this method does not set it
            // itself.
            bool ret = new GatheringDataHelper().SaveGiftToken(transaction, fchrGatheringVouchID, detail, objSellBill.IsAllBackItem,
                objSellBill.PresellBillState, ref IsSubsequent, ref message);
            if (!ret)
            {
                Logger.WriteLine("[GatherOperator][GiftTokenSave]" + message);
            }
            return ret;
        }

        /// <summary>
        /// 全额赊销时按零售单的商品出库数量调整当日库存
        /// </summary>
        public bool AdjustStock(IDbTransaction transaction, MDLSellBill objSellBill, ref bool IsSubsequent)
        {
            try
            {
                // Subtracts each item's total quantity on this bill, e.g. two lines of 2 and 3 for
                // one item lower its stock by 5. Items with no ItemStocks row are not touched.
                string sql = "UPDATE ItemStocks SET flotQuantity = ItemStocks.flotQuantity - d.flotQuantity "
                    + "FROM ItemStocks INNER JOIN (SELECT fchrItemID, SUM(flotQuantity) AS flotQuantity FROM RetailVouchDetail "
                    + "WHERE fchrRetailVouchID = @RetailVouchID GROUP BY fchrItemID) d ON ItemStocks.fchrItemID = d.fchrItemID";
                // Runs in the caller's transaction; any exception is logged, flags IsSubsequent
                // and returns false, leaving commit or rollback to the caller.
                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sql,
                    new System.Data.SqlClient.SqlParameter("@RetailVouchID", objSellBill.fchrRetailVouchID));
                return true;
            }
            catch (Exception ex)
            {
                IsSubsequent = true;
                Logger.WriteLine("[GatherOperator][AdjustStock]" + ex);
                return false;
            }
        }
    }
}
