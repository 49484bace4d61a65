/*
 * Drives the store's stock vouchers and stock-taking sheet through Screen and reads the store
 * database to follow the item's stock, which starts at 10 in a single ItemStocks row. Each test
 * traces the stock: 10 − 4 = 6 after the out voucher and back to 10 once it is deleted, 10 + 3 + 2
 * = 15 after the in voucher, and 10 + 3 = 13 after one saved in voucher. Dialogs handles windows
 * the screens open, such as the barcode window, the file dialog and the browsed voucher, while
 * Screen records message boxes. Dispose deletes the vouchers and sheets through their detail rows,
 * then the item, its stock and the receive/send type.
 */
using System;
using System.Data;
using System.IO;
using System.Windows.Forms;
using UFIDA.Retail.GatheringReceipt.Tests;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.DataAccess.Tests;
using UFIDA.Retail.PosPrint.Tests;
using Xunit;

namespace UFIDA.Retail.InputData.Tests
{
    /// <summary>
    /// The stock-out voucher (单据_其他出库单: CheckQuantityColumn, SaveReceipt and StockQuantity of
    /// UFIDA.Retail.InputData, save template Save_OtherOut) and the stock-taking sheet (单据_盘点单: ItemStocksSnapShot
    /// and ItemStocksSave, save template Save_CheckSetout), each driven through its template's buttons, with an item
    /// that has 10 in stock.
    /// </summary>
    public class StockDocumentTests : IDisposable
    {
        private readonly string item = Guid.NewGuid().ToString();
        private readonly string itemCode = "STK" + Guid.NewGuid().ToString("N").Substring(0, 10);
        /// <summary>
        /// Vouchers are found by this per-instance memo, both in the assertions and in Dispose.
        /// </summary>
        private readonly string memo = "出库测试" + Guid.NewGuid().ToString("N").Substring(0, 8);
        private readonly string rsType = Guid.NewGuid().ToString();

        public StockDocumentTests()
        {
            Store.Open();
            // The CheckMustBeAllItem parameter is set to "1" before any screen opens.
            SysPara.AddSysPara("CheckMustBeAllItem", "1");
            Store.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName, flotQuotePrice, fbitNoUsed, ftinItemModel) VALUES (@p0, @p1, '盘点测试商品', 2.5, 0, 1)", item, itemCode);
            // A single stock row of 10, with no position given.
            Store.Execute("INSERT INTO ItemStocks (fchrItemStocksID, fchrItemID, flotQuantity) VALUES (@p0, @p1, 10)", Guid.NewGuid().ToString(), item);
            Store.Execute("INSERT INTO ReceiveSendType (fchrRSTypeID, fchrRSTypeCode, fchrRSTypeName) VALUES (@p0, 'QT', '其他出库')", rsType);
        }

        public void Dispose()
        {
            Store.Execute("DELETE FROM InOutVouch WHERE fchrInOutVouchID IN (SELECT fchrInOutVouchID FROM InOutVouchDetail WHERE fchrItemID = @p0)", item);
            Store.Execute("DELETE FROM InOutVouchDetail WHERE fchrItemID = @p0", item);
            Store.Execute("DELETE FROM CheckSetout WHERE fchrCheckSetoutID IN (SELECT fchrCheckSetoutID FROM CheckSetoutDetail WHERE fchrItemID = @p0)", item);
            // A stock-taking sheet holds lines for other items too, so after its head is deleted
            // through this item's line, the remaining lines are removed as orphans of any deleted
            // head.
            Store.Execute("DELETE FROM CheckSetoutDetail WHERE fchrCheckSetoutID NOT IN (SELECT fchrCheckSetoutID FROM CheckSetout)");
            Store.Execute("DELETE FROM ItemStocks WHERE fchrItemID = @p0", item);
            Store.Execute("DELETE FROM Item WHERE fchrItemID = @p0", item);
            Store.Execute("DELETE FROM ReceiveSendType WHERE fchrRSTypeID = @p0", rsType);
        }

        private double Stock()
        {
            // The sum covers every stock row of the item, whatever its position.
            return Convert.ToDouble(Store.Query("SELECT SUM(flotQuantity) FROM ItemStocks WHERE fchrItemID = @p0", item).Rows[0][0]);
        }

        /// <summary>
        /// Adds an empty row, lets the grid show it, then fills and commits the last line from
        /// column/value pairs.
        /// </summary>
        private static void AddLine(Screen screen, object[] cells)
        {
            screen.Detail.Rows.Add(screen.Detail.NewRow());
            System.Windows.Forms.Application.DoEvents();
            screen.SetLine(screen.Detail.Rows.Count - 1, cells);
        }

        [Fact]
        public void AStockOutVoucherSavedFromItsScreenTakesItsQuantityFromTheStock()
        {
            using (Screen screen = new Screen("单据_其他出库单"))
            {
                screen.Find<ExTextBox>("fchrMemo").ControlValue = memo;
                screen.Find<RefControl>("fchrRSTypeID").ControlValue = rsType;
                // Quantity 4 at price 2.5, so the line's amount is 4 × 2.5 = 10, checked beside
                // the stock of 10.
                AddLine(screen, new object[] { "fchrItemID", item, "fchrItemCode", itemCode, "fchrItemName", "盘点测试商品", "flotQuantity", 4m, "flotQuotePrice", 2.5m });
                // The line shows what is in stock and its amount (StockQuantity, run by the grid's rule).
                Assert.Equal(10.0, Convert.ToDouble(screen.Detail.Rows[0]["flotStockQuantity"]));
                Assert.Equal(10.0, Convert.ToDouble(screen.Detail.Rows[0]["flotMoney"]));

                screen.Click("btnSave");

                DataTable head = Store.Query("SELECT fchrInOutVouchID, fchrCode, fchrVouchType, fchrRSTypeID FROM InOutVouch WHERE fchrMemo = @p0", memo);
                Assert.Equal(1, head.Rows.Count);
                string code = head.Rows[0]["fchrCode"].ToString();
                // The code is QC, then today's date as yyyyMMdd, then four digits; the head also
                // records voucher type C10 and the chosen receive/send type.
                Assert.Matches("^QC" + DateTime.Today.ToString("yyyyMMdd") + "[0-9]{4}$", code);
                Assert.Equal("C10", head.Rows[0]["fchrVouchType"]);
                Assert.Equal(rsType, head.Rows[0]["fchrRSTypeID"]);
                DataTable lines = Store.Query("SELECT fchrItemID, flotQuantity, flotPrice FROM InOutVouchDetail WHERE fchrInOutVouchID = @p0", head.Rows[0]["fchrInOutVouchID"]);
                Assert.Equal(1, lines.Rows.Count);
                Assert.Equal(4.0, Convert.ToDouble(lines.Rows[0]["flotQuantity"]));
                Assert.Equal(2.5, Convert.ToDouble(lines.Rows[0]["flotPrice"]));
                // Saving has already taken the 4 out: 10 − 4 = 6.
                Assert.Equal(6.0, Stock());
                // The saved voucher is cleared from the screen, and its message carries the code
                // just read.
                Assert.Equal(new[] { "单据保存成功！\n\n单据号:" + code }, screen.Messages.ToArray());
                Assert.Equal(0, screen.Detail.Rows.Count);

                // Deleting the voucher (its delete template) gives the quantity back to the stock.
                DataSet delete = new DataSet("Main");
                // The delete request is a DataSet and a table both named Main, holding one voucher
                // ID, and the template to run is named in the TemplateID extended property.
                DataTable main = delete.Tables.Add("Main");
                main.Columns.Add("fchrInOutVouchID");
                main.Rows.Add(head.Rows[0]["fchrInOutVouchID"]);
                delete.ExtendedProperties.Add("TemplateID", "Delete_OtherOut");
                string result = "", error = "";
                // An empty error means the delete ran; the stock returns to 10 and the head is
                // gone.
                new Data().Delete("<Data/>", delete, ref result, ref error);
                Assert.Equal("", error);
                Assert.Equal(10.0, Stock());
                Assert.Equal(0, Store.Query("SELECT 1 FROM InOutVouch WHERE fchrMemo = @p0", memo).Rows.Count);
            }
        }

        /// <summary>
        /// Lines scanned into the out voucher (its scan window: the quantity box, then the code and Enter) show the
        /// stock of their item and take the quantity typed for each scan.
        /// </summary>
        [Fact]
        public void ScannedOutLinesShowTheStockAndTheQuantityTypedForEachScan()
        {
            using (Screen screen = new Screen("单据_其他出库单"))
            using (Dialogs dialogs = new Dialogs())
            {
                // Registered before the click: when the barcode window shows, the handler types a
                // quantity, then the code, then Enter, once for 3 and once for 2, and then closes
                // the window.
                dialogs.On("frmBarcodeInput", delegate(Form form)
                {
                    TextBox number = Dialogs.Field<TextBox>(form, "txtNumber");
                    TextBox code = Dialogs.Field<TextBox>(form, "txtBarCode");
                    foreach (string quantity in new[] { "3", "2" })
                    {
                        number.Text = quantity;
                        code.Text = itemCode;
                        Dialogs.Key(code, Keys.Enter);
                    }
                    form.Close();
                });
                screen.Click("btnBarCode");
                Application.DoEvents();

                // Each scan becomes its own line with the quantity typed before it; nothing is
                // saved, so the stock shown is still 10.
                Assert.Equal(2, screen.Detail.Rows.Count);
                Assert.Equal(3.0, Convert.ToDouble(screen.Detail.Rows[0]["flotQuantity"]));
                Assert.Equal(2.0, Convert.ToDouble(screen.Detail.Rows[1]["flotQuantity"]));
                Assert.Equal(10.0, Convert.ToDouble(screen.Detail.Rows[1]["flotStockQuantity"]));
            }
        }

        /// <summary>
        /// The in voucher's commands: two lines saved (the stock grows), the saved voucher browsed to by its number
        /// (it opens in its own window), exported to a file, printed on the report printer with its name and date, and
        /// deleted there (the stock is as before, the window closes).
        /// </summary>
        [Fact]
        public void AnInVoucherIsSavedBrowsedExportedPrintedAndDeleted()
        {
            // A unique temp file for the export; it is deleted after the screen is disposed.
            string file = Path.Combine(Path.GetTempPath(), "in-" + Guid.NewGuid().ToString("N") + ".xls");
            // Report prints are sent to the printer named PDF.
            AppConfig.Instance.ReportPrinter = "PDF";
            using (Screen screen = new Screen("单据_其他入库单"))
            using (Dialogs dialogs = new Dialogs())
            {
                // The Dialogs helper is given Yes as its answer before the save and browse steps
                // begin.
                dialogs.Answer = DialogResult.Yes;
                screen.Find<ExTextBox>("fchrMemo").ControlValue = memo;
                // Two lines of 3 and 2 at price 2 raise the stock to 10 + 5 = 15 on save, under
                // voucher type C18.
                AddLine(screen, new object[] { "fchrItemID", item, "fchrItemCode", itemCode, "fchrItemName", "盘点测试商品", "flotQuantity", 3m, "flotQuotePrice", 2m });
                AddLine(screen, new object[] { "fchrItemID", item, "fchrItemCode", itemCode, "fchrItemName", "盘点测试商品", "flotQuantity", 2m, "flotQuotePrice", 2m });
                screen.Click("btnSave");

                DataTable head = Store.Query("SELECT fchrInOutVouchID, fchrCode, fchrVouchType FROM InOutVouch WHERE fchrMemo = @p0", memo);
                Assert.Equal(1, head.Rows.Count);
                Assert.Equal("C18", head.Rows[0]["fchrVouchType"]);
                string code = head.Rows[0]["fchrCode"].ToString();
                // Both lines are stored under one head.
                Assert.Equal(2, Store.Query("SELECT 1 FROM InOutVouchDetail WHERE fchrInOutVouchID = @p0", head.Rows[0]["fchrInOutVouchID"]).Rows.Count);
                Assert.Equal(15.0, Stock());


                string shownCode = null;
                int shownLines = 0;
                bool closedByDelete = false;
                // Prints are looked for from this moment on, so earlier print output is not
                // counted.
                DateTime since = Printers.Now();
                // The export opens a file dialog; its non-public fields give the file-name box and
                // the save button, so the temp path is typed in and saved.
                dialogs.On("DialogForm", delegate(Form form)
                {
                    FileDialog save = Dialogs.Field<FileDialog>(form, "owner");
                    Dialogs.Field<ComboBox>(save, "fileNameComboBox").Text = file;
                    Dialogs.Field<Button>(save, "openSaveButton").PerformClick();
                });
                // The browsed voucher opens in its own frmMain; the handler records its code and
                // line count, then exports, prints, selects the first line and deletes it.
                dialogs.On("frmMain", delegate(Form form)
                {
                    frmMain voucher = (frmMain)form;
                    shownCode = ((ExLabel)voucher.Controls.Find("fchrCode", true)[0]).ControlValue;
                    shownLines = ((DataSet)voucher.init.DGrid.DataSource).Tables[ApplicationConstraints.DetailTableName].Rows.Count;
                    ((ExButton)voucher.Controls.Find("btnExport", true)[0]).PerformClick();
                    ((ExButton)voucher.Controls.Find("btnPrint", true)[0]).PerformClick();
                    voucher.init.DGrid.CurrentRowIndex = 0;
                    ((ExButton)voucher.Controls.Find("btnDelete", true)[0]).PerformClick();
                    // Read before Close, so it reflects whether the delete itself hid the window.
                    closedByDelete = !voucher.Visible;
                    voucher.Close();
                });
                // Entering the saved code in the browse reference control opens that voucher,
                // which runs the frmMain handler.
                Dialogs.Enter(screen.Find<RefControl>("refBrowse"), code);
                Application.DoEvents();

                Assert.Equal(code, shownCode);
                Assert.Equal(2, shownLines);
                // Both timers answer message boxes; together they saw the export and the delete confirmed.
                dialogs.Messages.AddRange(screen.Messages);
                Assert.Contains("导出完成！", dialogs.Messages);
                Assert.Contains("删除成功！", dialogs.Messages);
                Assert.True(new FileInfo(file).Length > 0);
                // Exactly one print since the start holds the memo, and it must carry the document
                // name and today's date in the configured date format.
                string print = Assert.Single(Printers.WaitForPrints(since, memo, 1));
                Assert.Contains("其他入库单", print);
                Assert.Contains("日期:" + DateTime.Today.ToString(SysPara.FormatDate()), print);
                Assert.True(closedByDelete);
                Assert.Equal(0, Store.Query("SELECT 1 FROM InOutVouch WHERE fchrMemo = @p0", memo).Rows.Count);
                // The delete gave the 5 back: 15 − 5 = 10.
                Assert.Equal(10.0, Stock());
            }
            File.Delete(file);
        }

        /// <summary>
        /// A new in voucher with a memo is cleared once saved (its key control, the template's PrimaryControl, is
        /// empty), so 保存 again saves no second voucher and adds no stock twice.
        /// </summary>
        [Fact]
        public void AnInVoucherWithAMemoSavedTwiceIsSavedOnce()
        {
            using (Screen screen = new Screen("单据_其他入库单"))
            {
                screen.Find<ExTextBox>("fchrMemo").ControlValue = memo;
                AddLine(screen, new object[] { "fchrItemID", item, "fchrItemCode", itemCode, "fchrItemName", "盘点测试商品", "flotQuantity", 3m, "flotQuotePrice", 2m });
                screen.Click("btnSave");
                // The second save finds no detail lines and is refused with the message checked
                // last.
                screen.Click("btnSave");

                Assert.Equal(1, Store.Query("SELECT 1 FROM InOutVouch WHERE fchrMemo = @p0", memo).Rows.Count);
                // The stock rose once: 10 + 3 = 13.
                Assert.Equal(13.0, Stock());
                Assert.Equal(0, screen.Detail.Rows.Count);
                Assert.Equal("单据没有明细，不能保存！", screen.Messages[screen.Messages.Count - 1]);
            }
        }

        [Fact]
        public void AStockOutVoucherWithoutATypeOrAQuantityIsRefusedAndNothingIsSaved()
        {
            using (Screen screen = new Screen("单据_其他出库单"))
            {
                screen.Find<ExTextBox>("fchrMemo").ControlValue = memo;
                // Quantity 0 and no receive/send type yet, so the save must be refused twice.
                AddLine(screen, new object[] { "fchrItemID", item, "fchrItemCode", itemCode, "flotQuantity", 0m, "flotQuotePrice", 2.5m });

                // The receive/send type is asked for first, then the quantity.
                screen.Click("btnSave");
                screen.Find<RefControl>("fchrRSTypeID").ControlValue = rsType;
                screen.Click("btnSave");

                Assert.Equal(new[] { "收发类别不能为空！", "数量必须大于零！" }, screen.Messages.ToArray());
                Assert.Equal(0, Store.Query("SELECT 1 FROM InOutVouch WHERE fchrMemo = @p0", memo).Rows.Count);
                // Neither refused save touched the stock.
                Assert.Equal(10.0, Stock());
            }
        }

        [Fact]
        public void AStockTakingSheetKeepsTheBookQuantityOfEachItemAndLeavesTheStock()
        {
            using (Screen screen = new Screen("单据_盘点单"))
            {
                // The snapshot fills the grid with lines, among them exactly one for this item
                // holding its book quantity of 10, and sets the memo.
                screen.Click("btnSnapShot");
                DataRow[] line = screen.Detail.Select("fchritemid = '" + item + "'");
                Assert.Single(line);
                Assert.Equal(10.0, Convert.ToDouble(line[0]["flotoldquantity"]));
                // The line count and this item's zero-based position are kept to compare with the
                // saved sheet.
                int lines = screen.Detail.Rows.Count;
                int order = screen.Detail.Rows.IndexOf(line[0]);
                Assert.Equal("库存快照", screen.Find<ExTextBox>("fchrMemo").ControlValue);

                screen.Click("btnSave");

                DataTable saved = Store.Query("SELECT c.fchrCheckSetoutID, c.fchrCode, d.flotOldQuantity, d.ftinOrder FROM CheckSetout c INNER JOIN CheckSetoutDetail d ON d.fchrCheckSetoutID = c.fchrCheckSetoutID WHERE d.fchrItemID = @p0", item);
                Assert.Equal(1, saved.Rows.Count);
                Assert.Equal(10.0, Convert.ToDouble(saved.Rows[0]["flotOldQuantity"]));
                string code = saved.Rows[0]["fchrCode"].ToString();
                Assert.Matches("^PD" + DateTime.Today.ToString("yyyyMMdd") + "[0-9]{4}$", code);
                // The success message carries the code just read from the saved sheet.
                Assert.Contains("保存成功！\n\n单据号：" + code, screen.Messages);
                // Every line of the screen is on the sheet, in the screen's order; the screen is cleared and the stock is as it was.
                Assert.Equal(lines, Store.Query("SELECT 1 FROM CheckSetoutDetail WHERE fchrCheckSetoutID = @p0", saved.Rows[0]["fchrCheckSetoutID"]).Rows.Count);
                Assert.Equal(order, Convert.ToInt32(saved.Rows[0]["ftinOrder"]));
                Assert.Equal(0, screen.Detail.Rows.Count);
                Assert.Equal(10.0, Stock());
                // No CheckSetoutItemList row with source CheckSetout may be left after the save.
                Assert.Equal(0, Store.Query("SELECT 1 FROM CheckSetoutItemList WHERE fchrSource = 'CheckSetout'").Rows.Count);
            }
        }
    }
}
