/*
 * Runs the electronic payment legs of a gathering bill for four channels: WeChat Pay, Alipay, a
 * TongLian card terminal and a bank POS device. Each channel has three methods. A Do method picks
 * the first flagged detail row with a nonzero amount, drives the external interface and offers the
 * operator retries. A Write method inserts one row into GatheringVouchBankPosDetail inside the
 * caller's transaction, and an Undo method reverses the payment. No state is kept in fields: the
 * parameter objects, lists and ref arguments filled by a Do call carry the payment data, so the
 * matching Write and Undo calls must receive the same objects.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Report;
using UFIDA.Retail.Utility;
using UFIDA.Retail.VipDoWith;
using UFIDA.Retail.WebServiceAgent;

namespace UFIDA.Retail.GatheringReceipt
{
    public partial class frmDeposit : Form
    {
        #region 银联支付
        /// <summary>
        /// Pays the first Detail row whose fbitWXPay flag is set and whose flotMoney is nonzero,
        /// then stops looking at further rows. The shared wxPayParameter is filled, appended to
        /// wxPayParameters and completed with the scanned auth code. Every item in the list is then
        /// submitted, including any the caller placed there earlier. Returns true when no row
        /// qualifies. A cancelled scan or an abandoned retry returns false with isSubsequent
        /// cleared; an exception returns false with a message but leaves isSubsequent as it was.
        /// </summary>
        private bool DoWXPay(DataTable objMainData, DataSet objBillData, WXPayParameter wxPayParameter, ref string strOutMsg, ref bool isSubsequent, List<WXPayParameter> wxPayParameters)
        {
            bool result = true;
            WXPayOnLineHelper wxPayHelper = new WXPayOnLineHelper();
            try
            {
                // Rows[0] on an empty Main or objMainData table throws, and the catch below turns
                // that into a false result carrying the exception text.
                DataRow dtrMainInfo = objBillData.Tables["Main"].Rows[0];
                DataRow dtrData = objMainData.Rows[0];
                foreach (DataRow dr in objBillData.Tables["Detail"].Rows)
                {
                    if (Tools.GetBoolColumnValue(dr["fbitWXPay"]))
                    {
                        decimal money = Convert.ToDecimal((dr["flotMoney"]));
                        // Zero-amount rows are skipped rather than ending the scan, so a later
                        // WeChat row with money still gets paid.
                        if (money == 0)
                        {
                            continue;
                        }
                        // negative is forced to 0 here, so the scan dialog below is always shown
                        // for this payment.
                        wxPayParameter.negative = 0;
                        wxPayParameter.operateType = WXPayOperateType.Pay;
                        // The trade number is the AccountCode and StoreCode system parameters
                        // followed by a 17-digit timestamp: year, month, day, hour on the 12-hour
                        // clock, minute, second and millisecond.
                        wxPayParameter.outTradNO = Tools.GetStringSysPara("AccountCode")
                                                   + Tools.GetStringSysPara("StoreCode")
                                                   + DateTime.Now.ToString("yyyyMMddhhmmssfff");
                        wxPayParameter.transDate = Tools.GetStringColumnValue(dtrData["fdtmDate"]);
                        wxPayParameter.body = string.Format("门店{0}销售", Tools.GetStringSysPara("StoreName"));
                        // totalFee is sent in hundredths of the amount with no decimals. flotMoney
                        // 12.34 gives 1234.00 and then "1234", and -5.5 gives "550" because
                        // Math.Abs drops the sign.
                        wxPayParameter.totalFee = (Math.Abs(money) * 100).ToString("0");
                        string outVouchNO = Tools.GetStringColumnValue(dr["fchrGatheringVouchDetailID"]);
                        // The same object instance is added, so the authCode set after the dialog
                        // is also visible through the list.
                        wxPayParameters.Add(wxPayParameter);
                        if (wxPayParameter.negative == 0)
                        {
                            // ScanType selects the dialog's mode; this method passes 0, and
                            // DoAliPay passes 1 to the same form.
                            FormWXScan frmWXScan = new FormWXScan();
                            frmWXScan.ScanType = 0;
                            frmWXScan.Text = "微信支付";
                            frmWXScan.StartPosition = FormStartPosition.CenterScreen;
                            if (frmWXScan.ShowDialog() == DialogResult.OK)
                            {
                                wxPayParameter.authCode = frmWXScan.AuthCode;
                            }
                            else
                            {
                                strOutMsg = "微信支付被取消！";
                                isSubsequent = false;
                                // Returning here skips the submission loop, so nothing has been
                                // sent to WeChat for this row, but the parameter is already in
                                // wxPayParameters.
                                return false;
                            }
                        }
                        if (result)
                        {
                            // Each list item is retried until WXPay returns 0. A break inside the
                            // retry loop leaves only that item's loop; the foreach still goes on
                            // to later items, and result stays false.
                            foreach (WXPayParameter item in wxPayParameters)
                            {
                                while (WXPayOnLineHelper.WXPay(item, ref strOutMsg) != 0)
                                {
                                    if (!string.IsNullOrEmpty(strOutMsg))
                                    {
                                        // Messages reporting a revoked order or a cancelled WeChat
                                        // payment end the retries without asking the operator, and
                                        // the message is prefixed before it goes back to the
                                        // caller.
                                        if (strOutMsg.IndexOf("订单已撤销") != -1 || strOutMsg.IndexOf("微信支付已取消") != -1)
                                        {
                                            isSubsequent = false;
                                            strOutMsg = "微信支付支付失败，" + strOutMsg;
                                            result = false;
                                            break;
                                        }
                                        else if (DialogResult.Yes == RetailMessageBox.ShowQuestion(string.Format("微信支付支付失败，{0}\r\n是否再次提交支付？", strOutMsg)))
                                        {
                                            continue;
                                        }
                                        else
                                        {
                                            isSubsequent = false;
                                            // Declining a retry clears strOutMsg, so the caller
                                            // receives an empty message when the operator chose to
                                            // stop.
                                            strOutMsg = "";
                                            result = false;
                                            break;
                                        }
                                    }
                                    else if (DialogResult.Yes != RetailMessageBox.ShowQuestion("微信支付支付失败，未知原因！\r\n是否再次提交支付？"))
                                    {
                                        isSubsequent = false;
                                        result = false;
                                        break;
                                    }
                                }
                            }
                            // This break ends the Detail scan after the first qualifying row,
                            // whatever the outcome of the submissions.
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                result = false;
                strOutMsg = string.Format("调用微信支付支付接口异常：{0}", ex.Message);
            }
            return result;
        }

        /// <summary>
        /// Records the WeChat payment in GatheringVouchBankPosDetail on the caller's transaction,
        /// so the insert belongs to whatever the caller later commits or rolls back. Only the first
        /// Detail row flagged fbitWXPay is looked at. A zero amount or an empty
        /// fchrGatheringVouchDetailID on that row ends the method with true and writes nothing, and
        /// so does an empty gathering or settle ID. The values come from the single wxPayParameter
        /// passed in, not from the list used by DoWXPay.
        /// </summary>
        private bool WriteWXPayRecord(IDbTransaction transaction, DataTable objMainData, DataSet objBillData, WXPayParameter wxPayParameter, ref string strOutMsg)
        {
            bool result = true;
            WXPayOnLineHelper wxPayHelper = new WXPayOnLineHelper(); 
            try
            {
                DataRow dtrMainInfo = objBillData.Tables["Main"].Rows[0];
                DataRow dtrData = objMainData.Rows[0];
                foreach (DataRow dr in objBillData.Tables["Detail"].Rows)
                {
                    if (Tools.GetBoolColumnValue(dr["fbitWXPay"]))
                    {
                        decimal money = Convert.ToDecimal((dr["flotMoney"]));
                        // Unlike DoWXPay, a zero amount here ends the scan instead of skipping to
                        // the next row.
                        if (money == 0)
                        {
                            break;
                        }
                        string outVouchNO = Tools.GetStringColumnValue(dr["fchrGatheringVouchDetailID"]);
                        if (!result || string.IsNullOrEmpty(outVouchNO))
                        {
                            break;
                        }
                        try
                        {
                            string sGatherID = Tools.GetStringColumnValue(dtrMainInfo["fchrGatheringVouchID"]);
                            string sSettleID = Tools.GetStringColumnValue(dr["fchrSettleID"]);
                            if (!(string.IsNullOrEmpty(sGatherID) || string.IsNullOrEmpty(sSettleID)))
                            {
                                // Placeholders 0 to 8 are quoted strings and placeholder 9 is an
                                // unquoted number. The values are escaped first, so a value such
                                // as O'Neil is written as O''Neil inside its quotes.
                                string sInsertSql = @"INSERT INTO GatheringVouchBankPosDetail(fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, fchrTradeDate, fchrBankName, fchrCreditCode, fchrVoucherCode, fchrReferenceCode, fchrTradeMoney,ftinType) VALUES('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}',{9})";
                                // The voucher code column gets outRefundNO when negative is 1 and
                                // outTradNO otherwise; fchrCreditCode is left empty, and ftinType
                                // is the constant 2 for this writer.
                                sInsertSql = string.Format(sInsertSql,
                                                            EscapeSqlValues(new object[] 
                                        {   
                                            outVouchNO,
                                            sGatherID,
                                            Tools.GetStringColumnValue(dr["fchrSettleID"]),
                                            wxPayParameter.transDate,
                                            "微信支付", 
                                            "", 
                                            wxPayParameter.negative == 1 ? wxPayParameter.outRefundNO : wxPayParameter.outTradNO,
                                            wxPayParameter.transactionID,
                                            wxPayParameter.totalFee,2
                                        })
                                                            );
                                // A failure of this insert is caught by the inner handler, which
                                // sets result to false with a write-back message distinct from the
                                // outer handler's.
                                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sInsertSql);
                            }
                        }
                        catch (Exception ex)
                        {
                            result = false;
                            strOutMsg = string.Format("微信支付支付回写收款信息异常：{0}", ex.Message);
                        }
                        // Only one flagged row is ever written; this break ends the scan whether
                        // the insert succeeded or not.
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                result = false;
                strOutMsg = string.Format("调用微信支付支付接口异常：{0}", ex.Message);
            }
            return result;
        }

        /// <summary>
        /// Reverses every entry in wxParameters by switching it to an Undo operation and
        /// resubmitting it through WXPay. When an item carries an outRefundNO, that number replaces
        /// its outTradNO before the call, so the list items are changed in place. Failures are
        /// retried while the operator answers Yes. A No marks the result false and moves on to the
        /// next item, so one declined undo does not stop the rest.
        /// </summary>
        private bool UndoWXPay(WXPayParameter wxPayParameter, ref string messageOut, List<WXPayParameter> wxParameters)
        {
            bool result = true;
            string storeCode = Tools.GetStringSysPara("StoreCode");
            string employeeCode = Tools.GetStringSysPara("EmployeeCode");
            foreach (WXPayParameter item in wxParameters)
            {
                item.operateType = WXPayOperateType.Undo;
                if (!string.IsNullOrEmpty(item.outRefundNO))
                {
                    item.outTradNO = item.outRefundNO;
                }
                // messageOut holds the text from the latest failed call, and that text is what the
                // retry prompt shows.
                while (WXPayOnLineHelper.WXPay(item, ref messageOut) != 0)
                {
                    if (DialogResult.Yes != RetailMessageBox.ShowQuestion(string.Format("撤销微信支付失败：{0}\r\n是否重试？", messageOut)))
                    {
                        result = false;
                        break;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Alipay counterpart of DoWXPay. It pays the first Detail row flagged fbitPaypal with a
        /// nonzero flotMoney, shows the same scan form in mode 1, and submits every item of
        /// aliParameters with operator retries. Unlike DoWXPay, each abandon path returns at once,
        /// so no later list items are submitted after one fails. Returns true when no row
        /// qualifies; isSubsequent is cleared on a cancel or an abandon but not on an exception.
        /// </summary>
        private bool DoAliPay(DataTable objMainData, DataSet objBillData, AliPayParameter aliPayParameter, ref string strOutMsg, ref bool isSubsequent, List<AliPayParameter> aliParameters)
        {
            bool result = true;
            AliPayOnLineHelper aliPayHelper = new AliPayOnLineHelper();
            try
            {
                DataRow dtrMainInfo = objBillData.Tables["Main"].Rows[0];
                DataRow dtrData = objMainData.Rows[0];
                foreach (DataRow dr in objBillData.Tables["Detail"].Rows)
                {
                    if (Tools.GetBoolColumnValue(dr["fbitPaypal"]))
                    {
                        decimal money = Convert.ToDecimal((dr["flotMoney"]));
                        if (money == 0)
                        {
                            continue;
                        }
                        aliPayParameter.negative = 0;
                        aliPayParameter.operateType = AliPayOperateType.Pay;
                        aliPayParameter.outTradNO = Tools.GetStringSysPara("AccountCode")
                                                   + Tools.GetStringSysPara("StoreCode")
                                                   + DateTime.Now.ToString("yyyyMMddhhmmssfff");
                        aliPayParameter.transDate = Tools.GetStringColumnValue(dtrData["fdtmDate"]);
                        aliPayParameter.body = string.Format("{0}-条码支付", Tools.GetStringSysPara("StoreName"));
                        // totalFee keeps the unsigned decimal amount as text instead of
                        // hundredths. flotMoney -12.34 gives "12.34", with the separator following
                        // the current culture, where the WeChat path would send "1234".
                        aliPayParameter.totalFee = Math.Abs(money).ToString();
                        string outVouchNO = Tools.GetStringColumnValue(dr["fchrGatheringVouchDetailID"]);
                        // The parameter is added before the scan, so a cancelled scan below still
                        // leaves it in aliParameters.
                        aliParameters.Add(aliPayParameter);
                        if (aliPayParameter.negative == 0)
                        {
                            FormWXScan frmWXScan = new FormWXScan();
                            frmWXScan.ScanType = 1;
                            frmWXScan.Text = "支付宝";
                            frmWXScan.StartPosition = FormStartPosition.CenterScreen;
                            if (frmWXScan.ShowDialog() == DialogResult.OK)
                            {
                                aliPayParameter.authCode = frmWXScan.AuthCode;
                            }
                            else
                            {
                                isSubsequent = false;
                                strOutMsg = "支付宝支付被取消！";
                                // Nothing has been submitted for this row when the scan is
                                // cancelled.
                                return false;
                            }
                        }
                        if (!result)
                            break;

                        foreach (AliPayParameter item in aliParameters)
                        {
                            // Same retry rules as the WeChat loop: revoke or cancel messages stop
                            // without asking, Yes resubmits, and any other answer returns false
                            // with an empty message.
                            while (AliPayOnLineHelper.AliPay(item, ref strOutMsg) != 0)
                            {
                                if (!string.IsNullOrEmpty(strOutMsg))
                                {
                                    if (strOutMsg.IndexOf("订单已撤销") != -1 || strOutMsg.IndexOf("支付宝支付已取消") != -1)
                                    {
                                        isSubsequent = false;
                                        strOutMsg = "支付宝支付支付失败，" + strOutMsg;
                                        result = false;
                                        return result;
                                    }
                                    else if (DialogResult.Yes == RetailMessageBox.ShowQuestion(string.Format("支付宝支付支付失败，{0}\r\n是否再次提交支付？", strOutMsg)))
                                    {
                                        continue;
                                    }
                                    else
                                    {
                                        isSubsequent = false;
                                        strOutMsg = "";
                                        result = false;
                                        return result;
                                    }
                                }
                                else if (DialogResult.Yes != RetailMessageBox.ShowQuestion("支付宝支付支付失败，未知原因！\r\n是否再次提交支付？"))
                                {
                                    isSubsequent = false;
                                    result = false;
                                    return result;
                                }
                            }
                        }
                        // This break is reached only after every list item succeeded, and it ends
                        // the scan after the first qualifying row.
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                result = false;
                strOutMsg = string.Format("调用支付宝支付支付接口异常：{0}", ex.Message);
            }
            return result;
        }
        /// <summary>
        /// Writes the Alipay payment into GatheringVouchBankPosDetail on the caller's transaction,
        /// following the same rules as WriteWXPayRecord. Only the first Detail row flagged
        /// fbitPaypal is considered. A zero amount or a missing detail, gathering or settle ID
        /// writes nothing and still returns true. ftinType is the constant 3, and the voucher code
        /// is outRefundNO when negative is 1, otherwise outTradNO, both taken from the one
        /// aliPayParameter passed in.
        /// </summary>
        private bool WriteAliPayRecord(IDbTransaction transaction, DataTable objMainData, DataSet objBillData, AliPayParameter aliPayParameter, ref string strOutMsg)
        {
            bool result = true;
            AliPayOnLineHelper aliPayHelper = new AliPayOnLineHelper();
            try
            {
                DataRow dtrMainInfo = objBillData.Tables["Main"].Rows[0];
                DataRow dtrData = objMainData.Rows[0];
                foreach (DataRow dr in objBillData.Tables["Detail"].Rows)
                {
                    if (Tools.GetBoolColumnValue(dr["fbitPaypal"]))
                    {
                        decimal money = Convert.ToDecimal((dr["flotMoney"]));
                        if (money == 0)
                        {
                            break;
                        }
                        string outVouchNO = Tools.GetStringColumnValue(dr["fchrGatheringVouchDetailID"]);
                        if (!result || string.IsNullOrEmpty(outVouchNO))
                        {
                            break;
                        }
                        try
                        {
                            string sGatherID = Tools.GetStringColumnValue(dtrMainInfo["fchrGatheringVouchID"]);
                            string sSettleID = Tools.GetStringColumnValue(dr["fchrSettleID"]);
                            if (!(string.IsNullOrEmpty(sGatherID) || string.IsNullOrEmpty(sSettleID)))
                            {
                                string sInsertSql = @"INSERT INTO GatheringVouchBankPosDetail(fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, fchrTradeDate, fchrBankName, fchrCreditCode, fchrVoucherCode, fchrReferenceCode, fchrTradeMoney,ftinType) VALUES('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}',{9})";
                                sInsertSql = string.Format(sInsertSql,
                                                            EscapeSqlValues(new object[] 
                                        {   
                                            outVouchNO,
                                            sGatherID,
                                            Tools.GetStringColumnValue(dr["fchrSettleID"]),
                                            aliPayParameter.transDate,
                                            "支付宝支付", 
                                            "", 
                                            aliPayParameter.negative == 1 ? aliPayParameter.outRefundNO : aliPayParameter.outTradNO,
                                            aliPayParameter.transactionID,
                                            aliPayParameter.totalFee,3
                                        })
                                                            );
                                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sInsertSql);
                            }
                        }
                        catch (Exception ex)
                        {
                            // An insert failure sets result to false with a write-back message;
                            // the break after this block still ends the scan.
                            result = false;
                            strOutMsg = string.Format("支付宝支付支付回写收款信息异常：{0}", ex.Message);
                        }
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                result = false;
                strOutMsg = string.Format("调用支付宝支付支付接口异常：{0}", ex.Message);
            }
            return result;
        }

        /// <summary>
        /// Reverses every Alipay entry in aliParameters in the same way as UndoWXPay. Each item is
        /// switched to Undo in place, and its outTradNO is replaced by outRefundNO when one is set.
        /// A failed call is retried until it succeeds or the operator declines; declining marks the
        /// result false and continues with the next item.
        /// </summary>
        private bool UndoAliPay(AliPayParameter aliPayParameter, ref string messageOut, List<AliPayParameter> aliParameters)
        {
            bool result = true;
            string storeCode = Tools.GetStringSysPara("StoreCode");
            string employeeCode = Tools.GetStringSysPara("EmployeeCode");
            foreach (AliPayParameter item in aliParameters)
            {
                item.operateType = AliPayOperateType.Undo;
                if (!string.IsNullOrEmpty(item.outRefundNO))
                {
                    item.outTradNO = item.outRefundNO;
                }
                while (AliPayOnLineHelper.AliPay(item, ref messageOut) != 0)
                {
                    if (DialogResult.Yes != RetailMessageBox.ShowQuestion(string.Format("撤销支付宝支付失败：{0}\r\n是否重试？", messageOut)))
                    {
                        result = false;
                        break;
                    }
                }
            }
            return result;
        }
        /// <summary>
        /// Takes the first Detail row whose fintPayType is MemberCard, Card, CreditCard or
        /// DebitCard and whose amount is nonzero, fills requestData and runs it through
        /// TongLianPay.DoPay. requestData and responseData are passed by ref, so the caller keeps
        /// what DoPay filled in for WriteAllinPayRecord and UndoAllinPay. Returns true when no row
        /// qualifies. The transType already in requestData is used as it stands for the first
        /// attempt; this method changes it only during retries.
        /// </summary>
        private bool DoAllinPay(DataTable objMainData, DataSet objBillData, ref TongLianPayRequestData requestData, ref TongLianPayResponseData responseData, ref string strOutMsg, ref bool isSubsequent)
        {
            bool result = true;
            TongLianPay tongLian = new TongLianPay();
            try
            {
                DataRow dtrMainInfo = objBillData.Tables["Main"].Rows[0];
                DataRow dtrData = objMainData.Rows[0];
                foreach (DataRow dr in objBillData.Tables["Detail"].Rows)
                {
                    int paytype = Tools.GetIntColumnValue(dr["fintPayType"]);
                    if (paytype == (int)PaymentStyle.MemberCard || paytype == (int)PaymentStyle.Card || paytype == (int)PaymentStyle.CreditCard || paytype == (int)PaymentStyle.DebitCard)
                    {
                        decimal money = Convert.ToDecimal((dr["flotMoney"]));
                        if (money == 0)
                        {
                            continue;
                        }
                        // Each of the four styles sets its own cardType code, except that
                        // CreditCard and DebitCard share the same one.
                        if (paytype == (int)PaymentStyle.MemberCard)
                        {
                            requestData.cardType = "01";
                        }
                        if (paytype == (int)PaymentStyle.Card)
                        {
                            requestData.cardType = "02";
                        }
                        if (paytype == (int)PaymentStyle.CreditCard)
                        {
                            requestData.cardType = "100";
                        }
                        if (paytype == (int)PaymentStyle.DebitCard)
                        {
                            requestData.cardType = "100";
                        }
                        requestData.storeNumber = Tools.GetStringSysPara("StoreCode");
                        requestData.posOperator = Tools.GetStringSysPara("EmployeeCode");
                        requestData.Negative = 0;
                        // VouchNo is only the 17-digit timestamp, without the account and store
                        // prefix that the WeChat and Alipay trade numbers carry.
                        requestData.VouchNo = DateTime.Now.ToString("yyyyMMddhhmmssfff");
                        // Amount is the unsigned decimal as text, so -20.5 becomes "20.5".
                        requestData.Amount = Math.Abs(money).ToString();
                        if (!result)
                        {
                            break;
                        }
                        // DoPay returns 0 on success. A failure while transType is CanCel switches
                        // it to PayVoid and retries without asking. Any other failure prompts the
                        // operator, and a No ends the loop with result false and isSubsequent
                        // cleared, leaving DoPay's strOutMsg in place.
                        while (tongLian.DoPay(ref requestData, ref responseData, ref strOutMsg) != 0)
                        {
                            if (requestData.transType == TransType.CanCel)
                            {
                                requestData.transType = TransType.PayVoid;
                            }
                            else if (DialogResult.Yes != RetailMessageBox.ShowQuestion(string.Format("刷卡失败：{0}，是否重试？", strOutMsg)))
                            {
                                // 取消重试
                                isSubsequent = false;
                                result = false;
                                break;
                            }
                        }
                        // This break ends the Detail scan after the first qualifying row.
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                result = false;
                strOutMsg = string.Format("调用银行接口出现异常：{0}", ex.Message);
            }
            return result;
        }

        /// <summary>
        /// Inserts the TongLian card transaction into GatheringVouchBankPosDetail on the caller's
        /// transaction with ftinType 1. The trade date, bank name, card number, old trace number,
        /// host serial number and amount come from responseData. Only the first qualifying Detail
        /// row is written, and zero-amount rows are skipped rather than ending the scan, unlike the
        /// WeChat and Alipay writers. Missing detail, gathering or settle IDs write nothing and
        /// return true.
        /// </summary>
        private bool WriteAllinPayRecord(IDbTransaction transaction, DataTable objMainData, DataSet objBillData, TongLianPayRequestData requestData, TongLianPayResponseData responseData, ref string strOutMsg)
        {
            bool result = true;
            TongLianPay tongLian = new TongLianPay();
            try
            {
                DataRow dtrMainInfo = objBillData.Tables["Main"].Rows[0];
                DataRow dtrData = objMainData.Rows[0];
                foreach (DataRow dr in objBillData.Tables["Detail"].Rows)
                {
                    int paytype = Tools.GetIntColumnValue(dr["fintPayType"]);
                    if (paytype == (int)PaymentStyle.MemberCard || paytype == (int)PaymentStyle.Card || paytype == (int)PaymentStyle.CreditCard || paytype == (int)PaymentStyle.DebitCard)
                    {
                        decimal money = Convert.ToDecimal((dr["flotMoney"]));
                        if (money == 0)
                        {
                            continue;
                        }
                        string outVouchNO = Tools.GetStringColumnValue(dr["fchrGatheringVouchDetailID"]);
                        if (!result || string.IsNullOrEmpty(outVouchNO))
                        {
                            break;
                        }
                        try
                        {
                            string sGatherID = Tools.GetStringColumnValue(dtrMainInfo["fchrGatheringVouchID"]);
                            string sSettleID = Tools.GetStringColumnValue(dr["fchrSettleID"]);
                            if (!(string.IsNullOrEmpty(sGatherID) || string.IsNullOrEmpty(sSettleID)))
                            {
                                string sInsertSql = @"INSERT INTO GatheringVouchBankPosDetail(fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, fchrTradeDate, fchrBankName, fchrCreditCode, fchrVoucherCode, fchrReferenceCode, fchrTradeMoney,ftinType) VALUES('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}',{9})";
                                sInsertSql = string.Format(sInsertSql,
                                                            EscapeSqlValues(new object[] 
                                        {   
                                            outVouchNO,
                                            Tools.GetStringColumnValue(dtrMainInfo["fchrGatheringVouchID"]),
                                            Tools.GetStringColumnValue(dr["fchrSettleID"]),
                                            responseData.TransDate,
                                            responseData.bankName, 
                                            responseData.CardNumber, 
                                            responseData.OldTraceNumber,
                                            responseData.HostSerialNumber,
                                            responseData.amount,1
                                        })
                                                            );
                                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sInsertSql);
                            }
                        }
                        catch (Exception ex)
                        {
                            // An insert failure returns false but is only logged; strOutMsg is not
                            // set, so the caller gets false together with whatever message it
                            // passed in.
                            result = false;
                            Logger.WriteLine("通联记录:" + ex.ToString());
                        }
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                result = false;
                strOutMsg = string.Format("记录通联刷卡记录出现异常:{0}", ex.Message);
            }
            return result;
        }

        /// <summary>
        /// Voids the TongLian transaction by forcing transType to PayVoid and calling DoPay until
        /// it returns 0. If a failure leaves transType at CanCel, it is set back to PayVoid and
        /// retried without a prompt. Other failures ask the operator, and a No returns false.
        /// requestData and responseData are not ref here, so the caller sees DoPay's updates only
        /// if those types are reference types.
        /// </summary>
        private bool UndoAllinPay(TongLianPayRequestData requestData, TongLianPayResponseData responseData, ref string message)
        {
            bool result = true;
            TongLianPay tongLian = new TongLianPay();
            requestData.transType = TransType.PayVoid;
            while (tongLian.DoPay(ref requestData, ref responseData, ref message) != 0)
            {
                if (requestData.transType == TransType.CanCel)
                {
                    requestData.transType = TransType.PayVoid;
                }
                else if (DialogResult.Yes != RetailMessageBox.ShowQuestion(string.Format("撤销刷卡失败：{0}，是否重试？", message)))
                {
                    result = false;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Sends the first Detail row flagged fbitBank with a nonzero flotMoney to the bank POS
        /// through BankPos.Pay, using the store and employee codes from system parameters. Before
        /// the first attempt, oInfo gets BankPosType "00" and the signed amount, with no Math.Abs
        /// here. Because oInfo is by ref, the caller keeps the device's reply for
        /// WriteBankPayRecord and UndoBankPay. On success bankInfo becomes the voucher code and
        /// amount joined by a pipe, so voucher V1 and amount 30 give "V1|30". Returns true when no
        /// row qualifies.
        /// </summary>
        private bool DoBankPay(DataTable objMainData, DataSet objBillData, ref string bankInfo, ref string strOutMsg, ref BankPosInfo oInfo, ref bool isSubsequent)
        {
            bool result = true;
            bool cancel = false;
            try
            {
                DataRow dtrMainInfo = objBillData.Tables["Main"].Rows[0];
                DataRow dtrData = objMainData.Rows[0];
                foreach (DataRow dr in objBillData.Tables["Detail"].Rows)
                {
                    if (Tools.GetBoolColumnValue(dr["fbitBank"]))
                    {
                        decimal money = Convert.ToDecimal((dr["flotMoney"]));
                        if (money == 0)
                        {
                            continue;
                        }

                        string sStoreCode = Tools.GetStringSysPara("StoreCode");
                        string sEmployeeCode = Tools.GetStringSysPara("EmployeeCode");
                        int intNegative = Tools.GetIntColumnValue(dtrMainInfo["fbitNegative"]);
                        oInfo.BankPosType = "00";
                        oInfo.TradeMoney = money;
                        string lastTradeDate = "";
                        string lastInvoiceNo = "";
                        if (!result)
                        {
                            break;
                        }
                        // Pay returns true on success. A failure that leaves BankPosType at "01"
                        // switches it to "02", copies in lastTradeDate and lastInvoiceNo, and
                        // retries without asking. Other failures prompt the operator, and a No
                        // sets cancel, sets result to false and copies the device message into
                        // strOutMsg.
                        while (!BankPos.Pay(sStoreCode, sEmployeeCode, ref oInfo))
                        {
                            if (oInfo.BankPosType == "01")
                            {
                                oInfo.BankPosType = "02";
                                oInfo.TradeDate = lastTradeDate;
                                oInfo.ReferenceCode = lastInvoiceNo;
                            }
                            else if (DialogResult.Yes != RetailMessageBox.ShowQuestion(string.Format("刷卡失败：{0}，是否重试？", oInfo.Message)))
                            {
                                // 取消重试
                                isSubsequent = false;
                                strOutMsg = oInfo.Message;
                                result = false;
                                cancel = true;
                                break;
                            }
                        }
                        try
                        {
                            // cancel leaves bankInfo untouched when the operator gave up, so it is
                            // set only after Pay has returned true.
                            if (!cancel)
                            {
                                bankInfo = oInfo.VoucherCode + "|" + oInfo.TradeMoney.ToString();
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failure while building bankInfo is only logged and does not change
                            // result.
                            Logger.WriteLine("银联记录:" + ex.ToString());
                        }
                        // The scan stops after the first qualifying row.
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                result = false;
                strOutMsg = string.Format("调用银行接口出现异常：{0}", ex.Message);
            }
            return result;
        }
        /// <summary>
        /// 回写银联交易表
        /// </summary>
        private bool WriteBankPayRecord(IDbTransaction transaction, DataTable objMainData, DataSet objBillData, ref string bankInfo, ref string strOutMsg, BankPosInfo oInfo)
        {
            // Inserts the bank POS transaction from oInfo into GatheringVouchBankPosDetail on the
            // caller's transaction with ftinType 0; only the first qualifying fbitBank row is
            // written, and zero-amount rows are skipped. result stays true even when the insert
            // fails, because the inner handler below only logs. Only an exception outside it, such
            // as a missing Main row, returns false.
            bool result = true;
            try
            {
                DataRow dtrMainInfo = objBillData.Tables["Main"].Rows[0];
                DataRow dtrData = objMainData.Rows[0];
                foreach (DataRow dr in objBillData.Tables["Detail"].Rows)
                {
                    if (Tools.GetBoolColumnValue(dr["fbitBank"]))
                    {
                        decimal money = Convert.ToDecimal((dr["flotMoney"]));
                        if (money == 0)
                        {
                            continue;
                        }

                        string sStoreCode = Tools.GetStringSysPara("StoreCode");
                        string sEmployeeCode = Tools.GetStringSysPara("EmployeeCode");
                        int intNegative = Tools.GetIntColumnValue(dtrMainInfo["fbitNegative"]);
                        string outVouchNO = Tools.GetStringColumnValue(dr["fchrGatheringVouchDetailID"]);

                        if (!result || string.IsNullOrEmpty(outVouchNO))
                        {
                            break;
                        }
                        try
                        {
                            string sGatherID = Tools.GetStringColumnValue(dtrMainInfo["fchrGatheringVouchID"]);
                            string sSettleID = Tools.GetStringColumnValue(dr["fchrSettleID"]);
                            if (!(string.IsNullOrEmpty(sGatherID) || string.IsNullOrEmpty(sSettleID)))
                            {
                                string sInsertSql = @"INSERT INTO GatheringVouchBankPosDetail(fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, fchrTradeDate, fchrBankName, fchrCreditCode, fchrVoucherCode, fchrReferenceCode, fchrTradeMoney,ftinType) VALUES('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}',{9})";
                                sInsertSql = string.Format(sInsertSql,
                                                            EscapeSqlValues(new object[] 
                                        {   
                                            outVouchNO,
                                            Tools.GetStringColumnValue(dtrMainInfo["fchrGatheringVouchID"]), 
                                            Tools.GetStringColumnValue(dr["fchrSettleID"]),
                                            oInfo.TradeDate,
                                            oInfo.BankName, 
                                            oInfo.CreditCode, 
                                            oInfo.VoucherCode,
                                            oInfo.ReferenceCode,
                                            oInfo.TradeMoney,0
                                        })
                                                            );
                                // TradeMoney is passed as a decimal, so string.Format renders it
                                // with the current culture before it lands in the quoted
                                // fchrTradeMoney value.
                                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sInsertSql);
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.WriteLine("银联记录:" + ex.ToString());
                        }
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                result = false;
                strOutMsg = string.Format("调用银行接口出现异常：{0}", ex.Message);
            }
            return result;
        }


        /// <summary>
        /// Runs BankPos.Pay with oInfo exactly as the caller supplies it. This method sets no
        /// BankPosType itself, so what the call does depends on the fields the caller prepared.
        /// Failures prompt the operator until success or a No, which returns false. oInfo is by
        /// ref, so the device's last reply reaches the caller.
        /// </summary>
        private bool UndoBankPay(ref BankPosInfo oInfo)
        {
            bool result = true;
            string sStoreCode = Tools.GetStringSysPara("StoreCode");
            string sEmployeeCode = Tools.GetStringSysPara("EmployeeCode");
            while (!BankPos.Pay(sStoreCode, sEmployeeCode, ref oInfo))
            {
                if (DialogResult.Yes != RetailMessageBox.ShowQuestion(string.Format("撤销刷卡失败：{0}，是否重试？", oInfo.Message)))
                {
                    result = false;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Returns a new array in which each single quote in every string is doubled, so O'Neil
        /// becomes O''Neil. Non-string values, such as decimals and the ftinType integers, are
        /// copied unchanged, and the input array is not modified. A null element stays null,
        /// because the as cast yields null and the original element is copied.
        /// </summary>
        private static object[] EscapeSqlValues(object[] values)
        {
            object[] escaped = new object[values.Length];
            for (int i = 0; i < values.Length; i++)
            {
                string text = values[i] as string;
                escaped[i] = text == null ? values[i] : text.Replace("'", "''");
            }
            return escaped;
        }
        #endregion
    }
}
