/*
 * Seeds a store, a pick-up voucher number that starts yesterday with no end date, and one group
 * linked to that voucher into the back-office database, then drives ChangeNoOnlineOperator against
 * them. Dispose removes the rows after each test. The test queries the voucher's groups, uses the
 * voucher once, then checks that a second use and a later query are both refused.
 */
using System;
using System.Data;
using UFIDA.Retail.Business.Common;
using Xunit;

namespace UFIDA.Retail.HeadOffice.Tests
{
    /// <summary>Handler ChangeNo through the store's ChangeNoOnlineOperator: a pick-up voucher is looked up, then used once.</summary>
    public class ChangeNoTests : IDisposable
    {
        private readonly string account = Guid.NewGuid().ToString();
        private readonly string store = Guid.NewGuid().ToString();
        private readonly string changeNoID = Guid.NewGuid().ToString();
        private readonly string group = Guid.NewGuid().ToString();
        /// <summary>
        /// "C" plus the first 10 hex digits of a GUID gives an 11-character number, so each test
        /// instance looks up its own voucher.
        /// </summary>
        private readonly string number = "C" + Guid.NewGuid().ToString("N").Substring(0, 10);

        public ChangeNoTests()
        {
            HeadOffice.Execute("INSERT INTO StoreDefine (fchrStoreDefineID, fchrAccountID, fchrStoreCode, fchrStoreName, fbitUsed) VALUES (@id, @account, 'S01', 'Store', 1)", "@id", store, "@account", account);
            // fintState starts at 0, and the test later expects it to be 1 after one use. A start
            // date of yesterday with a NULL end puts DateTime.Now inside the voucher's dates.
            HeadOffice.Execute("INSERT INTO ChangeNo (fchrChangeNoID, fchrAccountID, fchrChangeNo, fdtmStartDate, fdtmEndDate, fintState, fbitStop) VALUES (@id, @account, @no, @start, NULL, 0, 0)",
                "@id", changeNoID, "@account", account, "@no", number, "@start", DateTime.Today.AddDays(-1));
            HeadOffice.Execute("INSERT INTO ChangeGroup (fchrGroupID, fchrGroupCode, fchrGroupName) VALUES (@id, 'G1', 'Moon cakes')", "@id", group);
            HeadOffice.Execute("INSERT INTO ChangeNoGroup (fchrChangeNoID, fchrGroupID) VALUES (@no, @group)", "@no", changeNoID, "@group", group);
        }

        public void Dispose()
        {
            // Rows are removed in the reverse of their insert order: the link first, then the
            // group, the voucher and the store.
            HeadOffice.Execute("DELETE FROM ChangeNoGroup WHERE fchrChangeNoID = @id", "@id", changeNoID);
            HeadOffice.Execute("DELETE FROM ChangeGroup WHERE fchrGroupID = @id", "@id", group);
            HeadOffice.Execute("DELETE FROM ChangeNo WHERE fchrChangeNoID = @id", "@id", changeNoID);
            HeadOffice.Execute("DELETE FROM StoreDefine WHERE fchrStoreDefineID = @id", "@id", store);
        }

        [Fact]
        public void AVoucherIsFoundThenUsedOnce()
        {
            string error = "";
            DataSet groups = ChangeNoOnlineOperator.OnlineQueryGroup(store, DateTime.Now, number, ref error);
            Assert.Equal("", error);
            Assert.Equal("Moon cakes", groups.Tables[0].Rows[0]["fchrGroupName"].ToString());

            // error is passed as the assertion message, so a refusal shows the handler's text.
            Assert.True(ChangeNoOnlineOperator.OnlineSetChangeNo(ChangeNoOperationType.Used, DateTime.Now, store, "V1", "R0001", group, number, ref error), error);
            Assert.Equal(1, Convert.ToInt32(HeadOffice.Scalar("SELECT fintState FROM ChangeNo WHERE fchrChangeNoID = @id", "@id", changeNoID)));

            // The second use sends another voucher code and receipt but the same number, and must
            // fail.
            Assert.False(ChangeNoOnlineOperator.OnlineSetChangeNo(ChangeNoOperationType.Used, DateTime.Now, store, "V2", "R0002", group, number, ref error));
            Assert.Contains("已使用", error);
            // error is cleared so the next assertion sees only what the query writes.
            error = "";
            ChangeNoOnlineOperator.OnlineQueryGroup(store, DateTime.Now, number, ref error);
            Assert.Equal("该提货券已回收！", error);
        }
    }
}
