using System;
using System.Data;
using Xunit;

namespace UFIDA.Retail.HeadOffice.Tests
{
    /// <summary>Handler VIPPoint: a member's points, and a sale's points booked to the member.</summary>
    public class VipPointTests : IDisposable
    {
        private readonly string vipID = Guid.NewGuid().ToString();
        private readonly string storeID = Guid.NewGuid().ToString();

        public VipPointTests()
        {
            HeadOffice.Execute("INSERT INTO VIPConsumer (fchrVIPConsumerID, fnarConsumerCode, flotInitialTotal, fintTotal, fintReturnTotal) VALUES (@id, @code, 100, 20, 0)",
                "@id", vipID, "@code", "V" + vipID.Substring(0, 8));
        }

        public void Dispose()
        {
            HeadOffice.Execute("DELETE FROM VIPPointRecord WHERE fchrVIPConsumerID = @id", "@id", vipID);
            HeadOffice.Execute("DELETE FROM VIPConsumer WHERE fchrVIPConsumerID = @id", "@id", vipID);
        }

        private decimal QueryPoints()
        {
            string query = "<data><Filter>" + HeadOffice.Filter("fintType", 0) + " " + HeadOffice.Filter("fchrVIPConsumerID", vipID) + "</Filter></data> ";
            DataTable points = HeadOffice.Table(HeadOffice.Call("VIPPoint", query, true));
            return Convert.ToDecimal(points.Rows[0]["fintTotals"]);
        }

        private string SavePoints(string saleID, decimal points, bool negative)
        {
            string query = "<data><Filter>" + HeadOffice.Filter("fintType", 1) + HeadOffice.Filter("fchrVIPConsumerID", vipID)
                + HeadOffice.Filter("fchrStoreDefineID", storeID) + HeadOffice.Filter("fchrStoreName", "Store 1")
                + HeadOffice.Filter("fchrID", saleID) + HeadOffice.Filter("fchrCode", "R0001") + HeadOffice.Filter("fintPoint", points)
                + HeadOffice.Filter("flotGatheringMoney", points * 10) + HeadOffice.Filter("fbitNegative", negative) + "</Filter></data> ";
            return HeadOffice.Call("VIPPoint", query, true);
        }

        [Fact]
        public void PointsAreQueriedAndASaleAddsItsPoints()
        {
            Assert.Equal(120m, QueryPoints());

            string saleID = Guid.NewGuid().ToString();
            Assert.Null(HeadOffice.Error(SavePoints(saleID, 15m, false)));

            Assert.Equal(135m, QueryPoints());
            Assert.Equal(15m, Convert.ToDecimal(HeadOffice.Scalar("SELECT fintPoint FROM VIPPointRecord WHERE fchrVIPConsumerID = @id AND fchrID = @sale", "@id", vipID, "@sale", saleID)));
        }

        [Fact]
        public void AReturnThatWouldLeaveNegativePointsIsRefused()
        {
            string error = HeadOffice.Error(SavePoints(Guid.NewGuid().ToString(), -500m, true));

            Assert.False(string.IsNullOrEmpty(error));
            Assert.Equal(120m, QueryPoints());
        }

        [Fact]
        public void AnUpdateWithoutAStoreIsRefused()
        {
            string query = "<data><Filter>" + HeadOffice.Filter("fintType", 1) + HeadOffice.Filter("fchrVIPConsumerID", vipID)
                + HeadOffice.Filter("fchrID", Guid.NewGuid()) + HeadOffice.Filter("fintPoint", 5) + "</Filter></data> ";

            Assert.False(string.IsNullOrEmpty(HeadOffice.Error(HeadOffice.Call("VIPPoint", query, true))));
            Assert.Equal(120m, QueryPoints());
        }
    }
}
