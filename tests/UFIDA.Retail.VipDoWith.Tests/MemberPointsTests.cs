using System;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Tests;
using Xunit;

namespace UFIDA.Retail.VipDoWith.Tests
{
    /// <summary>
    /// A member's points kept at the store when the points live at the head office: the sale screen resets
    /// them (VIPOnlineOperater.ResetVipPoint) when the online query fails and no points may be spent offline.
    /// </summary>
    public class MemberPointsTests : IDisposable
    {
        private readonly string member = Guid.NewGuid().ToString();
        private readonly string other = Guid.NewGuid().ToString();

        public MemberPointsTests()
        {
            StoreDatabase.Prepare();
            foreach (string id in new[] { member, other })
            {
                StoreDatabase.Execute("INSERT INTO VipConsumer (fchrVipConsumerID, flotInitialTotal, fintInitTotal, fintTotal, fintMinusTotal, fintPointPayTotal, fintReturnTotal) VALUES (@p0, 100, 10, 50, -5, -20, -3)", id);
            }
        }

        public void Dispose()
        {
            StoreDatabase.Execute("DELETE FROM VipConsumer WHERE fchrVipConsumerID IN (@p0, @p1)", member, other);
        }

        private static double Balance(string id)
        {
            // The balance as the sale screen's member lookup works it out.
            return Convert.ToDouble(StoreDatabase.Scalar("SELECT fintMinusTotal + fintReturnTotal + flotInitialTotal + fintTotal + fintInitTotal + fintPointPayTotal FROM VipConsumer WHERE fchrVipConsumerID = @p0", id));
        }

        [Fact]
        public void UntrustedPointsOfTheMemberAreReset()
        {
            VIPOnlineOperater.ResetVipPoint(member);

            Assert.Equal(0d, Balance(member));
            Assert.Equal(132d, Balance(other));
        }
    }
}
