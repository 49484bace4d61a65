/*
 * Tests 自提 on the sale screen. It seeds the order tables with one order and one line for a new
 * item in a new warehouse, registers the store's exchange id and the warehouse in BackOffice, and
 * sets BackSystem, IsPickUpSelf, ExchangeID and WarehouseId. Alt+X opens the pick-up form, whose
 * handler queries and takes the order. The test then checks the sale's line and total, pays 10 and
 * reads the order's status and out id back, and finally deletes what it seeded and switches
 * IsPickUpSelf off.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.GatheringReceipt.Tests;
using Xunit;

namespace UFIDA.Retail.RetailReceipt.Tests
{
    public sealed partial class SaleScreenTests
    {
        /// <summary>
        /// Connection for the database holding EbTrade and EbTradeLine, which the test seeds and
        /// reads back through Run.
        /// </summary>
        private const string Erp = "Data Source=127.0.0.1,1433;Initial Catalog=U8Erp;User ID=sa;Password=RetailPos1";

        /// <summary>
        /// 自提 (Alt+X): the orders the back system stand-in holds for the store's warehouse are listed through the
        /// head office; the one taken fills the sale with its lines at the order's prices, and paid in the sale (开收款单)
        /// the order is taken at the back system with the sale.
        /// </summary>
        [Fact]
        public void APickUpOrderOfTheBackSystemFillsTheSaleAtItsPricesAndIsTakenWhenPaid()
        {
            // A six-digit number reused as the order AutoID, pickup code and suffix of the
            // barcode, item and warehouse codes; the line id is order × 10, so 123456 gives
            // 1234560.
            int order = new Random().Next(100000, 999999);
            // The local price 9.9 differs from the order price 3.5, so the sale total shows which
            // price was used.
            string item = AddItem("69390" + order, "I" + order, "自提商品", 9.9);
            AddStock(item, 10);
            string exchange = Guid.NewGuid().ToString(), warehouse = Guid.NewGuid().ToString();
            bool storeKnown = HeadOfficeOfTheSettings();
            Run(BackOffice, "INSERT INTO DataConsumer (id, regkey, fchrStoreDefineID) VALUES (@p0, 'k', @p1)", exchange, SysPara.GetString("StoreId"));
            Run(BackOffice, "INSERT INTO Warehouse (fchrWarehouseID, fchrAccountID, fchrWhCode) VALUES (@p0, @p1, @p2)", warehouse, SysPara.GetString("AccountId"), "W" + order);
            Run(BackOffice, "INSERT INTO Item (fchrItemID, fchrAccountID, fchrItemCode, fchrItemName) VALUES (@p0, @p1, @p2, N'自提商品')", item, SysPara.GetString("AccountId"), "I" + order);
            Run(Erp, "INSERT INTO EbTrade (AutoID, cCode, tid, cPayMode, cWhCode, cPickupCode) VALUES (@p0, @p1, @p2, '1', @p3, @p0)", order, "DS" + order, "TB" + order, "W" + order);
            // Quantity 2 at 3.5 makes 7, the total the sale must show.
            Run(Erp, "INSERT INTO EbTradeLine (AutoID, TradeID, cInvCode, iQuantity, iPrice, iMoney) VALUES (@p0, @p1, @p2, 2, 3.5, 7)", order * 10, order, "I" + order);
            SysPara.AddSysPara("BackSystem", "U8SCM");
            SysPara.AddSysPara("IsPickUpSelf", 1);
            SysPara.AddSysPara("ExchangeID", exchange);
            SysPara.AddSysPara("WarehouseId", warehouse);
            try
            {
                OpenScreen();
                using (Dialogs dialogs = new Dialogs())
                {
                    dialogs.On("FormPickUpSelf", delegate(Form form)
                    {
                        Dialogs.Field<UButton>(form, "btnQuery").PerformClick();
                        Dialogs.Field<UButton>(form, "btnOK").PerformClick();
                    });
                    PressKey(Keys.Alt | Keys.X);
                    Dialogs.Pump(500);
                }
                Assert.Equal(1, screen.ItemData.Count);
                // fchrECOrderDetailID carries the order line's AutoID as text.
                Assert.Equal(order * 10 + "", screen.ItemData.Rows[0]["fchrECOrderDetailID"]);
                Assert.Equal(7.0, Math.Round(screen.ItemData.FactSellMoneyTotal, 2));
                // Paying 10 against the total of 7 leaves 3.00, the string Pay returns.
                Assert.Equal("3.00", Pay(Keys.F2, "10"));
                // cStatus and cOutID are joined with |, so one query checks both Shipped and the
                // saved sale's code.
                Assert.Equal("Shipped|" + SaleOf(item)["fchrCode"], Run(Erp, "SELECT cStatus + '|' + cOutID FROM EbTrade WHERE AutoID = @p0", order));
            }
            finally
            {
                Run(Erp, "DELETE FROM EbTradeLine WHERE TradeID = @p0; DELETE FROM EbTrade WHERE AutoID = @p0", order);
                // InterconvertList rows keyed by the item code are removed as well.
                Run(BackOffice, "DELETE FROM Item WHERE fchrItemID = @p0; DELETE FROM Warehouse WHERE fchrWarehouseID = @p1; DELETE FROM DataConsumer WHERE id = @p2; DELETE FROM InterconvertList WHERE fchrCodeValue = @p3",
                    item, warehouse, exchange, "I" + order);
                if (!storeKnown) Run(BackOffice, "DELETE FROM StoreDefine WHERE fchrStoreDefineID = @p0", SysPara.GetString("StoreId"));
                SysPara.AddSysPara("IsPickUpSelf", 0);
            }
        }
    }
}
