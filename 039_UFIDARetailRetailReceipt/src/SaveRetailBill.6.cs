/*
 * Handles card-terminal payments when a retail sale is saved, for three terminal families: bank
 * POS, Chan and Sand. Each Do* method drives a terminal for the first usable Detail row of the
 * bill DataSet. Each Write* method inserts one GatheringVouchBankPosDetail row inside the caller's
 * transaction. Each Undo* method repeats a terminal call until it succeeds or the cashier stops
 * retrying. All of them read the header from Main row 0 and the payments from the Detail rows.
 * Sand refunds depend on rows with ftinType 5 that WriteSandPayRecord wrote earlier for the
 * original sale.
 */
using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.NPos;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;


namespace UFIDA.Retail.RetailReceipt
{
    public partial class SaveRetailBill
    {
        /// <summary>
        /// 测试打印数据文件是否生成的区分标志
        /// </summary>
        public static bool Test = false;
        /// <summary>
        /// 是否执行完该方法
        /// </summary>
        public static bool IsExecuteEnd = true;

        /// <summary>
        /// 将值转为可放入SQL单引号内的文本
        /// </summary>
        private static string SqlText(object value)
        {
            // Convert.ToString turns null into an empty string, and each single quote is doubled
            // so the value stays inside its quoted SQL literal; for example a'b becomes a''b.
            return Convert.ToString(value).Replace("'", "''");
        }

        /// <summary>
        /// 写银联记录
        /// </summary>
        /// <param name="transaction">数据库的事件操作</param>
        /// <param name="objMainData">销售单主表数据</param>
        /// <param name="objBillData">销售单所有数据</param>
        /// <param name="bankInfo">银联信息</param>
        /// <param name="strOutMsg">错误信息</param>
        /// <param name="oInfo">操作信息</param>
        /// <returns></returns>
        private bool WriteBankPayRecord(IDbTransaction transaction, DataTable objMainData, DataSet objBillData, ref string bankInfo, ref string strOutMsg, BankPosInfo oInfo)
        {
            // Only the outer catch sets this to false, so a failure inside the per-row try is
            // logged and the method still returns true.
            bool bContinue = true;

            try
            {
                // A missing Main or Detail table, or an empty Main, throws here and lands in the
                // outer catch, which returns false with RES_STR_INFO_0203.
                DataRow values = objBillData.Tables["Main"].Rows[0];
                DataRow mdr = objMainData.Rows[0];
                // Detail rows are scanned in order, and every exit after the first qualifying row
                // is a break. So at most one row, the first with fbitBank set and a non-zero
                // flotMoney, is ever written.
                foreach (DataRow row in objBillData.Tables["Detail"].Rows)
                {
                    bool isBank = Tools.GetBoolColumnValue(row["fbitBank"]);
                    if (!isBank)
                    {
                        continue;
                    }

                    decimal payValue = Convert.ToDecimal(row["flotMoney"]);
                    if (payValue == 0)
                    {
                        continue;
                    }
                 
                    string strStoreCode = Tools.GetStringSysPara("StoreCode");
                    string fcashierCode = Tools.GetStringSysPara("EmployeeCode");
                    int fbitNegative = Tools.GetIntColumnValue(values["fbitNegative"]);
                    string strID = Tools.GetStringColumnValue(row["fchrGatheringVouchDetailID"]);
                    // An empty detail ID ends the whole scan, so later bank rows are not tried
                    // either.
                    if (bContinue == false || string.IsNullOrEmpty(strID))
                    {
                        break;
                    }
                    try
                    {
                        string str;

                        string fchrGatheringVouchID = Tools.GetStringColumnValue(values["fchrGatheringVouchID"]);
                        string fchrSettleID = Tools.GetStringColumnValue(row["fchrSettleID"]);
                        // When either the voucher ID or the settle ID is empty, nothing is
                        // inserted, but the scan still stops and the method returns true.
                        if (!(string.IsNullOrEmpty(fchrGatheringVouchID) || string.IsNullOrEmpty(fchrSettleID)))
                        {
                            // ftinType is 0 for bank POS rows, while the Chan and Sand writers use
                            // 4 and 5. The terminal fields are quoted through SqlText, and
                            // TradeMoney is formatted straight into its quoted slot.
                            str = string.Format(
                                "INSERT INTO GatheringVouchBankPosDetail(fchrGatheringVouchDetailID, fchrGatheringVouchID, " +
                                "fchrSettleID, fchrTradeDate, fchrBankName, fchrCreditCode, fchrVoucherCode, fchrReferenceCode, " +
                                "fchrTradeMoney,ftinType) VALUES('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}',{9})",
                                new object[] 
                                { 
                                    SqlText(strID), 
                                    SqlText(Tools.GetStringColumnValue(values["fchrGatheringVouchID"])), 
                                    SqlText(Tools.GetStringColumnValue(row["fchrSettleID"])),
                                    SqlText(oInfo.TradeDate),
                                    SqlText(oInfo.BankName),
                                    SqlText(oInfo.CreditCode),
                                    SqlText(oInfo.VoucherCode),
                                    SqlText(oInfo.ReferenceCode),
                                    oInfo.TradeMoney,
                                    0
                                }
                            );
                            // Runs on the caller's transaction, so committing or rolling back the
                            // insert is left to the caller.
                            SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, str);
                        }
                        break; //银联POS，仅在第1行录入
                    }
                    catch (Exception ex)
                    {
                        // A failed insert is only logged; bContinue stays true and strOutMsg is
                        // left unchanged.
                        Logger.WriteLine("银联记录:" + ex.ToString());
                        break;
                    }
                }

            }
            catch (Exception exception)
            {
                bContinue = false;
                strOutMsg = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0203, exception.Message);
            }
            return bContinue;
        }

        /// <summary>
        /// Calls BankPos.Pay with the oInfo prepared by the caller until it succeeds. After each
        /// failure the cashier sees RES_STR_INFO_0198 with the terminal message, and any answer
        /// other than Yes stops with false. oInfo is passed by ref, so the terminal's changes reach
        /// the caller.
        /// </summary>
        private bool UndoBankPay(ref BankPosInfo oInfo)
        {
            bool bContinue = true;
            // The store and cashier codes are read once and reused on every retry.
            string strStoreCode = Tools.GetStringSysPara("StoreCode");
            string fcashierCode = Tools.GetStringSysPara("EmployeeCode");
            while (BankPos.Pay(strStoreCode, fcashierCode, ref oInfo) == false)
            {
                if (RetailMessageBox.ShowQuestion(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0198, oInfo.Message)) != DialogResult.Yes)
                {
                    bContinue = false;
                    break;
                }
            }

            return bContinue;
        }
        /// <summary>
        /// 执行畅捷支付
        /// </summary>
        /// <param name="objMainData">销售单主表数据</param>
        /// <param name="objBillData">销售单所有数据</param>
        /// <param name="chanInfo">畅捷信息</param>
        /// <param name="strOutMsg">错误信息</param>
        /// <param name="oInfo">信息</param>
        /// <param name="isSubsequent">是否继续后续操作</param>
        /// <returns></returns>
        private bool DoChanPay(DataTable objMainData, DataSet objBillData, ref string chanInfo, ref string strOutMsg, ref ChanPosInfo oInfo, ref bool isSubsequent)
        {
            bool bContinue = true;
            // Set only when the cashier declines a retry, so that chanInfo is not filled for a
            // payment that did not go through.
            bool isCancel = false;
            try
            {
                DataRow values = objBillData.Tables["Main"].Rows[0];
                DataRow mdr = objMainData.Rows[0];
                int fintPayType;
                // Only the first Detail row with fintPayType 10 to 14 and a non-zero amount is
                // processed; the break at the end of the block stops the scan.
                foreach (DataRow row in objBillData.Tables["Detail"].Rows)
                {
                    fintPayType = Tools.GetIntColumnValue(row["fintPayType"]);
                    if (fintPayType == 10 ||
                        fintPayType == 11 ||
                        fintPayType == 12 ||
                        fintPayType == 13 ||
                        fintPayType == 14
                        )
                    {
                        Logger.WriteLine("畅捷支付:" + fintPayType.ToString());

                        decimal payValue = Convert.ToDecimal(row["flotMoney"]);
                        if (payValue == 0)
                        {
                            continue;
                        }
                        string strStoreCode = Tools.GetStringSysPara("StoreCode");
                        string fcashierCode = Tools.GetStringSysPara("EmployeeCode");
                        int fbitNegative = Tools.GetIntColumnValue(values["fbitNegative"]);

                        // The transaction type is the same for all five pay types. Each pay type
                        // matches exactly one of the following ifs, so ChanPayType is set once.
                        oInfo.ChanTransType = "02";
                        if (fintPayType == 10)
                            oInfo.ChanPayType = "01";
                        if (fintPayType == 11)
                            oInfo.ChanPayType = "05";
                        if (fintPayType == 12)
                            oInfo.ChanPayType = "04";
                        if (fintPayType == 13)
                            oInfo.ChanPayType = "03";
                        if (fintPayType == 14)
                            oInfo.ChanPayType = "02";

                        oInfo.TradeMoney = payValue;
                        // A refund is a sign that disagrees with fbitNegative. For example,
                        // fbitNegative 0 with flotMoney -30 is a refund, while fbitNegative 1 with
                        // -30 is not. A refund returns false before any terminal call, leaving
                        // isSubsequent and chanInfo unchanged.
                        if ((fbitNegative == 0 && payValue < 0) || (fbitNegative == 1 && payValue > 0))//退货
                        {
                            //退货
                            strOutMsg = "畅捷支付暂不支持退货接口,请在畅捷支付POS机上做退货处理，或使选择他结算方式退货。";
                            return false;
                        }
                        if (bContinue == false)
                        {
                            break;
                        }
                        // A new ChanPay is created for each call. DoPay is repeated until it
                        // succeeds or the cashier answers anything but Yes to RES_STR_INFO_0202.
                        ChanPay _chanPay = new ChanPay();
                        while (_chanPay.DoPay(strStoreCode, fcashierCode, ref oInfo) == false)
                        {
                            if (RetailMessageBox.ShowQuestion(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0202, oInfo.Message)) != DialogResult.Yes)
                            {
                                // Declining tells the caller through isSubsequent not to go on,
                                // and passes the terminal's message out in strOutMsg.
                                isSubsequent = false;
                                strOutMsg = oInfo.Message;
                                bContinue = false;
                                isCancel = true;
                                break;
                            }
                        }
                        try
                        {
                            if (isCancel == false)
                            {
                                // Holds voucher code and amount separated by a bar; for example,
                                // voucher 000123 with amount 25.50 gives "000123|25.50".
                                chanInfo = string.Format("{0}|{1}", oInfo.VoucherCode, oInfo.TradeMoney);
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.WriteLine("畅捷支付记录:" + ex.ToString());
                            break;
                        }
                        break; //畅捷支付，仅在第1写入行
                    }//支付方式
                }
            }
            catch (Exception exception)
            {
                // Covers a missing table, an empty Main or a non-numeric flotMoney. The error is
                // logged and reported through RES_STR_INFO_0203.
                bContinue = false;
                Logger.WriteLine("畅捷支付错误:" + exception.Message);
                strOutMsg = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0203, exception.Message);
            }
            return bContinue;
        }

        /// <summary>
        /// 写畅捷支付记录
        /// </summary>
        /// <param name="transaction">数据库的事件操作</param>
        /// <param name="objMainData">销售单主表数据</param>
        /// <param name="objBillData">销售单所有数据</param>
        /// <param name="chanInfo">畅捷信息</param>
        /// <param name="strOutMsg">错误信息</param>
        /// <param name="oInfo">操作信息</param>
        /// <returns></returns>
        private bool WriteChanPayRecord(System.Data.IDbTransaction transaction, System.Data.DataTable objMainData, System.Data.DataSet objBillData, ref string chanInfo, ref string strOutMsg, ChanPosInfo oInfo)
        {
            bool bContinue = true;

            try
            {
                DataRow values = objBillData.Tables["Main"].Rows[0];
                DataRow mdr = objMainData.Rows[0];
                int fintPayType;
                // Uses the same row selection as DoChanPay: the first row with fintPayType 10 to
                // 14 and a non-zero amount.
                foreach (DataRow row in objBillData.Tables["Detail"].Rows)
                {
                    fintPayType = Tools.GetIntColumnValue(row["fintPayType"]);
                    if (fintPayType == 10 ||
                        fintPayType == 11 ||
                        fintPayType == 12 ||
                        fintPayType == 13 ||
                        fintPayType == 14
                        )
                    {
                        decimal payValue = Convert.ToDecimal(row["flotMoney"]);
                        if (payValue == 0)
                        {
                            continue;
                        }
                        //退货信息已记录 记录支付信息不用记录退货信息
                        string strStoreCode = Tools.GetStringSysPara("StoreCode");
                        string fcashierCode = Tools.GetStringSysPara("EmployeeCode");
                        int fbitNegative = Tools.GetIntColumnValue(values["fbitNegative"]);
                        string strID = Tools.GetStringColumnValue(row["fchrGatheringVouchDetailID"]);

                        // An empty detail ID ends the scan without writing, and the method returns
                        // true.
                        if (bContinue == false || string.IsNullOrEmpty(strID))
                        {
                            break;
                        }
                        try
                        {
                            string str;

                            string fchrGatheringVouchID = Tools.GetStringColumnValue(values["fchrGatheringVouchID"]);
                            string fchrSettleID = Tools.GetStringColumnValue(row["fchrSettleID"]);
                            if (!(string.IsNullOrEmpty(fchrGatheringVouchID) || string.IsNullOrEmpty(fchrSettleID)))
                            {
                                // Chan rows are stored with ftinType 4 and an empty bank name. The
                                // other fields come from the ChanPosInfo handed in.
                                str = string.Format(
                                    "INSERT INTO GatheringVouchBankPosDetail(fchrGatheringVouchDetailID, fchrGatheringVouchID, " +
                                    "fchrSettleID, fchrTradeDate, fchrBankName, fchrCreditCode, fchrVoucherCode, fchrReferenceCode, " +
                                    "fchrTradeMoney,ftinType) VALUES('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}',{9})",
                                    new object[] 
                                    { 
                                        SqlText(strID), 
                                        SqlText(Tools.GetStringColumnValue(values["fchrGatheringVouchID"])), 
                                        SqlText(Tools.GetStringColumnValue(row["fchrSettleID"])),
                                        SqlText(oInfo.TradeDate),
                                        "",
                                        SqlText(oInfo.CreditCode),
                                        SqlText(oInfo.VoucherCode),
                                        SqlText(oInfo.ReferenceCode),
                                        oInfo.TradeMoney,
                                        4
                                    }
                                );
                                // Joins the caller's transaction; a failure here is caught below,
                                // logged, and does not change the return value.
                                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, str);
                            }
                            break; //畅捷支付，仅在第1行写入

                        }
                        catch (Exception ex)
                        {
                            Logger.WriteLine("畅捷支付记录:" + ex.ToString());
                            break;
                        }
                    }//end
                }

            }
            catch (Exception exception)
            {
                bContinue = false;
                strOutMsg = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0203, exception.Message);
            }
            return bContinue;
        }

        /// <summary>
        /// Same retry pattern as UndoBankPay, with its own ChanPay instance: DoPay is repeated with
        /// the caller's oInfo until it succeeds or the cashier declines RES_STR_INFO_0198.
        /// </summary>
        private bool UndoChanPay(ref ChanPosInfo oInfo)
        {
            bool bContinue = true;
            UFIDA.Retail.BankPosInterface.ChanPay chanPay = new UFIDA.Retail.BankPosInterface.ChanPay();
            string strStoreCode = Tools.GetStringSysPara("StoreCode");
            string fcashierCode = Tools.GetStringSysPara("EmployeeCode");
            while (chanPay.DoPay(strStoreCode, fcashierCode, ref oInfo) == false)
            {
                if (RetailMessageBox.ShowQuestion(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0198, oInfo.Message)) != DialogResult.Yes)
                {
                    bContinue = false;
                    break;
                }
            }

            return bContinue;
        }
        /// <summary>
        /// 执行杉德支付
        /// </summary>
        /// <param name="objMainData">销售单主表数据</param>
        /// <param name="objBillData">销售单所有数据</param>
        /// <param name="sandInfo">杉德信息</param>
        /// <param name="strOutMsg">错误信息</param>
        /// <param name="oInfo">信息</param>
        /// <param name="isSubsequent">是否继续后续操作</param>
        /// <returns></returns>
        private bool DoSandPay(DataTable objMainData, DataSet objBillData, ref string sandInfo, ref string strOutMsg, ref SandPosInfo oInfo, ref bool isSubsequent)
        {
            bool bContinue = true;
            bool isCancel = false;

            try
            {
                //Support the sandPay method.
                DataRow values = objBillData.Tables["Main"].Rows[0];
                DataRow mdr = objMainData.Rows[0];
                int fintPayType;
                // Keep the original sale's date and reference code so that a failed same-day void
                // can be retried as a refund in the payment loop.
                string originalTradeDate = "";
                string originalReferenceCode = "";
                foreach (DataRow row in objBillData.Tables["Detail"].Rows)
                {
                    fintPayType = Tools.GetIntColumnValue(row["fintPayType"]);
                    if (fintPayType == 20)//20、杉德债记卡消费
                    {
                        Logger.WriteLine("杉德支付:" + fintPayType.ToString());

                        decimal payValue = Convert.ToDecimal(row["flotMoney"]);
                        if (payValue == 0)
                        {
                            continue;
                        }
                        string strStoreCode = Tools.GetStringSysPara("StoreCode");
                        string fcashierCode = Tools.GetStringSysPara("EmployeeCode");
                        int fbitNegative = Tools.GetIntColumnValue(values["fbitNegative"]);

                        // A sale is sent with type 30; the refund branch below replaces it with 40
                        // or 50.
                        oInfo.SandTransType = "30";
                        oInfo.TradeMoney = payValue;
                        //新版杉德支付退款没有强制要求关联原小票，但分录付款银联没有，因此业务上还是必须先关联原票数据。
                        string fchrRetailVouchID = Tools.GetStringColumnValue(values["fchrRetailVouchID"]);
                        // Takes the first six characters of the retail voucher ID. An ID shorter
                        // than six characters throws, and the outer catch returns false with
                        // RES_STR_INFO_0203.
                        oInfo.TradeCode = fchrRetailVouchID.Substring(0, 6);
                        originalTradeDate = "";
                        originalReferenceCode = "";

                        // Uses the same refund rule as DoChanPay, a sign of flotMoney that
                        // disagrees with fbitNegative. Here the refund goes ahead only when it can
                        // be linked to an original Sand payment.
                        if ((fbitNegative == 0 && payValue < 0) || (fbitNegative == 1 && payValue > 0))//退货
                        {
                            //获取原单的出款记录信息
                            string fchrCoRetailVouchID = Tools.GetStringColumnValue(objMainData.Rows[0]["fchrCoRetailVouchID"]);
                            if (string.IsNullOrEmpty(fchrCoRetailVouchID))
                            {
                                bContinue = false;
                                strOutMsg = "非原单退货，不能退款到银联卡！";
                            }
                            if (bContinue)
                            {
                                // Looks for the ftinType 5 rows that WriteSandPayRecord stored for
                                // the original sale. This read uses its own connection string, not
                                // the caller's transaction.
                                string strCommand = string.Format("SELECT fchrTradeDate,fchrVoucherCode,fchrReferenceCode FROM GatheringVouchBankPosDetail WITH(NOLOCK) " +
                                    " WHERE ftinType=5 AND fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM RetailVouch WITH(NOLOCK) " +
                                    "WHERE fchrRetailVouchID='{0}')", SqlText(fchrCoRetailVouchID)); //撤单
                                DataSet dataset = SqlAccess.ExecuteDataset(Common.SysPara.ConnectionString, CommandType.Text, strCommand);
                                if (dataset.Tables[0].Rows.Count == 0)
                                {
                                    bContinue = false;
                                    strOutMsg = "原单无银联卡收款，不能退款到银联卡！";
                                }
                                else
                                {
                                    // Only the first stored payment of the original sale is used.
                                    DataRow savedRow = dataset.Tables[0].Rows[0];
                                    string tradeDate = Tools.GetStringColumnValue(savedRow["fchrTradeDate"]);
                                    originalTradeDate = Tools.GetStringColumnValue(savedRow["fchrTradeDate"]);
                                    originalReferenceCode = Tools.GetStringColumnValue(savedRow["fchrReferenceCode"]);
                                    // The stored month-day is compared with today's, and the year
                                    // is ignored. For example, a stored 0315 read on 15 March
                                    // gives a void (40) by voucher code, while on 16 March it
                                    // gives a refund (50) by date and reference.
                                    if (tradeDate == System.DateTime.Now.ToString("MMdd"))//当天退货，使用撤单交易...
                                    {
                                        oInfo.SandTransType = "40";//交易类型：撤单交易
                                        oInfo.VoucherCode = Tools.GetStringColumnValue(savedRow["fchrVoucherCode"]);//原交易的凭证号
                                    }
                                    else//退货
                                    {
                                        oInfo.SandTransType = "50";//交易类型：退货交易
                                        oInfo.TradeDate = Tools.GetStringColumnValue(savedRow["fchrTradeDate"]);//原交易日期
                                        oInfo.ReferenceCode = Tools.GetStringColumnValue(savedRow["fchrReferenceCode"]);//原交易参考号
                                    }

                                    //参照：工行
                                    //P:凭证号（6位+12位参考号）；HOST：撤单 40时只需凭证号（6位），参考号可无；HOST：退货 50时只需12位参考号，凭证号可无
                                    if (oInfo.ReferenceCode.Length != 12 || oInfo.VoucherCode.Length != 6)
                                    {
                                        // Both lengths are checked on either path. For 40 the
                                        // ReferenceCode, and for 50 the VoucherCode, still come
                                        // from the oInfo the caller passed in, so that field must
                                        // already be 12 or 6 characters. A null field throws and
                                        // reaches the outer catch.
                                        bContinue = false;
                                        strOutMsg = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0201;
                                    }
                                }
                            }
                        }
                        // Any failure above leaves the loop here, so the terminal is never called.
                        if (bContinue == false)
                        {
                            break;
                        }
                        while (SandPos.Pay(strStoreCode, fcashierCode, ref oInfo) == false)
                        {
                            // A failed void is switched to a refund with the saved original date
                            // and reference and retried at once, without asking. Only failures of
                            // type 30 or 50 prompt the cashier with RES_STR_INFO_0202.
                            if (oInfo.SandTransType == "40")
                            {
                                oInfo.SandTransType = "50";
                                oInfo.TradeDate = originalTradeDate;
                                oInfo.ReferenceCode = originalReferenceCode;
                            }
                            else if (RetailMessageBox.ShowQuestion(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0202, oInfo.Message)) != DialogResult.Yes)
                            {
                                // Declining stops the caller's later steps through isSubsequent
                                // and passes out the terminal's message.
                                isSubsequent = false;
                                strOutMsg = oInfo.Message;
                                bContinue = false;
                                isCancel = true;
                                break;
                            }
                        }
                        try
                        {
                            if (isCancel == false)
                            {
                                // Same voucher|amount format as chanInfo, and it is filled only
                                // when the terminal succeeded.
                                sandInfo = string.Format("{0}|{1}", oInfo.VoucherCode, oInfo.TradeMoney);
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.WriteLine("杉德支付记录:" + ex.ToString());
                            break;
                        }
                        break; //杉德支付，仅在第1写入行
                    }//支付方式
                }
            }
            catch (Exception exception)
            {
                bContinue = false;
                Logger.WriteLine("杉德支付错误:" + exception.Message);
                strOutMsg = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0203, exception.Message);
            }
            return bContinue;
        }


        /// <summary>
        /// 写杉德支付记录
        /// </summary>
        /// <param name="transaction">数据库的事件操作</param>
        /// <param name="objMainData">销售单主表数据</param>
        /// <param name="objBillData">销售单所有数据</param>
        /// <param name="sandInfo">杉德信息</param>
        /// <param name="strOutMsg">错误信息</param>
        /// <param name="oInfo">操作信息</param>
        /// <returns></returns>
        private bool WriteSandPayRecord(System.Data.IDbTransaction transaction, System.Data.DataTable objMainData, System.Data.DataSet objBillData, ref string sandInfo, ref string strOutMsg, SandPosInfo oInfo)
        {
            bool bContinue = true;

            try
            {
                //Support the sandPay method.
                DataRow values = objBillData.Tables["Main"].Rows[0];
                DataRow mdr = objMainData.Rows[0];
                int fintPayType;
                // Selects only the first row with fintPayType 20 and a non-zero amount, as
                // DoSandPay does.
                foreach (DataRow row in objBillData.Tables["Detail"].Rows)
                {
                    fintPayType = Tools.GetIntColumnValue(row["fintPayType"]);
                    if (fintPayType == 20)//杉德支付
                    {
                        decimal payValue = Convert.ToDecimal(row["flotMoney"]);
                        if (payValue == 0)
                        {
                            continue;
                        }
                        //退货信息已记录 记录支付信息不用记录退货信息
                        string strStoreCode = Tools.GetStringSysPara("StoreCode");
                        string fcashierCode = Tools.GetStringSysPara("EmployeeCode");
                        int fbitNegative = Tools.GetIntColumnValue(values["fbitNegative"]);
                        string strID = Tools.GetStringColumnValue(row["fchrGatheringVouchDetailID"]);

                        if (bContinue == false || string.IsNullOrEmpty(strID))
                        {
                            break;
                        }
                        try
                        {
                            string str;

                            string fchrGatheringVouchID = Tools.GetStringColumnValue(values["fchrGatheringVouchID"]);
                            string fchrSettleID = Tools.GetStringColumnValue(row["fchrSettleID"]);
                            if (!(string.IsNullOrEmpty(fchrGatheringVouchID) || string.IsNullOrEmpty(fchrSettleID)))
                            {
                                // ftinType 5 marks Sand rows, and this is the value the refund
                                // lookup in DoSandPay searches for. The bank name column is left
                                // empty.
                                str = string.Format(
                                    "INSERT INTO GatheringVouchBankPosDetail(fchrGatheringVouchDetailID, fchrGatheringVouchID, " +
                                    "fchrSettleID, fchrTradeDate, fchrBankName, fchrCreditCode, fchrVoucherCode, fchrReferenceCode, " +
                                    "fchrTradeMoney,ftinType) VALUES('{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}',{9})",
                                    new object[] 
                                    { 
                                        SqlText(strID), 
                                        SqlText(Tools.GetStringColumnValue(values["fchrGatheringVouchID"])), 
                                        SqlText(Tools.GetStringColumnValue(row["fchrSettleID"])),
                                        SqlText(oInfo.TradeDate),
                                        "",
                                        SqlText(oInfo.CreditCode),
                                        SqlText(oInfo.VoucherCode),
                                        SqlText(oInfo.ReferenceCode),
                                        oInfo.TradeMoney,
                                        5
                                    }
                                );
                                // Runs on the caller's transaction. If the caller rolls back, a
                                // later Sand refund of this sale finds no original payment.
                                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, str);
                            }
                            break; //杉德支付，仅在第1写入行
                        }
                        catch (Exception ex)
                        {
                            Logger.WriteLine("杉德支付记录:" + ex.ToString());
                            break;
                        }
                    }//各支付方式
                }//for
            }
            catch (Exception exception)
            {
                bContinue = false;
                strOutMsg = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0203, exception.Message);
            }
            return bContinue;
        }

        /// <summary>
        /// Same retry pattern as UndoBankPay, using SandPos.Pay with the caller-prepared oInfo and
        /// the RES_STR_INFO_0198 prompt.
        /// </summary>
        private bool UndoSandPay(ref SandPosInfo oInfo)
        {
            bool bContinue = true;
            string strStoreCode = Tools.GetStringSysPara("StoreCode");
            string fcashierCode = Tools.GetStringSysPara("EmployeeCode");
            while (SandPos.Pay(strStoreCode, fcashierCode, ref oInfo) == false)
            {
                if (RetailMessageBox.ShowQuestion(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0198, oInfo.Message)) != DialogResult.Yes)
                {
                    bContinue = false;
                    break;
                }
            }

            return bContinue;
        }


    }

}
