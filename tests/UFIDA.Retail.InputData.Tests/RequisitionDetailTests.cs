/*
 * Opens the requisition screen, and while its detail window is open a WinForms timer enters the
 * same item twice through that window. Screen's own timer answers the duplicate question Yes and
 * records its text. After the click returns, the test saves and counts the item's detail rows in
 * the store database. The item is seeded with a code unique to the instance, and Dispose deletes
 * its requisitions through their detail rows before deleting the details themselves.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using UFIDA.Retail.DataAccess.Tests;
using Xunit;

namespace UFIDA.Retail.InputData.Tests
{
    /// <summary>
    /// The requisition's 明细录入 (单据_要货申请单: the entry window titled 新增, its item looked up by 条码 with
    /// FullValueOp): a second line of an item with the same date wanted and memo is questioned by
    /// InputBarCodeData.CheckRequireDetail; answered Yes, both lines are kept and saved.
    /// </summary>
    public class RequisitionDetailTests : IDisposable
    {
        private readonly string item = Guid.NewGuid().ToString();
        private readonly string itemCode = "REQ" + Guid.NewGuid().ToString("N").Substring(0, 10);

        public RequisitionDetailTests()
        {
            Store.Open();
            Store.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName, flotQuotePrice, fbitNoUsed, ftinItemModel) VALUES (@p0, @p1, '要货测试商品', 2.5, 0, 1)", item, itemCode);
        }

        public void Dispose()
        {
            Store.Execute("DELETE FROM RequireVouch WHERE fchrRequireVouchID IN (SELECT fchrRequireVouchID FROM RequireVouchDetail WHERE fchrItemID = @p0)", item);
            Store.Execute("DELETE FROM RequireVouchDetail WHERE fchrItemID = @p0", item);
            Store.Execute("DELETE FROM Item WHERE fchrItemID = @p0", item);
        }

        [Fact]
        public void ASecondLineOfTheSameItemIsQuestioned()
        {
            using (Screen screen = new Screen("单据_要货申请单"))
            {
                int lines = 0;
                bool busy = false;
                // Polls every 50 ms on the UI thread; busy keeps a tick from queuing a second
                // entry while one is still pending.
                Timer timer = new Timer();
                timer.Interval = 50;
                timer.Tick += delegate
                {
                    frmDetail detail = Application.OpenForms.OfType<frmDetail>().FirstOrDefault(f => f.Visible);
                    if (detail == null || busy) return;
                    busy = true;
                    detail.BeginInvoke((MethodInvoker)delegate
                    {
                        // After two finished lines, the next pass closes the window instead of
                        // adding a line.
                        if (lines == 2)
                        {
                            detail.Close();
                            return;
                        }
                        // Typed and left as a cashier does: the field looks the item up.
                        RefControl barcode = (RefControl)HandleEventHelper.FindControl("条码", detail);
                        // Selecting the barcode box first and then the quantity box makes the
                        // barcode field lose focus after its text is set.
                        barcode.TextBox.Select();
                        barcode.TextBox.Text = itemCode;
                        ((Control)HandleEventHelper.FindControl("flotQuantity", detail)).Select();
                        ((IValueControl)HandleEventHelper.FindControl("flotQuantity", detail)).ControlValue = "2";
                        // Finish commits the line with quantity 2, and lines counts it for the
                        // check above.
                        CommandButton command = (CommandButton)HandleEventHelper.FindControl("cmdDetail", detail);
                        ((Button)command.GetButton(DetailCommand.Finish)).PerformClick();
                        lines++;
                        busy = false;
                    });
                };
                timer.Start();
                screen.Click("btnDetail");
                timer.Stop();
                // Only the second line raises the question, so exactly one message is expected.
                Assert.Equal(new[] { "已经存在相同商品、单位、到货日期和备注的记录，是否继续？" }, screen.Messages.ToArray());
                screen.Click("btnSave");
            }
            Assert.Equal(2, Store.Query("SELECT flotQuantity FROM RequireVouchDetail WHERE fchrItemID = @p0", item).Rows.Count);
        }
    }
}
