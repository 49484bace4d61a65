using System;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using Xunit;

namespace UFIDA.Retail.GatheringReceipt.Tests
{
    /// <summary>
    /// 收款 of a picked-up online order's saved sale: its payment uploads the order through the head office
    /// (O2OU8) to the back system's stand-in (stubs/U8Erp), where the order is taken with the sale and the money.
    /// </summary>
    public class OnlineOrderPaymentTests : IDisposable
    {
        private const string Erp = "Data Source=127.0.0.1,1433;Initial Catalog=U8Erp;User ID=sa;Password=RetailPos1";
        private readonly int order = new Random().Next(100000, 999999);
        private readonly string item = Guid.NewGuid().ToString(), sale = Guid.NewGuid().ToString();
        private readonly string exchange = Guid.NewGuid().ToString(), warehouse = Guid.NewGuid().ToString();

        public OnlineOrderPaymentTests()
        {
            Store.Open();
            Store.HeadOffice("INSERT INTO DataConsumer (id, regkey, fchrStoreDefineID) VALUES (@p0, 'k', @p1)", exchange, Store.StoreId);
            Store.HeadOffice("INSERT INTO Warehouse (fchrWarehouseID, fchrAccountID, fchrWhCode) VALUES (@p0, @p1, @p2)", warehouse, Store.AccountId, "W" + order);
            Store.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName) VALUES (@p0, @p1, N'矿泉水')", item, "I" + order);
            Store.Execute("INSERT INTO RetailVouch (fchrRetailVouchID, fchrCode, fdtmDate, ftinPayment, fbitNegative, ftinState, fintOID, fbitECOrder, fchrECOrderID, fchrECOrderCode) VALUES (@p0, @p1, @p2, 0, 0, 1, 0, 1, @p3, @p4)",
                sale, "LS" + order, DateTime.Today, order.ToString(), "DS" + order);
            Store.Execute("INSERT INTO RetailVouchDetail (fchrRetailVouchDetailID, fchrRetailVouchID, fchrItemID, flotQuantity, flotPrice, flotMoney, ftinOrder, fchrECOrderDetailID) VALUES (@p0, @p1, @p2, 2, 3.5, 7, 1, @p3)",
                Guid.NewGuid().ToString(), sale, item, (order * 10).ToString());
            Run("INSERT INTO EbTrade (AutoID, cCode, tid, cPayMode, cWhCode) VALUES (@p0, @p1, @p2, '1', @p3)", order, "DS" + order, "TB" + order, "W" + order);
            SysPara.AddSysPara("ExchangeID", exchange);
            SysPara.AddSysPara("WarehouseId", warehouse);
            SysPara.AddSysPara("BackSystem", "U8SCM");
        }

        public void Dispose()
        {
            Store.Execute("DELETE FROM GatheringVouchDetail WHERE fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM GatheringVouch WHERE fchrRetailVouchID = @p0)", sale);
            Store.Execute("DELETE FROM PaymentWrite WHERE fchrRetailVouchID = @p0", sale);
            Store.Execute("DELETE FROM GatheringVouch WHERE fchrRetailVouchID = @p0", sale);
            Store.Execute("DELETE FROM RetailVouchDetail WHERE fchrRetailVouchID = @p0", sale);
            Store.Execute("DELETE FROM RetailVouch WHERE fchrRetailVouchID = @p0", sale);
            Store.Execute("DELETE FROM Item WHERE fchrItemID = @p0", item);
            Store.HeadOffice("DELETE FROM DataConsumer WHERE id = @p0", exchange);
            Store.HeadOffice("DELETE FROM Warehouse WHERE fchrWarehouseID = @p0", warehouse);
            Run("DELETE FROM EbTrade WHERE AutoID = @p0", order);
        }

        [Fact]
        public void TheOrdersSalePaidInCashTakesTheOrderAtTheBackSystem()
        {
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("FormMessage", delegate(Form form) { form.DialogResult = DialogResult.OK; });
                FormPay pay = FormPayTests.OpenPayment("LS" + order, "7.00", dialogs);
                FormPayTests.PayBy(pay, "现金");
                Dialogs.Field<UButton>(pay, "btnConfirm").PerformClick();
                Dialogs.Pump(1000);
                pay.btnClose.PerformClick();
                Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
            }

            using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(Erp))
            using (System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand("SELECT cStatus + '|' + cOutID FROM EbTrade WHERE AutoID = " + order, conn))
            {
                conn.Open();
                Assert.Equal("Shipped|LS" + order, cmd.ExecuteScalar());
            }
        }

        private static void Run(string sql, params object[] args)
        {
            using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(Erp))
            using (System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand(sql, conn))
            {
                for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, args[i]);
                conn.Open();
                cmd.ExecuteNonQuery();
            }
        }
    }
}
