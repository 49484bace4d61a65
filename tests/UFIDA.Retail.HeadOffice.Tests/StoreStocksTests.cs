/*
 * Seeds three stores of one fresh account, each holding 7 of the same item, and links only the
 * first store to the second as its neighbour. It then asks the head office's StoreStocks handler
 * for the first store's neighbours' stocks. The expected answer is a single row, the neighbour's,
 * so the asking store and the unlinked third store must both be left out. Each test instance gets
 * new GUIDs and Dispose deletes by them, so runs do not see one another's rows.
 */
using System;
using System.Data;
using System.Linq;
using Xunit;

namespace UFIDA.Retail.HeadOffice.Tests
{
    /// <summary>Handler StoreStocks: the stocks of a store's neighbours, from what they uploaded.</summary>
    public class StoreStocksTests : IDisposable
    {
        /// <summary>
        /// A fresh account per instance lets Dispose remove all three stores with one delete by
        /// account.
        /// </summary>
        private readonly string account = Guid.NewGuid().ToString();
        private readonly string store = Guid.NewGuid().ToString();
        private readonly string neighbour = Guid.NewGuid().ToString();
        private readonly string farStore = Guid.NewGuid().ToString();
        private readonly string item = Guid.NewGuid().ToString();

        public StoreStocksTests()
        {
            foreach (string[] s in new[] { new[] { store, "S01" }, new[] { neighbour, "S02" }, new[] { farStore, "S03" } })
            {
                HeadOffice.Execute("INSERT INTO StoreDefine (fchrStoreDefineID, fchrAccountID, fchrStoreCode, fchrStoreName, fchrStoreType, fbitOnline, fbitUsed) VALUES (@id, @account, @code, @name, '02', 0, 1)",
                    "@id", s[0], "@account", account, "@code", s[1], "@name", "Store " + s[1]);
                HeadOffice.Execute("INSERT INTO StoreStocks (fchrStoreDefineID, fchrItemID, flotQuantity) VALUES (@store, @item, 7)", "@store", s[0], "@item", item);
            }
            // This is the only adjacency row, from store to neighbour, so farStore is stocked but
            // never adjacent.
            HeadOffice.Execute("INSERT INTO AdjacentStore (fchrStoreID, fchrAdjacentStoreID) VALUES (@store, @neighbour)", "@store", store, "@neighbour", neighbour);
            HeadOffice.Execute("INSERT INTO Item (fchrItemID, fchrAccountID, fchrItemCode, fchrItemName) VALUES (@id, @account, 'I01', 'Item 1')", "@id", item, "@account", account);
        }

        public void Dispose()
        {
            HeadOffice.Execute("DELETE FROM StoreStocks WHERE fchrItemID = @item", "@item", item);
            HeadOffice.Execute("DELETE FROM Item WHERE fchrItemID = @item", "@item", item);
            HeadOffice.Execute("DELETE FROM AdjacentStore WHERE fchrStoreID = @store", "@store", store);
            HeadOffice.Execute("DELETE FROM StoreDefine WHERE fchrAccountID = @account", "@account", account);
        }

        [Fact]
        public void OnlyTheNeighboursStocksAreAnswered()
        {
            string query = "<data><Filter>" + HeadOffice.Filter("fchrStoreID", store) + HeadOffice.Filter("fchrAccountID", account)
                + HeadOffice.Filter("fchrItemID", item) + HeadOffice.Filter("fintQuantityIsZero", 0) + "</Filter></data>";

            DataTable stocks = HeadOffice.Table(HeadOffice.Call("StoreStocks", query, false));

            // The array comparison fails on any extra row, such as the asking store or farStore,
            // which hold the same stock as the neighbour.
            Assert.Equal(new[] { neighbour }, stocks.Rows.Cast<DataRow>().Select(r => r["fchrStoreDefineID"].ToString()).ToArray());
            Assert.Equal(7m, Convert.ToDecimal(stocks.Rows[0]["flotQuantity"]));
        }
    }
}
