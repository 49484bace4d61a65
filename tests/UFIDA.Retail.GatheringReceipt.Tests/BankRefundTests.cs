using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.Components;
using Xunit;

namespace UFIDA.Retail.GatheringReceipt.Tests
{
    /// <summary>
    /// A return of a sale that was paid by bank card: the payment screen refunds it to the card through the
    /// bank terminal, with the original payment's trade date and reference number.
    /// </summary>
    public class BankRefundTests : IDisposable
    {
        private const string BankSettleID = "00000000-0000-0000-0001-000000000002";
        private readonly string item = Guid.NewGuid().ToString();
        private readonly string sale = Guid.NewGuid().ToString();
        private readonly string saleGathering = Guid.NewGuid().ToString();
        private readonly string back = Guid.NewGuid().ToString();
        private readonly string backCode = "R029" + Guid.NewGuid().ToString("N").Substring(0, 10);

        public BankRefundTests()
        {
            Store.Open();
            Store.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName) VALUES (@p0, @p1, N'测试商品')", item, backCode);
            // The sale, paid yesterday by bank card.
            Store.Execute("INSERT INTO RetailVouch (fchrRetailVouchID, fchrCode, fdtmDate, ftinPayment, fbitNegative, ftinState, fchrGatheringVouchID) VALUES (@p0, @p1, @p2, 2, 0, 1, @p3)",
                sale, "S" + backCode, DateTime.Today.AddDays(-1), saleGathering);
            Store.Execute("INSERT INTO GatheringVouchBankPosDetail (fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, fchrTradeDate, fchrBankName, fchrCreditCode, fchrVoucherCode, fchrReferenceCode, fchrTradeMoney, ftinType) VALUES (@p0, @p1, @p2, @p3, N'工商银行', '6222000011112222', '000123', '123456789012', '87.5', 0)",
                Guid.NewGuid().ToString(), saleGathering, BankSettleID, DateTime.Today.AddDays(-1).ToString("yyyyMMdd"));
            // Its return, to be refunded.
            Store.Execute("INSERT INTO RetailVouch (fchrRetailVouchID, fchrCode, fdtmDate, ftinPayment, fbitNegative, ftinState, fchrCoRetailVouchID) VALUES (@p0, @p1, @p2, 0, 1, 1, @p3)",
                back, backCode, DateTime.Today, sale);
            Store.Execute("INSERT INTO RetailVouchDetail (fchrRetailVouchDetailID, fchrRetailVouchID, fchrItemID, flotQuantity, flotPrice, flotMoney, ftinOrder) VALUES (@p0, @p1, @p2, -1, 87.5, -87.5, 1)",
                Guid.NewGuid().ToString(), back, item);
        }

        public void Dispose()
        {
            Store.Execute("DELETE FROM GatheringVouchBankPosDetail WHERE fchrGatheringVouchID = @p0 OR fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM GatheringVouch WHERE fchrRetailVouchID = @p1)", saleGathering, back);
            Store.Execute("DELETE FROM GatheringVouchDetail WHERE fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM GatheringVouch WHERE fchrRetailVouchID = @p0)", back);
            Store.Execute("DELETE FROM PaymentWrite WHERE fchrRetailVouchID = @p0", back);
            Store.Execute("DELETE FROM GatheringVouch WHERE fchrRetailVouchID = @p0", back);
            Store.Execute("DELETE FROM RetailVouchDetail WHERE fchrRetailVouchID IN (@p0, @p1)", sale, back);
            Store.Execute("DELETE FROM RetailVouch WHERE fchrRetailVouchID IN (@p0, @p1)", sale, back);
            Store.Execute("DELETE FROM ItemStocks WHERE fchrItemID = @p0", item);
            Store.Execute("DELETE FROM Item WHERE fchrItemID = @p0", item);
        }

        private static bool PendingAnswer() { BankTerminalAnswer a; string m; return BankTerminal.Transact(1, out a, out m); }

        [Fact]
        public void AReturnOfAnEarlierBankCardSaleIsRefundedToTheCard()
        {
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("FormMessage", delegate(Form form) { form.DialogResult = DialogResult.OK; });
                FormPay pay = new FormPay(null, "<Root 单据类型=\"退货单\" 收款类型=\"选单收款\"/>");
                pay.Show();
                Dialogs.Pump(300);
                pay.refRetailVouch.TextBox.Text = backCode;
                Dialogs.Key(pay.refRetailVouch.TextBox, Keys.Enter);
                Dialogs.Pump(300);
                Assert.True(pay.labOwnMoneyValue.Text.EndsWith("87.50"), pay.labOwnMoneyValue.Text + " | " + string.Join(" | ", dialogs.Messages.ToArray()));

                // The cashier picks the bank card: the amount to refund goes on it.
                foreach (Control button in pay.SettleLayoutPanel.Controls)
                {
                    if (button.Text.StartsWith("银行卡"))
                    {
                        ((UButton)button).PerformClick();
                        break;
                    }
                }
                Dialogs.Pump(300);

                // The terminal approves the refund.
                BankTerminal.ApproveNext("6222000011112222", "工商银行", "000456", "210987654321");
                Dialogs.Field<UButton>(pay, "btnConfirm").PerformClick();
                Dialogs.Pump(500);
                string grid = "";
                foreach (DataGridViewRow line in pay.myGridView.Rows) { grid += line.Cells["colSettleID"].Value + "=" + line.Cells["flotMoney"].Value + ";"; }
                Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()) + " DEBUG " + pay.labOwnMoneyValue.Text + " / " + Dialogs.Field<Label>(pay, "labRealMoneyValue").Text + " / " + grid);
                pay.Close();
            }

            DataTable refund = Store.Table("SELECT b.fchrVoucherCode, b.fchrReferenceCode, g.fchrCode FROM GatheringVouchBankPosDetail b JOIN GatheringVouch g ON g.fchrGatheringVouchID = b.fchrGatheringVouchID WHERE g.fchrRetailVouchID = @p0", back);
            Assert.True(1 == refund.Rows.Count, "DEBUG pending=" + PendingAnswer() + " line=" + Store.Scalar("SELECT d.fchrSettleID + '/' + CAST(d.flotMoney AS varchar(20)) FROM GatheringVouchDetail d JOIN GatheringVouch g ON g.fchrGatheringVouchID=d.fchrGatheringVouchID WHERE g.fchrRetailVouchID = @p0", back) + " gv=" + Store.Scalar("SELECT COUNT(*) FROM GatheringVouch WHERE fchrRetailVouchID = @p0", back) + " rv.gv=" + Store.Scalar("SELECT fchrGatheringVouchID FROM RetailVouch WHERE fchrRetailVouchID = @p0", back) + " bank=" + Store.Scalar("SELECT COUNT(*) FROM GatheringVouchBankPosDetail") + " lines=" + Store.Scalar("SELECT COUNT(*) FROM GatheringVouchDetail d JOIN GatheringVouch g ON g.fchrGatheringVouchID=d.fchrGatheringVouchID WHERE g.fchrRetailVouchID = @p0", back));
            Assert.Equal("000456", Convert.ToString(refund.Rows[0]["fchrVoucherCode"]));
            Assert.Equal("210987654321", Convert.ToString(refund.Rows[0]["fchrReferenceCode"]));
        }
    }
}
