using System;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using UFIDA.Retail.Discount;
using UFIDA.Retail.GatheringReceipt.Tests;
using Xunit;

namespace UFIDA.Retail.RetailReceipt.Tests
{
    /// <summary>
    /// The sale screen's item box with a code that no item and no bundle has, and its promotion tab.
    /// </summary>
    public sealed partial class SaleScreenTests
    {
        /// <summary>
        /// An unknown code and Return: the screen looks for a bundle of that code first, finds none, and opens the
        /// item picker holding the typed text.
        /// </summary>
        [Fact]
        public void AnUnknownCodeOpensTheItemPickerHoldingIt()
        {
            OpenScreen();
            List<string> pickers = new List<string>();
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("frmSelect", delegate(Form form)
                {
                    pickers.Add(((frmSelect)form).TemplateID + " " + ((frmSelect)form).FilterText);
                    form.Close();
                });
                Scan("X99");
                Dialogs.Pump(500);
            }
            Assert.Single(pickers);
            Assert.EndsWith(" X99", pickers[0]);
            Assert.DoesNotContain("ref_Promotion", pickers[0]);
        }

        /// <summary>
        /// A static bundle's code and Return, one bundle: its two items go into the sale at the bundle's price (12 for
        /// items of 10 and 5), and the sale is paid and saved so.
        /// </summary>
        [Fact]
        public void ABundleCodeSellsItsBundleAtItsPrice()
        {
            string first = AddItem("6939000000226", "T038R", "测试商品申", 10);
            string second = AddItem("6939000000233", "T038S", "测试商品酉", 5);
            AddStock(first, 5);
            AddStock(second, 5);
            string bundle = Guid.NewGuid().ToString();
            Execute("INSERT INTO Promotion (fchrPromotionID, fnarPromotionCode, fnarPromotionName, flotPrice, fdtmStartDate, fdtmInvalidDate) VALUES (@p0, 'T038Z', N'测试组合', 12, @p1, @p2)",
                bundle, DateTime.Today.AddDays(-1), DateTime.Today.AddDays(2));
            Execute("INSERT INTO PromotionDetail (fchrPromotionDetailID, fchrPromotionID, fchrItemID, fintTeamNum, flotPrice, flotRealPrice) VALUES (@p0, @p1, @p2, 1, 8, 8), (@p3, @p1, @p4, 2, 4, 4)",
                Guid.NewGuid().ToString(), bundle, first, Guid.NewGuid().ToString(), second);
            try
            {
                OpenScreen();
                using (Dialogs dialogs = new Dialogs())
                {
                    // The number of bundles: one, as the box opens.
                    dialogs.On("frmInputBox", delegate(Form box) { ((Button)box.Controls.Find("btnOK", true)[0]).PerformClick(); });
                    Scan("T038Z");
                    Dialogs.Pump(300);
                    Assert.Empty(dialogs.Messages);
                }
                Assert.Equal(2, screen.ItemData.Count);
                Assert.Equal(12.0, Math.Round(screen.ItemData.FactSellMoneyTotal, 2));
                Pay(Keys.F2, "12");
                Assert.Equal(12.0, Convert.ToDouble(Query("SELECT SUM(flotMoney) FROM RetailVouchDetail WHERE fchrRetailVouchID = @p0", SaleOf(first)["fchrRetailVouchID"]).Rows[0][0]), 2);
            }
            finally
            {
                Execute("DELETE FROM PromotionDetail WHERE fchrPromotionID = @p0", bundle);
                Execute("DELETE FROM Promotion WHERE fchrPromotionID = @p0", bundle);
            }
        }

        /// <summary>
        /// A plan of today for an item that the sale does not hold, ticked in the promotion tab: the screen says that
        /// no promotion can run, and the plan list stays as it was, the plan not ticked; the sale's other plan, which
        /// can run, is not ticked and not applied. Ticked itself, that plan applies.
        /// </summary>
        [Fact]
        public void TickingAPlanThatCannotRunLeavesThePlanList()
        {
            string item = AddItem("6939000000202", "T038P", "测试商品午", 5);
            string other = AddItem("6939000000219", "T038Q", "测试商品未", 20);
            string ploy = Guid.NewGuid().ToString();
            string plan = Guid.NewGuid().ToString();
            string detail = Guid.NewGuid().ToString();
            Execute("INSERT INTO PromotionPloy (fchrPromotionPloyID, fchrPromotionPloyCode, fchrPromotionPloyName, fchrPromotionPloyTitle, fdtmStartDate, fdtmEndDate, fchrVipPriceRule, ftinPromotionUnitOrder) VALUES (@p0, 'T038', N'满百八折', N'满百八折', @p1, @p2, N'给折后价优惠', 1)",
                ploy, DateTime.Today.AddDays(-1), DateTime.Today.AddDays(2));
            Execute("INSERT INTO PromotionUnitGroup (fchrPromotionUnitGroupID, fchrPromotionPloyID, fchrPromotionUnitGroupName) VALUES (@p0, @p1, N'测试方案')", plan, ploy);
            Execute("INSERT INTO PromotionPloyDetail (fchrPPDetailID, fchrPromotionPloyID, fchrPromotionUnitGroupID, fchrPromotionUnitName, ftinPromotionUnitMode, ftinPromotionUnitCondition, fchrItemRangeSQL, fintAssignMode, ftinOrder) VALUES (@p0, @p1, @p2, N'打折', 2, 1, @p3, 1, 1)",
                detail, ploy, plan, "fchrItemID IN ('" + other + "')");
            Execute("INSERT INTO PromotionConditionDStep (fchrPPDStepID, fchrPPDetailID, flotMinMoney, flotDiscountRate) VALUES (@p0, @p1, 100, 80)", Guid.NewGuid().ToString(), detail);
            string runnable = Guid.NewGuid().ToString();
            string runnableDetail = Guid.NewGuid().ToString();
            Execute("INSERT INTO PromotionUnitGroup (fchrPromotionUnitGroupID, fchrPromotionPloyID, fchrPromotionUnitGroupName, ftinOrder) VALUES (@p0, @p1, N'测试方案乙', 1)", runnable, ploy);
            Execute("INSERT INTO PromotionPloyDetail (fchrPPDetailID, fchrPromotionPloyID, fchrPromotionUnitGroupID, fchrPromotionUnitName, ftinPromotionUnitMode, ftinPromotionUnitCondition, fchrItemRangeSQL, fintAssignMode, ftinOrder) VALUES (@p0, @p1, @p2, N'打折', 2, 1, @p3, 1, 1)",
                runnableDetail, ploy, runnable, "fchrItemID IN ('" + item + "')");
            Execute("INSERT INTO PromotionConditionDStep (fchrPPDStepID, fchrPPDetailID, flotMinMoney, flotDiscountRate) VALUES (@p0, @p1, 0, 80)", Guid.NewGuid().ToString(), runnableDetail);
            try
            {
                OpenScreen();
                Scan("6939000000202");
                DataGridView plans = Dialogs.Field<DataGridView>(UFrmPromotionPicker.objSelectPromotionPloy, "dgSelect");
                int row = -1, runnableRow = -1;
                for (int i = 0; i < plans.Rows.Count; i++)
                {
                    row = Convert.ToString(plans[2, i].Value) == "测试方案" ? i : row;
                    runnableRow = Convert.ToString(plans[2, i].Value) == "测试方案乙" ? i : runnableRow;
                }
                Assert.Equal(new[] { "当前单据没有可执行的促销活动！" }, Tick(plans, row).ToArray());
                Assert.Equal(4, plans.Columns.Count);
                Assert.Equal("测试方案", Convert.ToString(plans[2, row].Value));
                Assert.False(Convert.ToBoolean(plans[0, row].Value));
                Assert.False(Convert.ToBoolean(plans[0, runnableRow].Value));
                Assert.Equal(5.0, Math.Round(screen.ItemData.FactSellMoneyTotal, 2));

                Assert.Empty(Tick(plans, runnableRow));
                Assert.True(Convert.ToBoolean(plans[0, runnableRow].Value));
                Assert.Equal(4.0, Math.Round(screen.ItemData.FactSellMoneyTotal, 2));
            }
            finally
            {
                Execute("DELETE FROM PromotionConditionDStep WHERE fchrPPDetailID = @p0", runnableDetail);
                Execute("DELETE FROM PromotionPloyDetail WHERE fchrPPDetailID = @p0", runnableDetail);
                Execute("DELETE FROM PromotionUnitGroup WHERE fchrPromotionUnitGroupID = @p0", runnable);
                Execute("DELETE FROM PromotionConditionDStep WHERE fchrPPDetailID = @p0", detail);
                Execute("DELETE FROM PromotionPloyDetail WHERE fchrPPDetailID = @p0", detail);
                Execute("DELETE FROM PromotionUnitGroup WHERE fchrPromotionUnitGroupID = @p0", plan);
                Execute("DELETE FROM PromotionPloy WHERE fchrPromotionPloyID = @p0", ploy);
            }
        }

        /// <summary>The click on a plan's box: the grid makes its cell the current one, then raises its content click; the messages shown.</summary>
        private static List<string> Tick(DataGridView plans, int row)
        {
            using (Dialogs dialogs = new Dialogs())
            {
                plans.CurrentCell = plans[0, row];
                typeof(DataGridView).GetMethod("OnCellContentClick", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(plans, new object[] { new DataGridViewCellEventArgs(0, row) });
                Dialogs.Pump(300);
                return dialogs.Messages;
            }
        }
    }
}
