/*
 * Seeds a store, a data consumer, a warehouse and an item in the back office, and the same item in
 * the store database. It also seeds one trade with one line and one refund in the Erp database,
 * all keyed by a random six-digit order number, and sets the system parameters the O2O helper
 * reads. The first test downloads the order, uploads a matching paid sale, and checks that the
 * trade is shipped, no longer listed and refused a second time. The second test marks the trade
 * shipped directly, then finds and uploads its refund. Dispose deletes by account, consumer ID,
 * item ID and order.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using Xunit;

namespace UFIDA.Retail.HeadOffice.Tests
{
    /// <summary>
    /// Handler O2OU8 with the back system's stand-in (stubs/U8Erp): the store's online orders as 自提 lists them
    /// (O2OOnlineHelper.DownLoadECOrders), the paid order's upload (UploadECOrders, as the payment sends it) and
    /// 网单退货's refunds. The order is this test's own, placed at the stand-in for a warehouse of its own.
    /// </summary>
    public class OnlineOrderTests : IDisposable
    {
        /// <summary>
        /// Erp holds the trade and refund whose status the tests read back. Store provides the sale
        /// tables' shapes and is also passed as SysConn.
        /// </summary>
        private const string Erp = "Data Source=127.0.0.1,1433;Initial Catalog=U8Erp;User ID=sa;Password=RetailPos1";
        private const string Store = "Data Source=127.0.0.1,1433;Initial Catalog=RetailStore;User ID=sa;Password=RetailPos1";
        private readonly string account = Guid.NewGuid().ToString(), store = Guid.NewGuid().ToString(), exchange = Guid.NewGuid().ToString();
        private readonly string warehouse = Guid.NewGuid().ToString(), item = Guid.NewGuid().ToString();
        /// <summary>
        /// The number keys every code; for example, 123456 gives store S123456, warehouse W123456,
        /// item I123456, trade DS123456 and TB123456, and refund TK123456.
        /// </summary>
        private readonly int order = new Random().Next(100000, 999999);

        public OnlineOrderTests()
        {
            HeadOffice.Execute("INSERT INTO StoreDefine (fchrStoreDefineID, fchrAccountID, fchrStoreCode, fchrStoreName, fbitUsed) VALUES (@id, @account, 'S" + order + "', 'Store', 1)", "@id", store, "@account", account);
            HeadOffice.Execute("INSERT INTO DataConsumer (id, regkey, fchrStoreDefineID) VALUES (@id, 'k', @store)", "@id", exchange, "@store", store);
            HeadOffice.Execute("INSERT INTO Warehouse (fchrWarehouseID, fchrAccountID, fchrWhCode) VALUES (@id, @account, 'W" + order + "')", "@id", warehouse, "@account", account);
            HeadOffice.Execute("INSERT INTO Item (fchrItemID, fchrAccountID, fchrItemCode, fchrItemName) VALUES (@id, @account, 'I" + order + "', 'Water')", "@id", item, "@account", account);
            Run(Store, "INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName) VALUES (@p0, @p1, 'Water')", item, "I" + order);
            // The trade's AutoID is the order number itself, which is why downloads are filtered
            // with fchrECOrderID equal to it.
            Run(Erp, "INSERT INTO EbTrade (AutoID, cCode, tid, cReceiverMobile, cPickupCode, cPayMode, cWhCode) VALUES (@p0, @p1, @p2, '13900000009', @p3, '1', @p4)", order, "DS" + order, "TB" + order, "P" + order, "W" + order);
            // The line's AutoID is order * 10 (123456 gives 1234560). Quantity 2 at 3.5 makes the
            // 7 that the download must show as flotGatheringMoney.
            Run(Erp, "INSERT INTO EbTradeLine (AutoID, TradeID, cInvCode, cInvName, iQuantity, iPrice, iMoney) VALUES (@p0, @p1, @p2, 'Water', 2, 3.5, 7)", order * 10, order, "I" + order);
            Run(Erp, "INSERT INTO EbRefund (cCode, TradeID, cSid) VALUES (@p0, @p1, @p2)", "TK" + order, order, "YD" + order);
            // These parameters point the helper at this test's account, exchange, store, warehouse
            // and store code. SysConn is the store database.
            foreach (string[] p in new[] { new[] { "AccountId", account }, new[] { "ExchangeID", exchange }, new[] { "StoreId", store }, new[] { "WarehouseId", warehouse },
                new[] { "StoreCode", "S" + order }, new[] { "StoreType", "直营店" }, new[] { "BackSystem", "U8SCM" }, new[] { "SysConn", Store } })
            {
                SysPara.AddSysPara(p[0], p[1]);
            }
        }

        public void Dispose()
        {
            // Each entry is a table plus the start of its WHERE, completed with " = @account", as
            // in "DELETE FROM Item WHERE fchrAccountID = @account". InterconvertList is cleared
            // too, although the constructor inserts nothing there.
            foreach (string table in new[] { "StoreDefine WHERE fchrAccountID", "Warehouse WHERE fchrAccountID", "Item WHERE fchrAccountID", "InterconvertList WHERE fchrAccountID" })
            {
                HeadOffice.Execute("DELETE FROM " + table + " = @account", "@account", account);
            }
            HeadOffice.Execute("DELETE FROM DataConsumer WHERE id = @id", "@id", exchange);
            Run(Store, "DELETE FROM Item WHERE fchrItemID = @p0", item);
            // One batch shares @p0 and removes the line and the refund before the trade they
            // belong to.
            Run(Erp, "DELETE FROM EbTradeLine WHERE TradeID = @p0; DELETE FROM EbRefund WHERE TradeID = @p0; DELETE FROM EbTrade WHERE AutoID = @p0", order);
        }

        [Fact]
        public void AnOrderIsListedForPickupAndTakenByItsPaidSale()
        {
            DataSet orders = Download(O2OOrderOperEnum.Download);
            // Single() fails if the order is missing or listed more than once.
            DataRow head = orders.Tables["RetailVouch"].Select("fchrECOrderID='" + order + "'").Single();
            Assert.Equal("TB" + order, head["fchrECTradeCode"]);
            Assert.Equal(7d, Convert.ToDouble(head["flotGatheringMoney"]));
            // The Erp line carries only the code I+order, so the expected value is the back-office
            // item ID that has that code.
            Assert.Equal(item, orders.Tables["RetailVouchDetail"].Select("fchrECOrderID='" + order + "'").Single()["存货id"]);

            string message = null;
            // A sale with fbitNegative 0, code LS+order and money 7 matches the trade's total.
            Assert.True(O2OOnlineHelper.UploadECOrders(Sale(head, 0, "LS" + order, 7), ref message), message);

            DataRow taken = Query(Erp, "SELECT cStatus, cOutID, iPaid FROM EbTrade WHERE AutoID = @p0", order).Rows[0];
            // The trade must now be Shipped, carry the sale's code as cOutID, and show 7 paid,
            // compared as a decimal.
            Assert.Equal(new object[] { "Shipped", "LS" + order, 7m }, new[] { taken["cStatus"], taken["cOutID"], taken["iPaid"] });
            DataSet left = Download(O2OOrderOperEnum.Download);
            Assert.Empty(left.Tables["RetailVouch"].Select("fchrECOrderID='" + order + "'"));
            Assert.Empty(left.Tables["RetailVouchDetail"].Select("fchrECOrderID='" + order + "'"));
            // The same sale uploaded again must return false.
            Assert.False(O2OOnlineHelper.UploadECOrders(Sale(head, 0, "LS" + order, 7), ref message));
        }

        [Fact]
        public void ATakenOrdersRefundIsListedForReturnAndReturned()
        {
            // Before shipping, SelectMany searches every table of the return download, and none
            // may list the order.
            Assert.Empty(Download(O2OOrderOperEnum.DownloadBack).Tables.Cast<DataTable>().SelectMany(t => t.Select("fchrECOrderID='" + order + "'")));
            Run(Erp, "UPDATE EbTrade SET cStatus = 'Shipped' WHERE AutoID = @p0", order);

            DataRow refund = Download(O2OOrderOperEnum.DownloadBack).Tables["RetailVouch"].Select("fchrECOrderID='" + order + "'").Single();
            Assert.Equal("TK" + order, refund["fchrCoECOrderCode"]);

            string message = null;
            // The return uses fbitNegative 1, code TH+order and money -7, so Sale sets the
            // quantity to -2.
            Assert.True(O2OOnlineHelper.UploadECOrders(Sale(refund, 1, "TH" + order, -7), ref message), message);
            DataRow returned = Query(Erp, "SELECT cStatus, cOutID FROM EbRefund WHERE TradeID = @p0", order).Rows[0];
            Assert.Equal(new object[] { "Returned", "TH" + order }, new[] { returned["cStatus"], returned["cOutID"] });
        }

        private static DataSet Download(O2OOrderOperEnum kind)
        {
            // Asks for the last seven days up to today, with both dates as yyyy-MM-dd.
            O2OOrderQueryParams query = new O2OOrderQueryParams { queryEnum = kind, startDate = DateTime.Today.AddDays(-7).ToString("yyyy-MM-dd"), endDate = DateTime.Today.ToString("yyyy-MM-dd") };
            string message = null;
            DataSet orders = O2OOnlineHelper.DownLoadECOrders(query, ref message);
            // The test fails on a null data set or on any message, and the message is shown.
            Assert.True(orders != null && message == null, message);
            return orders;
        }

        /// <summary>The store's sale of the order (or its return) with its cash payment, in the store's own tables as the payment reads them back.</summary>
        private DataSet Sale(DataRow order, int negative, string code, double money)
        {
            // Each table is filled from the store database with WHERE 1 = 0, so it comes back
            // empty with the store's own columns and types.
            DataSet sale = new DataSet();
            foreach (string table in new[] { "RetailVouch", "RetailVouchDetail", "RetailSerialNo", "GatheringVouch", "GatheringVouchDetail" })
            {
                DataTable empty = Query(Store, "SELECT * FROM " + table + " WHERE 1 = 0");
                empty.TableName = table;
                sale.Tables.Add(empty);
            }
            DataRow head = sale.Tables["RetailVouch"].NewRow();
            sale.Tables["RetailVouch"].Rows.Add(head);
            head["fchrRetailVouchID"] = Guid.NewGuid().ToString();
            head["fchrCode"] = code;
            head["fbitNegative"] = negative;
            head["fintOID"] = 0;
            // The four EC columns copied from the downloaded row tie the sale to its order or
            // refund.
            foreach (string column in new[] { "fchrECOrderID", "fchrECOrderCode", "fchrECTradeCode", "fchrCoECOrderCode" }) head[column] = order[column];
            DataRow line = sale.Tables["RetailVouchDetail"].NewRow();
            line["fchrRetailVouchDetailID"] = Guid.NewGuid().ToString();
            line["fchrItemID"] = item;
            // Math.Sign keeps the quantity's sign with the money: 7 gives 2, and -7 gives -2.
            line["flotQuantity"] = Math.Sign(money) * 2;
            line["flotMoney"] = money;
            sale.Tables["RetailVouchDetail"].Rows.Add(line);
            DataRow gathering = sale.Tables["GatheringVouch"].NewRow();
            gathering["fchrGatheringVouchID"] = Guid.NewGuid().ToString();
            gathering["fchrCode"] = "SK" + code;
            sale.Tables["GatheringVouch"].Rows.Add(gathering);
            DataRow cash = sale.Tables["GatheringVouchDetail"].NewRow();
            // The cash line points at its gathering header through the same ID.
            cash["fchrGatheringVouchID"] = gathering["fchrGatheringVouchID"];
            cash["fchrSettleID"] = "00000000-0000-0000-0001-000000000001";
            cash["flotMoney"] = money;
            sale.Tables["GatheringVouchDetail"].Rows.Add(cash);
            return sale;
        }

        /// <summary>
        /// The connection is never opened here; SqlDataAdapter.Fill opens and closes it itself.
        /// </summary>
        private static DataTable Query(string connection, string sql, params object[] args)
        {
            using (SqlConnection conn = new SqlConnection(connection))
            using (SqlDataAdapter adapter = new SqlDataAdapter(Command(conn, sql, args)))
            {
                DataTable table = new DataTable();
                adapter.Fill(table);
                return table;
            }
        }

        private static void Run(string connection, string sql, params object[] args)
        {
            using (SqlConnection conn = new SqlConnection(connection))
            {
                conn.Open();
                Command(conn, sql, args).ExecuteNonQuery();
            }
        }

        private static SqlCommand Command(SqlConnection conn, string sql, object[] args)
        {
            SqlCommand cmd = new SqlCommand(sql, conn);
            for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, args[i]);
            return cmd;
        }
    }
}
