/*
 * Exercises DepositOnlineOperator against the back office. The tests save a deposit voucher, list
 * a store's vouchers with and without an item filter, and read what a member has left after two
 * vouchers and one adjustment. Every voucher and adjustment gets its detail lines from Lines. The
 * listing calls are preceded by setting the StoreId system parameter to the store the vouchers
 * were saved under.
 */
using System;
using System.Data;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using Xunit;

namespace UFIDA.Retail.HeadOffice.Tests
{
    /// <summary>Handler Deposit through the store's DepositOnlineOperator: a member's deposit voucher is saved and its lines answered, the store's vouchers, adjustments and what members keep there listed.</summary>
    public class DepositTests : IDisposable
    {
        /// <summary>
        /// Save always uses depositID, while the third test gives its vouchers fresh IDs under
        /// store, so Dispose matches on either.
        /// </summary>
        private readonly string depositID = Guid.NewGuid().ToString();
        private readonly string store = Guid.NewGuid().ToString();

        /// <summary>The store's settings (HeadOffice's) are in place before the first call, whichever class runs first.</summary>
        public DepositTests()
        {
            // Without this, the parameters would be registered only when HeadOffice is first
            // touched, which can come after the operator call. In
            // ADepositVoucherIsSavedWithItsLines, for example, HeadOffice.Scalar runs only after
            // Save.
            System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(HeadOffice).TypeHandle);
        }

        public void Dispose()
        {
            // Details go first and are found through a subquery on their headers, because that
            // match is no longer possible once the headers are deleted.
            HeadOffice.Execute("DELETE FROM DepositVouchDetail WHERE fchrDepositID IN (SELECT fchrDepositID FROM DepositVouch WHERE fchrDepositID = @id OR fchrStoreDefineID = @store)", "@id", depositID, "@store", store);
            HeadOffice.Execute("DELETE FROM DepositVouch WHERE fchrDepositID = @id OR fchrStoreDefineID = @store", "@id", depositID, "@store", store);
            HeadOffice.Execute("DELETE FROM DepositAdjustDetail WHERE fchrDepositAdjustID IN (SELECT fchrDepositAdjustID FROM DepositAdjust WHERE fchrStoreDefineID = @store)", "@store", store);
            HeadOffice.Execute("DELETE FROM DepositAdjust WHERE fchrStoreDefineID = @store", "@store", store);
        }

        /// <summary>One line of a voucher or an adjustment: the member's quantity of the item goes from before to after.</summary>
        private static DataTable Lines(string itemID, double before, double after)
        {
            DataTable lines = new DataTable();
            // The columns are added without a type, so each holds strings; the double 6 is stored
            // as "6".
            foreach (string column in new[] { "fchrItemID", "fchrBatchCode", "fdtmProduceDate", "fchrSelectedUnitID", "fchrSelectedUnitName", "flotQuantity", "fchrDepositUnitID",
                "fchrDepositUnitName", "flotDepositQuantity", "fchrMemo", "flotBeforeQuantity", "flotAfterQuantity", "flotPrice" })
            {
                lines.Columns.Add(column);
            }
            // Adds ten more columns, fchrFree1 to fchrFree10, which stay empty.
            for (int i = 1; i <= 10; i++) lines.Columns.Add("fchrFree" + i);
            DataRow line = lines.NewRow();
            line["fchrItemID"] = itemID;
            line["fchrSelectedUnitName"] = "bottle";
            // Both quantities are the size of the change whatever its direction: 0 to 6 gives 6,
            // and 6 to 4 gives 2.
            line["flotQuantity"] = Math.Abs(after - before);
            line["flotDepositQuantity"] = Math.Abs(after - before);
            line["flotBeforeQuantity"] = before;
            line["flotAfterQuantity"] = after;
            line["flotPrice"] = "12.5";
            lines.Rows.Add(line);
            return lines;
        }

        /// <summary>
        /// Save fills the caller's object with the test's depositID, fresh account, store and
        /// member IDs, and one line taking a new item from 0 to 6. It then returns the operator's
        /// data set. The object keeps these values, and the listing test reads StoreDefineID back
        /// from it.
        /// </summary>
        private DataSet Save(DepositInfo deposit, ref string error)
        {
            deposit.DepositID = depositID;
            deposit.AccountID = Guid.NewGuid().ToString();
            deposit.StoreDefineID = Guid.NewGuid().ToString();
            deposit.Date = "2024-05-01";
            deposit.Code = "D0001";
            deposit.Maker = "cashier";
            deposit.VouchType = "0";
            deposit.VipConsumerID = Guid.NewGuid().ToString();
            deposit.DetailData = Lines(Guid.NewGuid().ToString(), 0, 6);
            return DepositOnlineOperator.SaveDepositVouch(deposit, ref error);
        }

        [Fact]
        public void ADepositVoucherIsSavedWithItsLines()
        {
            string error = "";
            DataSet saved = Save(new DepositInfo(), ref error);

            Assert.Equal("", error);
            // 6 is the deposit quantity Lines derived from the line going from 0 to 6.
            Assert.Equal(6m, Convert.ToDecimal(saved.Tables[0].Rows[0]["flotDepositQuantity"]));
            Assert.Equal("D0001", HeadOffice.Scalar("SELECT fchrCode FROM DepositVouch WHERE fchrDepositID = @id", "@id", depositID));
        }

        [Fact]
        public void TheStoresDepositVouchersAreListedByItem()
        {
            string error = "";
            DepositInfo deposit = new DepositInfo();
            Save(deposit, ref error);
            // StoreId is set to the store the voucher was saved under, since the filter below
            // names no store.
            SysPara.AddSysPara("StoreId", deposit.StoreDefineID);
            QueryVouchListFilter filter = new QueryVouchListFilter();
            filter.OperatorType = DepositOnlineOperatorType.QueryVouchLixt;
            filter.VouchType = "0";
            filter.PageSize = 20;
            filter.PageIndex = 1;

            DataSet list = DepositOnlineOperator.GetVouchList(filter, ref error);
            Assert.Equal("", error);
            Assert.Equal("D0001", Assert.Single(list.Tables[0].Select())["fchrCode"]);

            // A fresh GUID as ItemIDs matches no line, so the same filter must now return no rows.
            filter.ItemIDs = Guid.NewGuid().ToString();
            Assert.Empty(DepositOnlineOperator.GetVouchList(filter, ref error).Tables[0].Rows);
        }

        /// <summary>
        /// A member leaves 6 of an item at the store, takes 2 back and gets 1 more by an adjustment: the
        /// store's deposits (fintType 3) show the 5 left, and its adjustments (fintType 6) list by type.
        /// </summary>
        [Fact]
        public void AMembersDepositsAtTheStoreAreWhatItsVouchersAndAdjustmentsLeft()
        {
            string error = "";
            string member = Guid.NewGuid().ToString(), item = Guid.NewGuid().ToString();
            SysPara.AddSysPara("StoreId", store);
            string[] vouchers = { "0", "1" };
            // quantities[i] holds the before and after of voucher i, so Lines gives quantities 6
            // and 2 for the two vouchers.
            double[][] quantities = { new double[] { 0, 6 }, new double[] { 6, 4 } };
            for (int i = 0; i < 2; i++)
            {
                // Each voucher has its own ID and code, D0 or D1, so Dispose removes them through
                // their store rather than depositID.
                DepositInfo deposit = new DepositInfo { DepositID = Guid.NewGuid().ToString(), StoreDefineID = store, Date = "2024-05-01", Code = "D" + i,
                    VouchType = vouchers[i], VipConsumerID = member, DetailData = Lines(item, quantities[i][0], quantities[i][1]) };
                Assert.NotNull(DepositOnlineOperator.SaveDepositVouch(deposit, ref error));
            }
            DepositAdjustInfo adjust = new DepositAdjustInfo { DepositAdjustID = Guid.NewGuid().ToString(), StoreDefineID = store, Date = "2024-05-02", Code = "A1",
                VouchType = "0", VipConsumerID = member, DetailData = Lines(item, 4, 5) };
            Assert.NotNull(DepositOnlineOperator.SaveDepositAdjustVouch(adjust, ref error));

            // The filter names only the member and the paging; the store comes from the StoreId
            // set above.
            QueryItemsFilter stocks = new QueryItemsFilter { OperatorType = DepositOnlineOperatorType.QueryDepositItems, VipConsumerID = member, PageSize = 20, PageIndex = 1 };
            DataSet left = DepositOnlineOperator.GetItemInfo(stocks, ref error);
            Assert.Equal("", error);
            // Assert.Single requires the two vouchers and the adjustment to fold into one row for
            // the item.
            DataRow row = Assert.Single(left.Tables[0].Select());
            Assert.Equal(item, row["fchrItemID"]);
            Assert.Equal(5m, Convert.ToDecimal(row["flotQuantity"]));

            // A1 is the store's only adjustment and has VouchType "0", so type "0" must list
            // exactly it and type "1" nothing.
            QueryVouchListFilter adjusts = new QueryVouchListFilter { OperatorType = DepositOnlineOperatorType.QueryAdjustVouchLixt, VouchType = "0", PageSize = 20, PageIndex = 1 };
            Assert.Equal("A1", Assert.Single(DepositOnlineOperator.GetVouchList(adjusts, ref error).Tables[0].Select())["fchrCode"]);
            adjusts.VouchType = "1";
            Assert.Empty(DepositOnlineOperator.GetVouchList(adjusts, ref error).Tables[0].Rows);
        }
    }
}
