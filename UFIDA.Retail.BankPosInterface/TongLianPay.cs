/*
 * Runs a TongLian card payment on the same bank terminal. DoPay reads the amount from the request
 * and calls BankTerminal.Transact. On approval it fills the response with the trade date, bank,
 * card number, voucher number and reference number. The result code is 0 for approval and -1
 * otherwise, and the terminal's text is placed in message either way.
 */
namespace UFIDA.Retail.BankPosInterface
{
    using System;

    /// <summary>通联交易类型</summary>
    public enum TransType
    {
        /// <summary>消费</summary>
        Pay,
        /// <summary>撤销</summary>
        Void,
        /// <summary>冲正</summary>
        Reversal,
        /// <summary>取消</summary>
        CanCel,
        /// <summary>消费撤销</summary>
        PayVoid
    }

    /// <summary>通联刷卡请求</summary>
    public class TongLianPayRequestData
    {
        public TransType transType;
        /// <summary>01 信用卡，02 借记卡，100 其他</summary>
        public string cardType = string.Empty;
        public string storeNumber = string.Empty;
        public string posOperator = string.Empty;
        /// <summary>撤销标识：0 普通交易，1 撤销</summary>
        public int Negative;
        public string VouchNo = string.Empty;
        public string Amount = string.Empty;
        /// <summary>原交易日期（yyyyMMdd）</summary>
        public string TransDate = string.Empty;
        /// <summary>原流水号</summary>
        public string OldTraceNumber = string.Empty;
        /// <summary>原参考号</summary>
        public string HostSerialNumber = string.Empty;
    }

    /// <summary>通联刷卡应答</summary>
    public class TongLianPayResponseData
    {
        public string TransDate = string.Empty;
        public string bankName = string.Empty;
        public string CardNumber = string.Empty;
        public string OldTraceNumber = string.Empty;
        public string HostSerialNumber = string.Empty;
        /// <summary>交易金额；交易成功才有</summary>
        public string amount = string.Empty;
    }

    /// <summary>通联刷卡：0 表示成功，否则 message 是终端的提示。</summary>
    public class TongLianPay
    {
        public int DoPay(ref TongLianPayRequestData request, ref TongLianPayResponseData response, ref string message)
        {
            BankTerminalAnswer answer;
            // Amount must parse as a decimal: Convert.ToDecimal throws FormatException for the
            // default empty string instead of returning -1.
            if (!BankTerminal.Transact(Convert.ToDecimal(request.Amount), out answer, out message))
            {
                // A declined trade leaves the response object untouched.
                return -1;
            }
            response.TransDate = answer.TradeTime.ToString("yyyyMMdd");
            response.bankName = answer.BankName;
            response.CardNumber = answer.CardNumber;
            // The terminal's voucher number goes into OldTraceNumber and its reference number into
            // HostSerialNumber.
            response.OldTraceNumber = answer.VoucherCode;
            response.HostSerialNumber = answer.ReferenceCode;
            // Echoes the requested amount string rather than a value from the terminal.
            response.amount = request.Amount;
            return 0;
        }
    }
}
