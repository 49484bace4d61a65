/*
 * Saves a retail bill inside one SQL transaction. Around the save it runs serial-number and
 * stored-value card checks, charges several POS and online payment channels, and writes coupon
 * data; after the commit it uploads data, flags VIP points and issues electronic invoices.
 * TransactionSave builds a RetailSession from the caller's tables, runs the pre-save checks,
 * charges each payment channel in a fixed order, and hands the session to
 * RetailDataHelper.SaveVouch. It then writes payment records and coupon rows through the same
 * transaction. A failure flag or an exception inside the try ends in the catch block, and the
 * finally block then reverses the external charges that had already gone through.
 */
using System;
using System.Collections.Generic;
using System.Data;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Discount;
using System.Data.SqlClient;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Data.Classes;
using UFIDA.Retail.Busniness.LogicLayer;
using UFIDA.Retail.GatheringReceipt;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 保存时复杂处理　
    /// </summary>
    public partial class SaveRetailBill
    {
        #region 支付数据保存时处理

        /// <summary>
        /// 对数据进行验证　是否要保存
        /// </summary>
        /// <param name="objMainData">一条但据数据</param>
        /// <param name="objBillData">单据相身数据</param>
        /// <param name="objDetailData">单据明细数据</param>
        /// <param name="objMDLSellBill">单据网售记录</param>
        /// <param name="objFormPay">支付窗体</param>
        /// <param name="IsSubsequent">是否需要保存后续信息(调退货和打印)</param>
        /// <param name="dealSuspendID">挂单ID</param>
        /// <returns>返回成功或失败</returns>
        private bool TransactionSave(ref DataTable objMainData, ref DataSet objBillData, ref ItemData objDetailData, ref MDLSellBill objMDLSellBill, ref FormPay objFormPay, ref bool IsSubsequent, string dealSuspendID)
        {
            // isSuccess is threaded through every stage. Forward stages run only while it is true
            // and overwrite it with their own result, so the first failing stage stops all later
            // forward stages and switches on the failure branches further down.
            bool isSuccess = true;
            // Collects the text returned by payment, save and card calls. It is shown and thrown
            // on failure, and logged in the finally block on every exit.
            string errorMessage = "";
            IDbTransaction objTrans = null;
            // DoBankPay fills this message. When it splits on '|' into exactly two parts, it
            // drives both WriteBankPayRecord after the save and UndoBankPay in the finally block.
            string bankPosMessage = "";	//银联调用的消息
            // Uses the same two-part test as the bank message. A failed save only produces a
            // warning to cancel the Chan charge by hand; no automatic undo is made.
            string chanPosMessage = ""; //畅捷调用的消息
            string sandPosMessage = "";	//杉德调用的消息
            // Becomes true only after the second, non-local serial-number check succeeds. It is
            // the only condition under which CancelSerialNo runs when the save fails.
            bool isCheckSerialNo = false;//是否已检测串号
            // Records that gift-card serial data was saved through the payment form, so a failed
            // save cancels it with the form's CancelSerialNo.
            bool isGiftSerialNo = false;//是否有优礼品卡操作
            // Passed by ref to DoAllinPay and kept here, so that WriteAllinPayRecord and, on
            // failure, UndoAllinPay in the finally block see the same exchange. A non-empty
            // response amount is what marks the AllinPay charge as made.
            TongLianPayRequestData tongLianPayRequestData = new TongLianPayRequestData();
            TongLianPayResponseData tongLianPayResponseData = new TongLianPayResponseData();
            WXPayParameter _wxPayParameter = new WXPayParameter();
            AliPayParameter _aliPayParameter = new AliPayParameter();
            // DoWXPay and DoAliPay add to these lists. A non-empty list is what triggers UndoWXPay
            // or UndoAliPay when the save fails.
            List<AliPayParameter> _listAliPayParameter = new List<AliPayParameter>();
            List<WXPayParameter> _listWxPayParameter = new List<WXPayParameter>();
            BankPosInfo bankPosInfo = new BankPosInfo();  //银联返回的信息
            ChanPosInfo chanPosInfo = new ChanPosInfo();  //畅捷返回的信息
            SandPosInfo sandPosInfo = new SandPosInfo();  //杉德返回的信息
            IDbConnection objConn = null;
            try
            {
                CursorHelper.SetCursorWaiting();
                // A fresh connection is opened here, and a single transaction is begun on it
                // below.
                objConn = new SqlConnection(SysPara.ConnectionString);
                if (objConn == null)
                    return false;
                if (objConn.State != ConnectionState.Open)
                {
                    SqlAccess.Open(objConn as SqlConnection);
                }
                // Everything that is passed objTrans is committed or rolled back together:
                // SaveVouch, the payment-record writers, the coupon bulk copies and several DELETE
                // and UPDATE statements. Statements run with SysPara.ConnectionString use their
                // own connection, so Rollback does not undo them.
                objTrans = SqlAccess.BeginTransaction(objConn as SqlConnection);
                RetailDataHelper dataHelperDeliverConcept = new RetailDataHelper();
                RetailSession retailSession = null;
                // The session bundles the caller's tables and the bill state for SaveVouch. Its
                // bulkDataSet is read only after SaveVouch has run, to get the saved voucher and
                // detail IDs.
                retailSession = new RetailSession();
                retailSession.mainData = objMainData;
                retailSession.detailData = objDetailData;
                retailSession.billData = objBillData;
                retailSession.sellBill = objMDLSellBill;
                retailSession.DealSuspendID = dealSuspendID;

                if (objDetailData.DataSet != null)
                {
                    // The DataTableCollection name indexer yields null when the ingredient table
                    // is absent, so dtIngredient may be null.
                    retailSession.dtIngredient = objDetailData.DataSet.Tables[UFrmItemPicker.ingredientTableName];
                }

               

                // Optional side tables travel inside the detail data's DataSet. Each one is
                // attached to the session only when it is present.
                if (objDetailData.DataSet != null && objDetailData.DataSet.Tables.Contains("DTSerialNO"))
                {
                    retailSession.dtSerialNo = objDetailData.DataSet.Tables["DTSerialNO"];
                }
            
                if (objDetailData.DataSet != null && objDetailData.DataSet.Tables.Contains("DTGiftTokenNO"))
                {
                    retailSession.dtGiftTokenNO = objDetailData.DataSet.Tables["DTGiftTokenNO"];
                }
            
                //会员卡
                bool isStoredCardItem = false; //是否会员卡商品
                // isStoredCardItem is true when DTSavingCardNO exists with at least one row.
                // Failing that, it is true when any detail row has fbitIsStoredCard = 1. It gates
                // the three saving-card checks and the OnLineFailedRecord cleanup below.
                if (objDetailData.DataSet != null && objDetailData.DataSet.Tables.Contains("DTSavingCardNO")
                    && objDetailData.DataSet.Tables["DTSavingCardNO"].Rows.Count > 0)
                {
                    retailSession.dtSavingCardNO = objDetailData.DataSet.Tables["DTSavingCardNO"];
                    isStoredCardItem = true;
                }
                else
                {
                    // This fallback filters detailData itself rather than its DataSet, so it still
                    // works when objDetailData.DataSet is null.
                    DataTable dtDetail = retailSession.detailData;
                    DataRow[] drs = dtDetail.Select("fbitIsStoredCard=1");
                    if (drs != null && drs.Length > 0)
                    {
                        isStoredCardItem = true;
                    }
                }

                // Payment-form values reach the session only when a form is given. Later steps
                // that call into the form carry their own null checks on objFormPay.
                if (objFormPay != null)
                {
                    retailSession.oweCustomer = objFormPay.oweCustomer;
                    retailSession.payString = objFormPay.PayString;
                    retailSession.savingCard = objFormPay.ObjSavingCardForm;
                    // The totals are converted to decimal for the session. The invoice step
                    // further down reads them from the form again as doubles.
                    retailSession.totalRealMoney = Convert.ToDecimal(objFormPay.TotalRealMoney);
                    retailSession.totalOweMoney = Convert.ToDecimal(objFormPay.TotalOweMoney);
                }
                //处理串号设置
                BeforeSaveChecker beSavingchecker = new BeforeSaveChecker();
                // A single checker instance is reused for both serial-number passes, all
                // saving-card checks and the serial-number cancel on failure.
                beSavingchecker.DetailPKID = "fchrRetailVouchDetailID";
                beSavingchecker.IsGift = false;
                // Rows[0] is read without a row-count check, so objMainData must hold at least one
                // row. The same first row supplies the VIP ID for the online coupon calls below.
                beSavingchecker.VIPConsumerID = Tools.GetStringColumnValue(objMainData.Rows[0]["fchrVipConsumerID"]);
                //如果是挂单调用进货或退货,不用检测
                int iTempSave = 1;
                if (objDetailData.DataSet != null)
                {
                    if (objDetailData.DataSet.ExtendedProperties.Contains("TempSave"))
                    {
                        iTempSave = Tools.GetIntColumnValue(objDetailData.DataSet.ExtendedProperties["TempSave"]);
                    }
                }

                string message = "";
                bool isUsedLocal = false;
                // Serial-number checks run only for PresellState 0, 3 or 4. The same three values
                // gate the saving-card checks and the post-save card check below.
                if (objDetailData.PresellState == 0 || objDetailData.PresellState == 3 || objDetailData.PresellState == 4)
                {
                    if (iTempSave == 1)
                    {
                        // With ReceiveMethod "1" and IsAllOweSale false, the DataSet is marked
                        // IsCheckLocal = true before the first check. The other receive methods
                        // leave any existing flag as it is.
                        if (Tools.GetStringSysPara("ReceiveMethod") == "1" && !objMDLSellBill.IsAllOweSale)
                        {
                            // The key is tested first because Add on the property collection
                            // throws when the key already exists, for example when a bill is saved
                            // a second time.
                            if (!objDetailData.DataSet.ExtendedProperties.ContainsKey("IsCheckLocal"))
                            {
                                objDetailData.DataSet.ExtendedProperties.Add("IsCheckLocal", true);
                            }
                            else
                            {
                                objDetailData.DataSet.ExtendedProperties["IsCheckLocal"] = true;
                            }
                        }
                        // The first pass passes true as its last argument and may set isUsedLocal.
                        // A failure shows the checker's message but does not throw, so isSuccess
                        // stays false and every forward step below is skipped.
                        isSuccess = beSavingchecker.DoCheckSerialNo(objDetailData.DataSet, ref message, ref isUsedLocal, true);
                        if (!isSuccess && !string.IsNullOrEmpty(message))
                        {
                            RetailMessageBox.ShowExclamation(message);
                        }
                        if (retailSession.mainData != null)
                        {
                            // Under ReceiveMethod "2" or an all-owe sale, every main row's
                            // ftinOffLine is set from isUsedLocal through GetIntColumnValue.
                            if (Tools.GetStringSysPara("ReceiveMethod") == "2" || objMDLSellBill.IsAllOweSale)
                            {
                                foreach (DataRow dr in retailSession.mainData.Rows)
                                {
                                    dr["ftinOffLine"] = Tools.GetIntColumnValue(isUsedLocal);
                                }
                            }
                        }
                    }
                }
                //增加是否脱机
                int iOffLine = 0;
                // GetOffLineState can fail and stop the save by itself. Its iOffLine value is
                // stored on the session and on every row of billData's Main table, and iOffLine =
                // 1 later skips the gift-card serial save.
                if (isSuccess && objFormPay!=null)
                {
                    isSuccess = objFormPay.GetOffLineState(ref iOffLine);
                    retailSession.iOffLine = iOffLine;
                    if (retailSession.billData != null && retailSession.billData.Tables["Main"] != null)
                    {
                        foreach (DataRow drMain in retailSession.billData.Tables["Main"].Rows)
                        {
                            drMain["ftinOffLine"] = Tools.GetIntColumnValue(iOffLine);
                        }
                    }
                }
                //判断离线状态是否冲突
                if (isSuccess)
                {
                    if (objDetailData.PresellState == 0 || objDetailData.PresellState == 3 || objDetailData.PresellState == 4)
                    {
                        if (iTempSave == 1)
                        {
                            // The second serial-number pass passes false as its last argument. It
                            // runs only under ReceiveMethod "2" or an all-owe sale, and only when
                            // the first pass left isUsedLocal false.
                            if (Tools.GetStringSysPara("ReceiveMethod") == "2" || objMDLSellBill.IsAllOweSale)
                            {
                                if (!isUsedLocal)
                                {
                                    isSuccess = beSavingchecker.DoCheckSerialNo(objDetailData.DataSet, ref message, ref isUsedLocal, false);
                                    // Only this pass sets isCheckSerialNo, so CancelSerialNo on
                                    // failure runs only after this pass succeeded.
                                    if (isSuccess)
                                        isCheckSerialNo = true;
                                    if (!isSuccess && !string.IsNullOrEmpty(message))
                                    {
                                        RetailMessageBox.ShowExclamation(message);
                                    }
                                }
                            }
                        }
                    }
                }

                if (isSuccess)
                {
                if (objDetailData.PresellState == 0 || objDetailData.PresellState == 3 || objDetailData.PresellState == 4)
                {
                    // The saving-card checks also need iTempSave == 1, IsExistCardCordItem and
                    // isStoredCardItem. DoCheckSavingCardNO runs first, then
                    // FirstCheckSavingCardNO before the voucher is written, and
                    // SecondCheckSavingCardNO after SaveVouch.
                    if (iTempSave == 1 && objDetailData.IsExistCardCordItem)
                    {
                            if (isStoredCardItem)
                            {
                                //会员卡优惠分摊计算
                                bool isSavingFromSavingcard = false;
                                isSuccess = beSavingchecker.DoCheckSavingCardNO(objDetailData.DataSet, ref message, ref isSavingFromSavingcard, true);
                                if (!isSuccess && !string.IsNullOrEmpty(message))
                                {
                                    RetailMessageBox.ShowExclamation(message);
                                }
                            }
                        }
                    }
                }

                if (isSuccess)
                {
                    if (objDetailData.PresellState == 0 || objDetailData.PresellState == 3 || objDetailData.PresellState == 4)
                    {
                        if (iTempSave == 1 && objDetailData.IsExistCardCordItem)
                        {
                            if (isStoredCardItem)
                            {
                            //会员卡优惠分摊计算
                                bool isSavingFromPay = false;
                                // isSavingFromPay is true exactly when a payment form was
                                // supplied. It is passed by ref, but its value is not read again
                                // after the call.
                                if (objFormPay != null)
                                {
                                    //还需要判断是不是结账来的　如果是结账来得　有会员卡就判断　没会员卡不判断　若不是结账来的　不论有没有会员卡　都判断
                                    isSavingFromPay = true;
                                }
                                isSuccess = beSavingchecker.FirstCheckSavingCardNO(objDetailData.DataSet, ref message, ref isSavingFromPay, true);
                                if (!isSuccess && !string.IsNullOrEmpty(message))
                                {
                                    RetailMessageBox.ShowExclamation(message);
                                }
                            }
                        }
                    }
                }

                // The six channels are charged in a fixed order: bank, AllinPay, WeChat, Alipay,
                // Chan, Sand. Each runs only if every earlier step succeeded and billData has at
                // least one table. Because the charges happen before SaveVouch, a later failure
                // leaves completed charges behind. The finally block therefore reverses bank,
                // AllinPay, WeChat and Alipay charges and warns about Chan ones.
                if (isSuccess && objBillData != null && objBillData.Tables.Count > 0)
                {
                    // IsSubsequent is passed by ref to every channel and to SaveVouch. The finally
                    // block sets it to false whenever it undoes a charge.
                    isSuccess = DoBankPay(objMainData, objBillData, ref bankPosMessage, ref errorMessage, ref bankPosInfo, ref IsSubsequent);
                }

                if (isSuccess && objBillData != null && objBillData.Tables.Count > 0)
                {
                    isSuccess = DoAllinPay(objMainData, objBillData, ref tongLianPayRequestData, ref tongLianPayResponseData, ref errorMessage, ref IsSubsequent);
                }

                if (isSuccess && objBillData != null && objBillData.Tables.Count > 0)
                {
                    isSuccess = DoWXPay(objMainData, objBillData, _wxPayParameter, ref errorMessage, ref IsSubsequent, objMDLSellBill, _listWxPayParameter);
                }

                if (isSuccess && objBillData != null && objBillData.Tables.Count > 0)
                {
                    isSuccess = DoAliPay(objMainData, objBillData, _aliPayParameter, ref errorMessage, ref IsSubsequent, objMDLSellBill, _listAliPayParameter);
                }

                if (isSuccess && objBillData != null && objBillData.Tables.Count > 0)
                {
                    isSuccess = DoChanPay(objMainData, objBillData, ref chanPosMessage, ref errorMessage, ref chanPosInfo, ref IsSubsequent);
                }

                if (isSuccess && objBillData != null && objBillData.Tables.Count > 0)
                {
                    isSuccess = DoSandPay(objMainData, objBillData, ref sandPosMessage, ref errorMessage, ref sandPosInfo, ref IsSubsequent);
                }

                if (isSuccess)
                {
                    // SaveVouch writes the bill through objTrans. Every later step that reads
                    // retailSession.bulkDataSet depends on this call having run.
                    isSuccess = dataHelperDeliverConcept.SaveVouch(retailSession,
                                                    objTrans,
                                                     ref IsSubsequent,
                                                     ref errorMessage);
                }

                //会员卡
                if (isSuccess)
                {
                    if (objDetailData.PresellState == 0 || objDetailData.PresellState == 3 || objDetailData.PresellState == 4)
                    {
                        if (iTempSave == 1 && objDetailData.IsExistCardCordItem)
                        {
                            if (isStoredCardItem)
                            {
                                // Before the second card check, each DTSavingCardNO row gets the
                                // fchrReceiptID of the saved ReceiptSavingCardNO row with the same
                                // fchrReceiptDetailID. For example, a saved row (detail D1,
                                // receipt R1) stamps R1 onto every row whose detail ID is D1.
                                // AcceptChanges then clears the pending-change state of those
                                // edits.
                                if (retailSession.bulkDataSet != null &&
                                    retailSession.bulkDataSet.Tables.Contains("ReceiptSavingCardNO"))
                                {
                                    DataTable dt = retailSession.bulkDataSet.Tables["ReceiptSavingCardNO"];
                                    // Despite its name, copy is the detail DataSet's own
                                    // DTSavingCardNO table, not a clone, so the caller's table
                                    // receives the receipt IDs.
                                    DataTable copy = objDetailData.DataSet.Tables["DTSavingCardNO"];
                                    foreach (DataRow dr in dt.Rows)
                                    {
                                        DataRow[] Arr = copy.Select("fchrReceiptDetailID='" + dr["fchrReceiptDetailID"] + "'");
                                        foreach (DataRow row in Arr)
                                        {
                                            row["fchrReceiptID"] = dr["fchrReceiptID"];
                                        }
                                    }
                                    copy.AcceptChanges();
                                }
                                //会员卡优惠分摊计算
                                bool isSavingFromPay1 = false;
                                if (objFormPay != null)
                                {
                                    //还需要判断是不是结账来的　如果是结账来得　有会员卡就判断　没会员卡不判断　若不是结账来的　不论有没有会员卡　都判断
                                    isSavingFromPay1 = true;
                                }
                                isSuccess = beSavingchecker.SecondCheckSavingCardNO(objDetailData.DataSet, ref message, ref isSavingFromPay1, true);
                                if (!isSuccess && !string.IsNullOrEmpty(message))
                                {
                                    RetailMessageBox.ShowExclamation(message);
                                }
                            }
                        }
                    }
                }

                //增加对优礼品卡的资料保存
                if (isSuccess && objFormPay != null && iOffLine != 1)
                {
                    // Gift-card serial data is saved only when a payment form exists and iOffLine
                    // is not 1.
                    if (retailSession.dtGiftToken != null && retailSession.dtGiftToken.Rows.Count > 0)
                    {
                        // The session's dtGiftToken is copied, so it keeps all its rows. Rows with
                        // fbitIsUYL = 1 are deleted from the copy and AcceptChanges removes them,
                        // leaving only the other tokens for SaveSerialNo. For example, three
                        // tokens with one flagged give a two-row table.
                        DataTable dt = retailSession.dtGiftToken.Copy();
                        DataRow[] drGifts = dt.Select("fbitIsUYL = 1");
                        foreach (DataRow dr in drGifts)
                        {
                            dr.Delete();
                        }
                        dt.AcceptChanges();
                        //保存本地优礼品卡
                        //保存串号-优礼品卡资料
                        isSuccess = objFormPay.SaveSerialNo(dt);
                        if (isSuccess)
                        {
                            isGiftSerialNo = true;
                        }
                    }
                    if (retailSession.dtGiftToken == null)
                    {
                        isSuccess = objFormPay.SaveSerialNo(retailSession.dtGiftToken);
                        if (isSuccess)
                        {
                            isGiftSerialNo = true;
                        }
                    }
                }

                // The bank record is written only when bankPosMessage splits on '|' into exactly
                // two parts. This is the same test the finally block uses before undoing the bank
                // charge.
                if (isSuccess && !string.IsNullOrEmpty(bankPosMessage))
                {
                    //增加银商要求的校验
                    string[] resultMessage = bankPosMessage.Split('|');
                    if (resultMessage.Length == 2)
                    {

                        isSuccess = WriteBankPayRecord(objTrans, objMainData, objBillData, ref bankPosMessage, ref errorMessage, bankPosInfo);
                    }
                }

                // The remaining record writers all use objTrans, so their rows commit or roll back
                // together with the bill.
                if (isSuccess && objBillData != null && objBillData.Tables.Count > 0)
                {
                    isSuccess = WriteAllinPayRecord(objTrans, objMainData, objBillData, tongLianPayRequestData, tongLianPayResponseData, ref errorMessage);
                }

                if (isSuccess && objBillData != null && objBillData.Tables.Count > 0)
                {
                    isSuccess = WriteWXPayRecord(objTrans, objMainData, objBillData, _wxPayParameter, ref errorMessage, objMDLSellBill);
                }

                if (isSuccess && objBillData != null && objBillData.Tables.Count > 0)
                {
                    isSuccess = WriteAliPayRecord(objTrans, objMainData, objBillData, _aliPayParameter, ref errorMessage, objMDLSellBill);
                }

                if (isSuccess && objBillData != null && objBillData.Tables.Count > 0)
                {
                    isSuccess = WriteChanPayRecord(objTrans, objMainData, objBillData, ref chanPosMessage, ref errorMessage, chanPosInfo);
                }

                if (isSuccess && objBillData != null && objBillData.Tables.Count > 0)
                {
                    isSuccess = WriteSandPayRecord(objTrans, objMainData, objBillData, ref sandPosMessage, ref errorMessage, sandPosInfo);
                }

                if (isSuccess)
                {
                    // isSaveSavingCardWrite is false only when all of these hold: payString is not
                    // "退", FactSellMoneyTotal is above zero, and the presell state is neither
                    // PickUp_VipSaleBill nor PickUp_BarcodeSaleBill. For example, an ordinary sale
                    // of 50 gives false, while the same bill with payString "退" or a total of 0
                    // gives true. The same rule is repeated on the reversal calls below.
                    bool isSaveSavingCardWrite = true;
                    if (retailSession.payString != "退" && retailSession.sellBill.FactSellMoneyTotal > 0 && retailSession.sellBill.PresellBillState != (int)PresellBillState.PickUp_VipSaleBill && retailSession.sellBill.PresellBillState != (int)PresellBillState.PickUp_BarcodeSaleBill)
                    {
                        isSaveSavingCardWrite = false;
                    }
                    SavingCardOperator operator1 = new SavingCardOperator();
                    // WriteCard's result becomes isSuccess, so a failed card write sends the whole
                    // bill through the failure branch and its rollback. This call passes false as
                    // the fourth argument and the session's IsUploadOnline result as the fifth;
                    // the reversing calls pass true and false.
                    isSuccess = SavingCardOperator.WriteCard(isSaveSavingCardWrite, retailSession.savingCard, ref errorMessage, false, dataHelperDeliverConcept.IsUploadOnline(retailSession));
                    //删除离线保存销售自提单残留的卡
                    string detailID = "";
                    // detailID is the fchrGatheringVouchDetailID of the first GatheringVouchDetail
                    // row with fbitIsStoredCard = 1. It stays empty when the table or such a row
                    // is missing.
                    if (retailSession.bulkDataSet != null && retailSession.bulkDataSet.Tables["GatheringVouchDetail"] != null)
                    {
                        DataTable dtCardID = retailSession.bulkDataSet.Tables["GatheringVouchDetail"];
                        if (dtCardID != null)
                        {
                            DataRow[] drCard = dtCardID.Select("fbitIsStoredCard=1");
                            if (drCard != null && drCard.Length > 0)
                            {
                                detailID = drCard[0]["fchrGatheringVouchDetailID"].ToString();
                            }
                        }
                    }
                    //修复销售自提单接单保存但会员卡扣款失败,在线数据残留的问题
                    if (isStoredCardItem && objFormPay != null)
                    {
                        // With a stored-card item and a payment form, OnLineFailedRecord rows
                        // whose fchrMainID matches any saved RetailVouch ID are deleted inside the
                        // transaction. The ID list doubles apostrophes and quotes each ID; for
                        // example, IDs A and B give 'A','B'.
                        string deleteCard = "";
                        string vouchIDs = "";
                        if (retailSession.bulkDataSet != null && retailSession.bulkDataSet.Tables.Contains("RetailVouch"))
                        {
                            foreach (DataRow drVouch in retailSession.bulkDataSet.Tables["RetailVouch"].Rows)
                            {
                                if (vouchIDs.Length > 0)
                                {
                                    vouchIDs += ",'" + Tools.GetStringColumnValue(drVouch["fchrRetailVouchID"]).Replace("'", "''") + "'";
                                }
                                else
                                {
                                    vouchIDs = "'" + Tools.GetStringColumnValue(drVouch["fchrRetailVouchID"]).Replace("'", "''") + "'";
                                }
                            }
                        }
                        deleteCard = string.Format("DELETE FROM OnLineFailedRecord WHERE fchrMainID IN ({0})", vouchIDs);
                        SqlAccess.ExecuteNonQuery(objTrans, CommandType.Text, deleteCard);

                    }
                    // The single OnLineFailedRecord row keyed by detailID is also deleted, but
                    // only when the session holds saving-card entries.
                    if (retailSession.savingCard != null && retailSession.savingCard.Count > 0 && !string.IsNullOrEmpty(detailID))
                    {
                        string deleteCard = "";
                        deleteCard = string.Format("DELETE FROM OnLineFailedRecord WHERE fchrID='{0}'", detailID.Replace("'", "''"));
                        SqlAccess.ExecuteNonQuery(objTrans, CommandType.Text, deleteCard);
                    }
                }

                //修改保存操作不回滚的情况下，会员卡扣款失败时，记录正确的状态位
                if (!isSuccess)
                {
                    //离线销售自提订单标记未上传成功
                    string sellnum = "";
                    // On failure, the matching OnLineFailedRecord row gets ftinState = 1. The
                    // update goes through SysPara.ConnectionString rather than objTrans, so it
                    // survives the rollback further down.
                    if (retailSession.bulkDataSet != null && retailSession.bulkDataSet.Tables["GatheringVouchDetail"] != null)
                    {
                        DataTable dtCardID = retailSession.bulkDataSet.Tables["GatheringVouchDetail"];
                        if (dtCardID != null)
                        {
                            DataRow[] drCard = dtCardID.Select("fbitIsStoredCard=1");
                            if (drCard != null && drCard.Length > 0)
                            {
                                sellnum = drCard[0]["fchrGatheringVouchDetailID"].ToString();
                            }
                        }
                    }
                    if (!string.IsNullOrEmpty(sellnum))
                    {
                        string strubdatesql = "";
                        strubdatesql = string.Format(" UPDATE OnLineFailedRecord SET ftinState = 1  WHERE fchrID='{0}'", sellnum.Replace("'", "''"));
                        SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strubdatesql);
                    }
                }
                #region 保存优惠券明细数据
                //保存优惠券
                if (isSuccess && objDetailData.DataSet != null && objDetailData.DataSet.Tables.Contains("RetailVouchElecGiftToken")
                    && objDetailData.DataSet.Tables["RetailVouchElecGiftToken"].Rows.Count > 0)
                {
                    // Each electronic coupon row is stamped with the voucher ID of the saved
                    // detail row that has the same fchrRetailVouchDetailID in bulkDataSet. A copy
                    // of the table is then bulk-copied through the transaction as a one-table
                    // DataSet.
                    if (retailSession.bulkDataSet.Tables["RetailVouch"].Rows.Count > 0 && objDetailData.DataSet.Tables.Contains("RetailVouchElecGiftToken") && objDetailData.DataSet.Tables["RetailVouchElecGiftToken"].Rows.Count > 0)
                    {
                        for (int i = 0; i < objDetailData.DataSet.Tables["RetailVouchElecGiftToken"].Rows.Count; i++)
                        {
                            string fchrRetailVouchDetailID = objDetailData.DataSet.Tables["RetailVouchElecGiftToken"].Rows[i]["fchrRetailVouchDetailID"].ToString();
                            DataRow[] drs = retailSession.bulkDataSet.Tables["RetailVouchDetail"].Select("fchrRetailVouchDetailID='" + fchrRetailVouchDetailID + "'");
                            if (drs != null)
                            {
                                objDetailData.DataSet.Tables["RetailVouchElecGiftToken"].Rows[i]["fchrRetailVouchID"] = drs[0]["fchrRetailVouchID"].ToString();
                            }
                        }
                    }
                    //批量插入
                    DataSet dsElectUse = new DataSet();
                    dsElectUse.Tables.Add(objDetailData.DataSet.Tables["RetailVouchElecGiftToken"].Copy());
                    UFIDA.Retail.Utility.SqlAccess.ExecuteSqlBulkCopy(objTrans, SysPara.ConnectionString, dsElectUse);
                }
                #endregion

                bool bSetGiftTokenOnline = false;
                DataSet dsForSet = null;
                //处理优惠券的在线系统
                if (isSuccess)
                {
                    // The online coupon system is touched only under ReceiveMethod "2" or an
                    // all-owe sale, and only for presell states StatusBillstate_SingleSale,
                    // Saving_UnlockDeal or Saving_SmallBalance. SetBackElecGiftToken with
                    // SalePickUp runs first, and only on its success does GetElecGiftToken with
                    // SaleOrder run.
                    if (Tools.GetStringSysPara("ReceiveMethod") == "2" || objMDLSellBill.IsAllOweSale)
                    {
                        if (objMDLSellBill.PresellBillState == (int)PresellBillState.StatusBillstate_SingleSale
                            || objMDLSellBill.PresellBillState == (int)PresellBillState.Saving_UnlockDeal
                            || objMDLSellBill.PresellBillState == (int)PresellBillState.Saving_SmallBalance)
                        {
                            //有退货冲销单,先做冲销..写数据到在线返利领取(更改喜点为退货状态),然后在新增.
                            isSuccess = SNOnlineOperator.SetBackElecGiftToken(SNOperationType.SalePickUp, SysPara.GetString("AccountId"), SysPara.GetString("StoreId"), Tools.GetStringColumnValue(objMainData.Rows[0]["fchrVipConsumerID"]), objMDLSellBill.fchrRetailVouchID, objDetailData.RepairBillDate, objDetailData, ref errorMessage, ref bSetGiftTokenOnline);
                            if (isSuccess)
                            {
                                //缓存,撤销使用
                                if (isSuccess && objDetailData.DataSet != null && objDetailData.DataSet.Tables.Contains("RetailVouchElecGiftToken")
                                    && objDetailData.DataSet.Tables["RetailVouchElecGiftToken"].Rows.Count > 0)
                                {
                                    // Before GetElecGiftToken, the whole detail DataSet is copied
                                    // into dsForSet and the local coupon rows are cleared.
                                    // dsForSet is what the failure branch passes back to
                                    // SetBackElecGiftToken. Whatever rows the coupon table holds
                                    // after GetElecGiftToken are then bulk-copied.
                                    dsForSet = objDetailData.DataSet.Copy();
                                    //新增数据清空
                                    objDetailData.DataSet.Tables["RetailVouchElecGiftToken"].Rows.Clear();
                                }
                                isSuccess = SNOnlineOperator.GetElecGiftToken(SNOperationType.SaleOrder, SysPara.GetString("AccountId"), SysPara.GetString("StoreId"), Tools.GetStringColumnValue(objMainData.Rows[0]["fchrVipConsumerID"]), objMDLSellBill.fchrRetailVouchID, objDetailData.RepairBillDate, objDetailData, ref errorMessage);
                                //出理脱机情况
                                if (isSuccess && objDetailData.DataSet != null && objDetailData.DataSet.Tables.Contains("RetailVouchElecGiftToken")
                                    && objDetailData.DataSet.Tables["RetailVouchElecGiftToken"].Rows.Count > 0)
                                {
                                    //批量插入
                                    DataSet dsElectUse = new DataSet();
                                    dsElectUse.Tables.Add(objDetailData.DataSet.Tables["RetailVouchElecGiftToken"].Copy());
                                    UFIDA.Retail.Utility.SqlAccess.ExecuteSqlBulkCopy(objTrans, SysPara.ConnectionString, dsElectUse);
                                }
                            }
                        }
                    }
                }
                // If a later step failed after the online set-back took effect
                // (bSetGiftTokenOnline) and a snapshot exists, SetBackElecGiftToken is called
                // again with SaleOrder and the snapshot's detail table.
                if (!isSuccess)
                {
                    if (bSetGiftTokenOnline && dsForSet != null)
                    {
                        //有退货冲销单恢复冲销
                        isSuccess = SNOnlineOperator.SetBackElecGiftToken(SNOperationType.SaleOrder, SysPara.GetString("AccountId"), SysPara.GetString("StoreId"), Tools.GetStringColumnValue(objMainData.Rows[0]["fchrVipConsumerID"]), objMDLSellBill.fchrRetailVouchID, objDetailData.RepairBillDate, dsForSet.Tables[objDetailData.TableName], ref errorMessage, ref bSetGiftTokenOnline);
                    }
                }


                // Serial numbers are cancelled only if the second check had succeeded. Gift-card
                // serial data is cancelled only if it had been saved, and then with the session's
                // full dtGiftToken rather than the filtered copy.
                if (!isSuccess)
                {
                    //串号
                    if (isCheckSerialNo)
                    {
                        // The checker message is reset first, so the box below shows only what
                        // CancelSerialNo reports.
                        message = "";
                        beSavingchecker.CancelSerialNo(objDetailData.DataSet, ref message);
                        if (!string.IsNullOrEmpty(message))
                        {
                            RetailMessageBox.ShowExclamation(message);
                        }
                    }
                    //增加对优礼品卡的资料保存
                    if (isGiftSerialNo)
                    {
                        objFormPay.CancelSerialNo(retailSession.dtGiftToken);
                    }
                }
                // The failure branch reverses the card write using the same isSaveSavingCardWrite
                // rule with true as the fourth argument, rolls back objTrans, closes the
                // connection, shows any error and throws. The throw lands in this method's own
                // catch block, which keeps isSuccess false. The finally block therefore still
                // undoes the payment channels, and the method returns false instead of
                // propagating.
                if (!isSuccess)
                {
                    //单据保存出错时解冻会员卡
                    bool isSaveSavingCardWrite = true;
                    if (retailSession.payString != "退" && retailSession.sellBill.FactSellMoneyTotal > 0 && retailSession.sellBill.PresellBillState != (int)PresellBillState.PickUp_VipSaleBill && retailSession.sellBill.PresellBillState != (int)PresellBillState.PickUp_BarcodeSaleBill)
                    {
                        isSaveSavingCardWrite = false;
                    }
                    SavingCardOperator operator1 = new SavingCardOperator();
                    SavingCardOperator.WriteCard(isSaveSavingCardWrite, retailSession.savingCard, ref errorMessage, true, false);

                    if (objTrans != null)
                    {
                        objTrans.Rollback();
                    }

                    if (objConn.State == ConnectionState.Open)
                    {
                        SqlAccess.Close(objConn as SqlConnection);
                    }
                    if (!string.IsNullOrEmpty(errorMessage))
                    {
                        RetailMessageBox.ShowExclamation(errorMessage);
                        // Either exception is caught below, where errorMessage is replaced by the
                        // resource prefix plus the exception's full text.
                        throw new Exception(errorMessage);
                    }
                    else
                    {
                        throw new Exception("单据保存失败！");
                    }
                }

                // For a Saving_UnlockDeal bill whose FactSellMoneyTotal is exactly 0, fbitModify
                // is reset to 0 on the first saved RetailVouch row, inside the transaction.
                if (isSuccess)
                {
                    if (retailSession.sellBill.PresellBillState == (int)PresellBillState.Saving_UnlockDeal
                        && retailSession.sellBill.FactSellMoneyTotal == 0)
                    {
                        string vouId = "";
                        if (retailSession.bulkDataSet != null && retailSession.bulkDataSet.Tables["RetailVouch"] != null)
                        {
                            DataTable dtVou = retailSession.bulkDataSet.Tables["RetailVouch"];
                            if (dtVou != null)
                            {
                                vouId = dtVou.Rows[0]["fchrRetailVouchID"].ToString();
                            }
                        }

                        if (!string.IsNullOrEmpty(vouId))
                        {
                            string strupdatesql = "";
                            strupdatesql = string.Format(" UPDATE RetailVouch SET fbitModify  = 0  WHERE fchrRetailVouchID='{0}'", vouId.Replace("'", "''"));
                            SqlAccess.ExecuteNonQuery(objTrans, CommandType.Text, strupdatesql);
                        }
                    }
                }

                // Commit is tried up to four times. retryCount rises before each attempt; failures
                // on attempts 1 to 3 are swallowed and retried, and a failure on attempt 4 throws.
                // For example, three failed commits followed by a good one still succeed. A
                // successful commit disposes the transaction and sets objTrans to null, which ends
                // the loop.
                if (objTrans != null)
                {
                    int retryCount = 0;
                    while (objTrans != null && retryCount < 5)
                    {
                        try
                        {
                            //解决前台提交不成功，在线系统已经操作，导致操作人员崩溃
                            retryCount++;
                            objTrans.Commit();
                            objTrans.Dispose();
                            objTrans = null;
                        }
                        catch (Exception ex)
                        {
                            if (retryCount >= 4)
                            {
                                throw new Exception("提交事务失败！\r\n" + ex.ToString());
                            }
                        }
                    }
                    // Post-commit work runs only once objTrans is null. The failures these calls
                    // report are shown or ignored and are not turned into isSuccess = false.
                    if (objTrans == null)
                    {
                        string outabNormalMessage = string.Empty;
                        // 客户端后台上传
                        if (Tools.GetBoolSysPara("UEServer") && Tools.GetStringSysPara("ReceiveMethod") == "2")
                        {
                            // Background upload of bulkDataSet runs only when UEServer is on,
                            // ReceiveMethod is "2" and the bill is in one of five presell states.
                            // Its message goes into outabNormalMessage.
                            if (retailSession.sellBill.PresellBillState == (int)PresellBillState.SingleSale
                                || retailSession.sellBill.PresellBillState == (int)PresellBillState.Lock_VipSaleBill
                                || retailSession.sellBill.PresellBillState == (int)PresellBillState.Lock_BarcodeSaleBill
                                || retailSession.sellBill.PresellBillState == (int)PresellBillState.PickUp_VipSaleBill
                                || retailSession.sellBill.PresellBillState == (int)PresellBillState.PickUp_BarcodeSaleBill)

                            {
                                VIPOnlineOperater.UploadRetailDataAsync(retailSession.bulkDataSet, ref outabNormalMessage);
                            }
                        }

                        // When SavePointAsyncAfterSave returns true, fbitCalcVIP is set to 1 for
                        // the break voucher and the current voucher on a separate connection. The
                        // list is built as 'B','C', or with a single ID when the other is empty.
                        if (VIPOnlineOperater.SavePointAsyncAfterSave(ref outabNormalMessage))
                        {
                            string fchrRetailVouchID = "";
                            if (!string.IsNullOrEmpty(objMDLSellBill.fchrBreakRetailVouchID))
                                fchrRetailVouchID = "'" + objMDLSellBill.fchrBreakRetailVouchID.Replace("'", "''") + "'";
                            if (!string.IsNullOrEmpty(objMDLSellBill.fchrRetailVouchID))
                            {
                                if (fchrRetailVouchID.Length > 0)
                                {
                                    fchrRetailVouchID += ",'" + objMDLSellBill.fchrRetailVouchID.Replace("'", "''") + "'";
                                }
                                else
                                {
                                    fchrRetailVouchID += "'" + objMDLSellBill.fchrRetailVouchID.Replace("'", "''") + "'";
                                }
                            }
                            if (!string.IsNullOrEmpty(fchrRetailVouchID))
                            {
                                string strSql = string.Format("SET NOCOUNT OFF;UPDATE RetailVouch SET fbitCalcVIP=1 WHERE fchrRetailVouchID IN ({0})", fchrRetailVouchID);
                                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
                            }
                        }

                        //电子发票
                        if (objFormPay != null && Tools.GetIntSysPara("IseInvoice") != 0 && objFormPay.IsToeInvoice)
                        {
                            //验证收款金额是否足够
                            double payable = objFormPay.TotalOweMoney;       //已收支付款项总金额
                            // Electronic invoicing needs a payment form, a non-zero IseInvoice
                            // parameter and IsToeInvoice. Each refusal below returns true, because
                            // the bill is already committed. For example, TotalOweMoney 100 with
                            // TotalRealMoney 80 gives 80 < 100, so the invoice is refused.
                            double Gath = objFormPay.TotalRealMoney;       //已收款总金额
                            if (objFormPay.IsToeInvoice && Gath < payable)
                            {
                                RetailMessageBox.ShowWarning("收款完毕才可开票！");
                                return true;
                            }
                            //冲单而且这条单是正数单，不允许开电子发票
                            string coVouchID = Tools.GetStringColumnValue(retailSession.bulkDataSet.Tables["RetailVouch"].Rows[0]["fchrCoRetailVouchID"]);
                            // The co-voucher ID comes from the first saved RetailVouch row. When
                            // it is empty and the bill has return lines (IsExistBackItem), the
                            // invoice is refused; when a co-voucher exists, negative lines are
                            // allowed.
                            if (string.IsNullOrEmpty(coVouchID) && objMDLSellBill.IsExistBackItem)
                            {
                                RetailMessageBox.ShowWarning("有负数商品行不能打印电子发票！");
                                return true;
                            }
                            //销售自提不允许打印电子发票，电子发票在POS机打印
                            if (objMDLSellBill.IsECOrder)
                            {
                                RetailMessageBox.ShowWarning("自提收款不能打印电子发票！");
                                return true;
                            }

                            //原单已经开发票则不允许冲单开发票
                            bool isOrignInvoice = false;
                            if (retailSession.bulkDataSet == null)
                                return true;
                            // For a bill with a co-voucher, the original's fchreInvoiceURL is
                            // read, and a non-empty URL sets isOrignInvoice. Rows[0] requires the
                            // original voucher to exist.
                            if (!string.IsNullOrEmpty(coVouchID))
                            {
                                string sqlOrigin = "Select fchreInvoiceURL from RetailVouch Where fchrRetailVouchID = '{0}'";
                                DataTable dtInvoiceUrl = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, string.Format(sqlOrigin, coVouchID.Replace("'", "''")));
                                isOrignInvoice = !string.IsNullOrEmpty(Tools.GetStringColumnValue(dtInvoiceUrl.Rows[0]["fchreInvoiceURL"]));
                            }
                            if (objFormPay.IsToeInvoice || isOrignInvoice)
                            {
                                //此时调用电子发票接口
                                Logger.WriteLine("调用电子发票");
                                // The session's main and detail tables are renamed Main and
                                // Detail, and copies are then added to the parameter DataSet.
                                // MakeInvoice works on the copies, but the caller's own tables
                                // keep the new names.
                                DataSet dsparams = new DataSet();
                                DataTable dtmain = retailSession.mainData;
                                dtmain.TableName = "Main";
                                DataTable dtparams = retailSession.detailData;
                                dtparams.TableName = "Detail";
                                dsparams.Tables.Add(dtmain.Copy());
                                dsparams.Tables.Add(dtparams.Copy());

                                // Each Main row without a voucher ID takes the ID of the saved
                                // RetailVouch row with the same fchrCode. Every Main row whose ID
                                // matches a saved voucher then takes that voucher's fbitNegative,
                                // so an ID filled in during an iteration is matched in that same
                                // iteration.
                                for (int i = 0; i < retailSession.bulkDataSet.Tables["RetailVouch"].Rows.Count; i++)
                                {
                                    for (int k = 0; k < dsparams.Tables["Main"].Rows.Count; k++)
                                    {
                                        if (string.IsNullOrEmpty(dsparams.Tables["Main"].Rows[k]["fchrRetailVouchID"].ToString()))
                                        {
                                            if (Tools.GetStringColumnValue(retailSession.bulkDataSet.Tables["RetailVouch"].Rows[i]["fchrCode"]) == Tools.GetStringColumnValue(dsparams.Tables["Main"].Rows[k]["fchrCode"]))
                                            {
                                                dsparams.Tables["Main"].Rows[k]["fchrRetailVouchID"] = Tools.GetStringColumnValue(retailSession.bulkDataSet.Tables["RetailVouch"].Rows[i]["fchrRetailVouchID"]);
                                            }
                                        }
                                        if (Tools.GetStringColumnValue(retailSession.bulkDataSet.Tables["RetailVouch"].Rows[i]["fchrRetailVouchID"]) == Tools.GetStringColumnValue(dsparams.Tables["Main"].Rows[k]["fchrRetailVouchID"]))
                                        {
                                            dsparams.Tables["Main"].Rows[k]["fbitNegative"] = Tools.GetIntColumnValue(retailSession.bulkDataSet.Tables["RetailVouch"].Rows[i]["fbitNegative"]);
                                        }
                                    }
                                }

                                //比如已经保存优惠券,则 fchrRetailVouchID 就不存在需要单独回源
                                string sqlFIfor = "Select fchrRetailVouchDetailID,flotCardApportion,flotGiftApportion from RetailVouchDetail Where fchrRetailVouchID = '{0}'";
                                // Card and gift apportion amounts are re-read from the database
                                // for the first saved voucher only. They are copied onto Detail
                                // rows with the same fchrRetailVouchDetailID; unmatched rows keep
                                // their current values.
                                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, string.Format(sqlFIfor, Tools.GetStringColumnValue(retailSession.bulkDataSet.Tables["RetailVouch"].Rows[0]["fchrRetailVouchID"]).Replace("'", "''")));
                                for (int i = 0; i < dt.Rows.Count; i++)
                                {
                                    for (int k = 0; k < dsparams.Tables["Detail"].Rows.Count; k++)
                                    {
                                        if (Tools.GetStringColumnValue(dt.Rows[i]["fchrRetailVouchDetailID"]) == Tools.GetStringColumnValue(dsparams.Tables["Detail"].Rows[k]["fchrRetailVouchDetailID"]))
                                        {
                                            dsparams.Tables["Detail"].Rows[k]["flotCardApportion"] = Tools.GetDblColumnValue(dt.Rows[i]["flotCardApportion"]);
                                            dsparams.Tables["Detail"].Rows[k]["flotGiftApportion"] = Tools.GetDblColumnValue(dt.Rows[i]["flotGiftApportion"]);
                                        }
                                    }
                                }

                                // A MakeInvoice result of 0 counts as success. Any other value
                                // shows outabNormalMessage and leaves the voucher rows unchanged.
                                int retFlag = InvoiceOnlineHelper.MakeInvoice(dsparams, ref outabNormalMessage);
                                if (retFlag != 0)
                                {
                                    RetailMessageBox.ShowExclamation(outabNormalMessage);
                                }
                                else
                                {
                                    // The ID list is built the same way as for fbitCalcVIP: the
                                    // break voucher, then the current voucher, each quoted with
                                    // apostrophes doubled.
                                    string fchrRetailVouchIdSQL = "";
                                    if (!string.IsNullOrEmpty(objMDLSellBill.fchrBreakRetailVouchID))
                                        fchrRetailVouchIdSQL = "'" + objMDLSellBill.fchrBreakRetailVouchID.Replace("'", "''") + "'";
                                    if (!string.IsNullOrEmpty(objMDLSellBill.fchrRetailVouchID))
                                    {
                                        if (fchrRetailVouchIdSQL.Length > 0)
                                        {
                                            fchrRetailVouchIdSQL += ",'" + objMDLSellBill.fchrRetailVouchID.Replace("'", "''") + "'";
                                        }
                                        else
                                        {
                                            fchrRetailVouchIdSQL += "'" + objMDLSellBill.fchrRetailVouchID.Replace("'", "''") + "'";
                                        }
                                    }
                                    if (!string.IsNullOrEmpty(fchrRetailVouchIdSQL))
                                    {
                                        // The link prefix is the EinvoiceServerName parameter with
                                        // a fixed path appended, or a built-in address when the
                                        // parameter is empty. The UPDATE appends each voucher's
                                        // own fchrRetailVouchID to that prefix and sets
                                        // finteInvoiceState to 1.
                                        string retailServeraddr = Tools.GetStringSysPara("EinvoiceServerName");
                                        if (string.IsNullOrEmpty(retailServeraddr))
                                        {
                                            retailServeraddr = "http://einvoice.example/retail/index?guid=";  //互联网版
                                        }
                                        else
                                        {
                                            retailServeraddr += "/retail/index?guid=";  //私有化版本
                                        }
                                        string strSql = string.Format("SET NOCOUNT OFF;UPDATE RetailVouch SET fchreInvoiceURL='{0}'+convert(varchar(100),fchrRetailVouchID), finteInvoiceState=1 WHERE fchrRetailVouchID IN ({1})", retailServeraddr.Replace("'", "''"), fchrRetailVouchIdSQL);
                                        SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
                                    }
                                }
                            }
                        }
                    }

                    if (objTrans != null)
                    {
                        bool isSaveSavingCardWrite = true;
                        if (retailSession.payString != "退" && retailSession.sellBill.FactSellMoneyTotal > 0 && retailSession.sellBill.PresellBillState != (int)PresellBillState.PickUp_VipSaleBill && retailSession.sellBill.PresellBillState != (int)PresellBillState.PickUp_BarcodeSaleBill)
                        {
                            isSaveSavingCardWrite = false;
                        }
                        SavingCardOperator operator1 = new SavingCardOperator();
                        SavingCardOperator.WriteCard(isSaveSavingCardWrite, retailSession.savingCard, ref errorMessage, true, false);
                    }
                }

                // Only paths that reach the end of the try block close the connection here and
                // reset the detail data's counter with ClearCounter.
                if (objConn.State == ConnectionState.Open)
                {
                    SqlAccess.Close(objConn as SqlConnection);
                }
                objDetailData.ClearCounter();

            }
            catch (Exception ex)
            {
                // Any exception, including the ones thrown deliberately above, becomes a false
                // result, with errorMessage set to the resource prefix plus the exception's full
                // text.
                errorMessage = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0204 + ex;
                Logger.WriteLine(errorMessage);
                isSuccess = false;
            }
            finally
            {
                // On any failure, the external charges made before the save are undone in order:
                // bank, AllinPay, WeChat, Alipay. Each reversal is preceded by a warning box that
                // the user must confirm.
                if (!isSuccess)
                {
                    if (!string.IsNullOrEmpty(bankPosMessage))
                    {
                        //增加银商要求的校验
                        string[] resultMessage = bankPosMessage.Split('|');
                        if (resultMessage.Length == 2)
                        {
                            // For example, a bankPosMessage of "V1|88.50" gives VoucherCode "V1"
                            // and TradeMoney 88.50. The amount is parsed with Convert.ToDecimal,
                            // so it must be a valid number in the current culture.
                            RetailMessageBox.ShowWarning("单据保存失败，请按下确定以撤销银联交易！");
                            BankPosInfo bankInfo = new BankPosInfo();
                            bankInfo.TradeMoney = Convert.ToDecimal(resultMessage[1]);
                            bankInfo.VoucherCode = resultMessage[0];
                            bankInfo.BankPosType = "01";
                            UndoBankPay(ref bankInfo);
                            IsSubsequent = false;
                            bankPosMessage = string.Empty;
                        }
                    }
                    // The AllinPay reversal is keyed on the response amount that DoAllinPay
                    // filled, and it uses the same request and response objects.
                    if (!string.IsNullOrEmpty(tongLianPayResponseData.amount))
                    {
                        RetailMessageBox.ShowWarning("单据保存失败，请按下确定以撤销通联交易！");
                        UndoAllinPay(tongLianPayRequestData, tongLianPayResponseData, ref errorMessage);
                        IsSubsequent = false;
                    }
                    if (_listWxPayParameter != null && _listWxPayParameter.Count > 0)
                    {
                        RetailMessageBox.ShowWarning("单据保存失败，请按下确定以撤销微信支付交易！");
                        UndoWXPay(_wxPayParameter, ref errorMessage, _listWxPayParameter);
                        IsSubsequent = false;
                    }
                    if (_listAliPayParameter != null && _listAliPayParameter.Count > 0)
                    {
                        RetailMessageBox.ShowWarning("单据保存失败，请按下确定以撤销支付宝支付交易！");
                        UndoAliPay(_aliPayParameter, ref errorMessage, _listAliPayParameter);
                        IsSubsequent = false;
                    }
                    // Chan charges get only a warning to cancel them on the terminal by hand,
                    // under the same two-part test. Sand charges get no handling in this block.
                    if (!string.IsNullOrEmpty(chanPosMessage))
                    {
                        //增加是否在PPos终端上撤销的判断
                        string[] resultMessage = chanPosMessage.Split('|');
                        if (resultMessage.Length == 2)
                        {
                            RetailMessageBox.ShowWarning("单据保存失败，请手工在pos机上撤销畅捷支付交易！");
                        }
                    }
                }
                // errorMessage is logged on every exit, including an empty string after a clean
                // save.
                Logger.WriteLine(errorMessage);

                // After a rollback, objTrans is still set and is disposed here. After a successful
                // commit it is already null, so this is skipped.
                if (objTrans != null)
                {
                    objTrans.Dispose();
                    objTrans = null;
                }
            }
            // Any path through the catch returns false. The early invoice returns inside the try
            // return true directly, and the finally block still runs for them.
            return isSuccess;
        }

        #endregion
    }
}
