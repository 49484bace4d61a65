/*
 * Each test starts from a saved sale of one item at 87.5 and drives the payment screen (or the
 * credit collection screen) the way a cashier would. Dialogs answers the dialogs that open, the
 * screen opens with its start XML, the sale is picked by number, money is entered per settle
 * style, and confirming saves. The test then reads the saved gathering voucher, its lines, and any
 * card, stock or order rows. OpenPayment and PayBy are also used by BankRefundTests. Dispose
 * deletes in dependence order, in the store database and, for the card test, at the head office;
 * rows a single test adds are removed in that test's finally block.
 */
using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using Xunit;

namespace UFIDA.Retail.GatheringReceipt.Tests
{
    /// <summary>
    /// The payment screen as a cashier uses it to collect a saved sale: opened with its start settings
    /// (收款类型 选单收款), the sale picked by typing its number into the bill reference, the money entered per
    /// settle style, then 确认 saves the gathering voucher.
    /// </summary>
    public class FormPayTests : IDisposable
    {
        /// <summary>
        /// Row looks up the cash line by this ID, and the change line must carry it.
        /// </summary>
        private const string CashSettleID = "00000000-0000-0000-0001-000000000001";
        private readonly string item = Guid.NewGuid().ToString();
        private readonly string sale = Guid.NewGuid().ToString();
        /// <summary>
        /// Differs on every run; it serves both as the sale's code and as the item's code.
        /// </summary>
        private readonly string code = "T029" + Guid.NewGuid().ToString("N").Substring(0, 10);
        private readonly string card = Guid.NewGuid().ToString();
        private readonly string cardCode = "C029" + Guid.NewGuid().ToString("N").Substring(0, 10);

        public FormPayTests()
        {
            Store.Open();
            Store.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName) VALUES (@p0, @p1, N'测试商品')", item, code);
            Store.Execute("INSERT INTO RetailVouch (fchrRetailVouchID, fchrCode, fdtmDate, ftinPayment, fbitNegative, ftinState, fbitAllowStoreCard, fbitAllowGiftToken) VALUES (@p0, @p1, @p2, 0, 0, 1, 1, 1)",
                sale, code, DateTime.Today);
            // One piece at 87.5 gives the 87.50 owed that every test starts from, before each test
            // changes it.
            Store.Execute("INSERT INTO RetailVouchDetail (fchrRetailVouchDetailID, fchrRetailVouchID, fchrItemID, flotQuantity, flotPrice, flotMoney, ftinOrder) VALUES (@p0, @p1, @p2, 1, 87.5, 87.5, 1)",
                Guid.NewGuid().ToString(), sale, item);
        }

        public void Dispose()
        {
            // The consume notes and gathering lines are found through GatheringVouch, so they must
            // be deleted before it (652).
            Store.Execute("DELETE FROM SavingCardConsumeNote WHERE fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM GatheringVouch WHERE fchrRetailVouchID = @p0)", sale);
            Store.Execute("DELETE FROM GatheringVouchDetail WHERE fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM GatheringVouch WHERE fchrRetailVouchID = @p0)", sale);
            Store.Execute("DELETE FROM PaymentWrite WHERE fchrRetailVouchID = @p0", sale);
            Store.Execute("DELETE FROM GatheringVouch WHERE fchrRetailVouchID = @p0", sale);
            Store.Execute("DELETE FROM RetailVouchDetail WHERE fchrRetailVouchID = @p0", sale);
            Store.Execute("DELETE FROM RetailVouch WHERE fchrRetailVouchID = @p0", sale);
            Store.Execute("DELETE FROM RetailVouchStocks WHERE fchrRetailVouchID = @p0", sale);
            Store.Execute("DELETE FROM ItemStocks WHERE fchrItemID = @p0", item);
            Store.Execute("DELETE FROM Item WHERE fchrItemID = @p0", item);
            // Head office rows go children first: records and org rows, then the card, then its
            // item.
            Store.HeadOffice("DELETE FROM StoredCardRecord WHERE fchrStoredCardID = @p0", card);
            Store.HeadOffice("DELETE FROM StoredCardOrg WHERE fchrStoredCardID = @p0", card);
            Store.HeadOffice("DELETE FROM StoredCard WHERE fchrStoredCardID = @p0", card);
            Store.HeadOffice("DELETE FROM Item WHERE fchrItemID = @p0", card);
        }

        /// <summary>Opens the payment screen and picks the sale by its number, as the cashier does.</summary>
        internal static FormPay OpenPayment(string code, string owed, Dialogs dialogs, string receipt = "零售单")
        {
            // The start XML gives the bill type and the collection kind. The refund test passes
            // 退货单 as the bill type.
            FormPay pay = new FormPay(null, "<Root 单据类型=\"" + receipt + "\" 收款类型=\"选单收款\"/>");
            pay.Show();
            // Lets the form finish loading before the number is typed.
            Dialogs.Pump(300);
            Dialogs.Enter(pay.refRetailVouch.TextBox, code);
            Dialogs.Pump(300);
            // The failure message carries the owed label and any message box texts, to show why
            // the sale was not picked.
            Assert.True(pay.labOwnMoneyValue.Text == owed, pay.labOwnMoneyValue.Text + " | " + string.Join(" | ", dialogs.Messages.ToArray()));
            return pay;
        }

        /// <summary>Return as the message loop hands a typed key: the key handling of the control and its form first, then its KeyDown.</summary>
        private static void Return(Control control)
        {
            // The key is built for the control's own handle so that PreProcessMessage routes it
            // like a real keystroke.
            Message key = Message.Create(control.Handle, 0x0100, (IntPtr)Keys.Return, IntPtr.Zero); // WM_KEYDOWN
            // A true result means the form or the control already handled Return, so raising
            // KeyDown again would act twice.
            if (!control.PreProcessMessage(ref key))
            {
                Dialogs.Key(control, Keys.Return);
            }
            // Gives lookups and any dialogs the key opened time to run.
            Dialogs.Pump(500);
        }

        /// <summary>Clicks the settle style's button (it takes what is still owed).</summary>
        internal static void PayBy(FormPay pay, string settleName)
        {
            foreach (Control button in pay.SettleLayoutPanel.Controls)
            {
                // The first button whose text begins with the name is clicked. If none matches,
                // nothing is clicked and the later assertions fail.
                if (button.Text.StartsWith(settleName))
                {
                    ((UButton)button).PerformClick();
                    break;
                }
            }
            Dialogs.Pump(500);
        }

        /// <summary>
        /// Returns -1 when no grid row has the settle ID, which makes the comparison at 747 fail.
        /// </summary>
        private static int Row(FormPay pay, string settleID)
        {
            foreach (DataGridViewRow row in pay.myGridView.Rows)
            {
                if (Convert.ToString(row.Cells["colSettleID"].Value) == settleID)
                {
                    return row.Index;
                }
            }
            return -1;
        }

        private void Confirm(FormPay pay, Dialogs dialogs)
        {
            // Only message boxes count as failures here; FormMessage dialogs go to their handlers
            // and never reach Messages.
            Dialogs.Field<UButton>(pay, "btnConfirm").PerformClick();
            Dialogs.Pump(500);
            Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
        }

        private DataRow Gathering()
        {
            // Exactly one gathering voucher must exist for the sale; a second save would fail
            // this.
            DataTable gathering = Store.Table("SELECT fchrGatheringVouchID, fchrCode, flotGatheringMoney, flotChangeMoney FROM GatheringVouch WHERE fchrRetailVouchID = @p0", sale);
            Assert.Equal(1, gathering.Rows.Count);
            return gathering.Rows[0];
        }

        [Fact]
        public void CashPaysTheSaleWithTheRightChangeAndTheGatheringVoucherIsSaved()
        {
            using (Dialogs dialogs = new Dialogs())
            {
                string changeShown = null;
                // Captures the change shown in the screen's message before accepting it.
                dialogs.On("FormMessage", delegate(Form form)
                {
                    changeShown = Dialogs.Field<Label>(form, "labEffectMoneyValue").Text;
                    form.DialogResult = DialogResult.OK;
                });
                // The cashier types the sale's number and Return: the sale is found and its amount waits on cash.
                FormPay pay = new FormPay(null, "<Root 单据类型=\"零售单\" 收款类型=\"选单收款\"/>");
                pay.Show();
                Dialogs.Pump(300);
                // The reference control wraps a text box, and keys are typed into that inner box.
                TextBox bill = Dialogs.InnerBox(pay.refRetailVouch.TextBox);
                bill.Focus();
                bill.Text = code;
                // Uses the real key path instead of Dialogs.Enter, so this test covers how Return
                // reaches the reference box.
                Return(bill);
                Assert.Equal("87.50", pay.labOwnMoneyValue.Text);
                // The current cell being on the cash row shows that the amount owed waits on cash.
                Assert.Equal(Row(pay, CashSettleID), pay.myGridView.CurrentCell.RowIndex);

                // The cashier takes 100 in cash: typed over the amount, Return commits it, and Return on 结算 settles.
                pay.myGridView.EditingControl.Text = "100";
                // Return commits the edited cell: 100 taken against 87.50 owed leaves 12.50 in
                // change.
                Return(pay.myGridView.EditingControl);
                Assert.Equal("12.50", pay.labEffectMoneyValue.Text);
                // Return on the confirm button settles the payment and saves.
                Return(Dialogs.Field<UButton>(pay, "btnConfirm"));
                Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
                pay.btnClose.PerformClick();
                Assert.Equal("12.50", changeShown);
            }

            DataRow gathering = Gathering();
            // 87.5 collected is the 100 taken less 12.5 change.
            Assert.Equal(87.5, Convert.ToDouble(gathering["flotGatheringMoney"]));
            Assert.Equal(12.5, Convert.ToDouble(gathering["flotChangeMoney"]));
            Assert.StartsWith("SK", Convert.ToString(gathering["fchrCode"]));
            // Sorted by money descending, so the 100 line comes first and the change line second.
            DataTable lines = Store.Table("SELECT fchrSettleID, flotMoney FROM GatheringVouchDetail WHERE fchrGatheringVouchID = @p0 ORDER BY flotMoney DESC", gathering["fchrGatheringVouchID"]);
            Assert.Equal(2, lines.Rows.Count);
            Assert.Equal(100.0, Convert.ToDouble(lines.Rows[0]["flotMoney"]));
            Assert.Equal(-12.5, Convert.ToDouble(lines.Rows[1]["flotMoney"]));
            // The change goes out as a negative cash line.
            Assert.Equal(CashSettleID, Convert.ToString(lines.Rows[1]["fchrSettleID"]));
            // The sale now points to the gathering voucher that paid it.
            Assert.Equal(gathering["fchrGatheringVouchID"], Store.Scalar("SELECT fchrGatheringVouchID FROM RetailVouch WHERE fchrRetailVouchID = @p0", sale));
        }

        /// <summary>退款: a return saved unpaid, refunded in cash, leaves the list of returns to refund.</summary>
        [Fact]
        public void ARefundedReturnLeavesTheListOfReturnsToRefund()
        {
            // Turns the sale into a return saved unpaid; with quantity -1 and money -87.5 on its
            // line, it owes -87.50.
            Store.Execute("UPDATE RetailVouch SET fbitNegative = 1, ftinPayment = NULL, ftinState = NULL WHERE fchrRetailVouchID = @p0", sale);
            Store.Execute("UPDATE RetailVouchDetail SET flotQuantity = -1, flotMoney = -87.5 WHERE fchrRetailVouchID = @p0", sale);
            // Uses the same filter that the returns-to-refund list keeps in ReferSet, appended
            // with AND, so the count matches what the cashier would be offered.
            string listed = "SELECT COUNT(*) FROM RetailVouch WHERE fchrRetailVouchID = @p0 AND " + Store.Scalar("SELECT fchrWhere FROM ReferSet WHERE fchrReferName = 'ReferReturnVouchForPay'");
            Assert.Equal(1, Convert.ToInt32(Store.Scalar(listed, sale)));
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("FormMessage", delegate(Form form) { form.DialogResult = DialogResult.OK; });
                // Opened as 退货单, so the payment screen takes the return.
                FormPay pay = OpenPayment(code, "-87.50", dialogs, "退货单");
                PayBy(pay, "现金");
                Confirm(pay, dialogs);
                pay.btnClose.PerformClick();
            }
            // A refund's gathering code starts with TK, where a collection's starts with SK (762).
            Assert.StartsWith("TK", Convert.ToString(Gathering()["fchrCode"]));
            // Once refunded, the return no longer meets the list's filter.
            Assert.Equal(0, Convert.ToInt32(Store.Scalar(listed, sale)));
        }

        [Fact]
        public void AStoredValueCardPaysTheSaleThroughTheHeadOffice()
        {
            // The head office lists a card with its card item (the query joins on it) and 200 on it.
            Store.HeadOffice("INSERT INTO Item (fchrItemID, fchrAccountID, fchrItemCode, fchrItemName) VALUES (@p0, @p1, @p2, N'储值卡')", card, Store.AccountId, cardCode);
            // The card holds 200, and its item ID is the card's own ID.
            Store.HeadOffice("INSERT INTO StoredCard (fchrStoredCardID, fchrAccountID, fchrStoredCardCode, fchrItemID, flotAmount, flotDiscount, fintState, fbitIsStop, fbitNoused, fbitUE) VALUES (@p0, @p1, @p2, @p0, 200, 0, 1, 0, 0, 0)",
                card, Store.AccountId, cardCode);
            Store.HeadOffice("INSERT INTO StoredCardOrg (fchrStoredCardID, fchrAccountID) VALUES (@p0, @p1)", card, Store.AccountId);
            using (Dialogs dialogs = new Dialogs())
            {
                // The card dialog: the cashier types the card's number and Enter (checked with the head
                // office), then OK.
                dialogs.On("frmConsumeBySavingCard", delegate(Form form)
                {
                    UserControls.UTextBox cardBox = Dialogs.Field<UserControls.UTextBox>(form, "txt_cardcode");
                    cardBox.Text = cardCode;
                    // A key press with '\r' makes the dialog check the number with the head office
                    // before OK is clicked.
                    Dialogs.Press(cardBox.TextBox, '\r');
                    Dialogs.Field<UButton>(form, "btnOK").PerformClick();
                });
                dialogs.On("FormMessage", delegate(Form form) { form.DialogResult = DialogResult.OK; });
                FormPay pay = OpenPayment(code, "87.50", dialogs);

                PayBy(pay, "储值卡");
                string paid = Dialogs.Field<Label>(pay, "labRealMoneyValue").Text;
                // The full 87.50 must be paid, with exactly one card form behind it.
                Assert.True(paid == "87.50" && pay.ObjSavingCardForm.Count == 1, paid + " | " + string.Join(" | ", dialogs.Messages.ToArray()));

                Confirm(pay, dialogs);
                pay.btnClose.PerformClick();
            }

            DataRow gathering = Gathering();
            Assert.Equal(87.5, Convert.ToDouble(gathering["flotGatheringMoney"]));
            // 200 less 87.5 leaves 112.5 on the card at the head office.
            Assert.Equal(112.5m, Convert.ToDecimal(Store.HeadOfficeScalar("SELECT flotAmount FROM StoredCard WHERE fchrStoredCardID = @p0", card)));
            // The store records the card consumption against the same gathering voucher.
            Assert.Equal(87.5, Convert.ToDouble(Store.Scalar("SELECT SUM(ConsumeMoney) FROM SavingCardConsumeNote WHERE fchrGatheringVouchID = @p0", gathering["fchrGatheringVouchID"])));
        }

        /// <summary>
        /// 赊销收款 (FormOWEPay): the credit customer picked, then that customer's credit sale by its number;
        /// cash collects what the sale still owes (a sale partly collected before asks for the rest), the
        /// collected sale leaves the customer's list, and the stock its save took is not taken again.
        /// </summary>
        [Theory]
        [InlineData(0, "87.50")]
        [InlineData(37.5, "50.00")]
        public void OweCollectionCollectsTheCustomersCreditSale(double collected, string owed)
        {
            string customer = Guid.NewGuid().ToString();
            string customerCode = "K" + Guid.NewGuid().ToString("N").Substring(0, 8);
            // The customer's fchrOCTID is set to its own ID.
            Store.Execute("INSERT INTO OweCustomer (fchrOweCustID, fchrOCTID, fchrOweCust, fchrOweCustName, fbitControl) VALUES (@p0, @p0, @p1, N'赊销客户', 1)", customer, customerCode);
            // The credit sale as the sale screen saves it, its stock taken (6 to 5), on credit; with what was collected on it before.
            Store.Execute("INSERT INTO ItemStocks (fchrItemStocksID, fchrItemID, flotQuantity) VALUES (@p0, @p1, 6)", Guid.NewGuid().ToString(), item);
            // The stored procedure takes the sale's one piece from the stock of 6, leaving 5.
            Store.Execute("EXEC sp_ModifyItemStocks @ReceiptID = @p0, @ReceiptType = 'RetailVouch'", sale);
            // collected marks part of the sale as already paid. With 37.5 the sale owes 87.5 -
            // 37.5 = 50.00 and points to an earlier voucher; with 0 the CASE has no ELSE branch
            // and the voucher ID becomes NULL.
            Store.Execute("UPDATE RetailVouch SET fbitIsOwe = 1, fchrOweCustID = @p1, flotGatheringMoney = @p2, fchrGatheringVouchID = CASE WHEN @p2 > 0 THEN 'T-EARLIER' END WHERE fchrRetailVouchID = @p0", sale, customer, collected);
            Store.Execute("UPDATE RetailVouchDetail SET ftinItemModel = 1 WHERE fchrRetailVouchID = @p0", sale);
            // The count uses the credit sales list's own ReferSet filter, narrowed to this
            // customer.
            string listed = "SELECT COUNT(*) FROM RetailVouch WHERE fchrRetailVouchID = @p0 AND fchrOweCustID = @p1 AND " + Store.Scalar("SELECT fchrWhere FROM ReferSet WHERE fchrReferName = 'ReferRetailVouchForPay'");
            Assert.Equal(1, Convert.ToInt32(Store.Scalar(listed, sale, customer)));
            try
            {
                using (Dialogs dialogs = new Dialogs())
                {
                    dialogs.On("FormMessage", delegate(Form form) { form.DialogResult = DialogResult.OK; });
                    FormOWEPay pay = new FormOWEPay(null, "<Root 单据类型=\"零售单\" 收款类型=\"选单收款\"/>");
                    pay.Show();
                    Dialogs.Pump(300);
                    // The cashier types the customer's code and Return: the customer is taken, her credit sales offered.
                    TextBox customerBox = Dialogs.InnerBox(pay.refOweCustomer.TextBox);
                    customerBox.Focus();
                    customerBox.Text = customerCode;
                    Return(customerBox);
                    // Return on the customer code must set this customer on the screen before the
                    // sale can be picked.
                    Assert.Equal(customer, pay.oweCustomer == null ? null : pay.oweCustomer.OweCustID);
                    Dialogs.Pump(300);
                    // The sale is picked after the customer, so the screen offers it among that
                    // customer's credit sales.
                    Dialogs.Enter(pay.refRetailVouch.TextBox, code);
                    Dialogs.Pump(300);
                    Assert.True(pay.labOwnMoneyValue.Text == owed, pay.labOwnMoneyValue.Text + " | " + string.Join(" | ", dialogs.Messages.ToArray()));
                    PayBy(pay, "现金");
                    Confirm(pay, dialogs);
                    pay.btnClose.PerformClick();
                }
                // The new voucher collects only the rest: 87.5 or 50.
                Assert.Equal(87.5 - collected, Convert.ToDouble(Gathering()["flotGatheringMoney"]));
                // The sale's collected total reaches the full 87.5 in both cases.
                Assert.Equal(87.5, Convert.ToDouble(Store.Scalar("SELECT flotGatheringMoney FROM RetailVouch WHERE fchrRetailVouchID = @p0", sale)));
                // Collected in full, the sale is no longer offered to collect again.
                Assert.Equal(0, Convert.ToInt32(Store.Scalar(listed, sale, customer)));
                // Stock stays at 5, so collecting did not take stock a second time.
                Assert.Equal(5.0, Convert.ToDouble(Store.Scalar("SELECT SUM(flotQuantity) FROM ItemStocks WHERE fchrItemID = @p0", item)));
            }
            finally
            {
                // Runs even when an assertion fails; the sale's own rows are left for Dispose.
                Store.Execute("DELETE FROM OweCustomer WHERE fchrOweCustID = @p0", customer);
            }
        }

        /// <summary>
        /// 收款 of a picked-up online order's saved sale: its payment uploads the order through the head office
        /// (O2OU8) to the back system's stand-in (stubs/U8Erp), where the order is taken with the sale.
        /// </summary>
        [Fact]
        public void TheOnlineOrdersSalePaidInCashTakesTheOrderAtTheBackSystem()
        {
            // The random number becomes the order's AutoID and ID, and goes into the codes DS, TB
            // and W plus the number; the line ID is the number times 10.
            int order = new Random().Next(100000, 999999);
            string exchange = Guid.NewGuid().ToString(), warehouse = Guid.NewGuid().ToString();
            // The exchange row ties the exchange ID to this store; SysPara then names it along
            // with the warehouse and the back system.
            Store.HeadOffice("INSERT INTO DataConsumer (id, regkey, fchrStoreDefineID) VALUES (@p0, 'k', @p1)", exchange, Store.StoreId);
            Store.HeadOffice("INSERT INTO Warehouse (fchrWarehouseID, fchrAccountID, fchrWhCode) VALUES (@p0, @p1, @p2)", warehouse, Store.AccountId, "W" + order);
            // Marks the sale as an online order and links it by order ID and code.
            Store.Execute("UPDATE RetailVouch SET fintOID = 0, fbitECOrder = 1, fchrECOrderID = @p1, fchrECOrderCode = @p2 WHERE fchrRetailVouchID = @p0", sale, order.ToString(), "DS" + order);
            Store.Execute("UPDATE RetailVouchDetail SET fchrECOrderDetailID = @p1 WHERE fchrRetailVouchID = @p0", sale, (order * 10).ToString());
            // The back system's order uses the same warehouse code as the head office warehouse at
            // 891.
            Store.OnBackSystem("INSERT INTO EbTrade (AutoID, cCode, tid, cPayMode, cWhCode) VALUES (@p0, @p1, @p2, '1', @p3)", order, "DS" + order, "TB" + order, "W" + order);
            SysPara.AddSysPara("ExchangeID", exchange);
            SysPara.AddSysPara("WarehouseId", warehouse);
            SysPara.AddSysPara("BackSystem", "U8SCM");
            try
            {
                using (Dialogs dialogs = new Dialogs())
                {
                    dialogs.On("FormMessage", delegate(Form form) { form.DialogResult = DialogResult.OK; });
                    FormPay pay = OpenPayment(code, "87.50", dialogs);
                    PayBy(pay, "现金");
                    Confirm(pay, dialogs);
                    pay.btnClose.PerformClick();
                }
                // After payment the order must be shipped, with cOutID equal to the sale's code.
                Assert.Equal("Shipped|" + code, Store.BackSystemScalar("SELECT cStatus + '|' + cOutID FROM EbTrade WHERE AutoID = @p0", order));
            }
            finally
            {
                // Removes the head office and back system rows even when the test fails.
                Store.HeadOffice("DELETE FROM DataConsumer WHERE id = @p0", exchange);
                Store.HeadOffice("DELETE FROM Warehouse WHERE fchrWarehouseID = @p0", warehouse);
                Store.OnBackSystem("DELETE FROM EbTrade WHERE AutoID = @p0", order);
            }
        }
    }
}
