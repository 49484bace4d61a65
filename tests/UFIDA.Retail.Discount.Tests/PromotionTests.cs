/*
 * Runs the discount engine's promotions on sale lines built from promotion rows written to the
 * store database. Plan writes an activity running today with one plan, and Method adds a promotion
 * method to that plan over the test's two items, with its threshold steps. ExecuteAll runs all
 * promotions the way the sale screen does and leaves the results on the Sale's lines. The tests
 * cover a ratio reaching the higher of two steps, a money discount spread by amount or by
 * quantity, a gift waiting for its line, and the plan order deciding which method goes first.
 */
using System;
using UFIDA.Retail.Discount;
using Xunit;

namespace UFIDA.Retail.Discount.Tests
{
    /// <summary>
    /// Promotions as the sale screen runs them: the cashier executes all promotions of the bill
    /// (SalesPromotion_ExecAll), the engine dry-runs every active plan against the lines, the plan picker
    /// takes the runnable ones, and each promotion method is applied and spread over the lines. The
    /// promotions are rows of the store database.
    /// </summary>
    public class PromotionTests : IDisposable
    {
        /// <summary>
        /// Every test builds its own store and disposes it in Dispose.
        /// </summary>
        private readonly Store store = new Store();
        /// <summary>
        /// Fresh item IDs keep each test's promotions from matching another test's lines.
        /// </summary>
        private readonly string itemA = Guid.NewGuid().ToString();
        private readonly string itemB = Guid.NewGuid().ToString();

        public void Dispose()
        {
            store.Dispose();
        }

        /// <summary>
        /// An activity running today with one plan, for the test's two items.
        /// </summary>
        private string Plan(int unitOrder)
        {
            // Each call makes a new activity and plan; the activity code is "T" plus the first 8
            // characters of its GUID.
            string ploy = Guid.NewGuid().ToString();
            string plan = Guid.NewGuid().ToString();
            // The activity runs from yesterday to two days ahead, so it is active whenever the
            // test runs. The unitOrder argument goes into ftinPromotionUnitOrder.
            store.Insert("PromotionPloy", "fchrPromotionPloyID", ploy, "fchrPromotionPloyCode", "T" + ploy.Substring(0, 8),
                "fchrPromotionPloyName", "周末促销", "fchrPromotionPloyTitle", "周末促销", "fdtmStartDate", DateTime.Today.AddDays(-1),
                "fdtmEndDate", DateTime.Today.AddDays(2), "fchrVipPriceRule", UFIDA_Retail_Discount_Texts.AfterVipPrice, "ftinPromotionUnitOrder", unitOrder);
            store.Insert("PromotionUnitGroup", "fchrPromotionUnitGroupID", plan, "fchrPromotionPloyID", ploy, "fchrPromotionUnitGroupName", "方案一");
            return plan;
        }

        /// <summary>
        /// A promotion method of the plan over the test's items (mode 2 ratio, 3 money, 4 gift;
        /// condition 1 amount, 4 quantity) with its threshold step.
        /// </summary>
        private string Method(string plan, int mode, int condition, int assignMode, int order, params object[] step)
        {
            // The method must belong to the plan's own activity, so the activity ID is looked up
            // from the plan.
            string ploy = Convert.ToString(store.Scalar("SELECT fchrPromotionPloyID FROM PromotionUnitGroup WHERE fchrPromotionUnitGroupID = @p0", plan));
            string detail = Guid.NewGuid().ToString();
            store.Insert("PromotionPloyDetail", "fchrPPDetailID", detail, "fchrPromotionPloyID", ploy, "fchrPromotionUnitGroupID", plan,
                "fchrPromotionUnitName", "方式" + mode, "ftinPromotionUnitMode", mode, "ftinPromotionUnitCondition", condition,
                "fchrItemRangeSQL", "fchrItemID IN ('" + itemA + "','" + itemB + "')", "fintAssignMode", assignMode, "ftinOrder", order);
            // The step row's column/value pairs are the ID pair, the detail pair and then the
            // caller's pairs. For example, ("flotMinMoney", 100.0, "flotDiscountRate", 90.0) gives
            // 8 values.
            object[] values = new object[step.Length + 4];
            values[0] = "fchrPPDStepID"; values[1] = Guid.NewGuid().ToString();
            values[2] = "fchrPPDetailID"; values[3] = detail;
            Array.Copy(step, 0, values, 4, step.Length);
            store.Insert("PromotionConditionDStep", values);
            return detail;
        }

        private static Sale ExecuteAll(Sale sale)
        {
            new UFrmPromotionPicker();
            // These flags tell the engine to run every promotion of the bill, not a single chosen
            // one.
            sale.Discounts.IsExecPromotion = true;
            sale.Discounts.CallNameAction = "SalesPromotion_ExecAll";
            // Sale.Run works on the last line and recomputes the totals afterwards.
            sale.Run("SalesPromotion");
            return sale;
        }

        [Fact]
        public void RatioOverAnAmountTakesTheHighestStepReached()
        {
            string plan = Plan(1);
            // First step: 90% from an amount of 100. The insert below adds a second step of 80%
            // from 200.
            string method = Method(plan, 2, 1, 1, 1, "flotMinMoney", 100.0, "flotDiscountRate", 90.0);
            store.Insert("PromotionConditionDStep", "fchrPPDStepID", Guid.NewGuid().ToString(), "fchrPPDetailID", method,
                "flotMinMoney", 200.0, "flotDiscountRate", 80.0);

            Sale below = new Sale();
            below.Add(itemA, "毛巾", 2, 30);
            below.Add(itemB, "牙刷", 1, 30);
            // 2 × 30 + 30 = 90 is below the 100 step, so nothing changes and the total stays 90.
            ExecuteAll(below);
            Assert.Equal(90.0, below.Items.FactSellMoneyTotal);

            Sale sale = new Sale();
            sale.Add(itemA, "毛巾", 2, 30);
            sale.Add(itemB, "牙刷", 1, 150);
            // 60 + 150 = 210 reaches the 200 step, so 80% applies to each line: 60 → 48 and 150 →
            // 120, a discount of 42.
            ExecuteAll(sale);
            Assert.Equal(48.0, sale.Money(0));
            Assert.Equal(120.0, sale.Money(1));
            Assert.Equal(42.0, sale.Items.DiscountMoneyTotal, 2);
            // The discount state records the promotion as applied and names the plan that ran.
            Assert.Equal("True", sale.Discounts.GetDisNodeAttributeValue("促销活动", "折扣状态"));
            Assert.Equal(plan, sale.Discounts.GetDisNodeAttributeValue("促销活动", "方案ID"));
        }

        [Fact]
        public void MoneyOverAQuantityIsSpreadByAmount()
        {
            // Money mode with a quantity condition: from 3 units, 10 off, spread by amount (assign
            // mode 1).
            Method(Plan(1), 3, 4, 1, 1, "flotMinQuantity", 3.0, "flotDiscount", 10.0);
            Sale sale = new Sale();
            sale.Add(itemA, "毛巾", 1, 20);
            sale.Add(itemB, "牙刷", 2, 15);
            ExecuteAll(sale);
            // 1 + 2 = 3 units reach the step. The 10 is split by amount 20 : 30, so 4 and 6 come
            // off and give 16 and 24.
            Assert.Equal(16.0, sale.Money(0));
            Assert.Equal(24.0, sale.Money(1));
        }

        [Fact]
        public void MoneyOverAQuantityIsSpreadByQuantityWithTheRemainderOnTheLastLine()
        {
            // Same method, but assign mode 0 spreads the 10 by quantity, 1 : 2.
            Method(Plan(1), 3, 4, 0, 1, "flotMinQuantity", 3.0, "flotDiscount", 10.0);
            Sale sale = new Sale();
            sale.Add(itemA, "毛巾", 1, 20);
            sale.Add(itemB, "牙刷", 2, 15);
            ExecuteAll(sale);
            // The first line takes 10/3 = 3.33 off, giving 16.67; the last line takes the
            // remaining 6.67 off 30, giving 23.33, so the bill totals exactly 40.
            Assert.Equal(16.67, sale.Money(0));
            Assert.Equal(23.33, sale.Money(1));
            Assert.Equal(40.0, sale.Items.FactSellMoneyTotal);
        }
    
        [Fact]
        public void AGiftOverAQuantityWaitsForItsLineAtTheGiftPrice()
        {
            string gift = Guid.NewGuid().ToString();
            // Gift mode: from 2 units, 1 unit of the gift item. The present range names that item
            // in all three forms.
            Method(Plan(1), 4, 4, 0, 1, "flotMinQuantity", 2.0, "flotPresentNum", 1.0,
                "fchrPresentRangeSQL", "fchrItemID='" + gift + "'", "fchrPresentRangeSQLNoUserDef", "fchrItemID='" + gift + "'",
                "fchrPresentRangeSQLText", "纸巾");
            Sale sale = new Sale();
            sale.Add(itemA, "毛巾", 3, 20);
            new UFrmPromotionPicker();
            sale.Discounts.IsExecPromotion = true;
            sale.Discounts.CallNameAction = "SalesPromotion_ExecAll";
            sale.Discounts.DiscountName = "SalesPromotion";
            ItemData items = sale.Items;
            // The engine is called with the whole item list, not the last line, so the gift is
            // registered on the bill without a line for it yet.
            sale.Engine.ItemDiscount(ref items, ref sale.Discounts);

            Assert.True(sale.Items.IsAddLargesses);
            Assert.Single(sale.Items.AllLargessesID);
            string largessId = (string)sale.Items.AllLargessesID[0];
            // 3 units reach the step of 2, so one gift unit is pending, while the bought line
            // stays at 3 × 20 = 60.
            Assert.Equal(1.0, sale.Items.ReadLargesses(largessId).LargessQuantity);
            Assert.Equal(60.0, sale.Money(0));

            // The control's Tag carries the pending gift's ID, so the next line added is matched
            // to it.
            sale.Items.RefControl.Tag = largessId;
            ModelItem line = sale.Add(gift, "纸巾", 1, 8);
            Assert.True(sale.Items.ItemLargessesUpdate(ref line));
            // The gift line priced 8 is given fully as discount: money 0, discount 8. With the
            // gift filled, no gift is pending any more.
            Assert.Equal(0.0, sale.Money(1));
            Assert.Equal(8.0, Convert.ToDouble(sale.Items.Rows[1]["flotDiscount"]));
            Assert.False(sale.Items.IsAddLargesses);
        }

        [Theory]
        [InlineData(0, 80.0)]
        [InlineData(1, 81.0)]
        public void ThePlanOrderDecidesWhetherRatioOrMoneyGoesFirst(int unitOrder, double total)
        {
            string plan = Plan(unitOrder);
            Method(plan, 2, 1, 1, 1, "flotMinMoney", 50.0, "flotDiscountRate", 90.0);
            Method(plan, 3, 1, 1, 2, "flotMinMoney", 50.0, "flotDiscount", 10.0);
            Sale sale = new Sale();
            sale.Add(itemA, "毛巾", 1, 100);
            ExecuteAll(sale);
            Assert.Equal(total, sale.Items.FactSellMoneyTotal);
        }
    }
}
