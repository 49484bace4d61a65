/*
 * Runs the card-device and online payment steps of a gathering receipt and records what they did.
 * DoBankPay and DoAliPay call BankPos.Pay and AliPayOnLineHelper.AliPay, ask the cashier through
 * RetailMessageBox whether to retry a failure, and leave their results in shared objects: oInfo,
 * aliPayParameter and the aliParameters list. The Write*Record methods then insert one
 * GatheringVouchBankPosDetail row inside the caller's transaction, keyed by
 * this.gatheringData.gatheringVouchID and typed by ftinType (0 bank, 2 WeChat, 3 Alipay); refunds
 * read those rows back for the original retail voucher. The Undo* methods resend the same objects
 * as reversals. The Do and Write methods catch exceptions and report them through a bool and a ref
 * message.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Utility;



namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// [frmPay]
    /// </summary>
    public partial class FormPay : UFormBaseNew, ICheckableForm
    {
        #region 微信支付回写收款信息

        /// <summary>
        /// 微信支付回写收款信息
        /// </summary>
        /// <param name="transaction"></param>
        /// <param name="objBillData"></param>
        /// <param name="objMainData"></param>
        /// <param name="wxPayParameter"></param>
        /// <param name="strOutMsg"></param>
        /// <returns></returns>
        private bool WriteWXPayRecord(IDbTransaction transaction, DataTable objMainData, DataSet objBillData, WXPayParameter wxPayParameter, ref string strOutMsg)
        {
            // Only a thrown exception turns this false; an empty detail ID, voucher key or settle
            // ID makes the method return true without writing anything.
            bool flag = true;

            WXPayOnLineHelper wxPayOnLineHelper = new WXPayOnLineHelper();
            #region 微信支付回写收款信息

            try
            {
                // Reading row 0 of both tables means an empty or missing Main table or main data
                // throws into the outer catch before any detail row is looked at.
                DataRow pRow = objBillData.Tables["Main"].Rows[0];
                DataRow dRow = objMainData.Rows[0];

                // Only the first Detail row marked fbitWXPay is considered: every branch below
                // ends in break, so a second WeChat row is never written.
                foreach (DataRow row in objBillData.Tables["Detail"].Rows)
                {
                    if (Tools.GetBoolColumnValue(row["fbitWXPay"]))
                    {
                        decimal flotMoney = Convert.ToDecimal(row["flotMoney"]);
                        // A zero amount on that first WeChat row stops the scan outright instead
                        // of moving on to a later WeChat row.
                        if (flotMoney == 0)
                        {
                            break;
                        }
                        string strfchrGatheringVouchDetailID = Tools.GetStringColumnValue(row["fchrGatheringVouchDetailID"]);
                        if (flag && !string.IsNullOrEmpty(strfchrGatheringVouchDetailID))
                        {
                            try
                            {
                                // The voucher key comes from the saved gathering data, not from
                                // the bill's main row; when it or the row's settle ID is empty the
                                // insert is skipped and the scan still ends.
                                string strGatheringVouchID = this.gatheringData.gatheringVouchID;
                                string strSettleID = Tools.GetStringColumnValue(row["fchrSettleID"]);
                                if (!string.IsNullOrEmpty(strGatheringVouchID) && !string.IsNullOrEmpty(strSettleID))
                                {
                                    // Values are placed into the statement text with
                                    // string.Format; those taken from data go through
                                    // EscapeSqlValue, while the bank name and the empty card
                                    // number are literals. Placeholder {9} is unquoted because
                                    // ftinType is numeric.
                                    string sql = "INSERT INTO GatheringVouchBankPosDetail(fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, fchrTradeDate, fchrBankName, fchrCreditCode, fchrVoucherCode, fchrReferenceCode, fchrTradeMoney,ftinType) VALUES('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}',{9})";
                                    // For a refund (negative == 1) the voucher column holds the
                                    // refund number, otherwise the trade number; the amount column
                                    // gets totalFee as it stands.
                                    sql = string.Format(
                                         sql,
                                         EscapeSqlValue(strfchrGatheringVouchDetailID),//收款明细ID
                                         EscapeSqlValue(strGatheringVouchID),//收款单ID
                                         EscapeSqlValue(Tools.GetStringColumnValue(row["fchrSettleID"])),//结算ID
                                         EscapeSqlValue(wxPayParameter.transDate),//交易日期
                                         "微信支付",//银行名称
                                         "",//卡号
                                         EscapeSqlValue(wxPayParameter.negative == 1 ? wxPayParameter.outRefundNO : wxPayParameter.outTradNO),//凭证号
                                         EscapeSqlValue(wxPayParameter.transactionID),//参考码
                                         EscapeSqlValue(wxPayParameter.totalFee),//交易额
                                         2  //类型=2表示微信
                                         );
                                    // Runs on the caller's transaction, so the record commits or
                                    // rolls back together with the rest of the save.
                                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sql);
                                }
                                break;
                            }
                            catch (System.Exception err)
                            {
                                flag = false;
                                // An insert failure is reported through strOutMsg and ends the
                                // scan; the exception is not rethrown.
                                strOutMsg = string.Format("微信支付支付回写收款信息异常：{0}", err.Message); ;
                                break;
                            }

                        }
                        else
                        {
                            break;
                        }
                    }
                }

            }
            catch (System.Exception err)
            {
                // Also reached when flotMoney holds a value Convert.ToDecimal cannot read.
                flag = false;
                strOutMsg = string.Format("调用微信支付支付接口异常：{0}", err.Message);
            }
            #endregion
            return flag;

        }
        #endregion
        #region 撤销微信支付
        /// <summary>
        /// 撤销微信支付
        /// </summary>
        /// <param name="wxPayParameter"></param>
        /// <returns></returns>
        private bool UndoWXPay(WXPayParameter wxPayParameter, ref string messageOut, List<WXPayParameter> wxParameters)
        {
            // Reverses each WeChat transaction in wxParameters by resending it as a Negative
            // operation.
            bool flag = true;

            string strStoreCode = Tools.GetStringSysPara("StoreCode");
            string strEmployeeCode = Tools.GetStringSysPara("EmployeeCode");


            foreach (WXPayParameter parameter in wxParameters)
            {

                // Each entry is changed in place: negative cleared and operateType switched, so
                // after this the caller's objects no longer describe the original payment or
                // refund.
                parameter.negative = 0;
                //撤销支付
                parameter.operateType = WXPayOperateType.Negative;
                // For an entry that was a refund, its refund number replaces the trade number, so
                // the reversal targets the refund rather than the original payment.
                if (!string.IsNullOrEmpty(parameter.outRefundNO))
                {
                    parameter.outTradNO = parameter.outRefundNO;
                }

                // WXPay is repeated until it returns 0; when the cashier declines a retry, break
                // leaves only this while loop, so the remaining entries are still attempted and
                // the method returns false at the end.
                while (WXPayOnLineHelper.WXPay(parameter, ref messageOut) != 0)
                {
                    if (RetailMessageBox.ShowQuestion(String.Format("撤销微信支付失败：{0}\r\n是否重试？", messageOut)) != DialogResult.Yes)
                    {
                        flag = false;
                        break;
                    }
                }

            }



            return flag;
        }

        #endregion


        #region 支付宝支付处理
        /// <summary>
        /// Charges or refunds the first Alipay (fbitPaypal) Detail row with a non-zero amount, then
        /// sends every entry in aliParameters to AliPayOnLineHelper.AliPay until each succeeds or
        /// the cashier gives up. aliParameters ends up holding the objects actually sent, the shape
        /// UndoAliPay takes, and aliPayParameter is left prepared for WriteAliPayRecord. Returns
        /// false with strOutMsg on a cancelled scan, an unmatched refund, a declined retry or an
        /// exception; isSubsequent is only ever set to false here.
        /// </summary>
        private bool DoAliPay(DataTable objMainData, DataSet objBillData, AliPayParameter aliPayParameter, ref string strOutMsg, ref bool isSubsequent, List<AliPayParameter> aliParameters)
        {
            bool flag = true;

            AliPayOnLineHelper aliPayOnLineHelper = new AliPayOnLineHelper();
            #region 处理支付宝支付
            try
            {
                // As in the other methods, an empty Main table or main data throws here and lands
                // in the outer catch.
                DataRow pRow = objBillData.Tables["Main"].Rows[0];
                DataRow dRow = objMainData.Rows[0];

                foreach (DataRow row in objBillData.Tables["Detail"].Rows)
                {
                    if (Tools.GetBoolColumnValue(row["fbitPaypal"]))
                    {
                        decimal flotMoney = Convert.ToDecimal(row["flotMoney"]);
                        // Zero-amount Alipay rows are passed over and the scan continues, unlike
                        // WriteAliPayRecord, which stops at the first zero row.
                        if (flotMoney != 0)
                        {

                            // Starts out as a payment; because negative is reset to 0 here, only
                            // IsAllBack or a negative row amount selects the refund branch in the
                            // test below.
                            aliPayParameter.negative = 0;
                            aliPayParameter.operateType = AliPayOperateType.Pay;
                            // The trade number is the account code, then the store code, then the
                            // current time in the 17-character format yyyyMMddhhmmssfff.
                            aliPayParameter.outTradNO = Tools.GetStringSysPara("AccountCode") + Tools.GetStringSysPara("StoreCode") + DateTime.Now.ToString("yyyyMMddhhmmssfff");
                            aliPayParameter.transDate = Tools.GetStringColumnValue(dRow["fdtmDate"]);
                            aliPayParameter.body = string.Format("{0}-条码支付", Tools.GetStringSysPara("StoreName"));
                            // totalFee is the absolute amount, so a -50.00 refund row gives
                            // "50.00"; the direction is carried by negative and operateType
                            // instead.
                            aliPayParameter.totalFee = Math.Abs(flotMoney).ToString();

                            string strfchrGatheringVouchDetailID = Tools.GetStringColumnValue(row["fchrGatheringVouchDetailID"]);

                            #region 退款
                            // IsAllBack forces a refund whatever the row's sign.
                            if (IsAllBack || (aliPayParameter.negative == 0 && flotMoney < 0) || (aliPayParameter.negative == 1 && flotMoney > 0))
                            {
                                aliPayParameter.negative = 1;
                                aliPayParameter.operateType = AliPayOperateType.Refund;
                                // The freshly generated trade number becomes the refund request
                                // number shared by every refund entry built below.
                                aliPayParameter.outRefundNO = aliPayParameter.outTradNO;
                                aliPayParameter.body = string.Format("门店{0}退货", Tools.GetStringSysPara("StoreName"));
                                aliPayParameter.reFundFee = aliPayParameter.totalFee;

                                // A refund needs the original retail voucher; without
                                // fchrCoRetailVouchID flag goes false, the lookup and scan are
                                // skipped, and the !flag check below ends the method before any
                                // Alipay call.
                                string strRetailVouchID = Tools.GetStringColumnValue(objMainData.Rows[0]["fchrCoRetailVouchID"]);

                                strRetailVouchID = Tools.GetStringColumnValue(objMainData.Rows[0]["fchrCoRetailVouchID"]);
                                if (string.IsNullOrEmpty(strRetailVouchID))
                                {
                                    flag = false;
                                    strOutMsg = "非原单退货，不能使用支付宝支付！";
                                }
                                else
                                {
                                    // Finds the Alipay records (ftinType=3, as written by
                                    // WriteAliPayRecord) of every gathering voucher that
                                    // PaymentWrite links to the original retail voucher; the money
                                    // column is converted to decimal(20,2) so it can be summed.
                                    string sql = string.Format("SELECT fchrTradeDate,fchrVoucherCode,fchrReferenceCode,fchrSettleID,convert(decimal(20,2),fchrTradeMoney) as fchrTradeMoney FROM GatheringVouchBankPosDetail WITH(NOLOCK)  WHERE ftinType=3 AND " +
                                        " fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM PaymentWrite WITH(NOLOCK) WHERE fchrRetailVouchID='{0}')", EscapeSqlValue(strRetailVouchID));
                                    // Queried on SysPara.ConnectionString, outside any caller
                                    // transaction.
                                    DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                                    if (dt == null || dt.Rows.Count == 0)
                                    {
                                        // Thrown exceptions land in the outer catch, which
                                        // prefixes the message and returns false.
                                        throw new Exception("查询不到对应的支付宝支付记录，请不要使用支付宝支付结算方式！");
                                    }

                                    // The refund must equal the original Alipay total exactly:
                                    // originals of 30.00 and 20.00 allow only a 50.00 or -50.00
                                    // row, and a partial refund of 40.00 is refused.
                                    decimal soruceMoney = (decimal)dt.Compute("sum(fchrTradeMoney)", null);
                                    if (Math.Abs(flotMoney) != Convert.ToDecimal(soruceMoney))
                                    {
                                        throw new Exception("退款金额与原单支付宝支付金额不符，不能使用支付宝退款！");
                                    }

                                    // One refund entry is built per original record, each
                                    // refunding that record's own amount against its own trade
                                    // number and transaction ID, all under the single new refund
                                    // number.
                                    foreach (DataRow row1 in dt.Rows)
                                    {
                                        AliPayParameter parameter = new AliPayParameter();
                                        parameter.negative = aliPayParameter.negative;
                                        parameter.operateType = aliPayParameter.operateType;
                                        parameter.outRefundNO = aliPayParameter.outTradNO;
                                        parameter.body = aliPayParameter.body;

                                        parameter.transactionID = Tools.GetStringColumnValue(row1["fchrReferenceCode"]);
                                        parameter.transDate = Tools.GetStringColumnValue(row1["fchrTradeDate"]);
                                        parameter.outTradNO = Tools.GetStringColumnValue(row1["fchrVoucherCode"]);
                                        parameter.reFundFee = Tools.GetStringColumnValue(row1["fchrTradeMoney"]);

                                        aliParameters.Add(parameter);
                                    }



                                }
                            }
                            else
                            {
                                // For a payment the parameter object itself goes into the list, so
                                // the auth code assigned after the scan below reaches the entry
                                // that is sent.
                                aliParameters.Add(aliPayParameter);
                            }

                            #endregion

                            #region 扫描结算码
                            // Only a payment needs the customer's scanned code; refunds work from
                            // the original records.
                            if (aliPayParameter.negative == 0)
                            {
                                FormWXScan formScan = new FormWXScan();
                                formScan.ScanType = 1;
                                formScan.Text = "支付宝";
                                formScan.StartPosition = FormStartPosition.CenterScreen;

                                // Cancelling the scan returns before any Alipay call, with
                                // aliPayParameter already added to aliParameters.
                                if (formScan.ShowDialog() == DialogResult.OK)
                                {
                                    aliPayParameter.authCode = formScan.AuthCode;
                                }
                                else
                                {
                                    isSubsequent = false;
                                    strOutMsg = "支付宝支付被取消！";
                                    return false;
                                }
                            }
                            #endregion

                            if (!flag)
                            {
                                break;
                            }

                            // Every entry in aliParameters is sent, including any the list already
                            // held when passed in; each call is repeated until AliPay returns 0.
                            foreach (AliPayParameter parameter in aliParameters)
                            {

                                //保存支付信息
                                while (AliPayOnLineHelper.AliPay(parameter, ref strOutMsg) != 0)
                                {
                                    if (!string.IsNullOrEmpty(strOutMsg))
                                    {
                                        // A reply saying the order was revoked or the payment
                                        // cancelled ends the attempt at once, without offering a
                                        // retry.
                                        if (strOutMsg.IndexOf("订单已撤销") != -1 || strOutMsg.IndexOf("支付宝支付已取消") != -1)
                                        {
                                            isSubsequent = false;
                                            strOutMsg = "支付宝支付支付失败，" + strOutMsg;
                                            flag = false;
                                            return flag;
                                        }
                                        // Otherwise the cashier decides; declining clears
                                        // strOutMsg, so the caller gets false with an empty
                                        // message.
                                        if (RetailMessageBox.ShowQuestion(String.Format("支付宝支付支付失败，{0}\r\n是否再次提交支付？", strOutMsg)) != DialogResult.Yes)
                                        {
                                            isSubsequent = false;
                                            strOutMsg = "";
                                            flag = false;
                                            return flag;
                                        }


                                    }
                                    else if (RetailMessageBox.ShowQuestion("支付宝支付支付失败，未知原因！\r\n是否再次提交支付？") != DialogResult.Yes)
                                    {
                                        // With no message at all the question names an unknown
                                        // reason; declining returns false and leaves strOutMsg as
                                        // it was.
                                        isSubsequent = false;
                                        flag = false;
                                        return flag;
                                    }
                                }
                            }

                            // Only one Alipay row is handled per call; once its entries succeed
                            // the scan ends.
                            break;
                        }
                    }
                }

            }
            catch (System.Exception err)
            {
                flag = false;
                strOutMsg = string.Format("调用支付宝支付支付接口异常：{0}", err.Message);
            }
            #endregion
            return flag;
        }
        #endregion

        #region 支付宝支付回写收款信息
        /// <summary>
        /// 支付宝支付回写收款信息
        /// </summary>
        /// <param name="transaction"></param>
        /// <param name="objBillData"></param>
        /// <param name="objMainData"></param>
        /// <param name="aliPayParameter"></param>
        /// <param name="strOutMsg"></param>
        /// <returns></returns>
        private bool WriteAliPayRecord(IDbTransaction transaction, DataTable objMainData, DataSet objBillData, AliPayParameter aliPayParameter, ref string strOutMsg)
        {
            // Follows the same pattern as WriteWXPayRecord: only the first fbitPaypal row is
            // considered, a zero amount there ends the scan, and only an exception makes the
            // result false.
            bool flag = true;

            AliPayOnLineHelper aliPayOnLineHelper = new AliPayOnLineHelper();

            try
            {
                DataRow pRow = objBillData.Tables["Main"].Rows[0];
                DataRow dRow = objMainData.Rows[0];

                foreach (DataRow row in objBillData.Tables["Detail"].Rows)
                {
                    if (Tools.GetBoolColumnValue(row["fbitPaypal"]))
                    {
                        decimal flotMoney = Convert.ToDecimal(row["flotMoney"]);
                        if (flotMoney == 0)
                        {
                            break;
                        }
                        string strfchrGatheringVouchDetailID = Tools.GetStringColumnValue(row["fchrGatheringVouchDetailID"]);
                        if (flag && !string.IsNullOrEmpty(strfchrGatheringVouchDetailID))
                        {
                            try
                            {
                                string strGatheringVouchID = this.gatheringData.gatheringVouchID;
                                string strSettleID = Tools.GetStringColumnValue(row["fchrSettleID"]);
                                // When the voucher key or settle ID is empty the insert is skipped
                                // and the method still returns true.
                                if (!string.IsNullOrEmpty(strGatheringVouchID) && !string.IsNullOrEmpty(strSettleID))
                                {
                                    // ftinType 3 marks the record as Alipay; these are the rows
                                    // DoAliPay's refund lookup sums for a later return against
                                    // this sale.
                                    string sql = "INSERT INTO GatheringVouchBankPosDetail(fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, fchrTradeDate, fchrBankName, fchrCreditCode, fchrVoucherCode, fchrReferenceCode, fchrTradeMoney,ftinType) VALUES('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}',{9})";
                                    // After a refund in DoAliPay negative is 1, so the voucher
                                    // column gets the new refund number; the amount column holds
                                    // the unsigned totalFee.
                                    sql = string.Format(
                                         sql,
                                         EscapeSqlValue(strfchrGatheringVouchDetailID),//收款明细ID
                                         EscapeSqlValue(strGatheringVouchID),//收款单ID
                                         EscapeSqlValue(Tools.GetStringColumnValue(row["fchrSettleID"])),//结算ID
                                         EscapeSqlValue(aliPayParameter.transDate),//交易日期
                                         "支付宝支付",//银行名称
                                         "",//卡号
                                         EscapeSqlValue(aliPayParameter.negative == 1 ? aliPayParameter.outRefundNO : aliPayParameter.outTradNO),//凭证号
                                         EscapeSqlValue(aliPayParameter.transactionID),//参考码
                                         EscapeSqlValue(aliPayParameter.totalFee),//交易额
                                         3  //类型=3表示支付宝
                                         );
                                    // Executed on the caller's transaction, like the WeChat
                                    // record.
                                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sql);
                                }
                                break;
                            }
                            catch (System.Exception err)
                            {
                                flag = false;
                                // An insert failure ends the scan and is reported through
                                // strOutMsg rather than rethrown.
                                strOutMsg = string.Format("支付宝支付支付回写收款信息异常：{0}", err.Message); ;
                                break;
                            }

                        }
                        else
                        {
                            break;
                        }
                    }
                }

            }
            catch (System.Exception err)
            {
                flag = false;
                strOutMsg = string.Format("调用支付宝支付支付接口异常：{0}", err.Message);
            }


            return flag;
        }
        #endregion
        #region 撤销支付宝支付
        /// <summary>
        /// 撤销支付宝支付
        /// </summary>
        /// <param name="aliPayParameter"></param>
        /// <returns></returns>
        private bool UndoAliPay(AliPayParameter aliPayParameter, ref string messageOut, List<AliPayParameter> aliParameters)
        {
            // Reverses each Alipay entry in the same way as UndoWXPay, with one difference:
            // declining a retry returns at once, so later entries are not attempted.
            bool flag = true;

            string strStoreCode = Tools.GetStringSysPara("StoreCode");
            string strEmployeeCode = Tools.GetStringSysPara("EmployeeCode");


            foreach (AliPayParameter parameter in aliParameters)
            {

                // Entries are changed in place, so the caller's list no longer describes the
                // original operations afterwards.
                parameter.negative = 0;
                //撤销支付
                parameter.operateType = AliPayOperateType.Negative;
                // A refund entry is reversed by its refund number, which overwrites outTradNO on
                // the shared object.
                if (!string.IsNullOrEmpty(parameter.outRefundNO))
                {
                    parameter.outTradNO = parameter.outRefundNO;
                }

                while (AliPayOnLineHelper.AliPay(parameter, ref messageOut) != 0)
                {
                    if (RetailMessageBox.ShowQuestion(String.Format("撤销支付宝支付失败：{0}\r\n是否重试？", messageOut)) != DialogResult.Yes)
                    {
                        flag = false;
                        return flag;
                    }
                }

            }



            return flag;
        }


        #endregion

        #region 银行刷卡

        /// <summary>
        /// 银行刷卡
        /// </summary>
        /// <param name="objMainData"></param>
        /// <param name="objBillData"></param>
        /// <param name="bankInfo"></param>
        /// <param name="strOutMsg"></param>
        /// <returns></returns>
        private bool DoBankPay(DataTable objMainData, DataSet objBillData, ref string bankInfo, ref string strOutMsg, ref BankPosInfo oInfo, ref bool isSubsequent)
        {
            // Charges or refunds every bank Detail row with a non-zero amount through BankPos.Pay,
            // filling oInfo (the object WriteBankPayRecord and UndoBankPay take) and bankInfo.
            // Unlike the Alipay path the loop does not stop after the first row, and each row
            // reuses the same oInfo. Returns false with strOutMsg when a refund cannot be matched,
            // a scan is cancelled, the cashier gives up, or an exception is thrown.
            bool flag = true;
            // Set only when the cashier abandons a failed card call; it then keeps bankInfo from
            // being filled.
            bool subsequent = false;

            try
            {
                DataRow pRow = objBillData.Tables["Main"].Rows[0];
                DataRow dRow = objMainData.Rows[0];

                foreach (DataRow row in objBillData.Tables["Detail"].Rows)
                {

                    int payType = Tools.GetIntColumnValue(row["fintPayType"]);
                    UFIDA.Retail.Utility.Logger.WriteLine("支付类型:" + payType);
                    // Pay types 15, 16 and 17 go through the bank device even when fbitBank is not
                    // set on the row.
                    if (Tools.GetBoolColumnValue(row["fbitBank"]) || payType == 15 || payType == 16 || payType == 17)
                    {
                        bool isWXpay = false;

                        if (payType == 15 || payType == 16 || payType == 17)
                        {
                            if (payType == 15) //客户通
                            {
                                // Settling selects the device route: "00" for type 15, "16" for
                                // types 16 and 17; a plain bank row leaves whatever value oInfo
                                // already carries.
                                oInfo.Settling = "00";
                            }
                            else if (payType == 16 || payType == 17) //新银联商务
                            {
                                oInfo.Settling = "16";
                            }
                            // Marking the row as bank lets WriteBankPayRecord, which filters on
                            // fbitBank, record it afterwards.
                            row["fbitBank"] = 1;
                            isWXpay = true;
                            UFIDA.Retail.Utility.Logger.WriteLine("新银联商务:" + payType);
                        }
                        decimal flotMoney = Convert.ToDecimal(row["flotMoney"]);
                        if (flotMoney != 0)
                        {
                            string strStoreCode = Tools.GetStringSysPara("StoreCode");
                            string strEmployeeCode = Tools.GetStringSysPara("EmployeeCode");

                            string authcode = string.Empty;

                            // fbitNegative on the bill's main row says whether the whole document
                            // is a return; the row's own sign is compared against it below.
                            int negative = Tools.GetIntColumnValue(pRow["fbitNegative"]);

                            // "00" is a plain charge; a refund switches it below to "01" (same-day
                            // cancel by voucher number) or "02" (later refund by trade date and
                            // reference number). TradeMoney keeps the row's sign.
                            oInfo.BankPosType = "00";
                            oInfo.TradeMoney = flotMoney;
                            string tradeDateTemp = "";
                            string refCodeTemp = "";


                            // A row whose sign runs against the document is a refund: for example
                            // -80.00 on a normal bill, or 80.00 on a negative bill.
                            if ((negative == 0 && flotMoney < 0) || (negative == 1 && flotMoney > 0))
                            {
                                #region 退款
                                string strRetailVouchID = Tools.GetStringColumnValue(objMainData.Rows[0]["fchrCoRetailVouchID"]);
                                if (string.IsNullOrEmpty(strRetailVouchID))
                                {
                                    flag = false;
                                    strOutMsg = "非原单退货，不能退款到银联卡！";
                                }

                                if (flag)
                                {
                                    // Looks up the bank card records (ftinType=0, as written by
                                    // WriteBankPayRecord) of the original retail voucher's
                                    // gathering voucher; only the first row returned is used.
                                    string sql = string.Format("SELECT fchrTradeDate,fchrVoucherCode,fchrReferenceCode FROM GatheringVouchBankPosDetail WITH(NOLOCK)  WHERE ftinType=0 AND " +
                                        "fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{0}')", EscapeSqlValue(strRetailVouchID));
                                    DataSet retSet = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sql);
                                    // An empty result sets flag false with a message instead of
                                    // throwing, unlike the Alipay lookup.
                                    if (retSet.Tables[0].Rows.Count == 0)
                                    {
                                        flag = false;
                                        strOutMsg = "原单无银联卡收款，不能退款到银联卡！";
                                    }
                                    else
                                    {
                                        DataRow row1 = retSet.Tables[0].Rows[0];
                                        string tradeDate = Tools.GetStringColumnValue(row1["fchrTradeDate"]);
                                        // The trade date and reference number are kept for both
                                        // refund kinds so that a failed same-day cancel can fall
                                        // back to a dated refund below.
                                        tradeDateTemp = Tools.GetStringColumnValue(row1["fchrTradeDate"]);
                                        refCodeTemp = Tools.GetStringColumnValue(row1["fchrReferenceCode"]);
                                        // Today's date as yyyyMMdd decides the refund kind: a sale
                                        // from the same day is cancelled by its voucher number, an
                                        // older one is refunded by date and reference number.
                                        if (tradeDate == System.DateTime.Now.ToString("yyyyMMdd"))
                                        {
                                            oInfo.BankPosType = "01";
                                            oInfo.VoucherCode = Tools.GetStringColumnValue(row1["fchrVoucherCode"]);
                                        }
                                        else
                                        {
                                            oInfo.BankPosType = "02";
                                            oInfo.TradeDate = Tools.GetStringColumnValue(row1["fchrTradeDate"]);
                                            oInfo.ReferenceCode = Tools.GetStringColumnValue(row1["fchrReferenceCode"]);
                                        }

                                        // A same-day cancel needs the original's 6-character voucher
                                        // number, a later refund its 12-character reference number.
                                        if ((oInfo.BankPosType == "01" && oInfo.VoucherCode.Length != 6) || (oInfo.BankPosType == "02" && oInfo.ReferenceCode.Length != 12))
                                        {
                                            flag = false;
                                            strOutMsg = "原单银联卡收款信息错误，不能退款到银联卡！";
                                        }

                                    }


                                }
                                #endregion
                            }
                            else if (isWXpay && oInfo.Settling == "16")
                            {
                                #region 银联商务 扫码
                                // Only a charge on type 16 or 17 asks for a scanned customer code,
                                // which is passed to BankPos.Pay as authcode; cancelling returns
                                // false before any device call.
                                FormWXScan formScan = new FormWXScan();
                                formScan.ScanType = 0;
                                formScan.Text = "银联商务扫码";
                                formScan.StartPosition = FormStartPosition.CenterScreen;

                                if (formScan.ShowDialog() == DialogResult.OK)
                                {
                                    authcode = formScan.AuthCode;
                                }
                                else
                                {
                                    strOutMsg = "微信支付被取消！";
                                    isSubsequent = false;
                                    return false;
                                }
                                #endregion
                            }


                            // Every failed check above leaves flag false, so no card call is made
                            // for this row or any later one.
                            if (flag)
                            {
                                //执行银行刷卡
                                while (!BankPos.Pay(strStoreCode, strEmployeeCode, ref oInfo, isWXpay, authcode))
                                {
                                    // A failed same-day cancel is retried at once as a dated
                                    // refund with the saved trade date and reference number,
                                    // without asking the cashier; any other failure, including a
                                    // failed retry as "02", asks whether to try again.
                                    if (oInfo.BankPosType == "01")
                                    {
                                        //当天取消刷卡失败，发起冲正取消刷卡
                                        oInfo.BankPosType = "02";
                                        oInfo.TradeDate = tradeDateTemp;
                                        oInfo.ReferenceCode = refCodeTemp;

                                    }
                                    else if (RetailMessageBox.ShowQuestion(String.Format("刷卡失败：{0}，是否重试？", oInfo.Message)) != DialogResult.Yes)
                                    {
                                        isSubsequent = false;
                                        strOutMsg = oInfo.Message;
                                        flag = false;
                                        subsequent = true;
                                        break;
                                    }
                                }

                                try
                                {
                                    // bankInfo joins voucher code and amount with "|", e.g.
                                    // voucher "000123" and TradeMoney 88.00 give "000123|88.00";
                                    // with several bank rows it ends up describing the last one
                                    // paid.
                                    if (!subsequent)
                                    {
                                        bankInfo = string.Format("{0}|{1}", oInfo.VoucherCode, oInfo.TradeMoney);
                                    }
                                }
                                catch (System.Exception err)
                                {
                                    // A failure while building bankInfo is only logged and does
                                    // not change the result.
                                    UFIDA.Retail.Utility.Logger.WriteLine("银联记录:" + err.ToString());
                                }
                            }
                        }
                    }
                }
            }
            catch (System.Exception err)
            {
                // Any other exception, such as an empty Main table, ends the whole scan with
                // false.
                flag = false;
                strOutMsg = string.Format("调用银行接口出现异常：{0}", err.Message);
            }
            return flag;
        }
        #endregion

        #region 银行收款
        /// <summary>
        /// Inserts one ftinType 0 record for the first bank Detail row with a non-zero amount and a
        /// detail ID, taking date, bank, card, voucher, reference and amount from oInfo.
        /// Zero-amount rows are passed over rather than ending the scan. An insert failure is only
        /// logged and the method still returns true; only an error outside the insert, such as a
        /// missing Main table, returns false.
        /// </summary>
        private bool WriteBankPayRecord(IDbTransaction transaction, DataTable objMainData, DataSet objBillData, ref string bankInfo, ref string strOutMsg, BankPosInfo oInfo)
        {
            bool flag = true;

            try
            {
                DataRow pRow = objBillData.Tables["Main"].Rows[0];
                DataRow dRow = objMainData.Rows[0];

                foreach (DataRow row in objBillData.Tables["Detail"].Rows)
                {
                    if (Tools.GetBoolColumnValue(row["fbitBank"]))
                    {
                        decimal flotMoney = Convert.ToDecimal(row["flotMoney"]);
                        if (flotMoney != 0)
                        {
                            string strStoreCode = Tools.GetStringSysPara("StoreCode");
                            string strEmployeeCode = Tools.GetStringSysPara("EmployeeCode");
                            int intnegative = Tools.GetIntColumnValue(pRow["fbitNegative"]);


                            string strfchrGatheringVouchDetailID = Tools.GetStringColumnValue(row["fchrGatheringVouchDetailID"]);
                            // An empty detail ID ends the scan with nothing written.
                            if (flag && !string.IsNullOrEmpty(strfchrGatheringVouchDetailID))
                            {
                                try
                                {


                                    // The voucher's key comes from the save (as for WeChat and Alipay below): the
                                    // bill data's main row is built before the save and has none.
                                    string strGatheringVouchID = this.gatheringData.gatheringVouchID;
                                    string strSettleID = Tools.GetStringColumnValue(row["fchrSettleID"]);
                                    // Without a voucher key or settle ID the insert is skipped,
                                    // but the break below still ends the scan.
                                    if (!string.IsNullOrEmpty(strGatheringVouchID) && !string.IsNullOrEmpty(strSettleID))
                                    {
                                        string sql = "INSERT INTO GatheringVouchBankPosDetail(fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, fchrTradeDate, fchrBankName, fchrCreditCode, fchrVoucherCode, fchrReferenceCode, fchrTradeMoney,ftinType) VALUES('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}',{9})";
                                        // A 0 in the last column marks a bank card record, the
                                        // type DoBankPay's refund lookup reads back for a later
                                        // return.
                                        sql = string.Format(
                                             sql,
                                             EscapeSqlValue(strfchrGatheringVouchDetailID),//收款明细ID
                                             EscapeSqlValue(strGatheringVouchID),//收款单ID
                                             EscapeSqlValue(Tools.GetStringColumnValue(row["fchrSettleID"])),//结算ID
                                             EscapeSqlValue(oInfo.TradeDate),//交易日期
                                             EscapeSqlValue(oInfo.BankName),//银行名称
                                             EscapeSqlValue(oInfo.CreditCode),//卡号
                                             EscapeSqlValue(oInfo.VoucherCode),//凭证号
                                             EscapeSqlValue(oInfo.ReferenceCode),//参考码
                                             EscapeSqlValue(oInfo.TradeMoney),//交易额
                                             0  //类型=0表示银行
                                             );
                                        // Executed on the caller's transaction, so the record
                                        // commits or rolls back with the save.
                                        SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sql);
                                    }
                                    break;
                                }
                                catch (System.Exception err)
                                {
                                    // Unlike the WeChat and Alipay record methods, an insert
                                    // failure here is only logged: flag stays true and strOutMsg
                                    // is untouched.
                                    UFIDA.Retail.Utility.Logger.WriteLine("银联记录:" + err.ToString());
                                    break;
                                }

                            }
                            else
                            {
                                break;
                            }

                        }
                    }
                }
            }
            catch (System.Exception err)
            {
                flag = false;
                strOutMsg = string.Format("调用银行接口出现异常：{0}", err.Message);
            }
            return flag;
        }
        #endregion

        #region 撤销银行刷卡
        /// <summary>
        /// 撤销银行刷卡
        /// </summary>
        /// <param name="oInfo"></param>
        /// <returns></returns>
        private bool UndoBankPay(ref BankPosInfo oInfo)
        {
            // Replays oInfo through the three-argument BankPos.Pay until it succeeds or the
            // cashier declines a retry; what gets reversed depends entirely on how oInfo is set
            // when passed in, and the device call may update it through ref.
            bool flag = true;

            string strStoreCode = Tools.GetStringSysPara("StoreCode");
            string strEmployeeCode = Tools.GetStringSysPara("EmployeeCode");


            while (!BankPos.Pay(strStoreCode, strEmployeeCode, ref oInfo))
            {
                if (RetailMessageBox.ShowQuestion(String.Format("撤销刷卡失败：{0}，是否重试？", oInfo.Message)) != DialogResult.Yes)
                {
                    flag = false;
                    break;
                }
            }
            return flag;
        }

        #endregion




        private void NotOpenBillCallTemp()
        {
        }

        /// <summary>
        /// Returns true only when all three hold: the retail voucher's fbitExport is set, vouchType
        /// contains "退订", and the ReceiveMethod system parameter is 1; an empty retailVouchID gives
        /// false without a query.
        /// </summary>
        private bool IsNeedDoShipmentBackSelf(string retailVouchID, string vouchType)
        {
            bool self = false;
            int receiveMethod = Tools.GetIntSysPara("ReceiveMethod");
            if (!string.IsNullOrEmpty(retailVouchID))
            {
                string sql = "SELECT fbitExport FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='" + EscapeSqlValue(retailVouchID) + "'";
                object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                // The scalar is compared as text, so a boolean true reads as "True"; for example
                // fbitExport true and vouchType containing "退订" with ReceiveMethod 2 still give
                // false.
                if (obj.ToString().Equals("True", StringComparison.CurrentCultureIgnoreCase) && vouchType.IndexOf("退订") != -1 && receiveMethod == 1)
                {
                    self = true;
                }
                else
                {
                    self = false; ;
                }
            }

            return self;
        }

    }
}
