/*
 * Runs the EffaceMoney function on a sale under the store's EffaceRule setting, with the rule set
 * to 1,0,4,1,0,1 for the tests. The constructor saves any existing rule before overwriting it, and
 * Dispose writes it back. The tests check rounding down at the deciding digit, rounding up above
 * it, and a second run undoing the first.
 */
using System;
using Xunit;

namespace UFIDA.Retail.Discount.Tests
{
    /// <summary>
    /// Bill rounding (抹零) as the sale screen runs it, by the store's rule (Setting EffaceRule: type, unit,
    /// deciding digit, on, prompt, button).
    /// </summary>
    public class RoundingTests : IDisposable
    {
        private readonly Store store = new Store();
        /// <summary>
        /// Holds the rule found before the test, or null when the store had none.
        /// </summary>
        private readonly object oldRule;

        public RoundingTests()
        {
            oldRule = store.Scalar("SELECT fchrValue FROM Setting WHERE fchrCode = 'EffaceRule'");
            // Without an existing row the rule is inserted; otherwise the existing value is
            // overwritten.
            if (oldRule == null)
            {
                store.Insert("Setting", "fchrCode", "EffaceRule", "fchrValue", "1,0,4,1,0,1");
            }
            else
            {
                store.Execute("UPDATE Setting SET fchrValue = '1,0,4,1,0,1' WHERE fchrCode = 'EffaceRule'");
            }
        }

        public void Dispose()
        {
            // Only a saved rule is written back; a rule the constructor inserted stays in the
            // table.
            if (oldRule != null)
            {
                // The saved value is bound as a parameter, whatever text it holds.
                store.Execute("UPDATE Setting SET fchrValue = @p0 WHERE fchrCode = 'EffaceRule'", oldRule);
            }
            store.Dispose();
        }

        [Fact]
        public void TheWholeBillIsRoundedDownToTenCentsAndTheSameFunctionTakesItBack()
        {
            Sale sale = new Sale();
            sale.Add(Guid.NewGuid().ToString(), "毛巾", 1, 12.34);
            sale.Add(Guid.NewGuid().ToString(), "牙刷", 2, 2.50);

            // 12.34 + 2 × 2.50 = 17.34. The last digit 4 does not exceed the deciding digit 4, so
            // the bill drops to 17.30 and 0.04 is recorded as rounded off.
            Assert.True(sale.Run("EffaceMoney"));
            Assert.Equal(17.30, sale.Items.FactSellMoneyTotal, 2);
            Assert.Equal(0.04, sale.Items.EffaceMoneyTotal, 2);

            // A second run of the same function restores 17.34 and clears the rounded amount.
            Assert.True(sale.Run("EffaceMoney"));
            Assert.Equal(17.34, sale.Items.FactSellMoneyTotal, 2);
            Assert.Equal(0.0, sale.Items.EffaceMoneyTotal, 2);
        }

        [Fact]
        public void AboveTheDecidingDigitTheBillIsRoundedUp()
        {
            Sale sale = new Sale();
            // 12.36 + 5.00 = 17.36, whose last digit 6 is above 4, so the bill rounds up to 17.40.
            sale.Add(Guid.NewGuid().ToString(), "毛巾", 1, 12.36);
            sale.Add(Guid.NewGuid().ToString(), "牙刷", 2, 2.50);

            Assert.True(sale.Run("EffaceMoney"));
            Assert.Equal(17.40, sale.Items.FactSellMoneyTotal, 2);
        }
    }
}
