/*
 * Takes a retail bill's payment at the till and saves it as a gathering voucher. TransactionSave
 * runs the whole sequence: it reloads the bill's detail, serial-number, card and token data, and
 * checks serial numbers. It then charges the bank card, WeChat and Alipay, and saves the voucher
 * inside one SQL transaction. After that it writes saving cards, gift tokens and electronic
 * payment codes, and either rolls everything back or commits with retries. DoWXPay builds the
 * WeChat pay or refund requests from the bill's detail rows and submits them, offering the cashier
 * a retry on failure. EscapeSqlValue doubles single quotes in every value placed into the SQL text
 * built here.
 */
using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Busniness.LogicLayer;
using System.Collections.Generic;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Components;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Data.Classes;
using System.Data.SqlClient;

namespace UFIDA.Retail.GatheringReceipt
{
    public partial class FormPay : UFormBaseNew, ICheckableForm
    {
        /// <summary>
        /// Converts the value with Convert.ToString and doubles each single quote so the text can
        /// sit inside a quoted SQL literal; a null result becomes an empty string. Example: O'Neil
        /// becomes O''Neil.
        /// </summary>
        private static string EscapeSqlValue(object value)
        {
            string text = Convert.ToString(value);
            return text == null ? string.Empty : text.Replace("'", "''");
        }

        #region 微信支付方法
        /// <summary>
        /// Returns true when the WeChat step succeeds or when no detail row is flagged for WeChat.
        /// Failures are reported through strOutMsg; isSubsequent is cleared when the cashier
        /// cancels or gives up. Refunds add one request per original payment to wxPayParameters,
        /// while a sale adds the shared wxPayParameter itself. The caller later passes
        /// wxPayParameter to WriteWXPayRecord.
        /// </summary>
        private bool DoWXPay(DataTable objMainData, DataSet objBillData, WXPayParameter wxPayParameter, ref string strOutMsg,
                                    ref bool isSubsequent, List<WXPayParameter> wxPayParameters)
        {
            // Stays true unless a refund cannot be matched to an original bill or a submission is
            // abandoned; any exception also turns it false in the catch block.
            bool bResult = true;
            WXPayOnLineHelper onLineHelper = new WXPayOnLineHelper();
            try
            {
                DataRow drMain = objBillData.Tables["Main"].Rows[0];
                DataRow drMainFirst = objMainData.Rows[0];
                // Only detail rows whose fbitWXPay flag is set take part; all other settlement
                // rows are skipped.
                foreach (DataRow drDetail in objBillData.Tables["Detail"].Rows)
                {
                    if (!Tools.GetBoolColumnValue(drDetail["fbitWXPay"]))
                        continue;
                    // Sign decides the direction: a positive amount is a sale and a negative one
                    // is a refund. A zero amount builds no request.
                    decimal money = Convert.ToDecimal(drDetail["flotMoney"]);

                    #region 正向交易，或处于逆向交易状态
                    // The parameter is first filled as a sale and is switched to a refund below
                    // when the refund condition holds.
                    if (money != 0)
                    {
                        wxPayParameter.negative = 0;
                        wxPayParameter.operateType = WXPayOperateType.支付;
                        // Merchant order number, built from the account code, the store code and a
                        // timestamp down to milliseconds, so two calls in the same millisecond
                        // would produce the same number.
                        wxPayParameter.outTradNO = Tools.GetStringSysPara("AccountCode") +
                                                   Tools.GetStringSysPara("StoreCode") +
                                                   DateTime.Now.ToString("yyyyMMddhhmmssfff");
                        wxPayParameter.transDate = Tools.GetStringColumnValue(drMainFirst["fdtmDate"]);
                        wxPayParameter.body = "门店" + Tools.GetStringSysPara("StoreName") + "销售";
                        // The fee is sent in cents as a whole number: money -12.34 gives |−12.34|
                        // × 100 = 1234, formatted as "1234".
                        wxPayParameter.totalFee = (Math.Abs(money) * 100).ToString("0");
                        string billDetailID = Tools.GetStringColumnValue(drDetail["fchrGatheringVouchDetailID"]);
                        // Because negative was just set to 0, the refund branch runs when
                        // IsAllBack is set or the amount is negative.
                        if (IsAllBack || (wxPayParameter.negative == 0 && money < 0) || (wxPayParameter.negative == 1 && money > 0))
                        {
                            wxPayParameter.negative = 1;
                            wxPayParameter.operateType = WXPayOperateType.退款;
                            wxPayParameter.outRefundNO = wxPayParameter.outTradNO;
                            wxPayParameter.body = "门店" + Tools.GetStringSysPara("StoreName") + "退货";
                            wxPayParameter.reFundFee = wxPayParameter.totalFee;
                            string skipCoRVID = Tools.GetStringColumnValue(objMainData.Rows[0]["fchrCoRetailVouchID"]);

                            #region 获取被退单据的对应付款记录信息

                            // A WeChat refund is only allowed against an original bill; the
                            // original voucher id comes from the RetailVouch row the caller
                            // loaded.
                            skipCoRVID = Tools.GetStringColumnValue(objMainData.Rows[0]["fchrCoRetailVouchID"]);
                            if (string.IsNullOrEmpty(skipCoRVID))
                            {
                                //取消微信支付，提示
                                bResult = false;
                                strOutMsg = "非原单退货，不能使用微信支付！";
                            }
                            else
                            {
                                // Reads the WeChat payment records (ftinType 2) of every gathering
                                // voucher written off against the original bill, with trade money
                                // rounded to two decimals.
                                string sql = string.Format(@"SELECT fchrTradeDate,fchrVoucherCode,fchrReferenceCode,fchrSettleID,convert(decimal(20,2),fchrTradeMoney) as fchrTradeMoney FROM GatheringVouchBankPosDetail WITH(NOLOCK)  WHERE ftinType= 2 AND fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM PaymentWrite WITH(NOLOCK) WHERE fchrRetailVouchID='{0}')", EscapeSqlValue(skipCoRVID));
                                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                                // Throwing here lands in the catch block, so the cashier sees this
                                // text prefixed with the interface-error message and the method
                                // returns false.
                                if (dt == null || dt.Rows.Count == 0)
                                {
                                    throw new Exception("查询不到对应的微信支付记录，请不要使用微信支付结算方式！");
                                }
                                //计算总额
                                decimal sumMoney = (decimal)dt.Compute(@"sum(fchrTradeMoney)", null);
                                // Stored trade money is in cents, so the sum is divided by 100
                                // before comparing. Example: a refund of -12.34 and original
                                // records summing 1234 give 12.34 = 12.34 and pass; any difference
                                // aborts the refund.
                                if (Math.Abs(money) != Convert.ToDecimal(sumMoney) / 100)
                                {
                                    throw new Exception("退款金额与原单微信支付金额不符，不能使用微信退款！");
                                }
                                // One refund request is made per original payment record, so a
                                // bill paid in two WeChat transactions is refunded in two calls.
                                foreach (DataRow drPay in dt.Rows)//几笔原付款记录
                                {
                                    WXPayParameter subWXPayParameter = new WXPayParameter();
                                    subWXPayParameter.negative = wxPayParameter.negative;
                                    subWXPayParameter.operateType = wxPayParameter.operateType;
                                    // Every sub-refund shares the newly generated order number as
                                    // its refund number, while its own order number, transaction
                                    // id and date come from the original record.
                                    subWXPayParameter.outRefundNO = wxPayParameter.outTradNO;
                                    subWXPayParameter.body = wxPayParameter.body;

                                    subWXPayParameter.transactionID = Tools.GetStringColumnValue(drPay["fchrReferenceCode"]);
                                    subWXPayParameter.transDate = Tools.GetStringColumnValue(drPay["fchrTradeDate"]);
                                    subWXPayParameter.outTradNO = Tools.GetStringColumnValue(drPay["fchrVoucherCode"]);
                                    // The original trade money, already in cents, is formatted
                                    // without decimals: 1234.00 becomes "1234". The full amount of
                                    // that record is refunded.
                                    subWXPayParameter.totalFee = Tools.GetDblColumnValue(drPay["fchrTradeMoney"]).ToString("0");
                                    subWXPayParameter.reFundFee = subWXPayParameter.totalFee;
                                    wxPayParameters.Add(subWXPayParameter);
                                }
                            }

                            #endregion
                        }
                        else
                        {
                            // A sale goes out as a single request using the parameter filled
                            // above.
                            wxPayParameters.Add(wxPayParameter);
                        }
                    }

                    #region 弹出扫码界面
                    // Only a sale needs the customer's payment code scanned; a refund relies on
                    // the original transaction ids instead.
                    if (wxPayParameter.negative == 0)
                    {
                        //正拣转向后，先扫码获得Code
                        FormWXScan formWXScan = new FormWXScan();
                        formWXScan.ScanType = 0;
                        formWXScan.Text = "微信支付";
                        formWXScan.StartPosition = FormStartPosition.CenterScreen;
                        // The scanned authorization code is stored on the shared parameter before
                        // submission. Cancelling the dialog returns false at once, without sending
                        // any request.
                        if (formWXScan.ShowDialog() == DialogResult.OK)
                        {
                            wxPayParameter.authCode = formWXScan.AuthCode;
                        }
                        else
                        {
                            strOutMsg = "微信支付被取消！";
                            isSubsequent = false;
                            return false;
                        }
                    }

                    #endregion
                    // Skipped when the refund could not be matched to an original bill, so nothing
                    // is sent to WeChat in that case.
                    if (bResult)
                    {
                        foreach (WXPayParameter aWxPayParameter in wxPayParameters)
                        {
                            // A non-zero result from WXPay means failure. The same request is
                            // resubmitted for as long as the cashier answers Yes.
                            while (WXPayOnLineHelper.WXPay(aWxPayParameter, ref strOutMsg) != 0)
                            {
                                if (!string.IsNullOrEmpty(strOutMsg))
                                {
                                    // When the reply reports the order as revoked or the payment
                                    // as cancelled, retrying cannot succeed, so the loop ends
                                    // without asking the cashier.
                                    if (strOutMsg.IndexOf("订单已撤销") != -1 || strOutMsg.IndexOf("微信支付已取消") != -1)
                                    {
                                        isSubsequent = false;
                                        strOutMsg = "微信支付支付失败，" + strOutMsg;
                                        bResult = false;
                                        break;
                                    }
                                    // Yes resubmits the same request. No clears the message, so
                                    // the caller shows nothing further for this case.
                                    if (DialogResult.Yes == RetailMessageBox.ShowQuestion(string.Format("微信支付支付失败，{0}\r\n是否再次提交支付？", strOutMsg)))
                                        continue;
                                    else
                                    {
                                        //不接着走了
                                        isSubsequent = false;
                                        strOutMsg = "";
                                        bResult = false;
                                        break;
                                    }
                                }
                                // Reached only when WXPay failed with an empty message; the
                                // cashier is asked with a generic unknown-reason prompt.
                                if (DialogResult.Yes != RetailMessageBox.ShowQuestion("微信支付支付失败，未知原因！\r\n是否再次提交支付？"))
                                {
                                    isSubsequent = false;
                                    bResult = false;
                                    break;
                                }
                            }
                        }
                        // Once a WeChat row has been processed with bResult still true, the detail
                        // loop stops, so at most one WeChat row is sent per call.
                        break;
                    }
                    #endregion
                }
            }
            catch (Exception ex)
            {
                // Any exception, including the two refund checks thrown above, ends as false with
                // the exception text wrapped into the interface-error message.
                bResult = false;
                strOutMsg = string.Format("调用微信支付支付接口异常：{0}", ex.Message);
            }


            return bResult;

        }
        #endregion



        /// <summary>
        /// Returns true only when the voucher and all related writes have succeeded. Most failures
        /// roll back the transaction and show a message. The order is fixed: external charges
        /// (bank, WeChat, Alipay) happen before the voucher is saved in the transaction. Payment
        /// records, the offline flag and electronic codes are written inside the same transaction,
        /// which is committed last.
        /// </summary>
        private bool TransactionSave(ref bool IsSubsequent)
        {
            bool bWriteSnSuccess = false;
            bool bWriteTokenSuccess = false;
            bool isWriteSuccess = true;
            string message = "";
            bool bIsOffLine = false;
            string strOutMsg = "";
            bool bNeedWriteMember = false;//是否会员充值
            bool bIsECOrder = true;

            // GetOffLineState must report true for the save to go ahead; when it reports false,
            // false is returned before any data is built or any connection is opened.
            bIsOffLine = GetOffLineState(ref iOffLine);
            WXPayParameter wxPayparamenter = new WXPayParameter();
            AliPayParameter aliPayparamenter = new AliPayParameter();
            List<AliPayParameter> aliPayparamenters = new List<AliPayParameter>();
            List<WXPayParameter> wxPayparamenters = new List<WXPayParameter>();
            BankPosInfo bankPosInfo = new BankPosInfo();
            ChanPosInfo chanPosInfo = new ChanPosInfo();

            if (!bIsOffLine)
            {
                return bIsOffLine;
            }

            //insert into GatheringVouch 
            InitGatheringData();
            try
            {
                GatheringDataHelper payHelp = new GatheringDataHelper();
                DataSet dsReceiveMethod = null;
                #region 收钱修改
                // In ReceiveMethod "1" mode the bill is re-read from the database, so the
                // serial-number, card and token checks below work on stored data rather than on
                // the form.
                if (Tools.GetStringSysPara("ReceiveMethod") == "1")
                {
                    //解决收款时，退的赠品串货的问题
                    string strSql = string.Format(@"SELECT CAST(RetailVouchDetail.fchrItemID AS NVARCHAR(50)) AS fchrItemID,CASE WHEN ISNULL(RetailVouch.fbitNegative,0)=0 THEN flotQuantity ELSE 0-flotQuantity END AS flotQuantity,* 
                                                FROM RetailVouchDetail WITH(NOLOCK) 
                                                INNER JOIN RetailVouch WITH(NOLOCK) ON RetailVouchDetail.fchrRetailVouchID = RetailVouch.fchrRetailVouchID 
                                                INNER JOIN Item WITH(NOLOCK) ON RetailVouchDetail.fchrItemID = Item.fchrItemID 
                                                WHERE RetailVouch.fchrRetailVouchID ='{0}' AND ISNULL(ftinOffLine,0) = 0 
                                                SELECT * FROM RetailSerialNo WITH(NOLOCK) WHERE fchrReceiptID = '{0}';
                                                SELECT * FROM ReceiptSavingCardNO WITH(NOLOCK) WHERE fchrReceiptID = '{0}';
                                                SELECT ReceiptGiftTokenNO.*,RetailVouchDetail.flotQuotePrice AS flotAmount FROM ReceiptGiftTokenNO WITH(NOLOCK)
                                                INNER JOIN RetailVouchDetail WITH(NOLOCK) ON RetailVouchDetail.fchrRetailVouchDetailId = ReceiptGiftTokenNO.fchrReceiptDetailID
                                                WHERE ReceiptGiftTokenNO.fchrReceiptID = '{0}';
                                                SELECT * FROM RetailVouchElecGiftToken WITH(NOLOCK) WHERE fchrRetailVouchID='{0}'", EscapeSqlValue(RetailVouchID));
                    // The batch returns up to five result sets in a fixed order: detail with
                    // signed quantities (negated for a negative bill), serial numbers, saving card
                    // numbers, gift tokens priced from the detail quote price, and electronic gift
                    // tokens. They are named in that order below.
                    dsReceiveMethod = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSql);

                    if (dsReceiveMethod != null && dsReceiveMethod.Tables.Count >= 3)
                    {
                        dsReceiveMethod.Tables[0].TableName = "DTDetail";
                        dsReceiveMethod.Tables[1].TableName = "DTSerialNo";
                        dsReceiveMethod.Tables[2].TableName = "DTSavingCardNO";
                        dsReceiveMethod.Tables[3].TableName = "DTGiftTokenNO";
                        dsReceiveMethod.Tables[4].TableName = "RetailVouchElecGiftToken";
                        // BillDate travels with the dataset as an extended property for the
                        // checker calls that receive it.
                        dsReceiveMethod.ExtendedProperties.Add("BillDate", this.BillDate);
                    }

                    DataSet ds = new DataSet("Main");

                    DataTable table = new DataTable("Main");

                    // billData is rebuilt from fresh main and detail tables; when
                    // CreateDetailTable fails, the method returns before any connection or
                    // transaction exists.
                    this.CreateMainTable(ds);

                    isSuccess = this.CreateDetailTable(ds);

                    if (!isSuccess)
                        return isSuccess;

                    this.billData = ds;
                }
                #endregion
                SqlConnection conn = new SqlConnection(SysPara.ConnectionString);
                if (conn == null) return false;

                if (conn.State != ConnectionState.Open)
                {
                    // Everything written through trans below shares this one connection and is
                    // committed or rolled back together.
                    SqlAccess.Open(conn);
                }
                //创建一个事务
                IDbTransaction trans = SqlAccess.BeginTransaction(conn);

                // The checker compares detail rows by fchrRetailVouchDetailID and carries the
                // member consumer id for the serial-number and saving-card checks.
                BeforeSaveChecker checker = new BeforeSaveChecker();
                checker.DetailPKID = "fchrRetailVouchDetailID";
                checker.IsGift = false;
                //是否联机销售
                checker.VIPConsumerID = VipConsumerID;

                #region 写卡
                if (Tools.GetStringSysPara("ReceiveMethod") == "1" && dsReceiveMethod != null && dsReceiveMethod.Tables.Count >= 3)
                {
                    if (PresellBillState == 0 || PresellBillState == 3 || PresellBillState == 4)
                    {
                        //进代收模式的第一次收银  或者 已收定金未下单的单据    才调用序列号校验
                        if (dsReceiveMethod.Tables[0].Rows.Count > 0)
                        {
                            // The check runs only when the bill has serial numbers or gift-token
                            // numbers to occupy.
                            if (dsReceiveMethod.Tables[1].Rows.Count > 0 || dsReceiveMethod.Tables[3].Rows.Count > 0)//有序列号
                            {
                                bool isLast = false;
                                // The first call passes true and reports through isLast whether
                                // this is the final step. In that case the bill is only marked
                                // uploadable; otherwise a second call with false performs the
                                // write.
                                isWriteSuccess = checker.DoCheckSerialNo(dsReceiveMethod, ref message, ref isLast, true);
                                if (!isWriteSuccess && !string.IsNullOrEmpty(message))
                                {
                                    RetailMessageBox.ShowExclamation(message);
                                    return false;
                                }
                                if (isWriteSuccess)
                                {
                                    if (isLast)
                                    {
                                        //第一次收银，序列号就会被收银对象的分支机构信息占用
                                        //令单据可以处理为可以被上传
                                        SqlAccess.ExecuteNonQuery(trans, CommandType.Text, string.Format("UPDATE RetailVouch SET ftinOffLine = 2 WHERE  fchrRetailVouchID ='{0}'", EscapeSqlValue(this.RetailVouchID)));
                                    }
                                    else
                                    {
                                        // A successful second call sets bWriteSnSuccess, so the
                                        // serial numbers can be released with CancelSerialNo if a
                                        // later step fails.
                                        isWriteSuccess = checker.DoCheckSerialNo(dsReceiveMethod, ref message, ref isLast, false);
                                        if (isWriteSuccess)
                                        {
                                            bWriteSnSuccess = true;
                                        }
                                        if (!isWriteSuccess && !string.IsNullOrEmpty(message))
                                        {
                                            RetailMessageBox.ShowExclamation(message);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                #endregion
                #region 上传遗留问题
                // dtRetailVouch supplies the bill date and the original voucher id; the payment
                // methods read both from its first row.
                DataSet ds_bill = BillData;
                string sqlRetailVouch = string.Format(@"SELECT fdtmDate,fchrCoRetailVouchID FROM RetailVouch WITH(NOLOCK)  WHERE fchrRetailVouchID='{0}'", EscapeSqlValue(this.RetailVouchID));
                DataTable dtRetailVouch = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlRetailVouch);
                string cardMessage = string.Empty;
                string strCardXml = string.Empty;
                //信用卡
                if (isWriteSuccess && ds_bill != null && ds_bill.Tables.Count > 0)
                {
                    // Bank card payment runs first. cardMessage gets the terminal's reply, and
                    // bankPosInfo is kept for writing the bank record later in the transaction.
                    isWriteSuccess = DoBankPay(dtRetailVouch, ds_bill, ref cardMessage, ref strOutMsg, ref bankPosInfo,
                                               ref IsSubsequent);
                }
                //微信支付
                if (isWriteSuccess && ds_bill != null && ds_bill.Tables.Count > 0)
                {
                    // WeChat runs only if the bank step succeeded; each payment method is skipped
                    // once an earlier one has failed.
                    isWriteSuccess = DoWXPay(dtRetailVouch, ds_bill, wxPayparamenter, ref strOutMsg, ref IsSubsequent,
                                             wxPayparamenters);
                }
                //支付宝支付
                if (isWriteSuccess && ds_bill != null && ds_bill.Tables.Count > 0)
                {
                    isWriteSuccess = DoAliPay(dtRetailVouch, ds_bill, aliPayparamenter, ref strOutMsg, ref IsSubsequent,
                                              aliPayparamenters);
                }
                // A refused bank card or online payment tells the cashier why: the failure branch
                // below reuses strOutMsg for the card cancel and shows only that.
                if (!isWriteSuccess && !string.IsNullOrEmpty(strOutMsg))
                {
                    RetailMessageBox.ShowExclamation(strOutMsg);
                }
                if (isWriteSuccess)
                {
                    // The voucher is saved inside the transaction only after every external charge
                    // has succeeded.
                    isWriteSuccess = payHelp.SaveVouch(gatheringData, trans, ref IsSubsequent, ref strOutMsg);
                    if (!isWriteSuccess)
                    {
                        RetailMessageBox.ShowExclamation(strOutMsg);
                    }
                }
                #endregion
                #region 写卡操作

                #region 存储卡收款

                if (isWriteSuccess)
                {
                    //保证收款单修改已经提交
                    if (this.PayString == "退")
                    {
                        // For a return (PayString "退"), the saving-card check below is called with
                        // false as its last argument.
                        bIsECOrder = false;
                    }
                    if (dsReceiveMethod != null)
                    {
                        // A member write is needed when the bill has saving card numbers or any
                        // detail row flagged fbitIsStoredCard = 1.
                        if (dsReceiveMethod.Tables["DTSavingCardNO"] != null && dsReceiveMethod.Tables["DTSavingCardNO"].Rows.Count > 0)
                        {
                            bNeedWriteMember = true;
                        }
                        else
                        {
                            // Select runs on a copy, so the loaded detail table is not touched by
                            // the lookup.
                            DataTable dtSub = dsReceiveMethod.Tables["DTDetail"].Copy();
                            DataRow[] drsub = dtSub.Select("fbitIsStoredCard=1");
                            if (drsub != null && drsub.Length > 0)
                            {
                                bNeedWriteMember = true;
                            }
                        }
                    }
                    bool isLast = true;
                    if (bNeedWriteMember)
                    {
                        // A failure here is shown to the cashier and leaves isWriteSuccess false,
                        // which leads to the rollback further down.
                        isWriteSuccess = checker.DoCheckSavingCardNO(dsReceiveMethod, ref message, ref isLast, bIsECOrder);
                        if (!isWriteSuccess && !string.IsNullOrEmpty(message))
                        {
                            RetailMessageBox.ShowExclamation(message);
                        }
                    }
                }

                #endregion

                #region 礼金券收款
                // When gift-token rows exist their serial numbers are saved, and success is
                // remembered so they can be cancelled if a later step fails.
                if (isWriteSuccess && gatheringData.dtGiftToken != null && gatheringData.dtGiftToken.Rows.Count > 0)
                {
                    DataTable dtTemp = gatheringData.dtGiftToken.Copy();
                    if (dtTemp.Columns.Contains("fbitIsUYL"))
                    {
                        DataRow[] drs = dtTemp.Select("fbitIsUYL = 1");

                        foreach (DataRow dr in drs)
                        {
                            dr.Delete();
                        }
                        dtTemp.AcceptChanges();
                    }
                    isWriteSuccess = SaveSerialNo(gatheringData.dtGiftToken);
                    if (isWriteSuccess)
                    {
                        bWriteTokenSuccess = true;
                    }
                }
                #endregion
                #endregion
                // Compensating steps for writes made outside the transaction: serial numbers and
                // gift tokens that were already occupied are released, because the rollback cannot
                // undo them.
                if (!isWriteSuccess)
                {
                    //添加对应处理
                    if (bWriteSnSuccess)
                    {
                        message = "";
                        checker.CancelSerialNo(dsReceiveMethod, ref message);
                    }
                    if (bWriteTokenSuccess)
                    {
                        CancelSerialNo(gatheringData.dtGiftToken);
                    }
                }
                //上传会员信息失败时回滚事物，因此当真正提交事物前时要做的操作安排在这
                if (isWriteSuccess && !string.IsNullOrEmpty(cardMessage))
                {
                    string[] strMesBank;
                    string pStrMesBank = cardMessage;
                    char[] arrSeparatorBank = { '|' };
                    // The bank record is written only when the card message splits on '|' into
                    // exactly two parts, for example "A|B"; any other shape writes no bank record.
                    strMesBank = pStrMesBank.Split(arrSeparatorBank);
                    if (strMesBank.Length == 2)
                    {
                        isWriteSuccess = WriteBankPayRecord(trans, dtRetailVouch, ds_bill, ref cardMessage, ref strOutMsg, bankPosInfo);
                    }
                }
                // WeChat and Alipay records are written inside the transaction using the
                // parameters the payment calls filled.
                if (isWriteSuccess && ds_bill != null && ds_bill.Tables.Count > 0)
                {
                    isWriteSuccess = WriteWXPayRecord(trans, dtRetailVouch, ds_bill, wxPayparamenter, ref strOutMsg);
                }
                if (isWriteSuccess && ds_bill != null && ds_bill.Tables.Count > 0)
                {
                    isWriteSuccess = WriteAliPayRecord(trans, dtRetailVouch, ds_bill, aliPayparamenter, ref strOutMsg);
                }

                if (isWriteSuccess)
                {
                    // Only a bill still flagged 1 is changed to 2, inside the same transaction, so
                    // a rollback leaves it as it was.
                    SqlAccess.ExecuteNonQuery(trans, CommandType.Text, string.Format("UPDATE RetailVouch SET ftinOffLine = 2 WHERE ftinOffLine = 1 AND  fchrRetailVouchID ='{0}'", EscapeSqlValue(this.RetailVouchID)));
                    bool IsCancel = false;
                    // Returns, full returns, presell states 5 and 6, and model calls write saving
                    // cards as a cancellation.
                    if (gatheringData.payString == "退" || gatheringData.IsAllBackItem || gatheringData.PresellBillState == 5 || gatheringData.PresellBillState == 6 ||
                gatheringData.IsModelCall)
                    {
                        IsCancel = true;
                    }
                    //保存存储卡并打印凭证
                    SavingCardOperator SavingCardOperator = new SavingCardOperator();
                    // The card write result replaces isWriteSuccess, so a failed card write also
                    // leads to the rollback below.
                    isWriteSuccess = SavingCardOperator.WriteCard(IsCancel, gatheringData.savingCards, ref strOutMsg, false, payHelp.IsUploadOnline(gatheringData.oweCustomer));

                    #region 联机失败记录处理
                    //执行完写卡操作以后需要 删除掉之前的卡类型与num的关系
                    if (bNeedWriteMember && Tools.GetStringSysPara("ReceiveMethod") == "1")
                    {
                        string vip = "";
                        // Once cards are written, the failed-online records of the whole bill are
                        // removed inside the transaction.
                        vip = string.Format(@"DELETE FROM OnLineFailedRecord WHERE fchrMainID = '{0}'", EscapeSqlValue(gatheringData.retailVouchID));
                        SqlAccess.ExecuteNonQuery(trans, CommandType.Text, vip);
                    }
                    if (gatheringData.savingCards != null && gatheringData.savingCards.Count > 0 && !string.IsNullOrEmpty(gatheringData.GatheringDetailID))
                    {
                        string vip = "";
                        vip = string.Format(@"DELETE FROM OnLineFailedRecord WHERE fchrID='{0}'", EscapeSqlValue(gatheringData.GatheringDetailID));
                        SqlAccess.ExecuteNonQuery(trans, CommandType.Text, vip);
                    }
                    #endregion
                }
                else
                {
                    #region 联机失败记录处理
                    if (gatheringData.savingCards != null && gatheringData.savingCards.Count > 0 && !string.IsNullOrEmpty(gatheringData.GatheringDetailID))
                    {
                        //说明卡的任务是在上面执行的服务器端的联机，这时如果上传失败则直接改变服务表状态位即可
                        string vip = "";
                        // Uses the connection string rather than trans, so this state change runs
                        // on its own connection and the rollback below does not undo it.
                        vip = string.Format(@"UPDATE OnLineFailedRecord SET ftinState = 1 WHERE fchrID='{0}'", EscapeSqlValue(gatheringData.GatheringDetailID));
                        SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, vip);
                    }

                    #endregion
                }

                // Set by SetBackElecGiftToken when electronic payment codes were locked; it
                // decides whether they must be released on failure.
                bool isLockCode = false;

                #region 电子支付码
                DataSet dsRecoverySub = null;
                if (isWriteSuccess && Tools.GetStringSysPara("ReceiveMethod") == "1")
                {
                    if (PresellBillState == 0 || PresellBillState == 3 || PresellBillState == 4)
                    {
                        // Runs only when the bill has electronic gift tokens: the fifth result set
                        // read at the start.
                        if (dsReceiveMethod.Tables[4].Rows.Count > 0)
                        {

                            //第一次以及未下单收银，获取电子支付码
                            isWriteSuccess = SNOnlineOperator.SetBackElecGiftToken(SNOperationType.PayCash, SysPara.GetString("AccountId"),
                                                                        SysPara.GetString("StoreId"), VipConsumerID, m_sRetailVouchID,
                                                                        retailVouchDate, dsReceiveMethod.Tables[0], ref strOutMsg, ref isLockCode);
                            if (isWriteSuccess)
                            {
                                // The untouched copy keeps the original detail, so the lock can be
                                // undone with it if a later step fails.
                                dsRecoverySub = dsReceiveMethod.Copy();
                                // The table is emptied so that the rows checked after
                                // GetElecGiftToken are only those produced by that call.
                                dsReceiveMethod.Tables["RetailVouchElecGiftToken"].Rows.Clear();
                                isWriteSuccess = SNOnlineOperator.GetElecGiftToken(SNOperationType.GenCode, SysPara.GetString("AccountId"),
                                                                               SysPara.GetString("StoreId"), VipConsumerID, m_sRetailVouchID,
                                                                               retailVouchDate, dsReceiveMethod.Tables[0],
                                                                                ref strOutMsg);
                                if (isWriteSuccess && dsReceiveMethod.Tables.Contains("RetailVouchElecGiftToken") && dsReceiveMethod.Tables["RetailVouchElecGiftToken"].Rows.Count > 0)
                                {
                                    //写入电子支付码
                                    DataSet dsTemGT = new DataSet();
                                    dsTemGT.Tables.Add(dsReceiveMethod.Tables["RetailVouchElecGiftToken"].Copy());
                                    // New electronic payment codes are bulk-copied inside the
                                    // transaction and disappear with it on rollback.
                                    SqlAccess.ExecuteSqlBulkCopy(trans, SysPara.ConnectionString, dsTemGT);
                                }
                            }
                        }
                    }
                }
                if (!isWriteSuccess)
                {
                    //调用退电子支付锁
                    if (isLockCode && dsRecoverySub != null && dsReceiveMethod.Tables[4].Rows.Count > 0)
                    {
                        // Undoes the earlier lock using the saved copy of the detail, because the
                        // lock is held outside the database transaction.
                        isWriteSuccess = SNOnlineOperator.SetBackElecGiftToken(SNOperationType.GenCode, SysPara.GetString("AccountId"),
                                                                 SysPara.GetString("StoreId"), VipConsumerID, m_sRetailVouchID,
                                                                 retailVouchDate, dsRecoverySub.Tables[0], ref strOutMsg, ref isLockCode);
                    }
                }
                #endregion
                #region 回滚
                if (!isWriteSuccess)
                {
                    // The same cancellation rule as on success decides how the cards are written
                    // back before the rollback.
                    bool IsCancel = false;
                    if (gatheringData.payString == "退" || gatheringData.IsAllBackItem || gatheringData.PresellBillState == 5 || gatheringData.PresellBillState == 6 ||
                gatheringData.IsModelCall)
                    {
                        IsCancel = true;
                    }
                    //保存存储卡并打印凭证
                    SavingCardOperator SavingCardOperator = new SavingCardOperator();
                    strOutMsg = "";
                    // Clears the message first, so only the card write's own message is shown
                    // after the rollback.
                    SavingCardOperator.WriteCard(IsCancel, gatheringData.savingCards, ref strOutMsg, true, false);
                    if (trans != null)
                    {
                        trans.Rollback();
                    }
                    if (conn.State == ConnectionState.Open)
                    {
                        SqlAccess.Close(conn);
                    }
                    if (!string.IsNullOrEmpty(strOutMsg))
                    {
                        RetailMessageBox.ShowExclamation(strOutMsg);
                    }
                    // Always false here; the connection has been closed and the transaction rolled
                    // back.
                    return isWriteSuccess;
                }
                #endregion
                #region POS机修改代码（PS：将事务未提交的过程提升一个级别，解决事物阻塞）
                #region 提交
                if (trans != null)
                {
                    // Up to five commit attempts. A successful Commit sets trans to null and ends
                    // the loop; Application.DoEvents lets the form process messages between
                    // attempts.
                    int iTry = 0;
                    while (trans != null && iTry < 5)
                    {
                        try
                        {
                            trans.Commit();
                            iTry++;
                            trans.Dispose();//释放资源
                            trans = null;
                        }
                        catch
                        {
                        }
                        Application.DoEvents();
                    }

                    //最后一次提交，需要联网操作
                    if (trans == null && Tools.GetBoolSysPara("UEServer"))
                    {
                        //收钱的时候上传预售单到U9
                        string sqlPresell = string.Format(@"SELECT * FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{0}' AND fintPresellState IN (0,1,2,5,6);
                        SELECT RetailVouchDetail.*,Item.fchrItemName FROM RetailVouchDetail WITH(NOLOCK) 
                            INNER JOIN RetailVouch WITH(NOLOCK) ON RetailVouchDetail.fchrRetailVouchID = RetailVouch.fchrRetailVouchID  
                            LEFT JOIN Item WITH(NOLOCK) ON RetailVouchDetail.fchrItemID = Item.fchrItemID 
                        WHERE RetailVouchDetail.fchrRetailVouchID='{0}' AND RetailVouch.fintPresellState IN (0,1,2,5,6);", EscapeSqlValue(this.RetailVouchID));
                        // After a successful commit on a UEServer setup, presell bills in states
                        // 0, 1, 2, 5 or 6 are uploaded with their detail and item names.
                        DataSet dsPresellVouch = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sqlPresell);
                        // The upload runs only when both result sets came back. Its message is not
                        // shown, and the bill stays committed whatever the upload returns.
                        if (dsPresellVouch != null && dsPresellVouch.Tables.Count == 2)
                        {
                            dsPresellVouch.Tables[0].TableName = "RetailVouch";
                            dsPresellVouch.Tables[1].TableName = "RetailVouchDetail";
                            string presellMessage = string.Empty;
                            VIPOnlineOperater.UploadRetailDataAsync(dsPresellVouch, ref presellMessage);
                        }
                    }

                    if (Tools.GetIntSysPara("IseInvoice") != 0)
                    {
                        // Electronic invoicing is skipped for FormOWEPay; the save has already
                        // succeeded, so true is returned.
                        if (this is FormOWEPay)
                        {
                            return true;
                        }
                        double totalOweMoney = TotalOweMoney;
                        double totalRealMoney = TotalRealMoney;

                        // An invoice requested before the bill is fully paid is refused with a
                        // warning, yet the method still returns true because the payment itself is
                        // saved.
                        if (IsToeInvoice && totalRealMoney < totalOweMoney)
                        {
                            RetailMessageBox.ShowWarning("收款完毕才可开票！");
                            return true;
                        }

                        if (isECOrder)
                        {
                            RetailMessageBox.ShowWarning("自提收款不能打印电子发票！");
                            return true;
                        }

                        bool isApply = false;
                        // For a return against an original bill, the original's stored invoice URL
                        // tells whether that bill was invoiced; a non-empty URL triggers invoicing
                        // here too.
                        if (!string.IsNullOrEmpty(CoRetailVouchID))
                        {
                            string str = @"Select fchreInvoiceURL from RetailVouch Where fchrRetailVouchID = '{0}'";
                            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, string.Format(str, EscapeSqlValue(CoRetailVouchID)));
                            isApply = !string.IsNullOrEmpty(Tools.GetStringColumnValue(dt.Rows[0]["fchreInvoiceURL"]));
                        }
                        if (IsToeInvoice || isApply)
                        {

                            Logger.WriteLine("调用电子发票");
                            string strSql = string.Format(@"SELECT * FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';
                        SELECT RetailVouchDetail.*,Item.* FROM RetailVouchDetail WITH(NOLOCK) 
                            INNER JOIN RetailVouch WITH(NOLOCK) ON RetailVouchDetail.fchrRetailVouchID = RetailVouch.fchrRetailVouchID  
                            LEFT JOIN Item WITH(NOLOCK) ON RetailVouchDetail.fchrItemID = Item.fchrItemID 
                        WHERE RetailVouchDetail.fchrRetailVouchID='{0}';", EscapeSqlValue(RetailVouchID));
                            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSql);
                            ds.Tables[0].TableName = "Main";
                            ds.Tables[1].TableName = "Detail";
                            string msg = string.Empty;
                            // A result of 0 means the invoice was issued; any other value shows
                            // the returned message and stores nothing.
                            int result = Business.Common.InvoiceOnlineHelper.MakeInvoice(ds, ref msg);
                            if (result != 0)
                            {
                                RetailMessageBox.ShowExclamation(msg);
                            }
                            else
                            {
                                // The invoice link is built from the configured server name plus a
                                // fixed path, and a built-in default host is used when the
                                // parameter is empty.
                                string sContext = Tools.GetStringSysPara("EinvoiceServerName");
                                if (String.IsNullOrEmpty(sContext))
                                    sContext = "http://einvoice.example/retail/index?guid=";
                                else
                                    sContext = sContext + "/retail/index?guid=";

                                // The bill's own id is appended to the link and the invoice state
                                // is set to 1, outside the committed transaction.
                                string sql = string.Format(@"SET NOCOUNT OFF;UPDATE RetailVouch SET fchreInvoiceURL='{0}'+convert(varchar(100),fchrRetailVouchID), finteInvoiceState=1 WHERE fchrRetailVouchID = '{1}'", EscapeSqlValue(sContext), EscapeSqlValue(RetailVouchID));
                                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
                            }
                        }
                    }
                    //提交事务之后再写出卡信息
                    if (trans != null)
                    {
                        // Reached only when all five commit attempts failed, since a successful
                        // commit sets trans to null; the cards are then written with the same
                        // cancellation rule.
                        bool IsCancel = false;
                        if (gatheringData.payString == "退" || gatheringData.IsAllBackItem || gatheringData.PresellBillState == 5 || gatheringData.PresellBillState == 6 ||
                gatheringData.IsModelCall)
                        {
                            IsCancel = true;
                        }
                        //保存存储卡并打印凭证
                        SavingCardOperator SavingCardOperator = new SavingCardOperator();
                        SavingCardOperator.WriteCard(IsCancel, gatheringData.savingCards, ref strOutMsg, true, false);
                    }
                }

                #endregion
                #endregion
                // Closes the connection on the normal path; the early returns close it only in the
                // rollback branch.
                if (conn.State == ConnectionState.Open)
                {
                    SqlAccess.Close(conn);
                }
            }
            catch (Exception ex)
            {
                // Any exception is logged and ends the save as false, with no message box.
                Logger.WriteLine("事务提交报错：" + ex.Message);
                isWriteSuccess = false;
            }
            // False whenever a payment, save, card, token or code step failed; true once the
            // transaction was handled without an exception.
            return isWriteSuccess;
        }
    }
}
