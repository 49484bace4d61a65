// Stand-in for the bank POS terminal: the card machine beside the till that the program reaches
// through its vendor's library. There is no terminal here. A transaction is approved only when a
// test's own call (ApproveNext) has set the answer for the next transaction; every other
// transaction is declined, so no payment is ever made up.
// Compiled into UFIDA.Retail.BankPosInterface.
using System;

namespace UFIDA.Retail.BankPosInterface
{
    /// <summary>The terminal's answer to an approved transaction.</summary>
    public class BankTerminalAnswer
    {
        public string CardNumber;
        public string BankName;
        public string VoucherCode;
        public string ReferenceCode;
        public DateTime TradeTime;
    }

    public static class BankTerminal
    {
        private static BankTerminalAnswer nextAnswer;

        /// <summary>Approves the next transaction (and only that one) with these slip details.</summary>
        public static void ApproveNext(string cardNumber, string bankName, string voucherCode, string referenceCode)
        {
            nextAnswer = new BankTerminalAnswer { CardNumber = cardNumber, BankName = bankName, VoucherCode = voucherCode, ReferenceCode = referenceCode };
        }

        /// <summary>Sends one transaction of the amount; false with the terminal's message when it is declined.</summary>
        public static bool Transact(decimal amount, out BankTerminalAnswer answer, out string message)
        {
            answer = nextAnswer;
            nextAnswer = null;
            if (answer == null)
            {
                message = "交易被拒绝：银行终端未连接";
                return false;
            }
            answer.TradeTime = DateTime.Now;
            message = "交易成功";
            return true;
        }

        /// <summary>Reprints a slip: the stand-in terminal has no slip printer.</summary>
        public static bool PrintSlip(string voucherCode, out string message)
        {
            message = "银行终端没有连接打印机，不能重打凭证" + voucherCode;
            return false;
        }
    }
}
