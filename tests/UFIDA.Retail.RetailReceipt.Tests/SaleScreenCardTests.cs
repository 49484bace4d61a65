/*
 * Drives the sale screen end to end against both the store database and the head office database.
 * Each test seeds its rows and sets SysPara switches. It registers Dialogs handlers by form name
 * to answer the windows it expects, presses the screen's keys, and then reads back the saved sale,
 * stock and head office rows. Head office SQL goes through Run on BackOffice.
 * HeadOfficeOfTheSettings points the web settings at this machine and registers the store there if
 * it is missing; its result tells the finally blocks whether to delete that registration. The
 * finally blocks remove head office rows even when an assertion fails.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.GatheringReceipt.Tests;
using UFIDA.Retail.PosPrint.Tests;
using UFIDA.Retail.Utility;
using Xunit;

namespace UFIDA.Retail.RetailReceipt.Tests
{
    /// <summary>
    /// The sale screen with the store's stored-value cards (the head office on this machine holds the card)
    /// and with payment taken apart from the sale (收款方式 1: the sale is saved unpaid, 收款/退款 take the money).
    /// </summary>
    public sealed partial class SaleScreenTests
    {
        /// <summary>
        /// The head office database on this machine, which the web settings also point to.
        /// </summary>
        private const string BackOffice = "Data Source=127.0.0.1,1433;Initial Catalog=RetailBackOffice;User ID=sa;Password=RetailPos1;Connect Timeout=30";

        /// <summary>
        /// A member's sale (the member box finds her at the head office) of 15.70: 5.70 taken in cash, the rest by a
        /// card with 200 on it, whose password is asked as the store's settings want: a wrong one is refused, the right
        /// one taken. The head office takes 10.00 off the card and the store keeps the card's use with the payment.
        /// </summary>
        [Fact]
        public void AMembersSalePaidPartlyByAStoredValueCardLowersTheCardAtTheHeadOffice()
        {
            // Fresh ids and a fresh card code for each run. The goods total 12.5 + 3.2 = 15.70.
            string member = Guid.NewGuid().ToString();
            string first = AddItem("6939000000103", "T039K", "测试商品壬", 12.5);
            string second = AddItem("6939000000110", "T039L", "测试商品癸", 3.2);
            string card = Guid.NewGuid().ToString();
            string cardCode = "C039" + Guid.NewGuid().ToString("N").Substring(0, 10);
            // The card, its item and its organization row are all filed under the store's own
            // account.
            string account = SysPara.GetString("AccountId");
            // Called before the inserts, so the finally block knows whether to delete the store
            // registration.
            bool storeKnown = HeadOfficeOfTheSettings();
            // The card's item row reuses the card's id, so @p0 fills both fchrItemID here and
            // fchrStoredCardID below.
            Run(BackOffice, "INSERT INTO Item (fchrItemID, fchrAccountID, fchrItemCode, fchrItemName) VALUES (@p0, @p1, @p2, N'储值卡')", card, account, cardCode);
            // Balance 200. The password is stored encrypted with EncryptCardPassword, and "1357"
            // is the right one.
            Run(BackOffice, "INSERT INTO StoredCard (fchrStoredCardID, fchrAccountID, fchrStoredCardCode, fchrItemID, flotAmount, flotDiscount, fintState, fbitIsStop, fbitNoused, fbitUE, fchrPassword) VALUES (@p0, @p1, @p2, @p0, 200, 0, 1, 0, 0, 0, @p3)",
                card, account, cardCode, DESCryptoServiceHelper.EncryptCardPassword("1357"));
            Run(BackOffice, "INSERT INTO StoredCardOrg (fchrStoredCardID, fchrAccountID) VALUES (@p0, @p1)", card, account);
            // The store's parameters as 参数设置 switches them on, and the head office of the settings.
            SysPara.AddSysPara("IsStoredCard", "1");
            SysPara.AddSysPara("StoredCardConsumeNeedPwd", "1");
            SysPara.AddSysPara("UsePwdToStoredCard", "1");
            // No receipt: its number comes again after the test (the sale is removed), and a receipt's test reads it.
            SysPara.AddSysPara("RetailVouchPrintAfterSave", "0");
            SysPara.AddSysPara("GatheringVouchPrintAfterSave", "0");
            try
            {
                AddStock(first, 10);
                AddStock(second, 10);
                // The member's card is "V" plus the card code, the same text that FindMember types
                // next.
                AddMember(member, "V" + cardCode);
                OpenScreen();
                FindMember("V" + cardCode);
                Scan("6939000000103");
                Scan("6939000000110");
                // Each FormPwdInput takes the next password: "0000" first (wrong), then "1357". An
                // empty queue at the end shows the password was asked exactly twice.
                Queue<string> passwords = new Queue<string>(new[] { "0000", "1357" });
                List<string> messages;
                using (Dialogs dialogs = new Dialogs())
                {
                    dialogs.On("FormPwdInput", delegate(Form form)
                    {
                        Dialogs.Field<UTextInfo>(form, "txtPwd").TextBox.TextBox.Text = passwords.Dequeue();
                        ((UFormBase)form).btnOK.PerformClick();
                    });
                    // The card's number and Enter: its password is asked; after the wrong one, Enter again.
                    dialogs.On("frmConsumeBySavingCard", delegate(Form form)
                    {
                        // The first Enter asks for the password and gets "0000", which is refused.
                        // Pump lets the refusal message show. The code is entered again, and the
                        // second Enter gets "1357" before OK.
                        GatheringReceipt.UserControls.UTextBox cardBox = Dialogs.Field<GatheringReceipt.UserControls.UTextBox>(form, "txt_cardcode");
                        cardBox.Text = cardCode;
                        Dialogs.Press(cardBox.TextBox, '\r');
                        Dialogs.Pump(300);
                        cardBox.Text = cardCode;
                        Dialogs.Press(cardBox.TextBox, '\r');
                        Dialogs.Field<UButton>(form, "btnOK").PerformClick();
                    });
                    // Each message box is closed with OK, and Dialogs records its text for the
                    // assertion below.
                    dialogs.On("FormMessage", delegate(Form form) { form.DialogResult = DialogResult.OK; });
                    dialogs.On("FormPay", delegate(Form form)
                    {
                        FormPay pay = (FormPay)form;
                        // 5.70 goes on the cash row, which leaves 15.70 − 5.70 = 10.00 for the
                        // card.
                        pay.myGridView.CurrentCell = pay.myGridView["flotMoney", CashRow(pay)];
                        pay.myGridView.BeginEdit(true);
                        pay.myGridView.EditingControl.Text = "5.7";
                        pay.myGridView.EndEdit();
                        // Clicks every settle button whose text starts with 储值卡, which opens
                        // frmConsumeBySavingCard.
                        foreach (Control button in pay.SettleLayoutPanel.Controls)
                        {
                            if (button.Text.StartsWith("储值卡"))
                            {
                                ((UButton)button).PerformClick();
                            }
                        }
                        Dialogs.Pump(500);
                        Dialogs.Field<UButton>(pay, "btnConfirm").PerformClick();
                        // If the pay form is still open after Confirm, Cancel closes it so the
                        // modal does not block the test.
                        if (pay.Visible)
                        {
                            Dialogs.Field<UButton>(pay, "btnCancel").PerformClick();
                        }
                    });
                    // F2 leads to the pay form; the handlers above answer each window as it
                    // appears.
                    PressKey(Keys.F2);
                    Dialogs.Pump(300);
                    messages = dialogs.Messages;
                }
                // Expects both passwords used and exactly one message, the wrong-password refusal.
                Assert.True(passwords.Count == 0 && messages.Count == 1 && messages[0].Contains("密码错误"), passwords.Count + " | " + string.Join(" | ", messages.ToArray()));

                DataRow sale = SaleOf(first);
                // The head office balance drops from 200 to 200 − 10 = 190.
                Assert.Equal(190m, Convert.ToDecimal(Run(BackOffice, "SELECT flotAmount FROM StoredCard WHERE fchrStoredCardID = @p0", card)));
                // The store records the card's use under the sale's payment voucher: one row, with
                // 10 spent and 190 left.
                DataTable used = Query("SELECT cardcode, ConsumeMoney, balanceMoney FROM SavingCardConsumeNote WHERE fchrGatheringVouchID = @p0", sale["fchrGatheringVouchID"]);
                Assert.Equal(1, used.Rows.Count);
                Assert.Equal(cardCode, Convert.ToString(used.Rows[0]["cardcode"]));
                Assert.Equal(10.0, Convert.ToDouble(used.Rows[0]["ConsumeMoney"]), 2);
                Assert.Equal(190.0, Convert.ToDouble(used.Rows[0]["balanceMoney"]), 2);
                // These store rows are keyed by the payment voucher, so the test deletes them
                // itself.
                Execute("DELETE FROM SavingCardConsumeNote WHERE fchrGatheringVouchID = @p0", sale["fchrGatheringVouchID"]);
                Execute("DELETE FROM OnLineFailedRecord WHERE fchrMainID = @p0", sale["fchrGatheringVouchID"]);
            }
            finally
            {
                // Removes the card's head office rows before the card and its item.
                Run(BackOffice, "DELETE FROM StoredCardOperatingLog WHERE fchrStoredCardID = @p0", card);
                Run(BackOffice, "DELETE FROM StoredCardRecord WHERE fchrStoredCardID = @p0", card);
                Run(BackOffice, "DELETE FROM StoredCardOrg WHERE fchrStoredCardID = @p0", card);
                Run(BackOffice, "DELETE FROM StoredCard WHERE fchrStoredCardID = @p0", card);
                Run(BackOffice, "DELETE FROM Item WHERE fchrItemID = @p0", card);
                RemoveMember(member);
                // The store registration is deleted only if HeadOfficeOfTheSettings added it for
                // this test.
                if (!storeKnown)
                {
                    Run(BackOffice, "DELETE FROM StoreDefine WHERE fchrStoreDefineID = @p0", SysPara.GetString("StoreId"));
                }
            }
        }

        /// <summary>
        /// With the money taken apart from the sale, a return is saved unrefunded: its stock waits. 退款 then
        /// refunds it in cash: the stock comes back once and the refund slip prints.
        /// </summary>
        [Fact]
        public void AReturnSavedUnpaidAndRefundedMovesTheStockOnceAndPrintsItsSlip()
        {
            // One item at 8.80 with 10 in stock.
            string item = AddItem("6939000000127", "T039M", "测试商品子", 8.8);
            AddStock(item, 10);
            // ReceiveMethod 1 takes the money apart from the sale, so the return is saved without
            // a refund.
            SysPara.AddSysPara("ReceiveMethod", "1");
            SysPara.AddSysPara("fbitReturnMustRefer", 0);
            OpenScreen();
            using (Dialogs dialogs = new Dialogs())
            {
                // The return-type dialog is answered with its btnMustRefer button.
                dialogs.On("FormSelectReturnType", delegate(Form form) { Dialogs.Field<UButton>(form, "btnMustRefer").PerformClick(); });
                dialogs.On("frmReimbursement", delegate(Form form) { Dialogs.Field<UButton>(form, "btnOK").PerformClick(); });
                dialogs.On("FormMessage", delegate(Form form) { form.DialogResult = DialogResult.OK; });
                // F5 switches the screen to a return before the item is scanned.
                PressKey(Keys.F5);
                Scan("6939000000127");
                PressKey(Keys.F2);
                Dialogs.Pump(300);
                Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
            }
            DataRow back = SaleOf(item);
            Assert.StartsWith("TH", Convert.ToString(back["fchrCode"]));
            // A null payment voucher shows the return was saved unrefunded.
            Assert.Equal(DBNull.Value, back["fchrGatheringVouchID"]);
            // The stock is still 10: the return has not moved it yet.
            Assert.Equal(10d, Stock(item));

            // The start time is taken just before the refund, so only PDFs written after it are
            // searched.
            DateTime since = Printers.Now();
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("FormMessage", delegate(Form form) { form.DialogResult = DialogResult.OK; });
                // Menu code "0106" opens the refund as a FormPay.
                FormPay refund = (FormPay)OpenFromMenu("0106");
                refund.Show();
                Dialogs.Pump(300);
                // Entering the return's code loads it into the refund.
                Dialogs.Enter(refund.refRetailVouch.TextBox, Convert.ToString(back["fchrCode"]));
                Dialogs.Pump(300);
                refund.myGridView.CurrentCell = refund.myGridView["flotMoney", CashRow(refund)];
                refund.myGridView.BeginEdit(true);
                // The refund is entered as a negative cash amount, −8.80.
                refund.myGridView.EditingControl.Text = "-8.8";
                refund.myGridView.EndEdit();
                Dialogs.Field<UButton>(refund, "btnConfirm").PerformClick();
                Dialogs.Pump(500);
                refund.btnClose.PerformClick();
                Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
            }
            back = SaleOf(item);
            Assert.StartsWith("TK", Convert.ToString(back["fchrGathCode"]));
            // The refund brings the unit back, 10 + 1 = 11, and only once.
            Assert.Equal(11d, Stock(item));
            // The refund's own code, starting with "TK", is the marker that identifies its slip.
            List<string> slips = Printers.WaitForPrints(since, Convert.ToString(back["fchrGathCode"]), 1);
            Assert.Single(slips);
            Assert.Contains("退款小票", slips[0]);
            // The refund's cash line shows: only a sale's change line is left out of the slip.
            Assert.Contains("现金-8.80", slips[0]);
        }

        /// <summary>
        /// A pickup voucher of 50 whose scheme gives two items: 提货券 (Alt+C) finds it at the head office and
        /// takes the scheme's items at the voucher's price; the save pays them with the voucher's settle style,
        /// and the head office marks the voucher used by that sale, so it is refused the next time.
        /// </summary>
        [Fact]
        public void APickupVoucherPaysForItsSchemesItemsAndIsUsedUpAtTheHeadOffice()
        {
            // The scheme's goods are worth 2 × 12.5 + 3.2 = 28.20, but they sell at the voucher's
            // price of 50.
            string first = AddItem("6939000000134", "T039N", "测试商品丑", 12.5);
            string second = AddItem("6939000000141", "T039O", "测试商品寅", 3.2);
            string token = AddItem("6939000000158", "T039T", "提货券", 50);
            string group = Guid.NewGuid().ToString();
            string voucher = Guid.NewGuid().ToString();
            string number = "P" + Guid.NewGuid().ToString("N").Substring(0, 10);
            AddStock(first, 10);
            AddStock(second, 10);
            // The store side of the scheme: 2 of the first item and 1 of the second.
            Execute("INSERT INTO ChangeGroup (fchrGroupID, fchrGroupCode, fchrGroupName) VALUES (@p0, 'G039', N'提货方案')", group);
            Execute("INSERT INTO ChangeGroupSub (fchrGroupID, fchrItemID, flotQuantity) VALUES (@p0, @p1, 2), (@p0, @p2, 1)", group, first, second);
            // Links the gift-token settle style to the voucher's item, which decides how the sale
            // is paid.
            Execute("INSERT INTO SettleGiftToken (fchrSettleID, fchrItemID) VALUES (@p0, @p1)", GiftTokenSettleID, token);
            bool storeKnown = HeadOfficeOfTheSettings();
            // The head office holds the same group id, so the voucher's scheme resolves on both
            // sides.
            Run(BackOffice, "INSERT INTO ChangeGroup (fchrGroupID, fchrGroupCode, fchrGroupName) VALUES (@p0, 'G039', N'提货方案')", group);
            // Price 50 and a start date of yesterday, so it is valid today; state 0 and not
            // stopped.
            Run(BackOffice, "INSERT INTO ChangeNo (fchrChangeNoID, fchrAccountID, fchrChangeNo, fchrItemID, flotPrice, fdtmStartDate, fintState, fbitStop) VALUES (@p0, @p1, @p2, @p3, 50, @p4, 0, 0)",
                voucher, SysPara.GetString("AccountId"), number, token, DateTime.Today.AddDays(-1));
            Run(BackOffice, "INSERT INTO ChangeNoGroup (fchrChangeNoID, fchrGroupID) VALUES (@p0, @p1)", voucher, group);
            SysPara.AddSysPara("IsGiftToken", "1");
            try
            {
                OpenScreen();
                List<string> messages;
                using (Dialogs dialogs = new Dialogs())
                {
                    dialogs.On("FrmChangeNoInput", delegate(Form form)
                    {
                        Dialogs.Field<UTextInfo>(form, "txtChangeNo").Text = number;
                        Dialogs.Field<UButton>(form, "btnQuery").PerformClick();
                        // When the query is refused, the input form stays open; Cancel closes it.
                        if (form.Visible)
                        {
                            ((UFormBase)form).btnCancel.PerformClick();
                        }
                    });
                    PressKey(Keys.Alt | Keys.C);
                    Dialogs.Pump(300);
                    // The sale total equals the voucher's 50, whatever the goods' own prices add
                    // up to.
                    Assert.True(Math.Round(screen.ItemData.FactSellMoneyTotal, 2) == 50.0, string.Join(" | ", dialogs.Messages.ToArray()));
                    PressKey(Keys.F2);
                    Dialogs.Pump(300);
                    // Used up: the voucher is refused and the screen takes nothing.
                    PressKey(Keys.Alt | Keys.C);
                    Dialogs.Pump(300);
                    messages = dialogs.Messages;
                }
                DataRow sale = SaleOf(first);
                // Two messages: the first names the saved sale's code, and the second is the
                // refusal of the used voucher.
                Assert.True(messages.Count == 2 && messages[0].Contains(Convert.ToString(sale["fchrCode"])) && messages[1] == "该提货券已回收！", string.Join(" | ", messages.ToArray()));
                // After the refusal the screen holds no items.
                Assert.Equal(0, screen.ItemData.Count);
                DataRow paid = Query("SELECT fchrSettleID, flotMoney, fbitIsGiftToken FROM GatheringVouchDetail WHERE fchrGatheringVouchID = @p0", sale["fchrGatheringVouchID"]).Rows[0];
                Assert.Equal(GiftTokenSettleID, Convert.ToString(paid["fchrSettleID"]));
                Assert.Equal(50.0, Convert.ToDouble(paid["flotMoney"]), 2);
                Assert.True(Convert.ToBoolean(paid["fbitIsGiftToken"]));
                // 2 units of the first item left stock: 10 − 2 = 8.
                Assert.Equal(8d, Stock(first));
                // State 1 together with the sale's id marks the voucher as used by this sale.
                // SaleOf(second) finds the same sale as SaleOf(first).
                Assert.Equal(1, Convert.ToInt32(Run(BackOffice, "SELECT COUNT(*) FROM ChangeNo WHERE fchrChangeNoID = @p0 AND fintState = 1 AND fchrRetailVouchID = @p1", voucher, SaleOf(second)["fchrRetailVouchID"])));
            }
            finally
            {
                Execute("DELETE FROM SettleGiftToken WHERE fchrItemID = @p0", token);
                Execute("DELETE FROM ChangeGroupSub WHERE fchrGroupID = @p0", group);
                Execute("DELETE FROM ChangeGroup WHERE fchrGroupID = @p0", group);
                Run(BackOffice, "DELETE FROM ChangeNoGroup WHERE fchrChangeNoID = @p0", voucher);
                Run(BackOffice, "DELETE FROM ChangeNo WHERE fchrChangeNoID = @p0", voucher);
                Run(BackOffice, "DELETE FROM ChangeGroup WHERE fchrGroupID = @p0", group);
                if (!storeKnown)
                {
                    Run(BackOffice, "DELETE FROM StoreDefine WHERE fchrStoreDefineID = @p0", SysPara.GetString("StoreId"));
                }
            }
        }

        /// <summary>
        /// The settle style id that the test links to the token item and expects on the payment
        /// line.
        /// </summary>
        private const string GiftTokenSettleID = "00000000-0000-0000-0001-000000000004";

        /// <summary>
        /// The head office of the settings (this machine), knowing the store as a registered store; false when
        /// the store was added here, to be removed after the test.
        /// </summary>
        private static bool HeadOfficeOfTheSettings()
        {
            AppConfig.Instance.WebServerAddress = "127.0.0.1";
            AppConfig.Instance.WebServerPort = 8080;
            SysPara.AddSysPara("WebServerAddress", "127.0.0.1");
            SysPara.AddSysPara("WebServerPort", "8080");
            SysPara.AddSysPara("EnableProxy", false);
            // Looks up the store's id from the settings among the head office's registered stores.
            bool storeKnown = Convert.ToInt32(Run(BackOffice, "SELECT COUNT(*) FROM StoreDefine WHERE fchrStoreDefineID = @p0", SysPara.GetString("StoreId"))) > 0;
            if (!storeKnown)
            {
                // Registers the store under the settings' account, with code '0001'.
                Run(BackOffice, "INSERT INTO StoreDefine (fchrStoreDefineID, fchrAccountID, fchrStoreCode, fchrStoreName, fbitUsed) VALUES (@p0, @p1, '0001', N'门店', 1)", SysPara.GetString("StoreId"), SysPara.GetString("AccountId"));
            }
            return storeKnown;
        }

        /// <summary>
        /// Returns the first column of the first row, or null when a statement returns no rows.
        /// Inserts and deletes use it too and ignore the result.
        /// </summary>
        private static object Run(string connectionString, string sql, params object[] values)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            using (SqlCommand command = Command(connection, sql, values))
            {
                connection.Open();
                return command.ExecuteScalar();
            }
        }
    }
}
