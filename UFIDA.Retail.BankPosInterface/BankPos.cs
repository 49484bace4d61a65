/*
 * Sends a card payment's amount to the bank terminal through BankTerminal.Transact and copies the
 * terminal's answer back into the caller's info object. Both BankPos.Pay overloads, SandPos.Pay
 * and ChanPay.DoPay end in the shared Trade method. SandPos formats the trade date as MMdd, which
 * gives four digits, and the others use yyyyMMdd, which gives eight. The info object is changed in
 * place, so its fields carry the result and the bool only says whether the terminal approved.
 */
namespace UFIDA.Retail.BankPosInterface
{
    /// <summary>
    /// 银联刷卡：把刷卡信息发给银行终端，终端批准时带回卡号、银行、凭证号、参考号和交易日期（yyyyMMdd）。
    /// </summary>
    public static class BankPos
    {
        public static bool Pay(string storeCode, string cashierCode, ref BankPosInfo info)
        {
            return Pay(storeCode, cashierCode, ref info, false, string.Empty);
        }

        /// <param name="isUnionPay">扫码支付（客户通、银联商务）</param>
        /// <param name="authCode">扫到的付款码</param>
        public static bool Pay(string storeCode, string cashierCode, ref BankPosInfo info, bool isUnionPay, string authCode)
        {
            return Trade(info, "yyyyMMdd");
        }

        /// <summary>重打终端凭证；不能打印时 errMsg 是终端的提示</summary>
        public static bool Print(string storeCode, string cashierCode, string voucherCode, out string errMsg)
        {
            return BankTerminal.PrintSlip(voucherCode, out errMsg);
        }

        internal static bool Trade(BankPosInfo info, string dateFormat)
        {
            BankTerminalAnswer answer;
            string message;
            bool approved = BankTerminal.Transact(info.TradeMoney, out answer, out message);
            // Message is copied before the approval check, so a declined trade still leaves the
            // terminal's text in info.Message.
            info.Message = message;
            if (approved)
            {
                info.CreditCode = answer.CardNumber;
                info.BankName = answer.BankName;
                info.VoucherCode = answer.VoucherCode;
                info.ReferenceCode = answer.ReferenceCode;
                // TradeTime is formatted with the caller's dateFormat; on a declined trade none of
                // these card fields are touched and they keep their earlier values.
                info.TradeDate = answer.TradeTime.ToString(dateFormat);
            }
            return approved;
        }
    }

    /// <summary>杉德刷卡：同银联刷卡，交易日期为 MMdd。</summary>
    public static class SandPos
    {
        public static bool Pay(string storeCode, string cashierCode, ref SandPosInfo info)
        {
            return BankPos.Trade(info, "MMdd");
        }
    }

    /// <summary>畅捷支付</summary>
    public class ChanPay
    {
        public bool DoPay(string storeCode, string cashierCode, ref ChanPosInfo info)
        {
            return BankPos.Trade(info, "yyyyMMdd");
        }
    }

    /// <summary>畅捷支付方式（ChanPosInfo.ChanPayType，两位数字）</summary>
    public enum ChanPayType
    {
        BankCard = 1,
        AliQRCode = 2,
        WXCode = 3,
        YZFCode = 4,
        NetBank = 5
    }

    /// <summary>畅捷交易类型（ChanPosInfo.ChanTransType，两位数字）</summary>
    public enum ChanCtrlType
    {
        Sale = 2
    }
}
