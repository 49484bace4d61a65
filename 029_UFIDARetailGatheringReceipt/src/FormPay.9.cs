/*
 * Finishes the payment form's work on a retail receipt. It writes gift-token serial states or
 * exchange-number states to online services when a payment is saved or cancelled, and validates a
 * settlement before saving: change limit, totals, stock, refund amounts against the original
 * receipt and, for credit sales, customer and store credit. It also reads the receipt's payment
 * state from the database, loads plugin settlement handlers by reflection and caches them, and
 * routes keyboard shortcuts to grid, buttons or XML-configured function keys. Shared state ties
 * these together: the grid table's ExtendedProperties carry "GiftTokenCodeData" and
 * "GatheringVouchChangeNo", and iOffLine set by a failed gift-token write is checked by the
 * exchange-number write. m_sReceiptType, PayString, PresellBillState and TotalOweMoney choose the
 * branches.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Report;
using UFIDA.Retail.Utility;


namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 这个对象是结算单的界面窗口，负责输入结算单信息和调用结算相应的子窗口
    /// </summary>
    public partial class FormPay : UFormBaseNew ,ICheckableForm
    {
        /// <summary>
        /// 保存序列号
        /// </summary>
        /// <param name="dtSN">序列号数据</param>
        /// <returns></returns>
        public bool SaveSerialNo(DataTable dtSN)
        {
            // Two exclusive branches follow: gift-token data is written only when no
            // exchange-number table is attached, and the exchange-number branch below handles the
            // other case. If this branch is entered but dtSN is null or empty, the second
            // condition cannot hold, so the method ends at the final return true without writing
            // anything.
            if(this.myGridView != null 
                && myGridView.DataSource != null 
                && (myGridView.DataSource as DataTable).ExtendedProperties.ContainsKey("GiftTokenCodeData")
                && !(myGridView.DataSource as DataTable).ExtendedProperties.ContainsKey("GatheringVouchChangeNo")) //卡券和换领不同时存在
            {
                // This table travels to the service unchanged as SNData, next to the status table
                // built from dtSN.
                DataTable dataTable =
                    (myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] as DataTable;
                if (dtSN != null && dtSN.Rows.Count > 0)
                {
                    //进销分离修改
                    DataTable SNData = dataTable;
                    //进销分离修改
                    SNOperationType snOperationType = (TotalOweMoney < 0 || m_sReceiptType == "退货单") ? SNOperationType.TH : SNOperationType.XS;

                    // The status table holds every value as a string, one row per dtSN row, in the
                    // column names the serial service reads.
                    DataTable dtSNStatus = new DataTable();
                    dtSNStatus.Columns.Add("fchrItemID", typeof(string));
                    dtSNStatus.Columns.Add("fchrSN", typeof(string));
                    dtSNStatus.Columns.Add("flotRate", typeof(string));
                    dtSNStatus.Columns.Add("flotDiscount", typeof(string));
                    dtSNStatus.Columns.Add("flotRealAmount", typeof(string));
                    dtSNStatus.Columns.Add("fbitSN", typeof(string));
                    dtSNStatus.Columns.Add("fbitElecGift", typeof(string));
                    dtSNStatus.Columns.Add("fchrReceiptDetailID", typeof(string));

                    foreach (DataRow dr in dtSN.Rows)
                    {
                        // Reading a column that dtSN lacks throws an ArgumentException here, so
                        // dtSN must carry fchrItemID, fchrGiftTokenCode, flotUseDisAmount,
                        // flotUseAmount, fbitSN, fbitElecGift and fchrGatheringVouchDetailID.
                        DataRow drStatus = dtSNStatus.NewRow();
                        drStatus["fchrItemID"] = dr["fchrItemID"].ToString(); ;
                        // The token code becomes the serial number, and the rate column is always
                        // zero on save.
                        drStatus["fchrSN"] = dr["fchrGiftTokenCode"].ToString(); 
                        drStatus["flotRate"] =  0;

                        //此前lotUseDisAmount的值存储的是(原价-现价)*数量，会导致小票明细金额不正确。故修改为存储单价差价
                        drStatus["flotDiscount"] = dr["flotUseDisAmount"].ToString(); ;
                        drStatus["flotRealAmount"] = dr["flotUseAmount"].ToString();

                        drStatus["fbitSN"] = dr["fbitSN"].ToString();
                        drStatus["fbitElecGift"] = dr["fbitElecGift"].ToString();
                        // The receipt detail ID links each written token back to its payment line;
                        // the cancel path sends a rounding option in this place instead.
                        drStatus["fchrReceiptDetailID"] = dr["fchrGatheringVouchDetailID"];
                        dtSNStatus.Rows.Add(drStatus);
                    }
                    // Marks every added row Unchanged before the table is handed to the service.
                    dtSNStatus.AcceptChanges();

                    if (dtSNStatus.Rows.Count == 0)
                    {
                        return true;
                    }
                    string errMessageSN = string.Empty;

                    //卡券回写
                    bool result = SNOnlineOperator.SetSNStatus(snOperationType,
                        Tools.GetStringSysPara("AccountId"), Tools.GetStringSysPara("StoreId"),
                        VipConsumerID,receipDate, dtSNStatus, ref errMessageSN, SNData);
                    // A disconnect is tolerated only when the GiftTokenOffLine parameter is on:
                    // iOffLine becomes 1 and the save still succeeds. Any other error message is
                    // shown and the save is refused.
                    if (!result)
                    {
                        if (errMessageSN == WSOnlineAgent.DisConnectMsg && Tools.GetBoolSysPara("GiftTokenOffLine"))
                        {
                            iOffLine = 1;
                        }
                        else
                        {
                            RetailMessageBox.ShowExclamation(errMessageSN);
                            return false;
                        }
                    }

                    return true;

                }
            }

            // Exchange numbers are written only when the grid table carries a non-empty
            // "GatheringVouchChangeNo" table.
            if (myGridView != null
                && myGridView.DataSource != null
                && (myGridView.DataSource as DataTable).ExtendedProperties.ContainsKey("GatheringVouchChangeNo")) //卡券和换领不同时存在
            {
                DataTable dataTable = (myGridView.DataSource as DataTable).ExtendedProperties["GatheringVouchChangeNo"] as DataTable;
                if (dataTable != null && dataTable.Rows.Count > 0)
                {
                    // After an earlier offline gift-token write, this write needs a live
                    // connection; once the connection is back, the offline flag is cleared before
                    // writing.
                    if (iOffLine == 1)
                    {
                        if (!BusinessHelper.IsConnecttion())
                        {
                            RetailMessageBox.ShowExclamation(WSOnlineAgent.DisConnectMsg);
                            return false;
                        }
                        else
                        {
                            iOffLine = 0;
                        }

                    }
                   
                    string errMessageSN = string.Empty;

                    // Returns write LQTH, sales write LQXS. A failure with an empty message counts
                    // as success in both cases.
                    if (m_sReceiptType == "退货单")
                    {
                        //卡号回写
                        bool result = ChangeNoOnlineOperator.OnlineSetChangeNo(ChangeNoOperationType.LQTH, dataTable, ref errMessageSN);
                        if (!result&&!string.IsNullOrEmpty(errMessageSN))
                        {
                            // On a disconnect during a return, the flag is set offline again and
                            // the save is refused, unlike the gift-token path, which carries on
                            // offline.
                            if (errMessageSN== WSOnlineAgent.DisConnectMsg)
                            {
                                iOffLine = 1;
                                RetailMessageBox.ShowExclamation(WSOnlineAgent.DisConnectMsg);
                                return false;
                            }
                            else
                            {
                                RetailMessageBox.ShowExclamation(errMessageSN);
                                return false;
                            }
                        }
                    }
                    else
                    {
                        //卡号回写
                        bool result = ChangeNoOnlineOperator.OnlineSetChangeNo(ChangeNoOperationType.LQXS, dataTable, ref errMessageSN);
                        if (!result && !string.IsNullOrEmpty(errMessageSN))
                        {
                            RetailMessageBox.ShowExclamation(errMessageSN);
                            return false;
                        }

                        // The sale path returns here; the return path reaches the final return
                        // true.
                        return true;
                    }
                  
                }

            }
           

            return true;
        }

        protected virtual void myGridView_DataBindingComplete(object sender, DataGridViewBindingCompleteEventArgs e)
        {
            // Once the grid is bound, the customer display shows the payment screen for a retail
            // receipt ("零售单") and the quick-refund screen for any other type.
            if(m_sReceiptType == "零售单")
                ShowDisplay(UNPosElementTypeEnum.Payment);
            else
            ShowDisplay(UNPosElementTypeEnum.QuickRefund);
        }

        /// <summary>
        /// 取消序列号数据
        /// </summary>
        /// <param name="dtSN"></param>
        /// <returns></returns>
        public bool CancelSerialNo(DataTable dtSN)
        {
            // Undoes SaveSerialNo with the opposite operation types. This branch does not test for
            // an exchange-number table, so when both tables exist and dtSN has rows, it returns
            // before the exchange-number branch runs.
            if (this.myGridView != null && myGridView.DataSource != null && (myGridView.DataSource as DataTable).ExtendedProperties.ContainsKey("GiftTokenCodeData"))
            {
                DataTable dataTable =
                    (myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] as DataTable;
                if (dtSN != null && dtSN.Rows.Count > 0)
                {
                    //进销分离修改
                    DataTable SNData = dataTable;
                    //进销分离修改
                    SNOperationType snOperationType = (TotalOweMoney < 0 || m_sReceiptType == "退货单") ? SNOperationType.XS : SNOperationType.TH;
                    DataTable dtSNStatus = new DataTable();
                    dtSNStatus.Columns.Add("fchrItemID", typeof(string));
                    dtSNStatus.Columns.Add("fchrSN", typeof(string));
                    dtSNStatus.Columns.Add("flotRate", typeof(string));
                    dtSNStatus.Columns.Add("flotDiscount", typeof(string));
                    dtSNStatus.Columns.Add("flotRealAmount", typeof(string));
                    dtSNStatus.Columns.Add("fbitSN", typeof(string));
                    dtSNStatus.Columns.Add("fbitElecGift", typeof(string));
                    // The cancel table carries an integer rounding column taken from
                    // RoundingOptions and no receipt detail ID.
                    dtSNStatus.Columns.Add("rounding", typeof(int));

                    foreach (DataRow dr in dtSN.Rows)
                    {
                        DataRow drStatus = dtSNStatus.NewRow();
                        drStatus["fchrItemID"] = dr["fchrItemID"].ToString(); ;
                        drStatus["fchrSN"] = dr["fchrGiftTokenCode"].ToString();
                        drStatus["flotRate"] = 0;
                        drStatus["flotDiscount"] = dr["flotUseDisAmount"].ToString();
                        drStatus["flotRealAmount"] = dr["flotUseAmount"].ToString();
                        drStatus["fbitSN"] = dr["fbitSN"].ToString();
                        drStatus["fbitElecGift"] = dr["fbitElecGift"].ToString();
                        drStatus["rounding"] = Tools.GetIntColumnValue(dr["RoundingOptions"]);
                        dtSNStatus.Rows.Add(drStatus);
                    }
                    dtSNStatus.AcceptChanges();

                    if (dtSNStatus.Rows.Count == 0)
                    {
                        return true;
                    }
                    string errMessageSN = string.Empty;

                    //卡券回写
                    bool result = SNOnlineOperator.SetSNStatus(snOperationType,
                        Tools.GetStringSysPara("AccountId"), Tools.GetStringSysPara("StoreId"),
                        VipConsumerID,receipDate, dtSNStatus, ref errMessageSN, SNData);
                    // Same offline rule as saving: a disconnect with GiftTokenOffLine on sets
                    // iOffLine and reports success, and other errors are shown and fail.
                    if (!result)
                    {
                        if (errMessageSN == WSOnlineAgent.DisConnectMsg && Tools.GetBoolSysPara("GiftTokenOffLine"))
                        {
                            iOffLine = 1;
                        }
                        else
                        {
                            RetailMessageBox.ShowExclamation(errMessageSN);
                            return false;
                        }

                    }

                    return true;

                }
            }

            // Exchange-number cancel also swaps the save types: returns send LQXS and sales send
            // LQTH. Unlike saving, it does not check iOffLine first.
            if (myGridView != null
                && myGridView.DataSource != null
                && (myGridView.DataSource as DataTable).ExtendedProperties.ContainsKey("GatheringVouchChangeNo")) //卡券和换领不同时存在
            {
                DataTable dataTable = (myGridView.DataSource as DataTable).ExtendedProperties["GatheringVouchChangeNo"] as DataTable;
                if (dataTable != null && dataTable.Rows.Count > 0)
                {
                    string errMessageSN = string.Empty;

                    if (m_sReceiptType == "退货单")
                    {
                        //卡号回写
                        bool result = ChangeNoOnlineOperator.OnlineSetChangeNo(ChangeNoOperationType.LQXS, dataTable, ref errMessageSN);
                        if (!result && !string.IsNullOrEmpty(errMessageSN))
                        {
                            RetailMessageBox.ShowExclamation(errMessageSN);
                            return false;
                        }
                    }
                    else
                    {
                        //卡号回写
                        bool result = ChangeNoOnlineOperator.OnlineSetChangeNo(ChangeNoOperationType.LQTH, dataTable, ref errMessageSN);
                        if (!result && !string.IsNullOrEmpty(errMessageSN))
                        {
                            RetailMessageBox.ShowExclamation(errMessageSN);
                            return false;
                        }
                        return true;
                    }

                }
            }


            return true;
        }

        /// <summary>
        /// Runs the checks for a normal payment in a fixed order, each failure returning false at
        /// once: current receipt present, change within MaxChangeMoney, CheckTotalMoney, stock and
        /// refund amounts against referBackTable.
        /// </summary>
        bool SaveEstimation()
        {
            String strErrMessage = "";
            bool bSuccess = false;
            //检查是否有当前单据，因为可能有未生效 的单据
            if (m_sRetailVouchID == string.Empty)
            {
                // isOpenForm is cleared while the warning shows and focus moves to the
                // receipt-number field, then set back to true.
                isOpenForm = false;
                RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0091);//"对不起，无当前有效单据，请点击【新单】开始正常的收银单据操作！"
                refRetailVouch.Focus();
                refRetailVouch.Select();
                isOpenForm = true;
                return bSuccess;
            }

            //检查找零金额是否正确
            double fMaxChangeMoney = SysPara.GetDouble("MaxChangeMoney");
            // The change amount is parsed from the label text. Example: MaxChangeMoney 100 and a
            // label of 150 fail with the formatted limit, unless PayString is "退", which skips the
            // check.
            double fChangeMoney = Tools.GetDblColumnValue(labEffectMoneyValue.Text.Trim());
            if (!PayString.Equals("退")
                && fChangeMoney > fMaxChangeMoney)
            {
                isOpenForm = false;
                myGridView.Select();
                myGridView.Focus();
                RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0188, fMaxChangeMoney.ToString(SysPara.FormatMoney())));
                isOpenForm = true;
                return bSuccess;
            }

            double fRealMoney = Tools.GetDblColumnValue(labRealMoneyValue.Text.Trim());

            // Any message for a total mismatch comes from CheckTotalMoney itself; here the method
            // only stops.
            if (CheckTotalMoney() == false)
            {
                return bSuccess;
            }
            // The customer display is refreshed once the totals pass, before the stock check.
            ShowDisplay(m_sReceiptType == "零售单" ? UNPosElementTypeEnum.Payment : UNPosElementTypeEnum.QuickRefund);
            //检查库存是否够用
            if (!PayString.Equals("退") 
                && PresellBillState != (int)PresellBillStateEnum.RealOrder 
                && PresellBillState != (int)PresellBillStateEnum.RealReal 
                && PresellBillState != (int)PresellBillStateEnum.RealOweReal 
                && PresellBillState != (int)PresellBillStateEnum.RealOver)
            {
                // Stock is checked only when paying out is not a refund and the presell state is
                // none of RealOrder, RealReal, RealOweReal and RealOver, which appear to be orders
                // whose goods are already accounted for.
                if
                    (!CheckItemStocks(m_sRetailVouchID, ref strErrMessage))
                {
                    return bSuccess;
                }
            }

            // referBackTable is not null on a return against an original receipt. Every payment
            // line must then match that receipt's amount for the same channel, by absolute value
            // so that refund signs do not matter.
            if (referBackTable!=null)
            {
                DataTable grid = this.myGridView.DataSource as DataTable;
                DataRow[] drs;
                double moneyCur, moneyRef;
                // Each flag column marks a payment channel. A grid row flagged for one is compared
                // with the first original row carrying the same flag.
                String[] settleTypeCols = new string[] { "fbitWXPay",
                                                         "fbitPaypal",
                                                         "fbitAllinPayBank",
                                                         "fbitAllinPayWT"
                };
                for (int i = 0; i < grid.Rows.Count; i++)
                {
                    for (int j = 0; j < settleTypeCols.Length; j++)
                    {
                        if (Tools.GetBoolColumnValue(grid.Rows[i][settleTypeCols[j]]))
                        {
                            drs = referBackTable.Select(settleTypeCols[j] + "=1");
                            moneyCur = Math.Abs(Tools.GetDblColumnValue(grid.Rows[i]["flotMoney"]));
                            // With no original row for the channel, the current amount is used as
                            // the reference, so the check passes. Example: current WeChat line -50
                            // against original 60 compares 50 with 60 and fails with "应为60元".
                            moneyRef = drs.Length > 0 ? Math.Abs(Tools.GetDblColumnValue(drs[0]["flotMoney"])) : moneyCur;
                            if (drs != null && moneyRef != moneyCur)
                            {
                                RetailMessageBox.ShowExclamation(String.Format("【{0}】的金额与原零售单不一致，应为{1}元！",
                                    Tools.GetStringColumnValue(grid.Rows[i]["fchrSettleName"]), moneyRef));
                                return bSuccess ;
                            }
                        }
                    }
                    // Payment types numbered above T_Bill are matched by fintPayType instead of by
                    // flag, with the same rule for absolute amounts and a missing original row.
                    if (Tools.GetIntColumnValue(grid.Rows[i]["fintPayType"]) > (int)SettleTypeEnum.T_Bill)
                    {
                        drs = referBackTable.Select("fintPayType="+ Tools.GetIntColumnValue(grid.Rows[i]["fintPayType"]));
                        moneyCur = Math.Abs(Tools.GetDblColumnValue(grid.Rows[i]["flotMoney"]));
                        moneyRef = drs.Length > 0 ? Math.Abs(Tools.GetDblColumnValue(drs[0]["flotMoney"])) : moneyCur;

                        if (drs != null && moneyRef != moneyCur)
                        {
                            RetailMessageBox.ShowExclamation(String.Format("【{0}】的金额与原零售单不一致，应为{1}元！",
                                Tools.GetStringColumnValue(grid.Rows[i]["fchrSettleName"]), moneyRef));
                            return bSuccess;
                        }
                    }
                }
            }

            bSuccess = true;
            return bSuccess;
        }
        /// <summary>
        /// 销售订单保存结算
        /// </summary>
        /// <returns></returns>
        bool SaveEstimationOweSale()
        {
            // Same order as SaveEstimation for credit and order sales. It adds a non-negative paid
            // amount for fully realised orders, uses CheckTotalMoneyOweSale, and adds a
            // credit-limit check.
            String strErrMessage = "";
            bool bSuccess = false;
            //检查是否有当前单据，因为可能有未生效 的单据
            if (m_sRetailVouchID == string.Empty)
            {
                isOpenForm = false;
                RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0091);//"对不起，无当前有效单据，请点击【新单】开始正常的收银单据操作！"
                refRetailVouch.Focus();
                refRetailVouch.Select();
                isOpenForm = true;
                return bSuccess;
            }

            //检查找零金额是否正确
            double fMaxChangeMoney = SysPara.GetDouble("MaxChangeMoney");
            double fChangeMoney = Tools.GetDblColumnValue(labEffectMoneyValue.Text.Trim());
            if (!PayString.Equals("退")
                &&fChangeMoney > fMaxChangeMoney)
            {
                isOpenForm = false;
                myGridView.Select();
                myGridView.Focus();
                RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0188, fMaxChangeMoney.ToString(SysPara.FormatMoney())));
                isOpenForm = true;
                return bSuccess;
            }

            double fRealMoney = Tools.GetDblColumnValue(labRealMoneyValue.Text.Trim());
            // For RealReal and RealOweReal states the received amount must not be negative; for
            // example a label of -10 is refused with a warning.
            if (PresellBillState == (int)PresellBillStateEnum.RealReal || PresellBillState == (int)PresellBillStateEnum.RealOweReal)
            {
                if (fRealMoney < 0)
                {
                    isOpenForm = false;
                    myGridView.Select();
                    myGridView.Focus();
                    RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0127);
                    isOpenForm = true;
                    return bSuccess;
                }
            }

            if (CheckTotalMoneyOweSale() == false)
            {
                return bSuccess;
            }
            ShowDisplay(m_sReceiptType == "零售单" ? UNPosElementTypeEnum.Payment : UNPosElementTypeEnum.QuickRefund);
            //检查库存是否够用
            if (!PayString.Equals("退")
                &&PresellBillState != (int)PresellBillStateEnum.RealOrder 
                && PresellBillState != (int)PresellBillStateEnum.RealReal 
                && PresellBillState != (int)PresellBillStateEnum.RealOweReal 
                && PresellBillState != (int)PresellBillStateEnum.RealOver)
            {
                if
                    (!CheckItemStocks(m_sRetailVouchID, ref strErrMessage))
                {
                    return bSuccess;
                }
            }

            // Credit is checked only when the back system is not "NC5X", the credit-sale and
            // credit-management parameters are on, and the presell state is below IsOrderDeposit.
            if (Tools.GetStringSysPara("BackSystem") != "NC5X" && Tools.GetBoolSysPara("IsOweSale") && Tools.GetBoolSysPara("IsCreditManage") && PresellBillState < (int)PresellBillStateEnum.IsOrderDeposit)
            {
                // Either a controlled customer or a configured store credit value triggers the
                // check; with neither, the method falls through to success.
                if (oweCustomer.IsControl || !string.IsNullOrEmpty(Tools.GetStringSysPara("StoreCreditValue")))
                {
                    // Credit figures come from the back system, so an offline back system refuses
                    // the sale.
                    if (!BusinessHelper.IsBackSystemOnLine())
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0094);
                        bSuccess = false;
                        return bSuccess;
                    }
                    else
                    {
                        #region 检查客户信用额度
                        DataTable dt = BusinessHelper.GetCreditValue(oweCustomer);
                        // No credit row means no sale, and no message is shown here.
                        if (dt == null || dt.Rows.Count == 0)
                        {
                            bSuccess = false;
                            return bSuccess;
                        }
                        else
                        {
                            bSuccess = true;
                            decimal dValue;
                            if (oweCustomer.IsControl)
                            {
                                // Remaining customer credit = CustomerValue - TotalOweMoney +
                                // fRealMoney. Example: 1000 - 1200 + 100 = -100, which is below
                                // zero, so the message shows -100 and the sale fails. This applies
                                // only when collecting ("收") a positive owed amount.
                                dValue = Convert.ToDecimal(Tools.GetDblColumnValue(dt.Rows[0]["CustomerValue"]));
                                if (PayString.Equals("收") && TotalOweMoney > 0 && PresellBillState < (int)PresellBillStateEnum.IsOrderDeposit)
                                {
                                    dValue = dValue - Convert.ToDecimal(TotalOweMoney) + Convert.ToDecimal(fRealMoney);
                                    if (dValue < 0)
                                    {
                                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0095, oweCustomer.OCTName, dValue.ToString(SysPara.FormatMoney())));
                                        bSuccess = false;
                                    }
                                }
                            }
                            if (!bSuccess)
                            {
                                return bSuccess;
                            }
                            if (!string.IsNullOrEmpty(Tools.GetStringSysPara("StoreCreditValue")))
                            {
                                // The store limit uses the same formula on DepValue and is checked
                                // after the customer limit passes.
                                dValue = Convert.ToDecimal(Tools.GetDblColumnValue(dt.Rows[0]["DepValue"]));
                                if (PayString.Equals("收") && TotalOweMoney > 0 && PresellBillState < (int)PresellBillStateEnum.IsOrderDeposit)
                                {
                                    dValue = dValue - Convert.ToDecimal(TotalOweMoney) + Convert.ToDecimal(fRealMoney);
                                    if (dValue < 0)
                                    {
                                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0096, dValue.ToString(SysPara.FormatMoney())));
                                        bSuccess = false;
                                    }
                                }
                            }
                            if (!bSuccess)
                            {
                                return bSuccess;
                            }
                        }
                    }
                    #endregion
                }
            }
            
            bSuccess = true;
            return bSuccess;
        }

        /// <summary>
        /// 校验零售单是否已结账
        /// </summary>
        /// <returns></returns>
        private bool CheckRetailVouch()
        {
            // A direct collection ("直接收款") has no retail receipt to check.
            if (m_sPayType == "直接收款")
            {
                return true;
            }

            bool bSuccess = true;
            int iPayment = 0;
            // The single parameter inside IN matches exactly one receipt ID, and a null ID is sent
            // as an empty string. A missing row leaves iPayment at 0, so the check passes.
            string strSQL = @"SELECT IsNull(ftinPayment,0) as ftinPayment FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID in (@RetailVouchID)";
            try
            {
                DataSet dsTemp = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSQL,
                    new SqlParameter("@RetailVouchID", (object)m_sRetailVouchID ?? string.Empty));
                if (dsTemp.Tables[0].Rows.Count > 0)
                {
                    iPayment = Tools.GetIntColumnValue(dsTemp.Tables[0].Rows[0]["ftinPayment"]);
                }
                // Payment state 2 marks the retail receipt as already settled, so the check fails.
                if (iPayment == 2)
                {
                    //零售小票已结账
                    bSuccess = false;
                }
            }
            catch (Exception error)
            {
                // Any database error is logged, shown to the user, and treated as a failed check.
                bSuccess = false;
                Logger.WriteLine(error.Message);
                RetailMessageBox.ShowWarning(error.Message);
            }
            return bSuccess;
        }

        protected virtual void FormPay_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Closing is cancelled after a successful payment unless bExitWindow has been set. The
            // 300 ms window animation runs either way.
            if (bExitWindow == false && isSuccess)
            {
                e.Cancel = true;
            }
            AnimateWindow(this.Handle, 300, 0x20000 | 0x10); //关闭
        }

        protected virtual void txtMemo_KeyDown(object sender, gerenalEventAgrs e)
        {
            // Enter in the memo field goes to the confirm button when nothing is owed, and
            // otherwise back to the payment grid.
            if ((e.SourceArgs as KeyEventArgs).KeyData == Keys.Enter)
            {
                if (TotalOweMoney == 0)
                {
                    btnConfirm.Focus();
                    return;
                }
                myGridView.Focus();
            }
        }

        #region CallSettlement
        /// <summary>
        /// 调用外挂
        /// </summary>
        /// <param name="strUserInterface"></param>
        private void CallUserInterface(string strUserInterface)
        {
            string strDllName = "";
            string strClassName = "";
            // The setting is "assembly,type", split at the first comma. For example
            // "PayExt,PayExt.Handler" gives the assembly "PayExt" and the type "PayExt.Handler".
            // Without a comma, a warning is shown and nothing runs.
            int iIndex = strUserInterface.IndexOf(",", 0);
            if (iIndex != -1)
            {
                strDllName = strUserInterface.Substring(0, iIndex);
                strClassName = strUserInterface.Substring(iIndex + 1);
            }
            else
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0097);
                return;
            }
            ICustomSettlementHandler IUserInterface = null;
            try
            {
                // A null handler is turned into an exception so that it reaches the same warning
                // as any load or run error.
                IUserInterface = GetHandler(strDllName, strClassName);
                if (IUserInterface == null)
                {
                    throw new Exception("创建外挂应用程序实例失败");
                }
                IUserInterface.Initialize(null, _parent);
                clsGatheringReceipt gather = new clsGatheringReceipt();
                // The plugin gets the receipt's detail dataset read through the SysConn
                // connection, plus the owed total as a decimal.
                DataSet ds = gather.GetRetailDetail(Tools.GetStringSysPara("SysConn"), m_sRetailVouchID);

                decimal changeMoney = IUserInterface.Execute(ds,(decimal)TotalOweMoney);

                // Only a positive amount from the plugin is written into the current grid cell. A
                // simulated Down key then leaves the cell, so the value is committed like a typed
                // one.
                if (changeMoney > 0)
                {
                    myGridView.CurrentCell.Value = changeMoney;
                    myGridView.Select();
                    SendKeys.Send("{DOWN}");
                }
            }
            catch (Exception error)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0098 + error.Message);
            }
            finally
            {
                // Release runs after every call, including failures, while the instance itself
                // stays in the cache for later calls.
                if (IUserInterface != null)
                {
                    IUserInterface.Release();
                }
            }
        }

        private ICustomSettlementHandler GetHandler(string sAssemblyPath, string sTypeName)
        {
            // The cache is created on first use and keyed by type name only, so a later call
            // naming another assembly with the same type name gets the cached instance.
            if (_hst_custom_settlement == null)
            {
                _hst_custom_settlement = new Hashtable();
            }
            if (_hst_custom_settlement.Contains(sTypeName) == false)
            {
                if (sAssemblyPath != null && sAssemblyPath.Length > 0)
                {
                    // The type is created with a case-insensitive name lookup and its public
                    // constructor with no arguments, then unwrapped from the returned handle.
                    _hst_custom_settlement.Add(sTypeName, System.Activator.CreateInstance(sAssemblyPath, sTypeName, true, BindingFlags.Default, null, null, CultureInfo.CurrentCulture, null).Unwrap());
                }
                else
                {
                    // Without an assembly name, only a type already cached can be returned.
                    return null;
                }
            }
            //因为_hst_custom_settlement里面的Value的类型是object
            return _hst_custom_settlement[sTypeName] as ICustomSettlementHandler;

        }
        #endregion

        //判是否特定功能键被点击
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // Keys.ToString lists the key code first and its modifiers after, such as "A, Control,
            // Alt". Every check below splits that text on commas.
            string keys = keyData.ToString();
            string strCode = "";
            // Ctrl+Alt with a one-letter key, such as "A, Control, Alt", is swallowed here and
            // nothing else runs.
            if ((keys.Contains("Alt") && keys.Contains("Control")) && keys.Split(",".ToCharArray()).Length > 2)
            {
                if (keys.Split(",".ToCharArray())[0].Length.Equals(1))
                {
                    strCode = keys.Split(",".ToCharArray())[0];
                    return true;
                }


            }

            // Ctrl with a one-character key, such as "A, Control", gives that character as the
            // code.
            if (keys.Contains("Control"))
            {
                if (keys.Split(",".ToCharArray())[0].Length.Equals(1)
                    && keys.Split(",".ToCharArray()).Length == 2)
                {
                    strCode = keys.Split(",".ToCharArray())[0];
                }
            }
            //Alt + 数字
            if (keys.Contains("Alt"))
            {
                // Alt with a one-character key is swallowed as well.
                if (keys.Split(",".ToCharArray())[0].Length.Equals(1)
                    && keys.Split(",".ToCharArray()).Length == 2)
                {
                    strCode = keys.Split(",".ToCharArray())[0];
                    return true;
                }

            }
            // A bare key whose name is two or three characters long, such as "F9", becomes the
            // code, which is later looked up in the XML function keys.
            if (keys.Split(",".ToCharArray())[0].Length.Equals(2)
                || keys.Split(",".ToCharArray())[0].Length.Equals(3))
            {
                if (keys.Split(",".ToCharArray()).Length == 1)
                {
                    strCode = keys;
                }
            }
            // With Ctrl and two or three parts, a function-key name of two or three characters
            // containing "F" is ignored. Any other first part becomes the code, so Ctrl+Enter
            // gives "Return".
            if (keys.Contains("Control"))
            {
                if (keys.Split(",".ToCharArray()).Length.Equals(2)
                    || keys.Split(",".ToCharArray()).Length.Equals(3))
                {
                    {
                        //F13-21格式数据不识别,不能被误认为Control处理
                        if (keys.Split(",".ToCharArray())[0].Length > 1//剔除F1-21的数据
                            && keys.Split(",".ToCharArray())[0].Length < 4
                            && keys.Split(",".ToCharArray())[0].Contains("F"))
                        {
                        }
                        else
                        {
                            strCode = keys.Split(",".ToCharArray())[0];
                        }
                    }
                }
            }


            //快捷键处理
            if (keys.Equals("Escape") || keys.Equals("Delete"))
            {
                strCode = keys;
            }
            // A single code character at or above 'A' without Alt fires the settle button whose
            // Tag matches it, ignoring case. Any open grid edit is ended first so the typed amount
            // is kept.
            if (!keys.Contains("Alt") && strCode.Length == 1 && (strCode[0] >= 65))
            {
                if ((myGridView.CurrentCell != null) && myGridView.CurrentCell.IsInEditMode)
                {
                    myGridView.EndEdit();
                }
                foreach (Control control in this.settleButtons.Values)
                {
                    UButton b = control as UButton;
                    if (b != null && b.Tag != null && b.Tag.ToString().ToLower() == strCode.ToLower())
                    {
                        this.btnSettle_Click(b, null);
                        return true;
                    }
                }
            }

            //处理金额的快捷键
            if (keys == "Oemplus" || keyData == (Keys.Oemplus | Keys.Shift))
            {
                if (myGridView.CurrentCell != null)
                {
                    foreach (Control control in this.settleButtons.Values)
                    {
                        UButton b = control as UButton;
                        if (b != null && b.Text.Contains(myGridView.CurrentCell.Value.ToString()))
                        {
                            btnSettle_Click(b, null);
                            return true;
                        }
                    }
                }
            }

            
            if (keys.Equals("Tab"))
            {
                // In an embedded form, Tab ends the edit after moving focus to confirm and then
                // continues to the switch below. In a top-level form, a pending isFillControl flag
                // swallows one Tab and is cleared.
                if (!TopLevel)
                {
                    if ((myGridView.CurrentCell != null) && myGridView.CurrentCell.IsInEditMode)
                    {
                        btnConfirm.Focus();
                        myGridView.EndEdit();
                    }
                }
                else
                {
                    if (isFillControl)
                    {
                        isFillControl = false;
                        return true;
                    }
                    if ((myGridView.CurrentCell != null) && myGridView.CurrentCell.IsInEditMode)
                    {
                        btnConfirm.Focus();
                        myGridView.EndEdit();
                        return true;
                    }
                }
            }
            if (keys == "Up")
            {
                // Up and Down move the selection one row and land on the row's amount column. At
                // the first or last row nothing moves, but the key is still consumed.
                if (myGridView.CurrentRow.Index >= 1)
                {
                    myGridView.Rows[(myGridView.CurrentRow.Index - 1)].Selected = true;
                    myGridView.CurrentCell = myGridView["flotMoney", (myGridView.CurrentRow.Index - 1)];
                }
                return true;
            }

            if (keys == "Down")
            {
                if (myGridView.Rows.Count > (myGridView.CurrentRow.Index + 1))
                {
                    myGridView.Rows[(myGridView.CurrentRow.Index + 1)].Selected = true;
                    myGridView.CurrentCell = myGridView["flotMoney", (myGridView.CurrentRow.Index + 1)];
                }
                return true;
            }
            switch (keyData)
            {
                case Keys.F2:

                    // Any open cell edit is committed, and DoEvents lets its events finish before
                    // confirm reads the grid.
                    if (myGridView.CurrentCell != null 
                        &&  myGridView.CurrentCell.IsInEditMode)
                    {
                        myGridView.EndEdit();
                        Application.DoEvents();
                    }
                    btnConfirm.PerformClick();

                    break;


                case Keys.F3:
                    {//提前结账功能
                        btnBank.PerformClick();
                        break;
                    }
                case Keys.F4:
                    txtMemo.Focus();
                    break;
                case Keys.F5:
                    {
                        // F5 toggles the e-invoice box only while it is visible.
                        if (chbxEInvoice.Visible == true)
                        {
                            chbxEInvoice.Checked = !chbxEInvoice.Checked;
                        }
                        break;
                    }
                case Keys.Left:
                case Keys.Up:
                    {
                        // Left returns focus from the confirm button to the grid. Elsewhere it
                        // keeps its normal behaviour.
                        if (btnConfirm.Focused)
                        {
                            myGridView.Focus();
                        }
                        else
                        {
                            return base.ProcessCmdKey(ref msg, keyData);
                        }
                        break;
                    }
                case Keys.Delete:
                    //增加是否有光标的处理
                    if (myGridView.CurrentCell != null)
                    {
                        if ((myGridView.CurrentCell != null) && myGridView.CurrentCell.IsInEditMode)
                        {
                            myGridView.EndEdit();
                            Application.DoEvents();
                        }
                        // Delete acts like clicking the delete column of the current row, through
                        // the same handler as a mouse click.
                        myGridView_CellContentClick(myGridView, new DataGridViewCellEventArgs(myGridView.Columns["colDelete"].Index, myGridView.CurrentCell.RowIndex));
                    }
                    break;
                case Keys.Next:
                    // Page Down and Page Up find the paging button by its localized caption. The
                    // inner break only ends the loop over controls.
                    foreach (Control ctrl in SettleLayoutPanel.Controls)
                    {
                        if (ctrl is UButton)
                        {
                            if (ctrl.Text == UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0227)//"下翻键"
                            {
                                btnNext_Click(ctrl, null);
                                break;
                            }
                        }
                    }
                    break;
                case Keys.Prior:
                    foreach (Control  ctrl in SettleLayoutPanel.Controls)
                    {
                        if (ctrl is UButton)
                        {
                            if (ctrl.Text == UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0226)//"上翻键"
                            {
                                btn_PreClick(ctrl, null);
                                break;
                            }
                        }
                    }
                    break;
                case Keys.Enter:
                    // The credit customer, the bill number and the memo take their own Return (their lookup, the memo's move on).
                    if (refOweCustomer.ContainsFocus || refRetailVouch.ContainsFocus || txtMemo.ContainsFocus)
                    {
                        return base.ProcessCmdKey(ref msg, keyData);
                    }
                    // The edit is committed first so that the confirm or cancel click below sees
                    // the final amount.
                    if (myGridView.CurrentCell != null &&
                        myGridView.CurrentCell.IsInEditMode)
                    {
                        myGridView.EndEdit();
                        Application.DoEvents();
                    }
                    if (btnConfirm.Focused)
                    {
                        btnConfirm.PerformClick();
                    }
                    if (btnCancel.Focused)
                    {
                        btnCancel.PerformClick();
                    }
                    break;
                case Keys.Tab:
                    // Tab from the grid commits the cell and moves to confirm. Elsewhere it keeps
                    // normal focus movement.
                    if (myGridView.Focused && myGridView.CurrentCell != null)
                    {
                        myGridView.EndEdit();
                        btnConfirm.Focus();
                    }
                    else
                    {
                        return base.ProcessCmdKey(ref msg, keyData);
                    }
                    break;
                case Keys.Escape:
                    btnCancel.PerformClick();
                    break;
                default:
                    if (!keys.Equals(""))
                    {
                        // Any other key is looked up by its code in the form's XML function-key
                        // section. For example code "F9" selects the node whose Key attribute is
                        // "F9". Unknown keys go to the base handler.
                        string strXpath = string.Format(@"Root/收款功能描述区/功能键[@Key='{0}']", strCode);
                        XmlNode node = xmlDoc.SelectSingleNode(strXpath);
                        if (node != null)
                        {
                            this.SettleData(node);
                        }
                        else
                        {
                            return base.ProcessCmdKey(ref msg, keyData);
                        }
                    }
                    else
                    {
                        return base.ProcessCmdKey(ref msg, keyData);
                    }
                    break;
            }
            // Reaching here means the form handled the key, so it is not passed on further.
            return true;
        }
    }
}
