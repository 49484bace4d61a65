/*
 * Works on one fresh member row through VIPOnlineOperater, the store-side client. QueryPoints
 * reads the member's points total and requires an empty error, while SavePoints books one sale's
 * points and returns the error text, which is empty when the save is accepted. The member is
 * inserted with 100 initial, 20 total and 0 returned points, which the tests read back as 120.
 * Each refused save must leave that 120 unchanged.
 */
using System;
using System.Collections.Generic;
using System.Data;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using Xunit;

namespace UFIDA.Retail.HeadOffice.Tests
{
    /// <summary>Handler VIPPoint through the store's VIPOnlineOperater: a member's points, and a sale's points booked to the member.</summary>
    public class VipPointTests : IDisposable
    {
        private readonly string vipID = Guid.NewGuid().ToString();
        private readonly string storeID = Guid.NewGuid().ToString();

        public VipPointTests()
        {
            // The consumer code, "V" plus eight characters of the ID, keeps codes apart between
            // instances.
            HeadOffice.Execute("INSERT INTO VIPConsumer (fchrVIPConsumerID, fnarConsumerCode, flotInitialTotal, fintTotal, fintReturnTotal) VALUES (@id, @code, 100, 20, 0)",
                "@id", vipID, "@code", "V" + vipID.Substring(0, 8));
        }

        public void Dispose()
        {
            HeadOffice.Execute("DELETE FROM VIPPointRecord WHERE fchrVIPConsumerID = @id", "@id", vipID);
            HeadOffice.Execute("DELETE FROM VIPConsumer WHERE fchrVIPConsumerID = @id", "@id", vipID);
            HeadOffice.Execute("DELETE FROM VIPCardClass WHERE fchrVIPCardClassID = @id", "@id", vipID);
            HeadOffice.Execute("DELETE FROM VIPCardType WHERE fchrVipCardTypeID = @id", "@id", vipID);
        }

        private double QueryPoints()
        {
            string error = "";
            DataTable points = null;
            double total = VIPOnlineOperater.QueryPoint(vipID, ref error, ref points);
            Assert.Equal("", error);
            return total;
        }

        /// <summary>
        /// Builds a single SaveData entry; the gathering money is ten times the points, so 15
        /// points send "150".
        /// </summary>
        private string SavePoints(string saleID, string store, decimal points, bool negative)
        {
            VIPOnlineOperater.SaveData data = new VIPOnlineOperater.SaveData();
            data.vipConsumerID = vipID;
            data.storeDefineID = store;
            data.storeName = "Store 1";
            data.id = saleID;
            data.code = "R0001";
            data.point = points.ToString();
            data.gatheringMoney = (points * 10).ToString();
            data.isNegative = negative;
            string error = "";
            VIPOnlineOperater.SavePoint(new List<VIPOnlineOperater.SaveData> { data }, ref error);
            return error;
        }

        [Fact]
        public void PointsAreQueriedAndASaleAddsItsPoints()
        {
            Assert.Equal(120d, QueryPoints());

            string saleID = Guid.NewGuid().ToString();
            // Booking 15 points for a new sale raises the total from 120 to 135 and leaves one
            // VIPPointRecord row keyed by the sale ID.
            Assert.Equal("", SavePoints(saleID, storeID, 15m, false));

            Assert.Equal(135d, QueryPoints());
            Assert.Equal(15m, Convert.ToDecimal(HeadOffice.Scalar("SELECT fintPoint FROM VIPPointRecord WHERE fchrVIPConsumerID = @id AND fchrID = @sale", "@id", vipID, "@sale", saleID)));
        }

        [Fact]
        public void TheSaleScreensLookupFindsTheMemberByCardOrRefusesAnUnknownCard()
        {
            string card = "C" + vipID.Substring(0, 8);
            // The card type and class reuse the member's GUID as their IDs, which is how Dispose
            // finds them.
            HeadOffice.Execute("INSERT INTO VIPCardType (fchrVipCardTypeID, fdecvipdiscountrate) VALUES (@id, 0.95)", "@id", vipID);
            HeadOffice.Execute("INSERT INTO VIPCardClass (fchrVIPCardClassID, fchrVIPCardClassName, fchrVIPCardTypeID) VALUES (@id, 'Gold', @id)", "@id", vipID);
            HeadOffice.Execute("UPDATE VIPConsumer SET fnarVIPCardCode = @card, fnarConsumerName = 'Li Lei', fchrVIPCardClassID = @id WHERE fchrVIPConsumerID = @id", "@card", card, "@id", vipID);
            // Sets the StoreId system parameter to this test's store ID before the lookup runs.
            SysPara.AddSysPara("StoreId", storeID);

            string error = "";
            DataSet member = new DataSet();
            // The member is found by card code alone, with the other two arguments empty: 0 is
            // returned and the first table holds the member's name, point balance, card class and
            // discount rate.
            Assert.Equal(0, VIPOnlineOperater.QueryVIPConsumer("", card, "", ref error, ref member));
            Assert.Equal(vipID, member.Tables[0].Rows[0]["fchrvipconsumerid"]);
            Assert.Equal("Li Lei", member.Tables[0].Rows[0]["fnarconsumername"]);
            Assert.Equal(120m, Convert.ToDecimal(member.Tables[0].Rows[0]["flotPointBalance"]));
            Assert.Equal("Gold", member.Tables[0].Rows[0]["fchrVIPCardClassName"]);
            Assert.Equal(0.95m, Convert.ToDecimal(member.Tables[0].Rows[0]["fdecvipdiscountrate"]));

            // An unknown card code returns -1 and sets the error to the exact refusal text.
            Assert.Equal(-1, VIPOnlineOperater.QueryVIPConsumer("", card + "X", "", ref error, ref member));
            Assert.Equal("服务器上没有找到符合适用机构、品牌、有效期和已启用的会员！", error);
        }

        [Fact]
        public void AReturnThatWouldLeaveNegativePointsIsRefused()
        {
            // Returning 500 points from a member holding 120 is refused, and the total stays 120.
            Assert.NotEqual("", SavePoints(Guid.NewGuid().ToString(), storeID, -500m, true));
            Assert.Equal(120d, QueryPoints());
        }

        [Fact]
        public void AnUpdateWithoutAStoreIsRefused()
        {
            // A null store ID on the save entry is refused in the same way.
            Assert.NotEqual("", SavePoints(Guid.NewGuid().ToString(), null, 5m, false));
            Assert.Equal(120d, QueryPoints());
        }
    }
}
