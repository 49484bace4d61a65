/*
 * Opens store-side document screens through Screen, fills their header and grid as a user would,
 * clicks their buttons and then reads the store database to see what was saved. The constructor
 * seeds one item with 10 in stock at position A01 and one competitor brand. Dispose removes every
 * document by the test's unique memo, item or brand, deleting heads before details where a head is
 * found through its details. Screen.Messages collects each message box the screen showed, so a
 * refused save is checked both by its text and by the absence of a saved row.
 */
using System;
using System.Data;
using UFIDA.Retail.Components;
using UFIDA.Retail.GatheringReceipt.Tests;
using UFIDA.Retail.DataAccess.Tests;
using Xunit;

namespace UFIDA.Retail.InputData.Tests
{
    /// <summary>
    /// The requisition (单据_要货申请单), the shelf-position adjustment (单据_货位调整单) and the competitor-brand survey
    /// (单据_竞品调查单), each saved through its template's save button and the callbacks it names.
    /// </summary>
    public class OtherDocumentTests : IDisposable
    {
        private readonly string item = Guid.NewGuid().ToString();
        /// <summary>
        /// A memo unique per instance; the documents and positions the tests create are found and
        /// deleted by it.
        /// </summary>
        private readonly string memo = "单据测试" + Guid.NewGuid().ToString("N").Substring(0, 8);
        private readonly string brand = Guid.NewGuid().ToString();

        public OtherDocumentTests()
        {
            Store.Open();
            Store.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName) VALUES (@p0, @p1, '货位测试商品')", item, "POS" + item.Substring(0, 8));
            // Ten in stock at position A01; the adjustment test moves part of it elsewhere.
            Store.Execute("INSERT INTO ItemStocks (fchrItemStocksID, fchrItemID, fchrPosID, flotQuantity) VALUES (@p0, @p1, 'A01', 10)", Guid.NewGuid().ToString(), item);
            Store.Execute("INSERT INTO RivalBrand (fchrRivalBrandID, fchrRivalBrandCode, fchrRivalBrandName) VALUES (@p0, 'B01', '竞品甲')", brand);
        }

        public void Dispose()
        {
            Store.Execute("DELETE FROM RequireVouch WHERE fchrMemo = @p0", memo);
            Store.Execute("DELETE FROM RequireVouchDetail WHERE fchrItemID = @p0", item);
            Store.Execute("DELETE FROM AdjustPosition WHERE fchrMemo = @p0", memo);
            Store.Execute("DELETE FROM AdjustPositionDetail WHERE fchrItemID = @p0", item);
            // The survey head is found through its detail row, so it must be deleted before the
            // detail is.
            Store.Execute("DELETE FROM RivalBrandResult WHERE fchrRivalBrandResultID IN (SELECT fchrRivalBrandResultID FROM RivalBrandResultDetail WHERE fchrRivalBrandID = @p0)", brand);
            Store.Execute("DELETE FROM RivalBrandResultDetail WHERE fchrRivalBrandID = @p0", brand);
            Store.Execute("DELETE FROM RivalBrand WHERE fchrRivalBrandID = @p0", brand);
            Store.Execute("DELETE FROM ItemStocks WHERE fchrItemID = @p0", item);
            Store.Execute("DELETE FROM Item WHERE fchrItemID = @p0", item);
            // Removes the positions created by PositionsPickedForALineShowThereByTheirNames, whose
            // names start with the memo.
            Store.Execute("DELETE FROM Position WHERE fchrPosName LIKE @p0", memo + "%");
        }

        /// <summary>
        /// Adds an empty row and pumps the message loop so the grid shows it, then lets
        /// Screen.SetLine fill the last line from column/value pairs and commit it.
        /// </summary>
        private static void AddLine(Screen screen, params object[] cells)
        {
            screen.Detail.Rows.Add(screen.Detail.NewRow());
            System.Windows.Forms.Application.DoEvents();
            screen.SetLine(screen.Detail.Rows.Count - 1, cells);
        }

        [Fact]
        public void ARequisitionNeedsTheDateItIsWantedByAndIsSavedWithIt()
        {
            using (Screen screen = new Screen("单据_要货申请单"))
            {
                screen.Find<ExTextBox>("fchrMemo").ControlValue = memo;
                AddLine(screen, "fchrItemID", item, "flotQuantity", 5m);

                screen.Click("btnSave");
                // The first save is refused for the missing date wanted, and no head is written.
                Assert.Equal(new[] { "希望到货日期不能为空！" }, screen.Messages.ToArray());
                Assert.Equal(0, Store.Query("SELECT 1 FROM RequireVouch WHERE fchrMemo = @p0", memo).Rows.Count);

                screen.Detail.Rows[0]["fdtmRequireDate"] = DateTime.Today.AddDays(3);
                screen.Click("btnSave");

                DataTable saved = Store.Query("SELECT v.fchrCode, d.flotQuantity, d.fdtmRequireDate FROM RequireVouch v INNER JOIN RequireVouchDetail d ON d.fchrRequireVouchID = v.fchrRequireVouchID WHERE v.fchrMemo = @p0", memo);
                Assert.Equal(1, saved.Rows.Count);
                // The code is the prefix, then today's date as yyyyMMdd, then four digits.
                Assert.Matches("^YS" + DateTime.Today.ToString("yyyyMMdd") + "[0-9]{4}$", saved.Rows[0]["fchrCode"].ToString());
                Assert.Equal(5.0, Convert.ToDouble(saved.Rows[0]["flotQuantity"]));
                Assert.Equal(DateTime.Today.AddDays(3), Convert.ToDateTime(saved.Rows[0]["fdtmRequireDate"]).Date);
            }
        }

        [Fact]
        public void APositionAdjustmentMovesTheStockBetweenPositionsAndRefusesTheSamePosition()
        {
            using (Screen screen = new Screen("单据_货位调整单"))
            {
                screen.Find<ExTextBox>("fchrMemo").ControlValue = memo;
                AddLine(screen, "fchrItemID", item, "fchrOutPosID", "A01", "fchrInPosID", "A01", "flotQuantity", 4m);

                screen.Click("btnSave");
                // Using the same position for in and out is refused before anything is saved.
                Assert.Equal(new[] { "调入货位与调出货位不能相同！" }, screen.Messages.ToArray());

                screen.Detail.Rows[0]["fchrInPosID"] = "B02";
                screen.Click("btnSave");

                Assert.Equal(1, Store.Query("SELECT 1 FROM AdjustPosition WHERE fchrMemo = @p0", memo).Rows.Count);
                // Ordered by position, A01 comes first with 10 − 4 = 6 left, and a new B02 row
                // holds the 4 moved in.
                DataTable stock = Store.Query("SELECT fchrPosID, flotQuantity FROM ItemStocks WHERE fchrItemID = @p0 ORDER BY fchrPosID", item);
                Assert.Equal(2, stock.Rows.Count);
                Assert.Equal(6.0, Convert.ToDouble(stock.Rows[0]["flotQuantity"]));
                Assert.Equal("B02", stock.Rows[1]["fchrPosID"]);
                Assert.Equal(4.0, Convert.ToDouble(stock.Rows[1]["flotQuantity"]));
            }
        }

        /// <summary>The positions picked by their codes in 调出货位 and 调入货位 show on the line by their names.</summary>
        [Fact]
        public void PositionsPickedForALineShowThereByTheirNames()
        {
            // The last eight hex digits of the memo make the position codes unique per instance,
            // and the names start with the memo so Dispose finds them.
            string code = memo.Substring(memo.Length - 8);
            Store.Execute("INSERT INTO Position (fchrPosID, fchrPosCode, fchrPosName) VALUES (@p0, @p1, @p2)", Guid.NewGuid().ToString(), "O" + code, memo + "出");
            Store.Execute("INSERT INTO Position (fchrPosID, fchrPosCode, fchrPosName) VALUES (@p0, @p1, @p2)", Guid.NewGuid().ToString(), "I" + code, memo + "入");
            using (Screen screen = new Screen("单据_货位调整单"))
            {
                AddLine(screen, "fchrItemID", item, "flotQuantity", 4m);
                // Each position is entered by its code into its reference control, after which the
                // line must show the position's name.
                Dialogs.Enter(screen.Find<RefControl>("refOutPos"), "O" + code);
                Dialogs.Enter(screen.Find<RefControl>("refInPos"), "I" + code);
                System.Windows.Forms.Application.DoEvents();

                Assert.Equal(memo + "出", screen.Grid.Rows[0].Cells["fchrOutPosName"].Text);
                Assert.Equal(memo + "入", screen.Grid.Rows[0].Cells["fchrInPosName"].Text);
                // The ID column behind the out-position name stays hidden.
                Assert.True(screen.Grid.DisplayLayout.Bands[0].Columns["fchrOutPosID"].Hidden);
            }
        }

        [Fact]
        public void ABrandSurveyIsSavedWithTheAmountOfEachBrand()
        {
            using (Screen screen = new Screen("单据_竞品调查单"))
            {
                // Cells are given by position: brand ID, code, name and amount.
                screen.Detail.Rows.Add(brand, "B01", "竞品甲", 1234.5m);

                screen.Click("btnSave");
                // The saved survey leaves the screen, so 保存 again saves no second one.
                screen.Click("btnSave");

                DataTable saved = Store.Query("SELECT r.fchrRivalBrandResultCode, r.fbitTempSave, d.flotMoney, d.ftinOrder FROM RivalBrandResult r INNER JOIN RivalBrandResultDetail d ON d.fchrRivalBrandResultID = r.fchrRivalBrandResultID WHERE d.fchrRivalBrandID = @p0", brand);
                // Only one row exists despite two saves; it has order 1 and is not marked as a
                // temporary save.
                Assert.Equal(1, saved.Rows.Count);
                Assert.Matches("^JP" + DateTime.Today.ToString("yyyyMMdd") + "[0-9]{4}$", saved.Rows[0]["fchrRivalBrandResultCode"].ToString());
                Assert.False(Convert.ToBoolean(saved.Rows[0]["fbitTempSave"]));
                Assert.Equal(1234.5, Convert.ToDouble(saved.Rows[0]["flotMoney"]));
                Assert.Equal(1, Convert.ToInt32(saved.Rows[0]["ftinOrder"]));
                Assert.Equal(new[] { "保存成功！", "没有要保存的竞品调查数据！" }, screen.Messages.ToArray());
                Assert.Equal(0, screen.Detail.Rows.Count);
            }
        }
    }
}
