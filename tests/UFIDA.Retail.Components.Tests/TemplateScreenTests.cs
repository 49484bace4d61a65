/*
 * Drives frmMain the way a user does. Open shows the template's form and pumps messages so the
 * screen is built. FillLine types quantity and price into the detail grid and sends the key that
 * leaves the line. SaveVoucher writes through the Save_OtherIn data source. The constructor's
 * Store.Open connects to the database that the save and the queries use. The save tests find their
 * voucher by a random memo, the writing test cleans up in finally, and MessageBoxes answers and
 * records the screen's dialogs.
 */
using System;
using System.Data;
using System.Globalization;
using System.Reflection;
using System.Windows.Forms;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess.Tests;
using Xunit;

namespace UFIDA.Retail.Components.Tests
{
    /// <summary>
    /// The voucher screen of template Data/XML/Receipt/单据_其他入库单.xml as the program opens it (frmMain):
    /// its head controls and detail grid built by Init, the grid's DataGridModified rule (计算 flotMoney =
    /// flotQuantity*flotQuotePrice) run by HandleEvent, and the save through the data source template Save_OtherIn
    /// (UFIDA.Retail.DataAccess.Data) with a number from the rule "其他入库单" (QR + yyyyMMdd + 4 digits).
    /// </summary>
    public class TemplateScreenTests
    {
        private const string Template = "单据_其他入库单";

        public TemplateScreenTests()
        {
            Store.Open();
        }

        /// <summary>
        /// Show rather than ShowDialog keeps control with the test; DoEvents lets the queued load
        /// and layout messages run before the form is used.
        /// </summary>
        private static frmMain Open()
        {
            frmMain form = new frmMain(null, Template);
            form.Show();
            Application.DoEvents();
            return form;
        }

        private static DataTable Detail(ExUltraGrid grid)
        {
            // The grid is bound to a DataSet, and the lines are in the table named by
            // ApplicationConstraints.DetailTableName.
            return ((DataSet)grid.DataSource).Tables[ApplicationConstraints.DetailTableName];
        }

        /// <summary>
        /// Fills a line as the user does: the item as its reference sets it, then quantity and price typed into
        /// the grid's cells, and the line committed by the key that moves to the next line (Up on the last).
        /// </summary>
        private static void FillLine(ExUltraGrid grid, int line, string itemId, double quantity, double price)
        {
            // The item ID is written straight into the bound row, as the item reference would set
            // it.
            Detail(grid).Rows[line]["fchrItemID"] = itemId;
            grid.CurrentRowIndex = line;
            // The grid's first child control is a DataGridView, which takes the cell edits and the
            // key message.
            DataGridView view = (DataGridView)grid.Controls[0];
            Type(view, "flotQuantity", quantity);
            Type(view, "flotQuotePrice", price);
            // Down moves to the next line, and on the last line Up is used so the key still leaves
            // it; either way the line's edit is committed.
            Keys move = line + 1 < grid.Rows.Count ? Keys.Down : Keys.Up;
            Message key = Message.Create(view.EditingControl.Handle, 0x100 /* WM_KEYDOWN */, (IntPtr)move, IntPtr.Zero);
            // WndProc is protected, so it is called by reflection; this hands the key to the
            // editing control without the window needing focus.
            typeof(Control).GetMethod("WndProc", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(view.EditingControl, new object[] { key });
            Application.DoEvents();
        }

        private static void Type(DataGridView view, string column, double value)
        {
            view.CurrentCell = view.CurrentRow.Cells[column];
            view.BeginEdit(true);
            // The value is written in the current culture so the grid parses it back with the same
            // decimal separator.
            view.EditingControl.Text = value.ToString(CultureInfo.CurrentCulture);
        }

        private static Control Find(Form form, string name)
        {
            Control[] found = form.Controls.Find(name, true);
            // Assert.Single fails the test if the name is missing or is used by more than one
            // control.
            Assert.Single(found);
            return found[0];
        }

        [Fact]
        public void OpenBuildsTheHeadAndTheGridOfTheTemplate()
        {
            using (frmMain form = Open())
            {
                Assert.Equal(Template, form.GetTemplateID);
                Assert.Equal("fchrInOutVouchID", form.MainPrimaryKey);
                Assert.Equal("C18", ((IValueControl)Find(form, "fchrVouchType")).ControlValue);
                // 单据号由保存时的编号规则生成，只作显示。
                Assert.IsType<ExLabel>(Find(form, "fchrCode"));
                Assert.Equal(DateTime.Today, DateTime.Parse(((IValueControl)Find(form, "fdtmDate")).ControlValue).Date);

                ExUltraGrid grid = form.init.DGrid;
                Assert.Equal("NAME382", grid.Name);
                Assert.Equal(0, Detail(grid).Rows.Count);
                UltraGridBand band = grid.DisplayLayout.Bands[0];
                Assert.True(band.Columns["fchrItemID"].Hidden);
                Assert.Equal("数量", band.Columns["flotQuantity"].Header.Caption);
                Assert.False(band.Columns["flotMoney"].Hidden);
            }
        }

        [Fact]
        public void ALineFilledInTheGridGetsItsAmountFromTheTemplateRule()
        {
            using (frmMain form = Open())
            {
                ExUltraGrid grid = form.init.DGrid;
                DataTable detail = Detail(grid);
                detail.Rows.Add(detail.NewRow());
                detail.Rows.Add(detail.NewRow());
                Application.DoEvents();

                FillLine(grid, 1, Guid.NewGuid().ToString(), 3, 2.5);
                Assert.Equal(0, grid.CurrentRowIndex);
                Assert.Equal(7.5, Convert.ToDouble(detail.Rows[1]["flotMoney"]));
                Assert.Equal(DBNull.Value, detail.Rows[0]["flotMoney"]);

                FillLine(grid, 0, Guid.NewGuid().ToString(), 4, 1.25);
                Assert.Equal(5.0, Convert.ToDouble(detail.Rows[0]["flotMoney"]));
                Assert.Equal("5", grid.Rows[0].Cells["flotMoney"].Text.TrimEnd('0').TrimEnd('.'));
            }
        }

        [Fact]
        public void SaveWritesTheVoucherWithANewNumberAndClearsTheScreen()
        {
            string memo = "界面保存" + Guid.NewGuid().ToString("N").Substring(0, 8);
            try
            {
                using (frmMain form = Open())
                using (MessageBoxes boxes = new MessageBoxes())
                {
                    ((IValueControl)Find(form, "fchrMemo")).ControlValue = memo;
                    ExUltraGrid grid = form.init.DGrid;
                    DataTable detail = Detail(grid);
                    detail.Rows.Add(detail.NewRow());
                    detail.Rows.Add(detail.NewRow());
                    Application.DoEvents();
                    FillLine(grid, 0, Guid.NewGuid().ToString(), 3, 2.5);

                    // The returned string contains the new voucher's ID, and the head row is found
                    // by the unique memo.
                    string result = form.SaveVoucher("Save_OtherIn");

                    DataTable head = Store.Query("SELECT fchrInOutVouchID, fchrCode, fchrVouchType, fdtmDate FROM InOutVouch WHERE fchrMemo = @p0", memo);
                    Assert.Equal(1, head.Rows.Count);
                    string code = head.Rows[0]["fchrCode"].ToString();
                    Assert.Matches("^QR" + DateTime.Today.ToString("yyyyMMdd") + "[0-9]{4}$", code);
                    Assert.Equal("C18", head.Rows[0]["fchrVouchType"]);
                    Assert.Contains(head.Rows[0]["fchrInOutVouchID"].ToString(), result);

                    DataTable lines = Store.Query("SELECT flotQuantity, flotPrice, flotMoney FROM InOutVouchDetail WHERE fchrInOutVouchID = @p0", head.Rows[0]["fchrInOutVouchID"]);
                    Assert.Equal(1, lines.Rows.Count);
                    // The 3 × 2.5 worked out by the grid rule reaches the database as 7.5.
                    Assert.Equal(7.5, Convert.ToDouble(lines.Rows[0]["flotMoney"]));

                    // The screen says what it saved (the number, not the ID) and is cleared for the next voucher.
                    Assert.Single(boxes.Texts);
                    Assert.Equal("保存成功！\n单据号:" + code + "\n", boxes.Texts[0]);
                    Assert.Equal(0, detail.Rows.Count);
                    Assert.Equal("", ((IValueControl)Find(form, "fchrMemo")).ControlValue);
                }
            }
            finally
            {
                // This runs even if an assertion fails, and it removes every voucher with this
                // memo.
                Store.DeleteInOutVouchers("fchrMemo", memo);
            }
        }

        [Fact]
        public void AVoucherWithoutLinesIsNotSaved()
        {
            string memo = "无明细" + Guid.NewGuid().ToString("N").Substring(0, 8);
            using (frmMain form = Open())
            using (MessageBoxes boxes = new MessageBoxes())
            {
                ((IValueControl)Find(form, "fchrMemo")).ControlValue = memo;

                // With no detail lines, the save returns an empty string, shows one message and
                // writes no head row.
                Assert.Equal("", form.SaveVoucher("Save_OtherIn"));

                Assert.Equal(new[] { "单据没有明细，不能保存！" }, boxes.Texts.ToArray());
                Assert.Equal(0, Store.Query("SELECT 1 FROM InOutVouch WHERE fchrMemo = @p0", memo).Rows.Count);
            }
        }
    }
}
