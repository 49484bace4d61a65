/*
 * Exercises VIPPointRule.PointDispose against a sale written straight into the store database.
 * Each instance builds its own rule, card class, member, store, two items, sale, two settle styles
 * and gathering voucher under fresh GUIDs, so tests never share rows. Dispose deletes child rows
 * before the rows they point at. A test adds payment lines with Pay, then calls PointsOfTheSale,
 * which runs the calculation in a committed transaction and returns the object whose properties
 * the assertions read.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Tests;
using UFIDA.Retail.Utility;
using UFIDA.Retail.VipDoWith;
using Xunit;

namespace UFIDA.Retail.VipDoWith.Tests
{
    /// <summary>
    /// A member sale of 105.50 (drinks 58.00, snacks 47.50) under a card class whose point rule
    /// gives 1 point for every 10.00, and 2 for every 10.00 of drinks.
    /// </summary>
    public class VIPPointRuleTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so these keys are new per test and Dispose
        /// removes only that test's rows.
        /// </summary>
        private readonly string rule = Guid.NewGuid().ToString();
        private readonly string cardClass = Guid.NewGuid().ToString();
        private readonly string member = Guid.NewGuid().ToString();
        private readonly string store = Guid.NewGuid().ToString();
        private readonly string sale = Guid.NewGuid().ToString();
        private readonly string gathering = Guid.NewGuid().ToString();
        private readonly string cash = Guid.NewGuid().ToString();
        private readonly string voucher = Guid.NewGuid().ToString();
        private readonly string[] items = { Guid.NewGuid().ToString(), Guid.NewGuid().ToString() };

        public VIPPointRuleTests()
        {
            StoreDatabase.Prepare();
            // The header rule gives 1 point per 10.00 of the money that no detail rule takes.
            StoreDatabase.Execute("INSERT INTO VIPCardAddPointRule (fchrAddPointRuleID, fchrAddPointRuleCode, flotMoney, flotPoint, fintObject, fintCalcMode) VALUES (@p0, 'T9', 10, 1, 0, 0)", rule);
            // The detail rule keeps its filter as SQL text on the item type, so only the T9DRINK
            // item earns 2 points per 10.00; the doubled quotes become single quotes inside the
            // string.
            StoreDatabase.Execute("INSERT INTO VIPCardAddPointRuleDetail (fchrAddPointRuleDetailID, fchrAddPointRuleID, fintOrder, fchrRuleSQL, flotMoney, flotPoint) VALUES (@p0, @p1, 1, 'fchrItemTypeID=''T9DRINK''', 10, 2)", Guid.NewGuid().ToString(), rule);
            StoreDatabase.Execute("INSERT INTO VIPCardClass (fchrVIPCardClassID, fchrVIPCardClassCode, fchrVIPCardClassName, fchrAddPointRuleID) VALUES (@p0, 'T9', N'金卡', @p1)", cardClass, rule);
            StoreDatabase.Execute("INSERT INTO VipConsumer (fchrVipConsumerID, fnarConsumerName, fchrVIPCardClassID, fintBirthdayMonth, fintBirthdayDay) VALUES (@p0, N'张三', @p1, 1, 1)", member, cardClass);
            StoreDatabase.Execute("INSERT INTO StoreDefine (fchrStoreDefineID, fchrStoreName) VALUES (@p0, N'一号店')", store);
            StoreDatabase.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName, fchrItemTypeID) VALUES (@p0, 'T9D1', N'橙汁', 'T9DRINK')", items[0]);
            StoreDatabase.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName, fchrItemTypeID) VALUES (@p0, 'T9S1', N'薯片', 'T9SNACK')", items[1]);
            // A positive sale (fbitNegative 0) of 105.50, which is 58 + 47.5 from the two lines
            // below, tied to the member and to the card class whose rule is read.
            StoreDatabase.Execute("INSERT INTO RetailVouch (fchrRetailVouchID, fchrCode, fdtmDate, ftinState, fbitNegative, flotMoneySum, fchrVipConsumerID, fnarVipCardCode, fchrVIPCardClassID) VALUES (@p0, 'T9LS001', @p1, 1, 0, 105.5, @p2, 'T9CARD', @p3)",
                sale, new DateTime(2024, 5, 6, 10, 20, 30), member, cardClass);
            StoreDatabase.Execute("INSERT INTO RetailVouchDetail (fchrRetailVouchDetailID, fchrRetailVouchID, ftinOrder, fchrItemID, flotQuantity, flotMoney) VALUES (@p0, @p1, 1, @p2, 2, 58)", Guid.NewGuid().ToString(), sale, items[0]);
            StoreDatabase.Execute("INSERT INTO RetailVouchDetail (fchrRetailVouchDetailID, fchrRetailVouchID, ftinOrder, fchrItemID, flotQuantity, flotMoney) VALUES (@p0, @p1, 2, @p2, 5, 47.5)", Guid.NewGuid().ToString(), sale, items[1]);
            // Cash leaves fbitVipNoPoint at 0 and earns points; the voucher style sets it to 1, so
            // money paid with it earns none.
            StoreDatabase.Execute("INSERT INTO SettleStyle (fchrSettleID, fchrSettleCode, fchrSettleName, fbitVipNoPoint) VALUES (@p0, 'T9C', N'现金', 0)", cash);
            StoreDatabase.Execute("INSERT INTO SettleStyle (fchrSettleID, fchrSettleCode, fchrSettleName, fbitVipNoPoint) VALUES (@p0, 'T9V', N'代金券', 1)", voucher);
            // The gathering voucher starts with no lines; each test adds its payments through Pay
            // before asking for points.
            StoreDatabase.Execute("INSERT INTO GatheringVouch (fchrGatheringVouchID, fchrRetailVouchID) VALUES (@p0, @p1)", gathering, sale);
        }

        public void Dispose()
        {
            // Payment lines go first, because the tests add them under this voucher without
            // keeping their keys.
            StoreDatabase.Execute("DELETE FROM GatheringVouchDetail WHERE fchrGatheringVouchID = @p0", gathering);
            StoreDatabase.Execute("DELETE FROM GatheringVouch WHERE fchrGatheringVouchID = @p0", gathering);
            StoreDatabase.Execute("DELETE FROM SettleStyle WHERE fchrSettleID IN (@p0, @p1)", cash, voucher);
            StoreDatabase.Execute("DELETE FROM RetailVouchDetail WHERE fchrRetailVouchID = @p0", sale);
            StoreDatabase.Execute("DELETE FROM RetailVouch WHERE fchrRetailVouchID = @p0", sale);
            StoreDatabase.Execute("DELETE FROM Item WHERE fchrItemID IN (@p0, @p1)", items[0], items[1]);
            StoreDatabase.Execute("DELETE FROM StoreDefine WHERE fchrStoreDefineID = @p0", store);
            StoreDatabase.Execute("DELETE FROM VipConsumer WHERE fchrVipConsumerID = @p0", member);
            StoreDatabase.Execute("DELETE FROM VIPCardClass WHERE fchrVIPCardClassID = @p0", cardClass);
            StoreDatabase.Execute("DELETE FROM VIPCardAddPointRuleDetail WHERE fchrAddPointRuleID = @p0", rule);
            StoreDatabase.Execute("DELETE FROM VIPCardAddPointRule WHERE fchrAddPointRuleID = @p0", rule);
        }

        /// <summary>
        /// Adds one payment line of the given settle style and amount to this sale's gathering
        /// voucher.
        /// </summary>
        private void Pay(string settle, double money)
        {
            StoreDatabase.Execute("INSERT INTO GatheringVouchDetail (fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, flotMoney) VALUES (@p0, @p1, @p2, @p3)",
                Guid.NewGuid().ToString(), gathering, settle, money);
        }

        /// <summary>
        /// Works the points out inside a transaction, as the payment does, and commits it.
        /// </summary>
        private VIPPointRule PointsOfTheSale(string id = null)
        {
            VIPPointRule points = new VIPPointRule();
            using (SqlConnection connection = new SqlConnection(StoreDatabase.ConnectionString))
            {
                SqlAccess.Open(connection);
                IDbTransaction transaction = SqlAccess.BeginTransaction(connection);
                // Passed by ref as PointDispose requires; this helper never reads it back.
                bool subsequent = false;
                // The sale is used unless a voucher ID is given, as in the return test. The call
                // must report success, and the commit makes its writes visible to later reads on
                // other connections.
                Assert.True(points.PointDispose(id ?? sale, transaction, 0, ref subsequent, -1));
                transaction.Commit();
            }
            return points;
        }

        [Fact]
        public void DetailRuleTakesItsLinesAndTheRuleTheRest()
        {
            Pay(cash, 105.5);
            VIPPointRule points = PointsOfTheSale();
            // Drinks 58.00: 5 × 2 points; snacks 47.50: 4 × 1 point.
            Assert.Equal(14, points.CurrentPoint);
            Assert.Equal(member, points.VipConsumerID);
            Assert.Equal("T9LS001", points.RetailVouchCode);
            // Read back on a new connection, which sees the stored points only because
            // PointsOfTheSale committed.
            Assert.Equal(14.0, Convert.ToDouble(StoreDatabase.Scalar("SELECT flotCurrentPoint FROM RetailVouch WHERE fchrRetailVouchID = @p0", sale)));
        }

        [Fact]
        public void MoneyPaidWithoutPointsComesOffTheLastLines()
        {
            // The two payments add up to the 105.50 sale, with 40.00 of it paid in vouchers that
            // earn no points.
            Pay(cash, 65.5);
            Pay(voucher, 40);
            // The 40.00 of vouchers leaves snacks 7.50 (0 points); drinks keep their 10.
            Assert.Equal(10, PointsOfTheSale().CurrentPoint);
        }

        /// <summary>
        /// A whole return of the sale, its quantities kept negative as the sale screen saves them, takes back the
        /// points that the sale earned.
        /// </summary>
        [Fact]
        public void AWholeReturnTakesBackThePointsOfTheSale()
        {
            string back = Guid.NewGuid().ToString();
            // Gives the sale the 14 points the first test shows it earns, so the return has points
            // to take back.
            StoreDatabase.Execute("UPDATE RetailVouch SET flotCurrentPoint = 14 WHERE fchrRetailVouchID = @p0", sale);
            // fbitNegative 1, a negative total and fchrCoRetailVouchID pointing at the sale make
            // this a return of that sale.
            StoreDatabase.Execute("INSERT INTO RetailVouch (fchrRetailVouchID, fchrCode, fdtmDate, ftinState, fbitNegative, flotMoneySum, fchrVipConsumerID, fnarVipCardCode, fchrVIPCardClassID, fchrCoRetailVouchID) VALUES (@p0, 'T9TH001', @p1, 1, 1, -105.5, @p2, 'T9CARD', @p3, @p4)",
                back, new DateTime(2024, 5, 7), member, cardClass, sale);
            // One line carries the whole return: quantity -7 (the sale's 2 + 5) and money -105.50.
            StoreDatabase.Execute("INSERT INTO RetailVouchDetail (fchrRetailVouchDetailID, fchrRetailVouchID, ftinOrder, fchrItemID, flotQuantity, flotMoney, fchrCoRetailDetailID) VALUES (@p0, @p1, 1, @p2, -7, -105.5, @p0)", Guid.NewGuid().ToString(), back, items[0]);
            // Dispose does not know the return's rows, so they are deleted here even when the
            // assertion fails, and before Dispose removes the sale they point at.
            try
            {
                Assert.Equal(-14, PointsOfTheSale(back).CurrentPoint);
            }
            finally
            {
                StoreDatabase.Execute("DELETE FROM RetailVouchDetail WHERE fchrRetailVouchID = @p0", back);
                StoreDatabase.Execute("DELETE FROM RetailVouch WHERE fchrRetailVouchID = @p0", back);
            }
        }
    }
}
