/*
 * Sets up an earlier sale paid yesterday by bank card and a slip made today that points back to it
 * and has one negative line. The payment screen then refunds the slip through the bank terminal.
 * ApproveNext queues one approval before the screen runs, and TerminalNotAsked afterwards takes
 * whatever approval is left, which shows whether the screen asked the terminal. Results are read
 * from the gathering rows linked to the slip. Dispose removes both sales and every gathering, bank
 * and stock row that the save may have written.
 */
using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.Components;
using Xunit;

namespace UFIDA.Retail.GatheringReceipt.Tests
{
    /// <summary>
    /// A sale slip that takes back an earlier sale paid by bank card (its lines returned, so the money goes
    /// back): the payment screen refunds it to the card through the bank terminal, with the original
    /// payment's trade date and reference number.
    /// </summary>
    public class BankRefundTests : IDisposable
    {
        /// <summary>
        /// The bank detail row of the earlier sale is filed under this settle ID.
        /// </summary>
        private const string BankSettleID = "00000000-0000-0000-0001-000000000002";
        private readonly string item = Guid.NewGuid().ToString();
        private readonly string sale = Guid.NewGuid().ToString();
        private readonly string saleGathering = Guid.NewGuid().ToString();
        private readonly string back = Guid.NewGuid().ToString();
        /// <summary>
        /// Differs on every run; it serves as the slip's code, the item's code, and (with an "S"
        /// prefix) the earlier sale's code.
        /// </summary>
        private readonly string backCode = "R029" + Guid.NewGuid().ToString("N").Substring(0, 10);

        public BankRefundTests()
        {
            Store.Open();
            Store.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName) VALUES (@p0, @p1, N'测试商品')", item, backCode);
            // The sale, paid yesterday by bank card.
            Store.Execute("INSERT INTO RetailVouch (fchrRetailVouchID, fchrCode, fdtmDate, ftinPayment, fbitNegative, ftinState, fchrGatheringVouchID) VALUES (@p0, @p1, @p2, 2, 0, 1, @p3)",
                sale, "S" + backCode, DateTime.Today.AddDays(-1), saleGathering);
            // The earlier sale's only bank-card record. It holds 87.5 under a voucher and
            // reference that differ from the refund's approval, and its trade date is yesterday as
            // yyyyMMdd text. The second test deletes it.
            Store.Execute("INSERT INTO GatheringVouchBankPosDetail (fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, fchrTradeDate, fchrBankName, fchrCreditCode, fchrVoucherCode, fchrReferenceCode, fchrTradeMoney, ftinType) VALUES (@p0, @p1, @p2, @p3, N'工商银行', '6222000011112222', '000123', '123456789012', '87.5', 0)",
                Guid.NewGuid().ToString(), saleGathering, BankSettleID, DateTime.Today.AddDays(-1).ToString("yyyyMMdd"));
            // The slip taking it back, to be refunded.
            Store.Execute("INSERT INTO RetailVouch (fchrRetailVouchID, fchrCode, fdtmDate, ftinPayment, fbitNegative, ftinState, fchrCoRetailVouchID) VALUES (@p0, @p1, @p2, 0, 0, 1, @p3)",
                back, backCode, DateTime.Today, sale);
            // Quantity -1 at 87.5 makes -87.5, so the slip owes -87.50, and OpenPayment checks for
            // exactly that figure.
            Store.Execute("INSERT INTO RetailVouchDetail (fchrRetailVouchDetailID, fchrRetailVouchID, fchrItemID, flotQuantity, flotPrice, flotMoney, ftinOrder) VALUES (@p0, @p1, @p2, -1, 87.5, -87.5, 1)",
                Guid.NewGuid().ToString(), back, item);
        }

        public void Dispose()
        {
            // Gathering IDs are found through GatheringVouch, so the bank and detail rows must go
            // before GatheringVouch is deleted at 405; otherwise the subqueries would find
            // nothing.
            Store.Execute("DELETE FROM GatheringVouchBankPosDetail WHERE fchrGatheringVouchID = @p0 OR fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM GatheringVouch WHERE fchrRetailVouchID = @p1)", saleGathering, back);
            Store.Execute("DELETE FROM GatheringVouchDetail WHERE fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM GatheringVouch WHERE fchrRetailVouchID = @p0)", back);
            Store.Execute("DELETE FROM PaymentWrite WHERE fchrRetailVouchID = @p0", back);
            Store.Execute("DELETE FROM GatheringVouch WHERE fchrRetailVouchID = @p0", back);
            Store.Execute("DELETE FROM RetailVouchDetail WHERE fchrRetailVouchID IN (@p0, @p1)", sale, back);
            Store.Execute("DELETE FROM RetailVouch WHERE fchrRetailVouchID IN (@p0, @p1)", sale, back);
            // Removes any stock rows the save wrote for the item before the item itself is
            // deleted.
            Store.Execute("DELETE FROM ItemStocks WHERE fchrItemID = @p0", item);
            Store.Execute("DELETE FROM Item WHERE fchrItemID = @p0", item);
        }

        /// <summary>Opens the payment screen on the slip and puts the amount back on the bank card; then 确认.</summary>
        private static void RefundToTheCard(string code, Dialogs dialogs)
        {
            // Fails at once unless picking the slip shows -87.50 owed.
            FormPay pay = FormPayTests.OpenPayment(code, "-87.50", dialogs);
            // The cashier picks the bank card: the amount to refund goes on it.
            FormPayTests.PayBy(pay, "银行卡");
            // The confirm button is reached by its field name through Dialogs.Field.
            Dialogs.Field<UButton>(pay, "btnConfirm").PerformClick();
            // Gives the screen time to call the terminal and gives the dialog timer time to answer
            // what opens.
            Dialogs.Pump(500);
            pay.btnClose.PerformClick();
        }

        /// <summary>True when the terminal still holds an approval (it was not asked); takes it.</summary>
        private static bool TerminalNotAsked()
        {
            BankTerminalAnswer answer;
            string message;
            // If the screen already used the queued approval, this call finds none and returns
            // false. Taking a leftover approval here also keeps it from reaching a later test.
            return BankTerminal.Transact(1, out answer, out message);
        }

        private DataTable Refunds()
        {
            // Filters on the slip's gathering vouchers, so the earlier sale's bank row (under
            // saleGathering) is not counted.
            return Store.Table("SELECT b.fchrVoucherCode, b.fchrReferenceCode FROM GatheringVouchBankPosDetail b JOIN GatheringVouch g ON g.fchrGatheringVouchID = b.fchrGatheringVouchID WHERE g.fchrRetailVouchID = @p0", back);
        }

        [Fact]
        public void TakingBackAnEarlierBankCardSaleRefundsItToTheCard()
        {
            using (Dialogs dialogs = new Dialogs())
            {
                // The screen's own FormMessage dialogs are accepted with OK; only message boxes
                // end up in Messages.
                dialogs.On("FormMessage", delegate(Form form) { form.DialogResult = DialogResult.OK; });
                // The terminal approves the refund.
                BankTerminal.ApproveNext("6222000011112222", "工商银行", "000456", "210987654321");
                RefundToTheCard(backCode, dialogs);
                // Any message box text means the refund was refused; the text becomes the failure
                // message.
                Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
            }

            // False means the approval was used, so the screen did ask the terminal.
            Assert.False(TerminalNotAsked());
            DataTable refund = Refunds();
            Assert.Equal(1, refund.Rows.Count);
            Assert.Equal("000456", Convert.ToString(refund.Rows[0]["fchrVoucherCode"]));
            Assert.Equal("210987654321", Convert.ToString(refund.Rows[0]["fchrReferenceCode"]));
            // The gathering detail holds -87.5, which is the amount paid back.
            Assert.Equal(-87.5, Convert.ToDouble(Store.Scalar("SELECT d.flotMoney FROM GatheringVouchDetail d JOIN GatheringVouch g ON g.fchrGatheringVouchID = d.fchrGatheringVouchID WHERE g.fchrRetailVouchID = @p0", back)));
        }

        [Fact]
        public void NoRefundToACardWhenTheOriginalSaleWasNotPaidByCard()
        {
            // With the bank row gone, the earlier sale has no card payment on record.
            Store.Execute("DELETE FROM GatheringVouchBankPosDetail WHERE fchrGatheringVouchID = @p0", saleGathering);
            using (Dialogs dialogs = new Dialogs())
            {
                BankTerminal.ApproveNext("6222000011112222", "工商银行", "000456", "210987654321");
                RefundToTheCard(backCode, dialogs);
                // The screen refuses with exactly this text.
                Assert.Contains("原单无银联卡收款，不能退款到银联卡！", dialogs.Messages);
            }

            // True means the approval is still queued, so the terminal was never asked.
            Assert.True(TerminalNotAsked());
            // Nothing was saved for the slip.
            Assert.Equal(0, Convert.ToInt32(Store.Scalar("SELECT COUNT(*) FROM GatheringVouch WHERE fchrRetailVouchID = @p0", back)));
        }
    }
}
