/*
 * Drives the store's stored-card forms against live databases. Each test instance inserts a fresh
 * card holding 200 at the head office, tied to the store's account, plus the card's item in the
 * store database. It then opens one form through Open<T>, fills controls fetched by Dialogs.Field,
 * clicks buttons and pumps messages. Dialogs records each message box text and answers the screens
 * a test names, and tests assert on those texts and on head-office rows. Dispose removes
 * everything keyed by this instance's ids, children before parents.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using Xunit;

namespace UFIDA.Retail.GatheringReceipt.Tests
{
    /// <summary>
    /// The store's stored-value card screens of the 储值卡 menu (opened as the main window opens a DIALOG
    /// row: the default constructor), each going to the head office for a card that it lists with 200 on it.
    /// </summary>
    public class StoredCardTests : IDisposable
    {
        /// <summary>
        /// One id serves as both the card and its item: the StoredCard row takes it as fchrItemID,
        /// and Dispose finds the store's sales of the card through it.
        /// </summary>
        private readonly string card = Guid.NewGuid().ToString();
        /// <summary>
        /// A prefix plus the first 10 hex digits of a new GUID, 14 characters, so each test
        /// instance gets its own card number.
        /// </summary>
        private readonly string cardCode = "C029" + Guid.NewGuid().ToString("N").Substring(0, 10);
        private readonly string newCard = Guid.NewGuid().ToString();
        private readonly string newCardCode = "N029" + Guid.NewGuid().ToString("N").Substring(0, 10);
        private readonly string employee = Guid.NewGuid().ToString();
        private readonly string employeeCode = "E029" + Guid.NewGuid().ToString("N").Substring(0, 10);

        public StoredCardTests()
        {
            // The method is empty, but as the first use of Store it runs Store's static
            // constructor, which loads the settings and inserts the StoreDefine row before any
            // statement below.
            Store.Open();
            Store.HeadOffice("INSERT INTO Item (fchrItemID, fchrAccountID, fchrItemCode, fchrItemName) VALUES (@p0, @p1, @p2, N'储值卡')", card, Store.AccountId, cardCode);
            // The card reuses its own id as its item (@p0 twice) and starts with 200, which the
            // balance test expects as 200.00 and the top-up and change tests build on.
            Store.HeadOffice("INSERT INTO StoredCard (fchrStoredCardID, fchrAccountID, fchrStoredCardCode, fchrItemID, flotAmount, flotDiscount, fintState, fbitIsStop, fbitNoused, fbitUE) VALUES (@p0, @p1, @p2, @p0, 200, 0, 1, 0, 0, 0)",
                card, Store.AccountId, cardCode);
            // Ties the card to the same account the store's StoreDefine row carries.
            Store.HeadOffice("INSERT INTO StoredCardOrg (fchrStoredCardID, fchrAccountID) VALUES (@p0, @p1)", card, Store.AccountId);
            // The store knows the card's item too (a top-up is a sale of it).
            Store.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName) VALUES (@p0, @p1, N'储值卡')", card, cardCode);
        }

        public void Dispose()
        {
            // Dependent rows go first: logs, records and the organization link before the
            // StoredCard row they belong to.
            foreach (string id in new[] { card, newCard })
            {
                Store.HeadOffice("DELETE FROM StoredCardOperatingLog WHERE fchrStoredCardID = @p0", id);
                Store.HeadOffice("DELETE FROM StoredCardRecord WHERE fchrStoredCardID = @p0", id);
                Store.HeadOffice("DELETE FROM StoredCardOrg WHERE fchrStoredCardID = @p0", id);
                Store.HeadOffice("DELETE FROM StoredCard WHERE fchrStoredCardID = @p0", id);
            }
            Store.HeadOffice("DELETE FROM Item WHERE fchrItemID = @p0", card);
            // What a top-up saved: its sale of the card's item and the payment of it.
            const string topUps = "(SELECT fchrRetailVouchID FROM RetailVouchDetail WHERE fchrItemID = @p0)";
            // Both subqueries reach the vouchers through RetailVouchDetail's rows for the card's
            // item, so that table must be emptied after every delete that uses them; cleared
            // earlier, they would match nothing and leave the payments behind.
            const string gatherings = "(SELECT fchrGatheringVouchID FROM GatheringVouch WHERE fchrRetailVouchID IN " + topUps + ")";
            // fchrMainID may hold either a gathering voucher's id or a sale's id, so both sets are
            // matched.
            Store.Execute("DELETE FROM OnLineFailedRecord WHERE fchrMainID IN " + gatherings + " OR fchrMainID IN " + topUps, card);
            Store.Execute("DELETE FROM GatheringVouchDetail WHERE fchrGatheringVouchID IN " + gatherings, card);
            Store.Execute("DELETE FROM PaymentWrite WHERE fchrRetailVouchID IN " + topUps, card);
            Store.Execute("DELETE FROM GatheringVouch WHERE fchrRetailVouchID IN " + topUps, card);
            Store.Execute("DELETE FROM RetailVouch WHERE fchrRetailVouchID IN " + topUps, card);
            Store.Execute("DELETE FROM RetailVouchDetail WHERE fchrItemID = @p0", card);
            Store.Execute("DELETE FROM Employee WHERE fchrEmployeeID = @p0", employee);
            Store.Execute("DELETE FROM ItemStocks WHERE fchrItemID = @p0", card);
            Store.Execute("DELETE FROM Item WHERE fchrItemID = @p0", card);
        }

        /// <summary>
        /// Uses the form's default constructor, shows it non-modally so the test keeps control, and
        /// pumps messages so the form's opening work has run before its controls are filled.
        /// </summary>
        private static T Open<T>() where T : Form, new()
        {
            T form = new T();
            form.Show();
            Dialogs.Pump(300);
            return form;
        }

        private decimal Balance()
        {
            // ExecuteScalar returns null when the card row is gone, and Convert.ToDecimal turns
            // null into 0, so a deleted card also reads as a balance of 0.
            return Convert.ToDecimal(Store.HeadOfficeScalar("SELECT flotAmount FROM StoredCard WHERE fchrStoredCardID = @p0", card));
        }

        [Fact]
        public void TheBalanceQueryShowsTheCardsBalanceAtTheHeadOffice()
        {
            using (Dialogs dialogs = new Dialogs())
            {
                frmBalanceQuery query = Open<frmBalanceQuery>();
                Dialogs.Field<ExTextBox>(query, "txt_cardcode").TextBox.Text = cardCode;
                Dialogs.Field<Button>(query, "btn_query").PerformClick();
                Dialogs.Pump(300);
                string shown = Dialogs.Field<Label>(query, "lab_Balancesum").Text;
                string number = Dialogs.Field<Label>(query, "lab_cartnumber").Text;
                query.Close();
                // Messages holds the text of each message box shown; joining them makes a failing
                // assertion show what the form said.
                Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
                Assert.Equal(cardCode, number);
                Assert.Equal("200.00", shown);
            }
        }

        [Fact]
        public void ATopUpIsPaidAtTheTillAndTheCardsBalanceGrowsAtTheHeadOffice()
        {
            // The employee must exist in the store database before the form looks up the code
            // typed into refEmployee.
            Store.Execute("INSERT INTO Employee (fchrEmployeeID, fchrEmployeeCode, fchrEmployeeName) VALUES (@p0, @p1, N'营业员')", employee, employeeCode);
            using (Dialogs dialogs = new Dialogs())
            {
                // Runs when the payment screen opens during the save.
                dialogs.On("FormPay", delegate(Form form)
                {
                    // The customer pays the top-up in cash.
                    FormPayTests.PayBy((FormPay)form, "现金");
                    Dialogs.Field<UButton>(form, "btnConfirm").PerformClick();
                    // A payment screen that refused the payment is left (the top-up fails).
                    if (form.Visible)
                    {
                        // Closing it lets the test go on; a refused payment then shows up as a
                        // failed balance assertion.
                        form.Close();
                    }
                });
                dialogs.On("FormMessage", delegate(Form form) { form.DialogResult = DialogResult.OK; });
                frmDeposit deposit = Open<frmDeposit>();
                // The card's number, then on to the amount (leaving the box checks the card).
                Dialogs.Field<ExTextBox>(deposit, "txt_cardcode").TextBox.Text = cardCode;
                Dialogs.Field<ExNumbericText>(deposit, "txtRechargeAmount").TextBox.Focus();
                Dialogs.Pump(300);
                Dialogs.Field<ExNumbericText>(deposit, "txtRechargeAmount").TextBox.Text = "50";
                Dialogs.Enter(Dialogs.Field<RefControl>(deposit, "refEmployee"), employeeCode);
                Dialogs.Pump(300);
                // The longer pump after this click gives the save and its head-office update more
                // time than the other steps.
                Dialogs.Field<Button>(deposit, "btnOK").PerformClick();
                Dialogs.Pump(500);
                deposit.Close();
                Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
            }

            // The 200 inserted plus the 50 paid in cash gives 250 at the head office.
            Assert.Equal(250m, Balance());
            // The store keeps the top-up as a sale of the card's item, paid in cash.
            Assert.Equal(50.0, Convert.ToDouble(Store.Scalar("SELECT SUM(g.flotGatheringMoney) FROM GatheringVouch g JOIN RetailVouchDetail d ON d.fchrRetailVouchID = g.fchrRetailVouchID WHERE d.fchrItemID = @p0", card)));
        }

        private bool Stopped()
        {
            // A missing row reads as false, since Convert.ToBoolean turns null into false.
            return Convert.ToBoolean(Store.HeadOfficeScalar("SELECT fbitIsStop FROM StoredCard WHERE fchrStoredCardID = @p0", card));
        }

        [Fact]
        public void ACardIsStoppedAndStartedAgainAtTheHeadOffice()
        {
            using (Dialogs dialogs = new Dialogs())
            {
                FormDepositEnable enable = Open<FormDepositEnable>();
                Dialogs.Field<ExTextBox>(enable, "txtCardCode").TextBox.Text = cardCode;
                Dialogs.Field<Button>(enable, "btnQuery").PerformClick();
                Dialogs.Pump(300);
                Dialogs.Field<Button>(enable, "btnUnEnable").PerformClick();
                Dialogs.Pump(300);
                // Read between the two clicks, the only moment the card should be stopped; after
                // btnEnable it must read false again.
                bool stopped = Stopped();
                Dialogs.Field<Button>(enable, "btnEnable").PerformClick();
                Dialogs.Pump(300);
                enable.Close();
                Assert.True(stopped, string.Join(" | ", dialogs.Messages.ToArray()));
                Assert.False(Stopped(), string.Join(" | ", dialogs.Messages.ToArray()));
                // Exactly two messages, in order: the stop's success, then the start's, each
                // naming the card number.
                Assert.Equal(new[] { "储值卡" + cardCode + "停用成功！", "储值卡" + cardCode + "启用成功！" }, dialogs.Messages.ToArray());
            }
        }

        [Fact]
        public void ANewPasswordIsKeptAtTheHeadOffice()
        {
            using (Dialogs dialogs = new Dialogs())
            {
                FormPwdChange change = Open<FormPwdChange>();
                Dialogs.Field<ExTextBox>(change, "txtCardCode").TextBox.Text = cardCode;
                Dialogs.Field<Button>(change, "btnQuery").PerformClick();
                Dialogs.Pump(300);
                Dialogs.Field<ExTextBox>(change, "txtPwd").TextBox.Text = "8642";
                Dialogs.Field<ExTextBox>(change, "txtPwdConfirm").TextBox.Text = "8642";
                Dialogs.Field<Button>(change, "btnDoChange").PerformClick();
                Dialogs.Pump(300);
                change.Close();
                Assert.Equal(new[] { "密码修改成功！" }, dialogs.Messages.ToArray());
            }

            // The head office keeps the encrypted form, so the comparison holds only if
            // EncryptCardPassword gives the same text for the same input.
            Assert.Equal(UFIDA.Retail.Utility.DESCryptoServiceHelper.EncryptCardPassword("8642"), Store.HeadOfficeScalar("SELECT fchrPassword FROM StoredCard WHERE fchrStoredCardID = @p0", card));
        }

        [Fact]
        public void AChangedCardHandsItsBalanceToTheNewCardAtTheHeadOffice()
        {
            // The new card starts at 0, names the old card's id as its item and belongs to the
            // same account.
            Store.HeadOffice("INSERT INTO StoredCard (fchrStoredCardID, fchrAccountID, fchrStoredCardCode, fchrItemID, flotAmount, flotDiscount, fintState, fbitIsStop, fbitNoused, fbitUE) VALUES (@p0, @p1, @p2, @p3, 0, 0, 1, 0, 0, 0)",
                newCard, Store.AccountId, newCardCode, card);
            Store.HeadOffice("INSERT INTO StoredCardOrg (fchrStoredCardID, fchrAccountID) VALUES (@p0, @p1)", newCard, Store.AccountId);
            using (Dialogs dialogs = new Dialogs())
            {
                // The cashier confirms the change.
                dialogs.Answer = DialogResult.Yes;
                FormCardChange change = Open<FormCardChange>();
                Dialogs.Field<ExTextBox>(change, "txtOldCardCode").TextBox.Text = cardCode;
                Dialogs.Field<ExTextBox>(change, "txtCardCodeNew").TextBox.Text = newCardCode;
                Dialogs.Field<Button>(change, "btnDoChange").PerformClick();
                Dialogs.Pump(300);
                change.Close();
                // The confirmation question answered Yes comes first, then the success message
                // naming both card numbers.
                Assert.Equal(new[] { "确定要换卡吗？", "储值卡" + cardCode + "已成功换为新卡" + newCardCode + "！" }, dialogs.Messages.ToArray());
            }

            // The whole 200 moves: the new card goes from 0 to 200 and the old one, read through
            // Balance, falls to 0.
            Assert.Equal(200m, Convert.ToDecimal(Store.HeadOfficeScalar("SELECT flotAmount FROM StoredCard WHERE fchrStoredCardID = @p0", newCard)));
            Assert.Equal(0m, Balance());
        }
    }
}
