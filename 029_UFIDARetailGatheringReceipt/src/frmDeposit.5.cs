/*
 * Drives a stored-card deposit (recharge) form. It charges non-cash payments through the ChanPay
 * terminal and writes the terminal result into GatheringVouchBankPosDetail inside the caller's
 * transaction. It also cleans and validates the premium items (stored cards, serial-numbered
 * goods, gift tokens) held in the dataset bound to the NAME382 grid. Finally, it validates a typed
 * card number and resets or fills the recharge controls from the result. Card validation runs
 * CardLeaveMothod, then BeforSetValue, then the optional member lookup, and each step reuses
 * shared form fields such as cardcode, isok, isRead and cardMoney.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Windows.Forms;
using Infragistics.Win;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Busniness.LogicLayer;
using UFIDA.Retail.Utility;

using UFIDA.Retail.Components;
using UFIDA.Retail.NewComponents;
using System.Windows.Forms.VisualStyles;
using UFIDA.Retail.GatheringReceipt.business;
using UFIDA.Retail.GatheringReceipt.Modle;
using UFIDA.Retail.BankPosInterface;

namespace UFIDA.Retail.GatheringReceipt
{
    public partial class frmDeposit : Form
    {
        #region 畅捷支付
        /// <summary>
        /// Sends one terminal sale for the bill's payment rows and reports the result through the
        /// ref parameters. It returns false when the operator gives up retrying or when an
        /// exception occurs. On success, chanInfo is set to "VoucherCode|TradeMoney"; for example,
        /// voucher ABC for an amount of 100 gives "ABC|100". oInfo stays filled with the terminal's
        /// reply so that WriteChanPayRecord can store it later.
        /// </summary>
        private bool DoChanPay(DataTable objMainData, DataSet objBillData, ref string chanInfo, ref string strOutMsg, ref UFIDA.Retail.BankPosInterface.ChanPosInfo oInfo, ref bool isSubsequent)
        {
            bool success = true;
            bool isFailCancel = false;
            // Any exception thrown while reading the Main or Detail rows or while calling the
            // terminal ends up here. It becomes a false return with the exception message wrapped
            // in strOutMsg.
            try
            {
                DataRow objMainRow = objBillData.Tables["Main"].Rows[0];
                DataRow _retail = objMainData.Rows[0];

                // Only rows paid by bank card, WeChat, Alipay, Bestpay or online banking are sent
                // to the terminal; every other payment type is skipped.
                foreach (DataRow dtRow in objBillData.Tables["Detail"].Rows)
                {
                    int fintPayType = Tools.GetIntColumnValue(dtRow["fintPayType"]);
                    if (fintPayType != (int)PaymentMethodType.银行卡 &&
                        fintPayType != (int)PaymentMethodType.微信支付 &&
                        fintPayType != (int)PaymentMethodType.支付宝支付 &&
                        fintPayType != (int)PaymentMethodType.翼支付 && 
                        fintPayType != (int)PaymentMethodType.网银在线)
                    {
                        continue;
                    }

                    // Zero-amount rows are skipped, so a bill whose eligible rows are all zero
                    // makes no terminal call and returns true with chanInfo unchanged.
                    decimal flotMoney = Convert.ToDecimal(dtRow["flotMoney"]);
                    if (flotMoney == 0)
                    {
                        continue;
                    }

                    string storeCode = Tools.GetStringSysPara("StoreCode");
                    string employeeCode = Tools.GetStringSysPara("EmployeeCode");
                    int fbitNegative = Tools.GetIntColumnValue(objMainRow["fbitNegative"]);

                    // Transaction and payment type codes are written as two-digit strings; for
                    // example, an enum value of 3 becomes "03". Every payment row in the filter
                    // list sets exactly one of the ChanPayType branches below.
                    oInfo.ChanTransType = ((int)ChanCtrlType.Sale).ToString("00");
                    if (fintPayType == (int)PaymentMethodType.银行卡)
                    {
                        oInfo.ChanPayType = ((int)ChanPayType.BankCard).ToString("00");
                    }
                    if (fintPayType == (int)PaymentMethodType.微信支付)
                    {
                        oInfo.ChanPayType = ((int)ChanPayType.WXCode).ToString("00");
                    }
                    if (fintPayType == (int)PaymentMethodType.支付宝支付)
                    {
                        oInfo.ChanPayType = ((int)ChanPayType.AliQRCode).ToString("00");
                    }
                    if (fintPayType == (int)PaymentMethodType.翼支付)
                    {
                        oInfo.ChanPayType = ((int)ChanPayType.YZFCode).ToString("00");
                    }
                    if (fintPayType == (int)PaymentMethodType.网银在线)
                    {
                        oInfo.ChanPayType = ((int)ChanPayType.NetBank).ToString("00");
                    }
                    oInfo.TradeMoney = flotMoney;

                    if (!success)
                    {
                        break;
                    }

                    // The while loop calls DoPay again with the same oInfo each time the operator
                    // answers Yes. Answering anything else clears isSubsequent, copies the
                    // terminal message to strOutMsg and marks the payment as failed.
                    ChanPay oPay = new ChanPay();
                    while (!oPay.DoPay(storeCode, employeeCode, ref oInfo))
                    {
                        if (DialogResult.Yes != RetailMessageBox.ShowQuestion(string.Format("刷卡失败：{0}，是否重试？", oInfo.Message)))
                        {
                            isSubsequent = false;
                            strOutMsg = oInfo.Message;
                            success = false;
                            isFailCancel = true;
                            break;
                        }
                    }
                    // Both paths inside this try end with break, so only the first eligible
                    // non-zero row is ever charged, whether or not the payment succeeded.
                    try
                    {
                        if (!isFailCancel)
                        {
                            chanInfo = string.Format("{0}|{1}", oInfo.VoucherCode, oInfo.TradeMoney);
                        }
                        break;
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteLine("畅捷支付记录:" + ex.ToString());
                        break;
                    }    
                }
            }
            catch (Exception e)
            {
                // Exceptions do not reach the caller; they are turned into a false result and a
                // message.
                success = false;
                strOutMsg = string.Format("调用银行接口出现异常：{0}", e.Message);
            }

            return success;
        }

        /// <summary>
        /// Inserts the terminal result held in oInfo as a GatheringVouchBankPosDetail row, using
        /// the caller's transaction so the row commits or rolls back with the receipt. It uses the
        /// same row filter as DoChanPay and handles at most one row, because every path inside the
        /// inner try ends with break.
        /// </summary>
        private bool WriteChanPayRecord(IDbTransaction transaction, DataTable objMainData, DataSet objBillData, ref string chanInfo, ref string strOutMsg, ChanPosInfo oInfo)
        {
            bool success = true;
            try
            {
                DataRow objMainRow = objBillData.Tables["Main"].Rows[0];
                DataRow _retail = objMainData.Rows[0];

                string sql;
                foreach (DataRow dtRow in objBillData.Tables["Detail"].Rows)
                {
                    int fintPayType = Tools.GetIntColumnValue(dtRow["fintPayType"]);
                    if (fintPayType != (int)PaymentMethodType.银行卡 &&
                        fintPayType != (int)PaymentMethodType.微信支付 &&
                        fintPayType != (int)PaymentMethodType.支付宝支付 &&
                        fintPayType != (int)PaymentMethodType.翼支付 &&
                        fintPayType != (int)PaymentMethodType.网银在线)
                    {
                        continue;
                    }

                    decimal flotMoney = Convert.ToDecimal(dtRow["flotMoney"]);
                    if (flotMoney == 0)
                    {
                        continue;
                    }

                    string storeCode = Tools.GetStringSysPara("StoreCode");
                    string employeeCode = Tools.GetStringSysPara("EmployeeCode");
                    int fbitNegative = Tools.GetIntColumnValue(objMainRow["fbitNegative"]);

                    // Processing stops at the first eligible row that has no receipt detail ID,
                    // and nothing is written in that case.
                    string gatheringVouchBankPosDetailID = Tools.GetStringColumnValue(dtRow["fchrGatheringVouchDetailID"]);
                    if (!success || string.IsNullOrEmpty(gatheringVouchBankPosDetailID))
                    {
                        break;
                    }
                    try
                    {
                        //记录畅捷刷卡记录
                        string fchrGatheringVouchID = Tools.GetStringColumnValue(objMainRow["fchrGatheringVouchID"]);
                        string fchrSettleID = Tools.GetStringColumnValue(dtRow["fchrSettleID"]);
                        // Nothing is inserted unless both the receipt header ID and the settle ID
                        // are present, but the loop still ends after this row.
                        if (!string.IsNullOrEmpty(fchrGatheringVouchID) && !string.IsNullOrEmpty(fchrSettleID))
                        {
                            sql = string.Format("INSERT INTO GatheringVouchBankPosDetail(fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, fchrTradeDate, fchrBankName, fchrCreditCode, fchrVoucherCode, fchrReferenceCode, fchrTradeMoney,ftinType) " +
                                                "VALUES('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}',{9})",
                            gatheringVouchBankPosDetailID,
                            Tools.GetStringColumnValue(objMainRow["fchrGatheringVouchID"]),
                            Tools.GetStringColumnValue(dtRow["fchrSettleID"]),
                            oInfo.TradeDate,
                            oInfo.CreditCode,
                            oInfo.VoucherCode,
                            oInfo.ReferenceCode,
                            oInfo.TradeMoney,
                            0
                            );
                            SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sql);
                        }
                        // An exception while building or running the insert is only logged. It
                        // does not clear success, so the caller still receives true.
                        break;
                    }
                    catch(Exception ex)
                    {
                        Logger.WriteLine("畅捷支付记录:" + ex.ToString());
                        break; 
                    }
                    
                }
            }
            catch (Exception e)
            {
                // Only failures outside the per-row try, such as a missing Main table or Main row,
                // make this method return false.
                success = false;
                strOutMsg = string.Format("调用银行接口出现异常：{0}", e.Message);
            }

            return success;
        }
				
        /// <summary>
        /// Sends whatever request oInfo already holds through DoPay, using the same retry prompt as
        /// DoChanPay. It returns false only when the operator declines to retry after a failure.
        /// </summary>
        private bool UndoChanPay(ref UFIDA.Retail.BankPosInterface.ChanPosInfo oInfo)
        {
            bool success = true;

            ChanPay oPay = new ChanPay();
            string storeCode = Tools.GetStringSysPara("StoreCode");
            string employeeCode = Tools.GetStringSysPara("EmployeeCode");
            while (!oPay.DoPay(storeCode, employeeCode, ref oInfo))
            {
                if (DialogResult.Yes != RetailMessageBox.ShowQuestion(string.Format("撤销刷卡失败：{0}，是否重试？", oInfo.Message)))
                {
                    success = false;
                    break;
                }
            }
            return success;
        }
        #endregion
        /// <summary>
        /// 获取并保已领取赠品
        /// </summary>
        public void SavePremiumsData(object sender, ExternalMethodCallArgs args)
        {
            // Gets the form from the sender control, drops empty grid rows, and prunes number rows
            // that belong to no premium item. It then validates the premiums with bSaveCheck
            // false, which also zeroes their money columns, and closes the form only if validation
            // passes.
            Control oControl = sender as Control;
            if (oControl == null)
            {
                return;
            }
            bool successful = true;
            Form frm = oControl.FindForm();
            // The grid's DataSource is expected to be a DataSet that holds the Detail table and
            // the serial-number, stored-card and gift-token number tables.
            ExUltraGrid exGrid = HandleEventHelper.FindControl("NAME382", frm) as ExUltraGrid;
            HandleEvent.FilterEmptyRows(exGrid);
            DataSet _premiumsSerialDs = (DataSet)exGrid.DataSource;
            DealPremiumsData(ref _premiumsSerialDs);
            successful = CheckPremiumsData(_premiumsSerialDs,false);
            if (!successful)
            {
                return;
            }
            (frm).Close();
        }
        /// <summary>
        /// 处理赠品数据(删除非赠品收款的序列号数据)
        /// </summary>
        /// <param name="ds"></param>
        private void DealPremiumsData(ref DataSet ds)
        {
            // Deletes number rows whose receipt detail ID does not match any live premium detail
            // row, so numbers typed for items that are no longer premiums are discarded.
            if (ds != null && ds.Tables[ApplicationConstraints.DetailTableName] != null)
            {
                DataTable dtDetail = ds.Tables[ApplicationConstraints.DetailTableName];
                //获取明细中赠品(序列号消耗商品,储值卡,礼券)
                DataRow[] premiumRows = dtDetail.Select("fbitIsStoredCard = 1 OR fbitSerialNo = 1 OR fbitIsGiftToken=1");
                DataTable dtSerialNo = null;
                DataTable dtSavingCardNO = null;
                DataTable dtUnSerialGiftTokenNo = null;

                if (ds.Tables[ApplicationConstraints.SerialNoTableName] != null)
                {
                    dtSerialNo = ds.Tables[ApplicationConstraints.SerialNoTableName];
                }
                if (ds.Tables[ApplicationConstraints.SavingCardNOTableName] != null)
                {
                    dtSavingCardNO = ds.Tables[ApplicationConstraints.SavingCardNOTableName];
                }
                if (ds.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName] != null)
                {
                    dtUnSerialGiftTokenNo = ds.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName];
                }
                // Builds a quoted list of IDs for use in an IN clause; for example, IDs A and B
                // give "'A','B'". Rows already marked Deleted are left out.
                string strRetailVouchDetailIDs = "";
                foreach (DataRow dr in premiumRows)
                {
                    if (dr.RowState != DataRowState.Deleted)
                    {
                        if (strRetailVouchDetailIDs.Length > 0)
                        {
                            strRetailVouchDetailIDs += ",'" + Tools.GetStringColumnValue(dr["fchrRetailVouchDetailID"]) + "'";
                        }
                        else
                        {
                            strRetailVouchDetailIDs = "'" + Tools.GetStringColumnValue(dr["fchrRetailVouchDetailID"]) + "'";
                        }
                    }
                }
                // When no premium rows remain, the filter stays empty, and Select with an empty
                // filter returns every row, so all number rows in the three tables are deleted.
                string strFilter = "";
                if (!string.IsNullOrEmpty(strRetailVouchDetailIDs))
                {
                    // The receipt detail ID is converted to a string before comparing because the
                    // column may be typed as Guid, as it is in the table that SyncSerialNoData
                    // creates.
                    strFilter = "Convert(fchrReceiptDetailID, 'System.String') NOT IN (" + strRetailVouchDetailIDs + ")";
                }
                if (dtSerialNo != null)
                {
                    DataRow[] drFilter = dtSerialNo.Select(strFilter);
                    foreach (DataRow dr in drFilter)
                    {
                        dr.Delete();
                    }
                    // AcceptChanges after Delete removes the rows from the table completely
                    // instead of leaving them in the Deleted state.
                    dtSerialNo.AcceptChanges();
                }
                if (dtSavingCardNO != null)
                {
                    DataRow[] drFilter = dtSavingCardNO.Select(strFilter);
                    foreach (DataRow dr in drFilter)
                    {
                        dr.Delete();
                    }
                    dtSavingCardNO.AcceptChanges();
                }
                if (dtUnSerialGiftTokenNo != null)
                {
                    DataRow[] drFilter = dtUnSerialGiftTokenNo.Select(strFilter);
                    foreach (DataRow dr in drFilter)
                    {
                        dr.Delete();
                    }
                    dtUnSerialGiftTokenNo.AcceptChanges();
                }
                // The Detail table is committed as well, so any earlier edits to it no longer show
                // as pending changes.
                dtDetail.AcceptChanges();
            }
        }
        /// <summary>
        /// 储值卡、包装物领券校验
        /// </summary>
        /// <param name="ds"></param>
        /// <param name="bSaveCheck"></param>
        /// <returns></returns>
        private bool CheckPremiumsData(DataSet ds, bool bSaveCheck)
        {
            // Returns true when there is nothing to check. A missing server connection always
            // fails, with a message. While saving (bSaveCheck true), a successful check also sets
            // the form fields bNeedCancelCard and bNeedCancelGift.
            bool successful=true;
            if (BusinessHelper.IsConnecttion())
            {
                
                if (ds != null && ds.Tables[ApplicationConstraints.DetailTableName] != null && ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count > 0)
                {

                    bool cardCheck=false;
                    string message = "";
                    // bNeedCancel starts as bSaveCheck and is passed by ref to the stored-card
                    // checker; its updated value is not read again here.
                    bool bNeedCancel = bSaveCheck;
                    string detailPkid = "";

                    // Before saving (bSaveCheck false), every detail row has its money cleared and
                    // its value moved into the discount column; during the save itself this is
                    // skipped.
                    if (!bSaveCheck)
                    {
                        UpdateMoneyColums(ds.Tables[ApplicationConstraints.DetailTableName]);
                    }
                BeforeSaveChecker checker = new BeforeSaveChecker();
                checker.DetailPKID = "fchrRetailVouchDetailID";
                checker.IsGift = true;
                // The format arguments are both 1, so this selects rows that are serial-numbered
                // or are gift tokens.
                DataRow[] drSerialNos = ds.Tables[ApplicationConstraints.DetailTableName].Select(string.Format("fbitSerialNo={0} OR fbitIsGiftToken={1}", 1, 1));
                DataRow[] drStoreCards = ds.Tables[ApplicationConstraints.DetailTableName].Select("fbitIsStoredCard=1");

                // Rows that are both stored cards and serial-numbered are collected as a quoted ID
                // list. SyncSerialNoData then copies their card numbers into the serial-number
                // table so the serial check further down can see them.
                DataRow[] drReformedStoreCards = ds.Tables[ApplicationConstraints.DetailTableName].Select("fchrRetailVouchDetailID IS NOT NULL AND fbitIsStoredCard=1 AND fbitSerialNo=1");
                if (drReformedStoreCards.Length > 0)
                {
                    foreach (DataRow dr in drReformedStoreCards)
                    {
                        if (detailPkid.Length == 0)
                        {
                            detailPkid = "'" + Tools.GetStringColumnValue(dr["fchrRetailVouchDetailID"]) + "'";
                        }
                        else
                        {
                            detailPkid += ",'" + Tools.GetStringColumnValue(dr["fchrRetailVouchDetailID"]) + "'";
                        }
                    }
                    
                    SyncSerialNoData(ds, detailPkid);
                }
                // Stored-card rows require the card-number table to exist; if it is missing, only
                // the first such item is reported and the check fails.
                if (drStoreCards.Length > 0)
                {
                    
                    if (ds.Tables[ApplicationConstraints.SavingCardNOTableName] != null )
                    {
                    
                    // Any message returned by the checker counts as a failure, even when the
                    // checker itself returns true.
                    successful = checker.DoCheckSavingCardNO(ds, ref message, ref bNeedCancel,true);
                    if (!successful || !string.IsNullOrEmpty(message))
                    {
                        if (!string.IsNullOrEmpty(message))
                        {
                            UFIDA.Retail.Common.RetailMessageBox.ShowExclamation(message);
                        }
                        successful = false;
                        return successful;
                    }
                    if (successful)
                    {
                        if (bSaveCheck)
                        {
                            //id后面可能有赠品，退货时，只能判断是不是有赠品提出来，这时，商品对应有数量为0
                            bNeedCancelCard = true;
                            
                        }
                    }
                    }
                    else
                    {
                        foreach (DataRow dr in drStoreCards)
                        {
                            UFIDA.Retail.Common.RetailMessageBox.ShowExclamation(string.Format("储值卡商品【{0}】未录入卡号！", dr["fchrItemName"].ToString()));
                            successful = false;
                            break;
                        }
                        return successful;
                    }
                }
                // Returns from inside this branch, so when serial or gift-token rows exist the
                // outcome of the per-row loop is the final result.
                if (drSerialNos.Length > 0)
                {
                    // Because && binds tighter than ||, this runs the checker when either the
                    // serial table or the gift-token table exists and has rows.
                    if (ds.Tables[ApplicationConstraints.SerialNoTableName] != null && ds.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count > 0 || ds.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName] != null && ds.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Rows.Count > 0)
                    {
                        // The last argument is true for the pre-save check and false while saving.
                        successful = checker.DoCheckSerialNo(ds, ref message, ref cardCheck, !bSaveCheck);
                        if (!successful || !string.IsNullOrEmpty(message))
                        {
                            if (!string.IsNullOrEmpty(message))
                            {
                                UFIDA.Retail.Common.RetailMessageBox.ShowExclamation(message);
                            }
                            successful = false; 
                            return successful;
                        }
                        if (successful)
                        {
                            if (bSaveCheck)
                            {//id后面可能有赠品，退货时，只能判断是不是有赠品提出来，这时，商品对应有数量为0
                                bNeedCancelGift = true;
                            }
                        }
                    }
                    // Stops at the first item that has no numbers. Serial-numbered items need
                    // serial rows. Non-serial gift tokens need gift-token rows only when their
                    // return rule is SerialNoReturnType.Return.
                    foreach (DataRow dr in drSerialNos)
                    {
                        if (Tools.GetBoolColumnValue(dr["fbitSerialNo"]))
                        {
                            if (ds.Tables[ApplicationConstraints.SerialNoTableName] == null)
                            {
                                UFIDA.Retail.Common.RetailMessageBox.ShowExclamation(string.Format("序列号商品【{0}】未录入序列号！", dr["fchrItemName"].ToString()));
                                successful = false;
                                break;
                            }
                            if (ds.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count == 0)
                            {
                                UFIDA.Retail.Common.RetailMessageBox.ShowExclamation(string.Format("序列号商品【{0}】未录入序列号！", dr["fchrItemName"].ToString()));
                                successful = false;
                                break;
                            }
                        }
                        else if (Tools.GetIntColumnValue(dr["fintBackRule"]) == (int)SerialNoReturnType.Return)
                        {
                            if (ds.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName] == null)
                            {
                                UFIDA.Retail.Common.RetailMessageBox.ShowExclamation(string.Format("礼券商品【{0}】未录入礼券号！", dr["fchrItemName"].ToString()));
                                successful = false;
                                break;
                            }
                            if (ds.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Rows.Count == 0)
                            {
                                UFIDA.Retail.Common.RetailMessageBox.ShowExclamation(string.Format("礼券商品【{0}】未录入礼券号！", dr["fchrItemName"].ToString()));
                                successful = false;
                                break;
                            }
                        }
                    }
                    return successful;
                }
                }
            }
            else
            {
                // Without a connection the dataset is not examined at all.
                successful = false;
                UFIDA.Retail.Common.RetailMessageBox.ShowExclamation("无法连接到服务器，请确保网络连接正常！");
                Logger.WriteLine("无法连接到服务器，请确保网络连接正常！");
            }
            return successful;
        }
        /// <summary>
        /// 领取的储值卡、包装物和赠品都有序列号需要合并
        /// </summary>
        /// <param name="ds"></param>
        /// <param name="strDetailIDs"></param>
        private void SyncSerialNoData(DataSet ds,string strDetailIDs)
        {
            // Runs only when stored-card numbers exist. For the detail IDs given, it replaces any
            // serial-number rows with one row per stored-card row, copying fchrSCNO into fchrSN.
            if (ds.Tables[ApplicationConstraints.SavingCardNOTableName] != null && ds.Tables[ApplicationConstraints.SavingCardNOTableName].Rows.Count > 0)
            {
                if (ds.Tables[ApplicationConstraints.SerialNoTableName] != null && ds.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count > 0)
                {
                    DataTable dt = ds.Tables[ApplicationConstraints.SerialNoTableName];
                    // Existing serial rows for these detail IDs are removed first, so calling this
                    // again does not duplicate them.
                    DataRow[] drRemove = dt.Select("Convert(fchrReceiptDetailID, 'System.String') IN (" + strDetailIDs + ")");
                    int iCount = 0;
                    iCount = drRemove.Length;
                    for (int iLoop = 0; iLoop < iCount; iLoop++)
                    {
                        drRemove[iLoop].Delete();
                    }
                    dt.AcceptChanges();
                }
                DataRow[] dr = ds.Tables[ApplicationConstraints.SavingCardNOTableName].Select("Convert(fchrReceiptDetailID, 'System.String') IN (" + strDetailIDs + ")");
                foreach (DataRow drTemp in dr)
                {
                    DataTable dtSerialdNo;
                    // If the serial table does not exist yet, it is created with Guid ID columns
                    // and a string serial column and added to the dataset. The first copied row
                    // creates it, and later rows reuse it.
                    if (ds.Tables[ApplicationConstraints.SerialNoTableName] == null)
                    {
                        dtSerialdNo = new DataTable(ApplicationConstraints.SerialNoTableName);
                        dtSerialdNo.Columns.Add(new DataColumn("fchrID", typeof(System.Guid)));
                        dtSerialdNo.Columns.Add(new DataColumn("fchrReceiptID", typeof(System.Guid)));
                        dtSerialdNo.Columns.Add(new DataColumn("fchrReceiptDetailID", typeof(System.Guid)));
                        dtSerialdNo.Columns.Add(new DataColumn("fchrSN", typeof(string)));
                        ds.Tables.Add(dtSerialdNo);
                    }
                    else
                    {
                        dtSerialdNo = ds.Tables[ApplicationConstraints.SerialNoTableName];
                    }
                    DataRow newRow = dtSerialdNo.NewRow();
                    newRow["fchrID"] = drTemp["fchrID"];
                    newRow["fchrReceiptID"] = drTemp["fchrReceiptID"];
                    newRow["fchrReceiptDetailID"] = drTemp["fchrReceiptDetailID"];
                    newRow["fchrSN"] = drTemp["fchrSCNO"];
                    dtSerialdNo.Rows.Add(newRow);
                }
                // Commits every table in the dataset, so both the removed rows and the copied rows
                // end up in the Unchanged state.
                ds.AcceptChanges();
            }
        }
        /// <summary>
        /// 保存单据时更新赠品和充值卡领取记录
        /// </summary>
        /// <param name="ds"></param>
        /// <param name="strRetailVouchID"></param>
        private void UpdatePremiumsData(DataSet ds, string strRetailVouchID)
        {
            // Stamps the given receipt ID onto every stored-card number row and every gift-token
            // number row. The serial-number table is not touched. AcceptChanges then leaves these
            // rows as Unchanged.
            if (ds != null && ds.Tables.Contains(ApplicationConstraints.SavingCardNOTableName))
            {
                DataTable dtSavingCardNO = ds.Tables[ApplicationConstraints.SavingCardNOTableName];
                if (dtSavingCardNO != null && dtSavingCardNO.Rows.Count > 0)
                {
                    foreach (DataRow dr in dtSavingCardNO.Rows)
                    {
                        dr["fchrReceiptID"] = strRetailVouchID;
                    }
                    dtSavingCardNO.AcceptChanges();
                }
            }
            if (ds != null && ds.Tables.Contains(ApplicationConstraints.UnSerialGiftToKenNoTableName))
            {
                DataTable dtUnSerialGiftTokenNo = ds.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName];
                if (dtUnSerialGiftTokenNo != null && dtUnSerialGiftTokenNo.Rows.Count > 0)
                {
                    foreach (DataRow dr in dtUnSerialGiftTokenNo.Rows)
                    {
                        dr["fchrReceiptID"] = strRetailVouchID;
                    }
                    dtUnSerialGiftTokenNo.AcceptChanges();
                }
            }
        }
        /// <summary>
        /// 保存时不能更新
        /// </summary>
        /// <param name="dtDetail"></param>
        private void UpdateMoneyColums(DataTable dtDetail)
        {
            // Turns each detail row into a zero-money line whose full value is recorded as a
            // discount. For example, a quote price of 25 and a quantity of 2 give a discount of
            // 50, a money value of 0 and a discount rate of 0.
            foreach (DataRow dr in dtDetail.Rows)
            {
                dr["flotMoney"] = 0;
                dr["flotDiscount"] = Tools.GetDblColumnValue(dr["flotQuotePrice"]) * Tools.GetDblColumnValue(dr["flotQuantity"]);
                dr["flotDiscountRate"] = 0;
            }
        }  
        /// <summary>
        /// 清除领取赠品
        /// </summary>
        public void ClearPremiumsData(object sender, ExternalMethodCallArgs args)
        {
            // Empties the three number tables of the grid's dataset but keeps the tables
            // themselves, and leaves the form open, unlike SavePremiumsData.
            Control oControl = sender as Control;
            if (oControl == null)
            {
                return;
            }
            Form frm = oControl.FindForm();
            ExUltraGrid exGrid = HandleEventHelper.FindControl("NAME382", frm) as ExUltraGrid;
            HandleEvent.FilterEmptyRows(exGrid);
            DataSet _premiumsSerialDs = (DataSet)exGrid.DataSource;
            if (_premiumsSerialDs.Tables[ApplicationConstraints.SavingCardNOTableName] != null)
            {
                DataTable dt = _premiumsSerialDs.Tables[ApplicationConstraints.SavingCardNOTableName];
                dt.Clear();
            }
            if (_premiumsSerialDs.Tables[ApplicationConstraints.SerialNoTableName] != null)
            {
                DataTable dt = _premiumsSerialDs.Tables[ApplicationConstraints.SerialNoTableName];
                dt.Clear();
            }
            if (_premiumsSerialDs.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName] != null)
            {
                DataTable dt = _premiumsSerialDs.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName];
                dt.Clear();
            }
        }


        /// <summary>
        /// Full reset, including the card number and member text. The labels, comment, employee,
        /// sell checkbox, isRead, the field refPos and formLargess are reset only in
        /// single-recharge mode, and only that mode moves focus back to the card box.
        /// </summary>
        private void ClearValue()
        {
            this.txt_cardcode.TextBox.Text = "";
            this.txtVip.TextBox.Text = "";
            this.lastvipConsumerID = "";
            this.txtRechargeAmount.ControlValue = DefaultValue;
            this.txtBalance.ControlValue = this.DefaultValue;
            this.txtSettlementAmount.ControlValue = DefaultValue;
            this.txtGivePoint.ControlValue = DefaultValue;

            
            if (rechargeOperator == OperateType.SingleRecharge)
            {
                this.lblRechargeAmount.Text = DefaultValue;
                this.lblBeforBalanceMoney.Text=this.DefaultValue;
                this.lblBalanceSum.Text = this.DefaultValue;
                this.lab_cartnumber.Text = "";
                txt_cardcode.TextBox.Focus();
                this.txtComment.ControlValue = "";//备注
                refEmployee.Clear();

                this.chk_IsSell.Checked = false;
                this.chk_IsSell.Enabled = false;
                isRead = false;

                if (refPos != null && refPos.Visible)
                {
                    refPos.Clear();
                }

                formLargess = null;
            }
        }
        /// <summary>
        /// Partial reset used before validating a card. It keeps the typed card number, the member
        /// fields, isRead and formLargess, and does not move focus.
        /// </summary>
        private void ClearValue1()
        {
            this.txtRechargeAmount.ControlValue = DefaultValue;
            this.txtBalance.ControlValue = this.DefaultValue;
            this.txtSettlementAmount.ControlValue = DefaultValue;
            this.txtGivePoint.ControlValue = DefaultValue; 

            if (rechargeOperator == OperateType.SingleRecharge)
            {
                this.lblRechargeAmount.Text = DefaultValue;
                this.lblBeforBalanceMoney.Text =this.DefaultValue;
                this.lblBalanceSum.Text = this.DefaultValue;
                this.lab_cartnumber.Text = "";
                this.txtComment.ControlValue = "";//备注
                refEmployee.Clear();

                this.chk_IsSell.Checked = false;
                this.chk_IsSell.Enabled = false;

                if (refPos != null && refPos.Visible)
                {
                    refPos.Clear();
                }               
            }
        }
        
        /// <summary>
        /// Fills the balance labels and the sell checkbox from a successful card validation. Any
        /// exception, such as a non-numeric FloadAmount reaching Convert.ToDecimal, is swallowed,
        /// and the form is left partly filled.
        /// </summary>
        private void BeforSetValue(ReturnCardInfo returninfo)
        {
            try
            {
               lblRechargeAmount.Text = dcmRechargeAmountTotal.ToString(SysPara.FormatMoney());

               dcmRechargeDisAmountTotal = Convert.ToDecimal(returninfo.FloatDisAmount);
               fchrItemID = returninfo.FchrItemID;

                fbitSerialNo = returninfo.FbitSerialNo;

                decimal floadAmount = Convert.ToDecimal(returninfo.FloadAmount);

                //卡的销售状态
                bCardSaleStatus = returninfo.FbitSaled;
                // Selling is allowed only for a card that is not yet sold and has a zero balance;
                // for example, FbitSaled false with FloadAmount "0" enables the checkbox.
                if (!bCardSaleStatus && floadAmount == 0)//未设置结余时可以卖出
                {
                    this.chk_IsSell.Enabled = true;                    
                }
                else//已经卖出并且设置结余时不可以进行卖出操作
                {
                    this.chk_IsSell.Checked = false;
                    this.chk_IsSell.Enabled = false;
                    
                    

                }
                if (isRead)
                {
                    // When isRead is set, cardMoney is shown formatted as money only if it is not
                    // negative and the AllowUseStoredCardOffLine parameter is on. Otherwise the
                    // server balance text is shown as it is.
                    if (cardMoney < 0 || !SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                    {
                        this.txtBalance.TextBox.Text = returninfo.FloadAmount;
                        this.lab_cartnumber.Text = cardcode;
                        this.lblBeforBalanceMoney.Text = returninfo.FloadAmount;
                        this.lblBalanceSum.Text = returninfo.FloadAmount;
                    }
                    else
                    {
                        string strCardMoney = cardMoney.ToString(SysPara.FormatMoney());
                        this.txtBalance.TextBox.Text = strCardMoney;
                        this.lab_cartnumber.Text = cardcode;
                        this.lblBeforBalanceMoney.Text = strCardMoney;
                        this.lblBalanceSum.Text = strCardMoney;
                    }
                }
                else
                {
                    this.txtBalance.TextBox.Text = returninfo.FloadAmount;
                    this.lab_cartnumber.Text = cardcode;
                    this.lblBeforBalanceMoney.Text=returninfo.FloadAmount;
                    this.lblBalanceSum.Text = returninfo.FloadAmount;
                }

            }
            catch 
            {  
            }

        }    
        private void btnClose_Click_1(object sender, EventArgs e)
        {
            Close();
            // Close is called first and base.Dispose afterwards.
            base.Dispose();
        }
        /// <summary>
        /// 验证储值卡
        /// </summary>
        private void CardTextLeaveMethod()
        {
            // Validates the typed card. If the card is valid and stored cards also act as member
            // cards, it looks up or clears the bound member, and then moves focus to the next
            // field to fill.
            bool CardBindVip = false;
            if (CardLeaveMothod(ref CardBindVip))
            {
                if (SysPara.GetBoolean("StoredCardAsVIPCard"))
                {
                    // If the card is bound to a member, the lookup matches any member whose
                    // fchrVipCards value contains the typed number as a substring. Single quotes
                    // in the number are doubled before building the query.
                    if(CardBindVip)
                    {
                        //根据卡类别查询绑定该卡的会员信息
						DataTable dtResult = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, 
							"SELECT dbo.VipConsumer.fchrvipconsumerid,dbo.VipConsumer.fchrVIPCardClassID,dbo.VIPCardClass.fchrAddPointRuleID,dbo.VipConsumer.fnarconsumername,dbo.VipConsumer.fnarmobilephone,dbo.VipConsumer.fchrVipCards,dbo.VipConsumer.fchrOpenID,  dbo.VipConsumer.fbitNoUsed,dbo.VipConsumer.fdtmEnd,dbo.VipConsumer.fdtmStop,dbo.VipConsumer.fchrOpenID,CAST(dbo.VipConsumer.fintWechatID AS NVARCHAR(100)) AS fintWechatID  FROM dbo.VipConsumer WITH(NOLOCK) ,dbo.VIPCardClass WITH(NOLOCK) WHERE dbo.VipConsumer.fchrVIPCardClassID = dbo.VIPCardClass.fchrVIPCardClassID  AND dbo.VipConsumer.fchrVipCards LIKE '%" + txt_cardcode.TextBox.Text.Trim().Replace("'", "''") + "%'");
                        BindVipResult(null, this.txtVip, dtResult, "",this.txt_cardcode.TextBox.Text.Trim());
                    }
                    else
                    {
                        //清空
                        vipName = "";
                        vipConsumerID = "";
                        vipMobilephone = "";
                        txtVip.ControlValue = "";
                        txtVip.TextBox.Text = "";
                    }
                }
                // When the recharge amount can be edited, an empty member field takes focus first;
                // otherwise focus goes to the settlement amount.
                if (this.txtRechargeAmount.Enabled == true)
                {
                    if (txtVip.ControlValue == "")
                    {
                        txtVip.TextBox.Focus();
                        return;
                    }
                    txtRechargeAmount.TextBox.Focus();
                }
                else
                {
                    txtSettlementAmount.TextBox.Focus();                    
                }
            }
            else
            {
                // On failure the whole form is reset and the card box takes focus again.
                ClearValue();
                txt_cardcode.TextBox.Focus();
            }
            
        }
        
        /// <summary>
        /// 载入场地的品名
        /// </summary>
        private void LoadPos()
        {
            // Does nothing unless the IsPosManage parameter is on. It asks the two database
            // functions for the location ID and name of fchrItemID, where null becomes an empty
            // string, and loads the first returned row into the field refPos.
            if(!Tools.GetBoolSysPara("IsPosManage"))
            {
                return;
            }
            string Sqlstr = "";
            Sqlstr = string.Format(" SELECT dbo.f_GetOutPosID('{0}') AS PosID,dbo.f_GetOutPosName('{0}') AS PosName", (fchrItemID ?? string.Empty).Replace("'", "''"));
            IDataReader dr = SqlAccess.ExecuteReader(SysPara.ConnectionString, System.Data.CommandType.Text, Sqlstr);

            //查找是否只有一个场地
            if (dr != null && dr.Read())
            {
                strPosName = Tools.GetStringColumnValue(dr["PosName"]);
                strPosID = Tools.GetStringColumnValue(dr["PosID"]);
                this.refPos.ControlValue = strPosName;
                refPos.RefID = strPosID;
                refPos.RefName = strPosName;
                dr.Close();
                dr = null;
            }
        }

        /// <summary>
        /// Returns the shared field isok as its result. An empty card number fails only in
        /// single-recharge mode and passes in other modes. Otherwise the card is checked on the
        /// server with the strSCID value, and any non-empty message counts as a failure.
        /// </summary>
        private bool CardLeaveMothod(ref bool CardBandVip)
        {
                //卡号输入为空直接返回
                //跟踪
                UFIDA.Retail.Utility.Tracer.WriteLine("卡号验证，卡号："+this.txt_cardcode.TextBox.Text.Trim());
                // The partial reset runs before the card text is read, so results from the
                // previous card are cleared while the typed number stays.
                ClearValue1();
                cardcode = this.txt_cardcode.TextBox.Text.Trim();
                isok = false;
                if (string.IsNullOrEmpty(cardcode))
                {
                    if (rechargeOperator == OperateType.SingleRecharge)
                    {
                        return isok;
                    }
                    return true;
                }
                string messageString = "";
                UFIDA.Retail.Utility.Tracer.WriteLine("卡号验证，开始：" + cardcode);
                // CardValidate reports failure through messageString rather than a return value,
                // so returninfo is used only when the message is empty.
                ReturnCardInfo returninfo = InTerfaceCartSavingOperater.CardValidate(cardcode, ref messageString, strSCID);
                UFIDA.Retail.Utility.Tracer.WriteLine("卡号验证，结束：" + cardcode);
                if (messageString != "")
                {
                    RetailMessageBox.ShowExclamation(messageString);                   
                }
                else
                {
                    isok = true;
                    BeforSetValue(returninfo);
                    CardBandVip = returninfo.FbitBandVip;                    
                }
                
            return isok;
        }       

        private void tex_balanceValue_Leave(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// In single-recharge mode, leaving the employee field moves focus to the OK button.
        /// </summary>
        private void Ctrl_Employee_TextLeave(object sender, gerenalEventAgrs e)
        {
            if (rechargeOperator == OperateType.SingleRecharge)
            {
                btnOK.Focus();
            } 
        }
    }
}
