/*
 * Runs the payment side of saving a retail bill for WeChat, Alipay, bank card and UnionPay detail
 * rows. The Do* methods turn the bill's detail rows into pay or refund requests and ask for a
 * barcode through a scan dialog. They then submit each request and let the cashier retry failures.
 * The WeChat and Alipay Do* methods fill a caller-owned parameter list, which the matching Undo*
 * method later cancels entry by entry. The Write* methods insert a trade row into
 * GatheringVouchBankPosDetail inside the caller's transaction. A refund reads those rows back from
 * the original sale by ftinType: 2 for WeChat, 3 for Alipay and 0 for bank card.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;

using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Utility;
using MDLSellBill = UFIDA.Retail.Discount.MDLSellBill;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.Business.Data;
using System.IO.Compression;
using UFIDA.Retail.Report;
using UFIDA.Retail.WebServiceAgent;

using UFIDA.Retail.Promotion;
using System.Xml.Serialization;
using UFIDA.Retail.NewComponents;
using UFIDA.Retail.NPos.DigitalScale;
using UFIDA.Retail.GatheringReceipt;

namespace UFIDA.Retail.RetailReceipt
{
    partial class SaveRetailBill
    {
        /// <summary>
        /// Doubles every single quote so a value can be placed inside a quoted SQL literal in the
        /// format strings below. For example, O'Neil becomes O''Neil. A null value stays null, and
        /// string.Format renders a null argument as an empty literal.
        /// </summary>
        private static string EscapeSql(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        #region 微信支付
        /// <summary>
        /// Handles only the first detail row flagged fbitWXPay, then leaves the row loop. Returns
        /// false with strOutMsg set on any failure. isSubsequent is cleared when the cashier
        /// cancels the scan or gives up retrying. wxPayParameters collects every trade that was
        /// built for submission, so UndoWXPay can later cancel exactly those trades.
        /// </summary>
        private bool DoWXPay(DataTable objMainData, DataSet objBillData, WXPayParameter wxPayParameter, ref string strOutMsg, ref bool isSubsequent, UFIDA.Retail.Discount.MDLSellBill objSellBill, List<WXPayParameter> wxPayParameters)
        {
            bool IsSaveSucceed = true;
            WXPayOnLineHelper wxPayOnLineHelper = new WXPayOnLineHelper();
            try
            {
                DataRow objMainRow = objBillData.Tables["Main"].Rows[0];
                DataRow objMainDataRow = objMainData.Rows[0];
                foreach (DataRow dr in objBillData.Tables["Detail"].Rows)
                {
                    if (Tools.GetBoolColumnValue(dr["fbitWXPay"]))
                    {
                        decimal flotMoney = Convert.ToDecimal(dr["flotMoney"]);
                        // A zero amount adds nothing to wxPayParameters, so the submit loop below
                        // has nothing new to send for this row.
                        if (flotMoney != 0)
                        {
                            // The parameter is reset to a plain sale before the direction is
                            // decided. Because negative is now 0, the refund test below reduces to
                            // PresellBillState 6 or a negative amount.
                            wxPayParameter.negative = 0;
                            wxPayParameter.operateType = WXPayOperateType.Pay;
                            // The merchant order number joins the account code, the store code and
                            // the current time down to milliseconds. Two submissions within the
                            // same millisecond at one store would produce the same number.
                            wxPayParameter.outTradNO = Tools.GetStringSysPara("AccountCode") + Tools.GetStringSysPara("StoreCode") + DateTime.Now.ToString("yyyyMMddhhmmssfff");
                            wxPayParameter.transDate = Tools.GetStringColumnValue(objMainDataRow["fdtmDate"]);
                            wxPayParameter.body = string.Format("门店{0}销售", Tools.GetStringSysPara("StoreName"));
                            // WeChat takes the fee in fen with no sign. For example, -12.34
                            // becomes "1234". Direction is carried by operateType and negative,
                            // not by the fee.
                            wxPayParameter.totalFee = (Math.Abs(flotMoney) * 100).ToString("0");

                            string fchrGatheringVouchDetailID = Tools.GetStringColumnValue(dr["fchrGatheringVouchDetailID"]);
                            // Refund path: a presell bill in state 6, or a negative amount on what
                            // was reset above as a sale.
                            if (objSellBill.PresellBillState == 6 || (wxPayParameter.negative == 0 && flotMoney < 0) || (wxPayParameter.negative == 1 && flotMoney > 0))//退货
                            {
                                wxPayParameter.negative = 1;
                                wxPayParameter.operateType = WXPayOperateType.Refund;
                                // The freshly built order number becomes the refund number, and
                                // every refund request built below shares it.
                                wxPayParameter.outRefundNO = wxPayParameter.outTradNO;
                                wxPayParameter.body = string.Format("门店{0}退货", Tools.GetStringSysPara("StoreName"));
                                wxPayParameter.reFundFee = wxPayParameter.totalFee;
                                string fchrCoRetailVouchID = Tools.GetStringColumnValue(objMainData.Rows[0]["fchrCoRetailVouchID"]);
                                // For state 6 the original voucher comes from the sell bill object
                                // rather than from the main row's fchrCoRetailVouchID.
                                if (objSellBill.PresellBillState == 6)
                                {
                                    fchrCoRetailVouchID = objSellBill.fchrRetailVouchID;
                                }
                                else
                                {
                                    fchrCoRetailVouchID = Tools.GetStringColumnValue(objMainData.Rows[0]["fchrCoRetailVouchID"]);
                                }
                                // With no original voucher the method fails here. No scan dialog
                                // opens because negative is now 1, and the submit loop is skipped
                                // because IsSaveSucceed is false.
                                if (string.IsNullOrEmpty(fchrCoRetailVouchID))
                                {
                                    IsSaveSucceed = false;
                                    strOutMsg = "非原单退货，不能使用微信支付！";
                                }
                                else
                                {
                                    // Reads the WeChat trade rows (ftinType 2) that
                                    // WriteWXPayRecord stored for the original sale. They are
                                    // reached through the gathering vouchers linked to that sale
                                    // in PaymentWrite.
                                    string sqlMust = string.Format("SELECT fchrTradeDate,fchrVoucherCode,fchrReferenceCode,fchrSettleID,convert(decimal(20,2),fchrTradeMoney) as fchrTradeMoney FROM GatheringVouchBankPosDetail WITH(NOLOCK)  WHERE ftinType= 2 AND fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM PaymentWrite WITH(NOLOCK) WHERE fchrRetailVouchID='{0}')", EscapeSql(fchrCoRetailVouchID));
                                    DataTable dtMust = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlMust);
                                    if (dtMust == null || dtMust.Rows.Count == 0)
                                    {
                                        // Thrown rather than returned, so the outer catch wraps
                                        // this text in its interface-exception message.
                                        throw new Exception("查询不到对应的微信支付记录，请不要使用微信支付结算方式！");
                                    }
                                    // The stored trade money is in fen, so the sum is in fen too.
                                    // For example, rows of 1000 and 234 sum to 1234, which matches
                                    // a refund amount of 12.34 after the division below.
                                    decimal orderFee = (decimal)dtMust.Compute("sum(fchrTradeMoney)", null);
                                    if (Math.Abs(flotMoney) != Convert.ToDecimal(orderFee) / 100)
                                    {
                                        throw new Exception("退款金额与原单微信支付金额不符，不能使用微信退款！");
                                    }
                                    // One refund request is built per original trade row, each
                                    // refunding that row's full amount. The check above has
                                    // already ensured these amounts add up to the refund.
                                    foreach (DataRow tmp in dtMust.Rows)
                                    {
                                        WXPayParameter tmpWXPayParameter = new WXPayParameter();
                                        tmpWXPayParameter.negative = wxPayParameter.negative;
                                        tmpWXPayParameter.operateType = wxPayParameter.operateType;
                                        tmpWXPayParameter.outRefundNO = wxPayParameter.outTradNO;
                                        tmpWXPayParameter.body = wxPayParameter.body;
                                        // transactionID and outTradNO point the refund at the
                                        // original trade's reference code and voucher code.
                                        tmpWXPayParameter.transactionID = Tools.GetStringColumnValue(tmp["fchrReferenceCode"]);
                                        tmpWXPayParameter.transDate = Tools.GetStringColumnValue(tmp["fchrTradeDate"]);
                                        tmpWXPayParameter.outTradNO = Tools.GetStringColumnValue(tmp["fchrVoucherCode"]);
                                        tmpWXPayParameter.totalFee = Tools.GetDblColumnValue(tmp["fchrTradeMoney"]).ToString("0");
                                        tmpWXPayParameter.reFundFee = tmpWXPayParameter.totalFee;
                                        wxPayParameters.Add(tmpWXPayParameter);
                                    }
                                }
                            }
                            else
                            {
                                // The same object is added, not a copy, so the auth code set after
                                // the scan below is also seen through the list entry.
                                wxPayParameters.Add(wxPayParameter);
                            }
                        }
                        // Only a payment needs the customer's barcode. A refund goes back to the
                        // original trades without one.
                        if (wxPayParameter.negative == 0)
                        {
                            FormWXScan popForm = new FormWXScan();
                            popForm.ScanType = 0;
                            popForm.Text = "微信支付";
                            popForm.StartPosition = FormStartPosition.CenterScreen;
                            if (popForm.ShowDialog() == DialogResult.OK)
                            {
                                wxPayParameter.authCode = popForm.AuthCode;
                            }
                            else
                            {
                                // Returns before any submission. For a sale, wxPayParameters
                                // already holds the parameter at this point.
                                strOutMsg = "微信支付被取消！";
                                isSubsequent = false;
                                return false;
                            }
                        }
                        if (IsSaveSucceed)
                        {
                            foreach (var tmpWXPayParameter in wxPayParameters)
                            {
                                // Each request is resubmitted until the helper reports SUCCESS or
                                // one of the exits below is taken.
                                while (WXPayOnLineHelper.WXPay(tmpWXPayParameter, ref strOutMsg) != WXPayTradeStateEnum.SUCCESS)
                                {
                                    if (!string.IsNullOrEmpty(strOutMsg))
                                    {
                                        // If the message says the order was revoked or the payment
                                        // cancelled, the loop stops at once without offering a
                                        // retry.
                                        if (strOutMsg.IndexOf("订单已撤销") != -1 || strOutMsg.IndexOf("微信支付已取消") != -1)
                                        {
                                            isSubsequent = false;
                                            strOutMsg = "微信支付支付失败，" + strOutMsg;
                                            IsSaveSucceed = false;
                                            break;
                                        }
                                        else
                                        {
                                            // For any other error message, the cashier chooses
                                            // whether to resubmit. Choosing No clears strOutMsg,
                                            // so the caller receives an empty message.
                                            if (DialogResult.Yes == RetailMessageBox.ShowQuestion(string.Format("微信支付支付失败，{0}\r\n是否再次提交支付？", strOutMsg)))
                                            {
                                                continue;
                                            }
                                            else
                                            {
                                                isSubsequent = false;
                                                strOutMsg = "";
                                                IsSaveSucceed = false;
                                                // This break leaves only the retry loop. Later
                                                // entries in wxPayParameters are still submitted
                                                // even though IsSaveSucceed is now false.
                                                break;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // With an empty message the reason is unknown, and only a
                                        // No answer ends the retries.
                                        if (DialogResult.Yes != RetailMessageBox.ShowQuestion("微信支付支付失败，未知原因！\r\n是否再次提交支付？"))
                                        {
                                            isSubsequent = false;
                                            IsSaveSucceed = false;
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                        // Ensures that no more than one WeChat row is processed per call.
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                // Also catches the lookup and amount-mismatch exceptions thrown above, so every
                // failure leaves through the bool result and strOutMsg.
                IsSaveSucceed = false;
                strOutMsg = string.Format("调用微信支付支付接口异常：{0}", ex.Message);
            }
            return IsSaveSucceed;
        }

        /// <summary>
        /// Inserts one ftinType 2 row for the first WeChat detail row using the caller's
        /// transaction, so the row commits or rolls back with the rest of the save. Returns true
        /// when there is nothing to write. Every value comes from the single wxPayParameter, not
        /// from the list that DoWXPay built.
        /// </summary>
        private bool WriteWXPayRecord(IDbTransaction transaction, DataTable objMainData, DataSet objBillData, WXPayParameter wxPayParameter, ref string strOutMsg, UFIDA.Retail.Discount.MDLSellBill objSellBill)
        {
            bool IsSaveSucceed = true;
            WXPayOnLineHelper wxPayOnLineHelper = new WXPayOnLineHelper();
            try
            {
                DataRow objMainRow = objBillData.Tables["Main"].Rows[0];
                DataRow objMainDataRow = objMainData.Rows[0];
                foreach (DataRow dr in objBillData.Tables["Detail"].Rows)
                {
                    if (Tools.GetBoolColumnValue(dr["fbitWXPay"]))
                    {
                        decimal flotMoney = Convert.ToDecimal(dr["flotMoney"]);
                        // A zero amount ends the search with no insert and a true result.
                        if (flotMoney == 0)
                            break;
                        string fchrGatheringVouchDetailID = Tools.GetStringColumnValue(dr["fchrGatheringVouchDetailID"]);
                        // A detail row without a gathering-voucher detail ID is skipped without
                        // writing and still counts as success.
                        if (!IsSaveSucceed || string.IsNullOrEmpty(fchrGatheringVouchDetailID))
                            break;
                        try
                        {
                            string fchrGatheringVouchID = Tools.GetStringColumnValue(objMainRow["fchrGatheringVouchID"]);
                            // A presell bill in state 4 writes against the sell bill's gathering
                            // voucher instead of the one on the main row.
                            if (objSellBill.PresellBillState == 4)
                            {
                                fchrGatheringVouchID = objSellBill.fchrGatheringVouchID;
                            }
                            string fchrSettleID = Tools.GetStringColumnValue(dr["fchrSettleID"]);
                            // Both the gathering voucher and the settle ID are required. If either
                            // is empty, nothing is written and the result stays true.
                            if (!string.IsNullOrEmpty(fchrGatheringVouchID) && !string.IsNullOrEmpty(fchrSettleID))
                            {
                                // The voucher code column holds the refund number for a refund and
                                // the trade number for a sale. The trade money is totalFee in fen,
                                // which is why DoWXPay divides the stored sum by 100 before
                                // comparing it.
                                string sql = string.Format("INSERT INTO GatheringVouchBankPosDetail(fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, fchrTradeDate, fchrBankName, fchrCreditCode, fchrVoucherCode, fchrReferenceCode, fchrTradeMoney,ftinType) VALUES('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}',{9})", EscapeSql(fchrGatheringVouchDetailID), EscapeSql(fchrGatheringVouchID), EscapeSql(Tools.GetStringColumnValue(dr["fchrSettleID"])), EscapeSql(wxPayParameter.transDate), "微信支付", "", EscapeSql(wxPayParameter.negative == 1 ? wxPayParameter.outRefundNO : wxPayParameter.outTradNO), EscapeSql(wxPayParameter.transactionID), EscapeSql(wxPayParameter.totalFee), 2);
                                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sql);
                            }
                        }
                        catch (Exception ex)
                        {
                            // Reports failures of the insert itself. The outer catch covers
                            // reading the bill rows.
                            IsSaveSucceed = false;
                            strOutMsg = string.Format("微信支付支付回写收款信息异常：{0}", ex.Message);
                        }
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                IsSaveSucceed = false;
                strOutMsg = string.Format("调用微信支付支付接口异常：{0}", ex.Message);
            }
            return IsSaveSucceed;
        }

        /// <summary>
        /// Cancels every request in wxParameters, one after another. If the cashier declines to
        /// retry one request, the method returns false but still goes on to cancel the remaining
        /// requests.
        /// </summary>
        private bool UndoWXPay(WXPayParameter wxPayParameter, ref string messageOut, List<WXPayParameter> wxParameters)
        {
            bool undoResult = true;
            string storeCode = Tools.GetStringSysPara("StoreCode");
            string cashierCode = Tools.GetStringSysPara("EmployeeCode"); ;
            foreach (WXPayParameter tmpWXPayParameter in wxParameters)
            {
                tmpWXPayParameter.operateType = WXPayOperateType.Cancel;
                // A refund request is cancelled by its refund number, so that number replaces the
                // original trade number in outTradNO.
                if (!string.IsNullOrEmpty(tmpWXPayParameter.outRefundNO))
                    tmpWXPayParameter.outTradNO = tmpWXPayParameter.outRefundNO;
                // Retries the cancel until SUCCESS. The prompt shows the helper's latest message,
                // and only a No answer ends the retries for that request.
                while (WXPayOnLineHelper.WXPay(tmpWXPayParameter, ref messageOut) != WXPayTradeStateEnum.SUCCESS)
                {
                    if (DialogResult.Yes != RetailMessageBox.ShowQuestion(string.Format("撤销微信支付失败：{0}\r\n是否重试？", messageOut)))
                    {
                        undoResult = false;
                        break;
                    }
                }
            }
            return undoResult;
        }
        #endregion 微信支付

        #region 支付宝支付
        /// <summary>
        /// Mirrors DoWXPay for detail rows flagged fbitPaypal, with these differences: amounts stay
        /// in yuan, trade rows are read with ftinType 3, and the scan and submission run only for a
        /// nonzero amount. As in DoWXPay, only the first flagged row is handled.
        /// </summary>
        private bool DoAliPay(DataTable objMainData, DataSet objBillData, AliPayParameter aliPayParameter, ref string strOutMsg, ref bool isSubsequent, UFIDA.Retail.Discount.MDLSellBill objSellBill, List<AliPayParameter> aliParameters)
        {
            bool IsSaveSucceed = true;
            AliPayOnLineHelper aliPayOnLineHelper = new AliPayOnLineHelper();
            try
            {
                DataRow objMainRow = objBillData.Tables["Main"].Rows[0];
                DataRow objMainDataRow = objMainData.Rows[0];
                foreach (DataRow dr in objBillData.Tables["Detail"].Rows)
                {
                    if (Tools.GetBoolColumnValue(dr["fbitPaypal"]))
                    {
                        decimal flotMoney = Convert.ToDecimal(dr["flotMoney"]);
                        if (flotMoney != 0)
                        {
                            aliPayParameter.negative = 0;
                            aliPayParameter.operateType = AliPayOperateType.Pay;
                            aliPayParameter.outTradNO = Tools.GetStringSysPara("AccountCode") + Tools.GetStringSysPara("StoreCode") + DateTime.Now.ToString("yyyyMMddhhmmssfff");
                            aliPayParameter.transDate = Tools.GetStringColumnValue(objMainDataRow["fdtmDate"]);
                            aliPayParameter.body = string.Format("{0}-条码支付", Tools.GetStringSysPara("StoreName"));
                            // Alipay takes the absolute amount in yuan as text. For example,
                            // -12.34 becomes "12.34", with no conversion to cents.
                            aliPayParameter.totalFee = Math.Abs(flotMoney).ToString();

                            string fchrGatheringVouchDetailID = Tools.GetStringColumnValue(dr["fchrGatheringVouchDetailID"]);
                            // negative was just set to 0, so the refund path is taken for a state
                            // 6 presell bill or a negative amount.
                            if (objSellBill.PresellBillState == 6 || (aliPayParameter.negative == 0 && flotMoney < 0) || (aliPayParameter.negative == 1 && flotMoney > 0))//退货
                            {
                                aliPayParameter.negative = 1;
                                aliPayParameter.operateType = AliPayOperateType.Refund;
                                aliPayParameter.outRefundNO = aliPayParameter.outTradNO;
                                aliPayParameter.body = string.Format("门店{0}退货", Tools.GetStringSysPara("StoreName"));
                                aliPayParameter.reFundFee = aliPayParameter.totalFee;
                                string fchrCoRetailVouchID = Tools.GetStringColumnValue(objMainData.Rows[0]["fchrCoRetailVouchID"]);
                                if (objSellBill.PresellBillState == 6)
                                {
                                    fchrCoRetailVouchID = objSellBill.fchrRetailVouchID;
                                }
                                else
                                {
                                    fchrCoRetailVouchID = Tools.GetStringColumnValue(objMainData.Rows[0]["fchrCoRetailVouchID"]);
                                }
                                if (string.IsNullOrEmpty(fchrCoRetailVouchID))
                                {
                                    IsSaveSucceed = false;
                                    strOutMsg = "非原单退货，不能使用支付宝支付！";
                                }
                                else
                                {
                                    // Reads the original sale's Alipay trade rows (ftinType 3)
                                    // through PaymentWrite. WriteAliPayRecord stored these amounts
                                    // in yuan.
                                    string sqlMust = string.Format("SELECT fchrTradeDate,fchrVoucherCode,fchrReferenceCode,fchrSettleID,convert(decimal(20,2),fchrTradeMoney) as fchrTradeMoney FROM GatheringVouchBankPosDetail WITH(NOLOCK)  WHERE ftinType=3 AND  fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM PaymentWrite WITH(NOLOCK) WHERE fchrRetailVouchID='{0}')", EscapeSql(fchrCoRetailVouchID));
                                    DataTable dtMust = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlMust);
                                    if (dtMust == null || dtMust.Rows.Count == 0)
                                    {
                                        throw new Exception("查询不到对应的支付宝支付记录，请不要使用支付宝支付结算方式！");
                                    }
                                    // The sum is already in yuan and is compared with no scaling.
                                    // For example, 10.00 plus 2.34 gives 12.34, which matches a
                                    // refund of -12.34.
                                    decimal orderFee = (decimal)dtMust.Compute("sum(fchrTradeMoney)", null);
                                    if (Math.Abs(flotMoney) != Convert.ToDecimal(orderFee))
                                    {
                                        throw new Exception("退款金额与原单支付宝支付金额不符，不能使用支付宝退款！");
                                    }
                                    foreach (DataRow tmp in dtMust.Rows)
                                    {
                                        AliPayParameter tmpAliPayParameter = new AliPayParameter();
                                        tmpAliPayParameter.negative = aliPayParameter.negative;
                                        tmpAliPayParameter.operateType = aliPayParameter.operateType;
                                        tmpAliPayParameter.outRefundNO = aliPayParameter.outTradNO;
                                        tmpAliPayParameter.body = aliPayParameter.body;
                                        tmpAliPayParameter.transactionID = Tools.GetStringColumnValue(tmp["fchrReferenceCode"]);
                                        tmpAliPayParameter.transDate = Tools.GetStringColumnValue(tmp["fchrTradeDate"]);
                                        tmpAliPayParameter.outTradNO = Tools.GetStringColumnValue(tmp["fchrVoucherCode"]);
                                        // Each refund request refunds the full amount of one
                                        // original trade row. Only reFundFee is filled, and
                                        // totalFee is left unset on these requests.
                                        tmpAliPayParameter.reFundFee = Tools.GetStringColumnValue(tmp["fchrTradeMoney"]);
                                        aliParameters.Add(tmpAliPayParameter);
                                    }
                                }
                            }
                            else
                            {
                                // Added by reference, so the auth code captured by the scan below
                                // also reaches the list entry.
                                aliParameters.Add(aliPayParameter);
                            }
                            // ScanType 1 asks the shared scan form for an Alipay code.
                            if (aliPayParameter.negative == 0)
                            {
                                FormWXScan popForm = new FormWXScan();
                                popForm.ScanType = 1;
                                popForm.Text = "支付宝";
                                popForm.StartPosition = FormStartPosition.CenterScreen;
                                if (popForm.ShowDialog() == DialogResult.OK)
                                {
                                    aliPayParameter.authCode = popForm.AuthCode;
                                }
                                else
                                {
                                    isSubsequent = false;
                                    strOutMsg = "支付宝支付被取消！";
                                    return false;
                                }
                            }
                            // A failed refund lookup leaves the row loop here, before any
                            // submission, so the method returns false.
                            if (!IsSaveSucceed)
                            {
                                break;
                            }
                            // The retry handling matches DoWXPay's: a revoked or cancelled message
                            // stops at once, other failures ask the cashier, and a break skips
                            // only the rest of the current request.
                            foreach (var tmpAliPayParameter in aliParameters)
                            {
                                while (AliPayOnLineHelper.AliPay(tmpAliPayParameter, ref strOutMsg) != AliPayTradeStateEnum.SUCCESS)
                                {
                                    if (!string.IsNullOrEmpty(strOutMsg))
                                    {
                                        if (strOutMsg.IndexOf("订单已撤销") != -1 || strOutMsg.IndexOf("支付宝支付已取消") != -1)
                                        {
                                            isSubsequent = false;
                                            strOutMsg = "支付宝支付支付失败，" + strOutMsg;
                                            IsSaveSucceed = false;
                                            break;
                                        }
                                        else
                                        {
                                            if (DialogResult.Yes == RetailMessageBox.ShowQuestion(string.Format("支付宝支付支付失败，{0}\r\n是否再次提交支付？", strOutMsg)))
                                            {
                                                continue;
                                            }
                                            else
                                            {
                                                isSubsequent = false;
                                                strOutMsg = "";
                                                IsSaveSucceed = false;
                                                break;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        if (DialogResult.Yes != RetailMessageBox.ShowQuestion("支付宝支付支付失败，未知原因！\r\n是否再次提交支付？"))
                                        {
                                            isSubsequent = false;
                                            IsSaveSucceed = false;
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                        // Only the first flagged row is ever processed.
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                IsSaveSucceed = false;
                strOutMsg = string.Format("调用支付宝支付支付接口异常：{0}", ex.Message);
            }
            return IsSaveSucceed;
        }

        /// <summary>
        /// Inserts the ftinType 3 record for the first Alipay detail row within the caller's
        /// transaction, following the same skip rules as WriteWXPayRecord.
        /// </summary>
        private bool WriteAliPayRecord(IDbTransaction transaction, DataTable objMainData, DataSet objBillData, AliPayParameter aliPayParameter, ref string strOutMsg, UFIDA.Retail.Discount.MDLSellBill objSellBill)
        {
            bool IsSaveSucceed = true;
            AliPayOnLineHelper aliPayOnLineHelper = new AliPayOnLineHelper();
            try
            {
                DataRow objMainRow = objBillData.Tables["Main"].Rows[0];
                DataRow objMainDataRow = objMainData.Rows[0];
                foreach (DataRow dr in objBillData.Tables["Detail"].Rows)
                {
                    if (Tools.GetBoolColumnValue(dr["fbitPaypal"]))
                    {
                        decimal flotMoney = Convert.ToDecimal(dr["flotMoney"]);
                        if (flotMoney == 0)
                            break;
                        string fchrGatheringVouchDetailID = Tools.GetStringColumnValue(dr["fchrGatheringVouchDetailID"]);
                        if (!IsSaveSucceed || string.IsNullOrEmpty(fchrGatheringVouchDetailID))
                            break;
                        try
                        {
                            string fchrGatheringVouchID = Tools.GetStringColumnValue(objMainRow["fchrGatheringVouchID"]);
                            if (objSellBill.PresellBillState == 4)
                            {
                                fchrGatheringVouchID = objSellBill.fchrGatheringVouchID;
                            }
                            string fchrSettleID = Tools.GetStringColumnValue(dr["fchrSettleID"]);
                            if (!string.IsNullOrEmpty(fchrGatheringVouchID) && !string.IsNullOrEmpty(fchrSettleID))
                            {
                                // The trade money written here is totalFee in yuan. That matches
                                // the unscaled comparison a later refund makes in DoAliPay.
                                string sql = string.Format("INSERT INTO GatheringVouchBankPosDetail(fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, fchrTradeDate, fchrBankName, fchrCreditCode, fchrVoucherCode, fchrReferenceCode, fchrTradeMoney,ftinType) VALUES('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}',{9})", EscapeSql(fchrGatheringVouchDetailID), EscapeSql(fchrGatheringVouchID), EscapeSql(Tools.GetStringColumnValue(dr["fchrSettleID"])), EscapeSql(aliPayParameter.transDate), "支付宝支付", "", EscapeSql(aliPayParameter.negative == 1 ? aliPayParameter.outRefundNO : aliPayParameter.outTradNO), EscapeSql(aliPayParameter.transactionID), EscapeSql(aliPayParameter.totalFee), 3);
                                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sql);
                            }
                        }
                        catch (Exception ex)
                        {
                            IsSaveSucceed = false;
                            strOutMsg = string.Format("支付宝支付支付回写收款信息异常：{0}", ex.Message);
                        }
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                IsSaveSucceed = false;
                strOutMsg = string.Format("调用支付宝支付支付接口异常：{0}", ex.Message);
            }
            return IsSaveSucceed;
        }

        /// <summary>
        /// Cancels each collected Alipay request, switching refunds to their refund number. A
        /// declined retry sets the result to false without stopping the cancellation of the
        /// remaining requests.
        /// </summary>
        private bool UndoAliPay(AliPayParameter aliPayParameter, ref string messageOut, List<AliPayParameter> aliParameters)
        {
            bool undoResult = true;
            string storeCode = Tools.GetStringSysPara("StoreCode");
            string cashierCode = Tools.GetStringSysPara("EmployeeCode"); ;

            foreach (AliPayParameter tmpAliPayParameter in aliParameters)
            {
                tmpAliPayParameter.operateType = AliPayOperateType.Cancel;
                if (!string.IsNullOrEmpty(tmpAliPayParameter.outRefundNO))
                    tmpAliPayParameter.outTradNO = tmpAliPayParameter.outRefundNO;
                while (AliPayOnLineHelper.AliPay(tmpAliPayParameter, ref messageOut) != AliPayTradeStateEnum.SUCCESS)
                {
                    if (DialogResult.Yes != RetailMessageBox.ShowQuestion(string.Format("撤销支付宝支付失败：{0}\r\n是否重试？", messageOut)))
                    {
                        undoResult = false;
                        break;
                    }
                }
            }
            return undoResult;
        }
        #endregion 支付宝支付

        #region 银行卡支付
        /// <summary>
        /// Unlike the WeChat and Alipay paths, this method processes every qualifying detail row
        /// rather than only the first. The same oInfo object is carried from row to row. bankInfo
        /// receives the result of the last successful payment, and one failure makes all later rows
        /// skip payment.
        /// </summary>
        private bool DoBankPay(DataTable objMainData, DataSet objBillData, ref string bankInfo, ref string strOutMsg, ref BankPosInterface.BankPosInfo oInfo, ref bool isSubsequent)
        {
            bool IsSaveSucceed = true;
            bool IsPOSException = false;
            try
            {
                DataRow objMainRow = objBillData.Tables["Main"].Rows[0];
                DataRow objMainDataRow = objMainData.Rows[0];
                foreach (DataRow dr in objBillData.Tables["Detail"].Rows)
                {
                    // The pay type of every detail row is logged, whether or not the row is a bank
                    // row.
                    var paytype = Tools.GetIntColumnValue(dr["fintPayType"]);
                    Logger.WriteLine("支付类型:" + paytype.ToString());
                    // A row qualifies if it is flagged as a bank row or has pay type 15, 16 or 17.
                    // Those three types go through the newer UnionPay path.
                    if (Tools.GetBoolColumnValue(dr["fbitBank"]) || paytype == 15 || paytype == 16 || paytype == 17)
                    {
                        //新银联商务支付
                        bool IsUnionPay = false;
                        if (paytype == 15 || paytype == 16 || paytype == 17)
                        {
                            // Pay type 15 uses settling code "00". Types 16 and 17 both use the
                            // single scan-pay code "16".
                            if (paytype == 15)
                            {
                                oInfo.Settling = "00";
                            }
                            else if (paytype == 16 || paytype == 17) //扫码支付只有一种
                            {
                                oInfo.Settling = "16";
                            }
                            // Writes back into the bill's DataSet, so the row is flagged as a bank
                            // payment from here on.
                            dr["fbitBank"] = 1;
                            IsUnionPay = true;
                            Logger.WriteLine("新银联商务:" + paytype.ToString());
                        }

                        decimal flotMoney = Convert.ToDecimal(dr["flotMoney"]);
                        // A zero amount skips the row only after the fbitBank flag above has been
                        // set.
                        if (flotMoney == 0)
                            continue;
                        string storeCode = Tools.GetStringSysPara("StoreCode");
                        string cashierCode = Tools.GetStringSysPara("EmployeeCode"); ;
                        string flagNumber = string.Empty;
                        // fbitNegative on the main row gives the bill's direction: 0 for a sale
                        // and 1 for a return.
                        int billState = Tools.GetIntColumnValue(objMainRow["fbitNegative"]);
                        // 银行支付
                        oInfo.BankPosType = "00";
                        // The signed amount is passed as it is, unlike the WeChat and Alipay
                        // paths, which drop the sign.
                        oInfo.TradeMoney = flotMoney;

                        string tradeDate = "";
                        string referenceCode = "";
                        // A refund is needed when the row's sign disagrees with the bill's
                        // direction. Examples are a negative amount on a sale bill or a positive
                        // amount on a return bill.
                        if ((billState == 0 && flotMoney < 0) || (billState == 1 && flotMoney > 0))
                        {
                            // 退货销售的时候得到相关信息,提交支付
                            string coRetailVouchId = Tools.GetStringColumnValue(objMainData.Rows[0]["fchrCoRetailVouchID"]);
                            // IsSaveSucceed is never reset inside the loop. A failure here
                            // therefore also stops the Pay call for every later bank row.
                            if (string.IsNullOrEmpty(coRetailVouchId))
                            {
                                IsSaveSucceed = false;
                                strOutMsg = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0199;
                            }
                            if (IsSaveSucceed)
                            {
                                // Looks up the original sale's bank trade (ftinType 0) through the
                                // gathering voucher on its RetailVouch row. Only the first row
                                // returned is used.
                                string sqlMust = string.Format("SELECT fchrTradeDate,fchrVoucherCode,fchrReferenceCode FROM GatheringVouchBankPosDetail WITH(NOLOCK)  WHERE ftinType=0 AND fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{0}')", EscapeSql(coRetailVouchId));
                                DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sqlMust);

                                if (ds.Tables[0].Rows.Count == 0)
                                {
                                    IsSaveSucceed = false;
                                    strOutMsg = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0200;
                                }
                                else
                                {
                                    DataRow row = ds.Tables[0].Rows[0];
                                    string originalTradeDate = Tools.GetStringColumnValue(row["fchrTradeDate"]);
                                    tradeDate = Tools.GetStringColumnValue(row["fchrTradeDate"]);
                                    referenceCode = Tools.GetStringColumnValue(row["fchrReferenceCode"]);
                                    // If the original trade was made today, as compared in
                                    // yyyyMMdd form, it is voided by voucher code with type "01".
                                    // Otherwise it is refunded by trade date and reference code
                                    // with type "02".
                                    if (originalTradeDate == DateTime.Now.ToString("yyyyMMdd"))
                                    {
                                        oInfo.BankPosType = "01";
                                        oInfo.VoucherCode = Tools.GetStringColumnValue(row["fchrVoucherCode"]);
                                    }
                                    else
                                    {
                                        oInfo.BankPosType = "02";
                                        oInfo.TradeDate = Tools.GetStringColumnValue(row["fchrTradeDate"]);
                                        oInfo.ReferenceCode = Tools.GetStringColumnValue(row["fchrReferenceCode"]);
                                    }
                                    // Requires a 12-character reference code and a 6-character
                                    // voucher code. Each branch above sets only one of these
                                    // fields, so the other is checked as it was already set on
                                    // oInfo before this point.
                                    if (oInfo.ReferenceCode.Length != 12 || oInfo.VoucherCode.Length != 6)
                                    {
                                        IsSaveSucceed = false;
                                        strOutMsg = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0201;
                                    }
                                }
                            }
                        }
                        else if (IsUnionPay && oInfo.Settling == "16")//扫码
                        {
                            FormWXScan popForm = new FormWXScan();
                            popForm.ScanType = 0;
                            popForm.Text = "银联商务扫码";
                            popForm.StartPosition = FormStartPosition.CenterScreen;
                            if (popForm.ShowDialog() == DialogResult.OK)
                            {
                                flagNumber = popForm.AuthCode;
                            }
                            else
                            {
                                // Cancelling returns at once and reports the same cancel text as
                                // the WeChat path.
                                strOutMsg = "微信支付被取消！";
                                isSubsequent = false;
                                return false;
                            }
                        }

                        if (IsSaveSucceed)
                        {
                            // Resubmits until Pay succeeds. A failed same-day void ("01") is
                            // retried once as a dated refund ("02") using the original date and
                            // reference code saved above, without asking the cashier.
                            while (!BankPosInterface.BankPos.Pay(storeCode, cashierCode, ref oInfo, IsUnionPay,flagNumber))
                            {
                                if (oInfo.BankPosType == "01")
                                {
                                    oInfo.BankPosType = "02";
                                    oInfo.TradeDate = tradeDate;
                                    oInfo.ReferenceCode = referenceCode;
                                }
                                else if (DialogResult.Yes != RetailMessageBox.ShowQuestion(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0202, oInfo.Message)))
                                {
                                    isSubsequent = false;
                                    strOutMsg = oInfo.Message;
                                    IsSaveSucceed = false;
                                    IsPOSException = true;
                                    break;
                                }
                                else
                                    continue;
                            }
                            try
                            {
                                if (!IsPOSException)
                                {
                                    // Records the voucher code and amount separated by a pipe. For
                                    // example, voucher 000123 with an amount of 12.34 gives
                                    // "000123|12.34". Each later bank row overwrites this value.
                                    bankInfo = string.Format("{0}|{1}", oInfo.VoucherCode, oInfo.TradeMoney);
                                }
                            }
                            catch (Exception ex)
                            {
                                // A failure while building bankInfo is only logged and does not
                                // change the result.
                                Logger.WriteLine("银联记录:" + ex.ToString());
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                IsSaveSucceed = false;
                // Any unexpected exception fails the save, and the exception's message is inserted
                // into the resource message text.
                strOutMsg = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0203, ex.Message);
            }
            return IsSaveSucceed;
        }
        #endregion
    }
}
