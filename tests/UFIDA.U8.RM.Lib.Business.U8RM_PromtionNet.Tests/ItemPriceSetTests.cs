/*
 * Tests ItemPriceSet.ItemPriceapply on the back-office database, using two price lists under a
 * fresh account where only the first already prices the item, at 8. The test asks for a price of
 * 12.5 on both lists. It then checks that the second list gains a row at that price, the first
 * keeps 8, and the first list's name appears in both the error text and the result.
 */
using System;
using System.Data.SqlClient;
using Xunit;

namespace UFIDA.U8.RM.Lib.Business.U8RM_PromtionNet.Tests
{
    /// <summary>An item's price applied to price lists: the lists without it get it, those that have it are named.</summary>
    public class ItemPriceSetTests : IDisposable
    {
        const string BackOffice = "Data Source=127.0.0.1,1433;Initial Catalog=RetailBackOffice;User ID=sa;Password=RetailPos1";

        readonly string account = Guid.NewGuid().ToString();
        readonly string item = Guid.NewGuid().ToString();
        readonly Guid priced = Guid.NewGuid(), unpriced = Guid.NewGuid();

        public ItemPriceSetTests()
        {
            // Both lists share the account key, so Dispose can remove them with one statement by
            // account.
            Execute("INSERT INTO RetailPrice (fchrQuoteID, fchrAccountID, fchrQuoteName) VALUES (@a, @account, 'Spring'), (@b, @account, 'Summer')", "@a", priced, "@b", unpriced, "@account", account);
            Execute("INSERT INTO RetailPriceDetail (fchrdetailID, fchrQuoteID, fchrItemID, fchrAccountID, flotRetailPrice) VALUES (NEWID(), @a, @item, @account, 8)", "@a", priced, "@item", item, "@account", account);
        }

        public void Dispose()
        {
            Execute("DELETE FROM RetailPriceDetail WHERE fchrItemID = @item", "@item", item);
            Execute("DELETE FROM RetailPrice WHERE fchrAccountID = @account", "@account", account);
        }

        static object Execute(string sql, params object[] nameValues)
        {
            using (SqlConnection conn = new SqlConnection(BackOffice))
            using (SqlCommand cmd = new SqlCommand(sql, conn))
            {
                for (int i = 0; i < nameValues.Length; i += 2) cmd.Parameters.AddWithValue((string)nameValues[i], nameValues[i + 1]);
                conn.Open();
                return cmd.ExecuteScalar();
            }
        }

        [Fact]
        public void ThePriceIsAddedToTheListsWithoutTheItem()
        {
            string error = "";
            // Both list IDs go into one attribute, joined by a comma, priced first and then
            // unpriced.
            string result = new ItemPriceSet().ItemPriceapply("<u OrgID='" + account + "' uid='admin' name='admin'/>",
                "<Item fchrItemID='" + item + "' fchrPrice='12.5' fchrQuoteID='" + priced + "," + unpriced + "'/>", ref error);

            Assert.Contains("[Spring]", error);
            Assert.DoesNotContain("Summer", error);
            Assert.Contains("Spring", result);
            Assert.Equal(12.5m, Convert.ToDecimal(Execute("SELECT flotRetailPrice FROM RetailPriceDetail WHERE fchrQuoteID = @b AND fchrItemID = @item", "@b", unpriced, "@item", item)));
            // The list that already had the item keeps its price of 8; it is named in the error
            // instead of being overwritten.
            Assert.Equal(8m, Convert.ToDecimal(Execute("SELECT flotRetailPrice FROM RetailPriceDetail WHERE fchrQuoteID = @a AND fchrItemID = @item", "@a", priced, "@item", item)));
        }
    }
}
