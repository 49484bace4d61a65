/*
 * Exercises SysPara, a static store of named settings, through its typed getters, format strings,
 * expression evaluation and named logic. Because the store is static, the constructor and Dispose
 * both clear it, so each test starts with an empty table and leaves one behind. The collection
 * defined here is shared by every class that changes this state.
 */
using System;
using System.Text.RegularExpressions;
using UFIDA.Retail.Common;
using Xunit;

namespace UFIDA.Retail.Common.Tests
{
    /// <summary>
    /// Classes tagged with this name run one after another, and DisableParallelization also keeps
    /// them from running beside any other collection.
    /// </summary>
    [CollectionDefinition("SysPara", DisableParallelization = true)]
    public class SysParaCollection
    {
    }

    [Collection("SysPara")]
    public class SysParaTests : IDisposable
    {
        public SysParaTests()
        {
            SysPara.Clear();
        }

        public void Dispose()
        {
            SysPara.Clear();
        }

        [Fact]
        public void TypedGettersConvertOrFallBackToTheDefault()
        {
            SysPara.AddSysPara("IsAutoBackup", "True");
            SysPara.AddSysPara("fintDays", "7");
            SysPara.AddSysPara("Rate", "0.5");
            SysPara.AddSysPara("LoginDate", "2021-06-01");
            SysPara.AddSysPara("Bad", "x");
            Assert.True(SysPara.GetBoolean("IsAutoBackup"));
            Assert.Equal(7, SysPara.GetInteger("fintDays"));
            Assert.Equal(0.5, SysPara.GetDouble("Rate"));
            Assert.Equal(new DateTime(2021, 6, 1), SysPara.GetDateTime("LoginDate"));
            // A value that does not parse gives the caller's default. A missing key with no
            // default gives int.MinValue, and text that is not a boolean reads as false.
            Assert.Equal(-1, SysPara.GetInteger("Bad", -1));
            Assert.Equal(int.MinValue, SysPara.GetInteger("Missing"));
            Assert.Equal("d", SysPara.GetString("Missing", "d"));
            Assert.False(SysPara.GetBoolean("Bad"));
        }

        [Fact]
        public void FormatsFollowTheDigitSettings()
        {
            // The digit count may be stored as an int or as text; both give a pattern with that
            // many zeros after the point.
            SysPara.AddSysPara("PriceDecimalDigits", 2);
            SysPara.AddSysPara("QuantityDecimalDigits", "3");
            Assert.Equal("#0.00", SysPara.FormatPrice());
            Assert.Equal("#0.000", SysPara.FormatQuantity());
            Assert.Equal("yyyy-MM-dd", SysPara.FormatDate());
        }

        [Fact]
        public void EvaluateExpressionReplacesSettingsThenCallerTokens()
        {
            SysPara.AddSysPara("BackSystem", "DRP860");
            MatchEvaluator controls = m => m.Value == "%txtQty.Text%" ? "5" : m.Value;
            // Setting tokens such as %BackSystem% are replaced first; the caller's evaluator then
            // swaps %txtQty.Text% for 5, so 5 > 3 holds.
            Assert.True(SysPara.EvaluateExpression("\"%BackSystem%\"=\"DRP860\" and %txtQty.Text% > 3", controls));
            Assert.False(SysPara.EvaluateExpression("%txtQty.Text% > 8", controls));
            // A malformed condition counts as met.
            Assert.True(SysPara.EvaluateExpression("((", controls));
        }

        [Fact]
        public void ExecuteParamLogicPrefersASettingOverAMethod()
        {
            // IsStoreTypeZYD has no setting of its own here, so its named logic runs and tests
            // StoreType; IsPreSale exists as a setting and is read directly.
            SysPara.AddSysPara("IsPreSale", "1");
            SysPara.AddSysPara("StoreType", "直营店");
            Assert.True(SysPara.ExecuteParamLogic("IsStoreTypeZYD"));
            Assert.True(SysPara.ExecuteParamLogic("IsPreSale"));
            // Once a setting with the same name exists, it wins over the logic, so 0 gives false
            // even though StoreType still matches.
            SysPara.AddSysPara("IsStoreTypeZYD", "0");
            Assert.False(SysPara.ExecuteParamLogic("IsStoreTypeZYD"));
            // A name that is neither a setting nor a logic method gives false instead of throwing.
            Assert.False(SysPara.ExecuteParamLogic("NoSuchLogic"));
        }

        [Fact]
        public void IndustryNameFollowsIsPhysic()
        {
            SysPara.AddSysPara("IsPhysic", "1");
            Assert.Equal("医药食品版", SysPara.GetIndustryName());
            SysPara.AddSysPara("BackSystem", "DRP860");
            SysPara.AddSysPara("ShowOTC", "1");
            Assert.True(SysPara.IsOTC());
        }
    }
}
