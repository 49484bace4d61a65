/*
 * Tests credit sales (赊销) on the sale screen, most of them through the shared CreditSale helper.
 * CreditSale seeds a member with card, card class and type and a credit customer C001, turns
 * IsOweSale and IsCreditManage on, then drives the screen: member lookup, scan, Ctrl+M with the
 * customer select dialog answered by the filter C001, then F2 with the pay form confirmed. It
 * returns the captured messages joined by " | ", so tests assert on an empty string or on 信用额度不足.
 * Its finally block resets the settings and deletes the rows, including the Organization and
 * StoreDefine rows when it added them.
 */
using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.GatheringReceipt.Tests;
using Xunit;

namespace UFIDA.Retail.RetailReceipt.Tests
{
    public sealed partial class SaleScreenTests
    {
        /// <summary>
        /// 赊销 (Ctrl+M) on a member's sale takes the member's credit customer (C001 of the back system stand-in,
        /// credit line 500); the save asks the back system, through the head office, for the credit left.
        /// </summary>
        [Fact]
        public void ACreditSaleToTheMembersCreditCustomerIsSavedOnCredit()
        {
            // One unit at 100 stays within the customer's credit, so the whole flow is expected to
            // pass with no message.
            string item = AddItem("6939000003701", "T037A", "赊销商品", 100);
            AddStock(item, 10);
            // An empty result means no message box was raised anywhere in the flow, the pay form's
            // confirm included.
            Assert.Empty(CreditSale("6939000003701"));
            DataRow sale = SaleOf(item);
            // fbitIsOwe 1 marks the saved bill as on credit; the header row is read by the bill id
            // taken from the detail row SaleOf returned.
            Assert.Equal(1, Convert.ToInt32(Query("SELECT fbitIsOwe FROM RetailVouch WHERE fchrRetailVouchID = @p0", sale["fchrRetailVouchID"]).Rows[0][0]));
            // Nothing is taken in cash: the full 100 goes on the customer's account, so
            // flotGatheringMoney stays 0, compared to 2 decimals.
            Assert.Equal(0d, Convert.ToDouble(sale["flotGatheringMoney"]), 2);
        }

        [Fact]
        public void ACreditSalePastTheCustomersCreditIsRefused()
        {
            // One unit at 600 is past the customer's credit, so the save should be refused.
            string item = AddItem("6939000003718", "T037B", "赊销商品", 600);
            AddStock(item, 10);
            Assert.Contains("信用额度不足", CreditSale("6939000003718"));
            // No detail row for the item shows the refused bill was never saved.
            Assert.Equal(0, Query("SELECT 1 FROM RetailVouchDetail WHERE fchrItemID = @p0", item).Rows.Count);
        }

        /// <summary>With no member, 赊销 (Ctrl+M) picks the credit customer in its list; its credit is checked all the same.</summary>
        [Fact]
        public void ACreditSaleToAPickedCustomerPastItsCreditIsRefused()
        {
            string item = AddItem("6939000003725", "T037C", "赊销商品", 600);
            AddStock(item, 10);
            // picked = true skips the member lookup and ties the customer to the card value
            // instead of the member id, so only the select dialog can bring it onto the sale.
            Assert.Contains("信用额度不足", CreditSale("6939000003725", true));
            Assert.Equal(0, Query("SELECT 1 FROM RetailVouchDetail WHERE fchrItemID = @p0", item).Rows.Count);
        }

        /// <summary>With 允许赊销 on, the credit customer picked with 赊销 (Ctrl+M) is shown in the sale's 挂账客户 row, its
        /// caption and name standing inside the row, where the cashier reads them.</summary>
        [Fact]
        public void TheCreditCustomerPickedIsShownInItsRow()
        {
            // A new Guid keeps this customer apart from rows already in OweCustomer and lets
            // finally delete just this one.
            string customer = Guid.NewGuid().ToString();
            AddItem("6939000004625", "T046C", "赊销商品", 10);
            // The same id fills fchrOweCustID and fchrOCTID; C046 is the code the select dialog's
            // filter looks for below.
            Execute("INSERT INTO OweCustomer (fchrOweCustID, fchrOCTID, fchrOweCust, fchrOweCustName) VALUES (@p0, @p0, 'C046', N'南方百货公司')", customer);
            SysPara.AddSysPara("IsOweSale", "1");
            try
            {
                OpenScreen();
                Scan("6939000004625");
                using (Dialogs dialogs = new Dialogs())
                {
                    // Registered before Ctrl+M so it answers the select dialog as it opens: the
                    // code is typed as the filter, Enter applies it, and OK takes the row.
                    dialogs.On("frmSelect", delegate(Form form)
                    {
                        TextBox filter = Dialogs.Field<TextBox>(form, "txtFilter");
                        filter.Text = "C046";
                        Dialogs.Key(filter, Keys.Enter);
                        Dialogs.Field<Button>(form, "btnOK").PerformClick();
                    });
                    PressKey(Keys.Control | Keys.M);
                }
                // The row shows the customer's name, not its code C046.
                Assert.Equal("南方百货公司", screen.OweSearch.Value);
                foreach (string name in new[] { "labText", "labValue" })
                {
                    Control label = screen.OweSearch.Controls.Find(name, false)[0];
                    // Each label must lie wholly inside the row: a row 30 high with a label 20
                    // high allows tops from 0 to 10.
                    Assert.InRange(label.Top, 0, screen.OweSearch.Height - label.Height);
                }
            }
            finally
            {
                // Runs even when an assertion failed: the setting goes back to 0 and the customer
                // row is deleted.
                SysPara.AddSysPara("IsOweSale", "0");
                Execute("DELETE FROM OweCustomer WHERE fchrOweCustID = @p0", customer);
            }
        }

        /// <summary>The member (her credit customer C001) found by her card, or with none the customer picked with 赊销,
        /// the item scanned, 赊销, then F2 and the payment screen confirmed as it opens; returns the messages shown.</summary>
        private string CreditSale(string barcode, bool picked = false)
        {
            string member = Guid.NewGuid().ToString();
            // Card code is V followed by 10 hex digits of a new Guid, unique to the run.
            string card = "V" + Guid.NewGuid().ToString("N").Substring(0, 10);
            // Kept so finally deletes the store's StoreDefine row only when it was not there
            // before.
            bool storeKnown = HeadOfficeOfTheSettings();
            // An Organization row for the account id is required in BackOffice; one with code 001
            // is added when missing and removed again in finally.
            bool organizationKnown = Convert.ToInt32(Run(BackOffice, "SELECT COUNT(*) FROM Organization WHERE fchrAccountID = @p0", SysPara.GetString("AccountId"))) > 0;
            if (!organizationKnown)
            {
                Run(BackOffice, "INSERT INTO Organization (fchrOrgID, fchrAccountID, fchrOrgCode) VALUES (@p0, @p0, '001')", SysPara.GetString("AccountId"));
            }
            // The member id is reused as the key of the card type, class, consumer and credit
            // customer, so finally can delete all of them by one value.
            Execute("INSERT INTO VIPCardType (fchrVipCardTypeID, fdecvipdiscountrate) VALUES (@p0, 1)", member);
            Execute("INSERT INTO VIPCardClass (fchrVIPCardClassID, fchrVIPCardClassName, fchrVIPCardTypeID, fchrAddPointRuleID) VALUES (@p0, N'金卡', @p0, @p0)", member);
            Execute("INSERT INTO VipConsumer (fchrVipConsumerID, fnarConsumerName, fchrVIPCardClassID, fchrVipCards, fchrOCTID) VALUES (@p0, N'赊销会员', @p0, @p1, @p0)", member, card);
            Execute("INSERT INTO VipCodeCollate (fchrVipCode, fchrVipConsumerID, fnarConsumerName, fchrVIPCardClassID, fbitUse) VALUES (@p1, @p0, N'赊销会员', @p0, 1)", member, card);
            // fchrOCTID links the customer: to the member id by default, so the member found by
            // her card brings C001 along, or to the card value when picked, where no member is
            // found.
            Execute("INSERT INTO OweCustomer (fchrOweCustID, fchrOCTID, fchrOweCust, fchrOweCustName, fbitControl) VALUES (@p0, @p1, 'C001', N'东方贸易公司', 1)", member, picked ? card : member);
            SysPara.AddSysPara("IsOweSale", "1");
            // IsCreditManage turns on the credit check that the refusal tests depend on.
            SysPara.AddSysPara("IsCreditManage", "1");
            try
            {
                OpenScreen();
                using (Dialogs dialogs = new Dialogs())
                {
                    if (!picked)
                    {
                        FindMember(card);
                    }
                    // Registered before Ctrl+M so it answers the modal select dialog as it opens,
                    // filtering by C001 and taking the row with OK.
                    dialogs.On("frmSelect", delegate(Form form)
                    {
                        TextBox filter = Dialogs.Field<TextBox>(form, "txtFilter");
                        filter.Text = "C001";
                        Dialogs.Key(filter, Keys.Enter);
                        Dialogs.Field<Button>(form, "btnOK").PerformClick();
                    });
                    Scan(barcode);
                    PressKey(Keys.Control | Keys.M);
                    // Both paths must leave C001 on the bill's model before payment starts.
                    Assert.Equal("C001", screen.ModelRetailVouch.oweCustomer.OCTCode);
                    // Confirm is pressed first; if the pay form is still visible afterwards,
                    // Cancel closes it so no modal form stays open.
                    dialogs.On("FormPay", delegate(Form form)
                    {
                        Dialogs.Field<UButton>(form, "btnConfirm").PerformClick();
                        if (form.Visible)
                        {
                            Dialogs.Field<UButton>(form, "btnCancel").PerformClick();
                        }
                    });
                    PressKey(Keys.F2);
                    // Pumps pending window messages so late message boxes are captured before the
                    // messages are joined.
                    Dialogs.Pump(300);
                    return string.Join(" | ", dialogs.Messages.ToArray());
                }
            }
            finally
            {
                // Settings go back to 0 and rows are deleted in reverse order of insertion:
                // customer, code and consumer before class and type.
                SysPara.AddSysPara("IsOweSale", "0");
                SysPara.AddSysPara("IsCreditManage", "0");
                Execute("DELETE FROM OweCustomer WHERE fchrOweCustID = @p0", member);
                Execute("DELETE FROM VipCodeCollate WHERE fchrVipConsumerID = @p0", member);
                Execute("DELETE FROM VipConsumer WHERE fchrVipConsumerID = @p0", member);
                Execute("DELETE FROM VIPCardClass WHERE fchrVIPCardClassID = @p0", member);
                Execute("DELETE FROM VIPCardType WHERE fchrVipCardTypeID = @p0", member);
                if (!organizationKnown)
                {
                    Run(BackOffice, "DELETE FROM Organization WHERE fchrAccountID = @p0", SysPara.GetString("AccountId"));
                }
                if (!storeKnown)
                {
                    Run(BackOffice, "DELETE FROM StoreDefine WHERE fchrStoreDefineID = @p0", SysPara.GetString("StoreId"));
                }
            }
        }
    }
}
