/*
 * Runs frmSelect against the store database with two items whose codes start with a random prefix,
 * so only these rows match the filter text. The constructor opens Store and inserts the items, and
 * Dispose deletes them by ID. When the picker shows itself, Init blocks in a modal loop. A timer
 * started beforehand waits until the picker is visible, reads its grid and presses a button by
 * name, which ends the loop and lets the assertions run.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.DataAccess.Tests;
using Xunit;

namespace UFIDA.Retail.Components.Tests
{
    /// <summary>
    /// The item reference picker (frmSelect over Data/XML/Refer/商品.xml and the reference "商品" of the store
    /// database): the typed text finds the items, one match is taken at once, several are offered in the
    /// picker's grid and the chosen line is returned.
    /// </summary>
    public class ReferencePickerTests : IDisposable
    {
        /// <summary>
        /// RF plus eight upper-case hex digits; the item codes are this prefix plus 01 or 02.
        /// </summary>
        private readonly string prefix = "RF" + Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper();
        private readonly string[] ids = { Guid.NewGuid().ToString(), Guid.NewGuid().ToString() };

        public ReferencePickerTests()
        {
            Store.Open();
            Store.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName) VALUES (@p0, @p1, @p2)", ids[0], prefix + "01", "矿泉水");
            Store.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName) VALUES (@p0, @p1, @p2)", ids[1], prefix + "02", "苏打水");
        }

        public void Dispose()
        {
            Store.Execute("DELETE FROM Item WHERE fchrItemID IN (@p0, @p1)", ids[0], ids[1]);
        }

        [Fact]
        public void OneMatchIsTakenWithoutShowingThePicker()
        {
            using (frmSelect picker = new frmSelect())
            {
                picker.TemplateID = "商品";
                // The full code of the second item matches only that item, so Init returns without
                // the form ever being shown.
                picker.FilterText = prefix + "02";
                picker.Init();

                Assert.Equal(DialogResult.OK, picker.DialogResult);
                Assert.False(picker.Visible);
                Assert.Equal(ids[1], picker.RefID);
                Assert.Equal(prefix + "02", picker.RefNo);
                Assert.Equal("苏打水", picker.RefName);
            }
        }

        [Fact]
        public void SeveralMatchesAreOfferedAndTheChosenLineIsReturned()
        {
            using (frmSelect picker = new frmSelect())
            using (Timer chooser = new Timer())
            {
                int offered = -1;
                chooser.Interval = 50;
                chooser.Tick += delegate
                {
                    // Ticks before ShowDialog has made the picker visible do nothing, and the
                    // timer keeps running until it is.
                    if (!picker.Visible)
                    {
                        return;
                    }
                    // Stopping first keeps a later tick from clicking again while this click is
                    // handled.
                    chooser.Stop();
                    offered = picker.DataGrid.Rows.Count;
                    picker.DataGrid.CurrentRowIndex = 0;
                    ((Button)picker.Controls.Find("btnOK", true)[0]).PerformClick();
                };
                chooser.Start();
                picker.TemplateID = "商品";
                // The bare prefix matches both items.
                picker.FilterText = prefix;
                picker.Init();

                Assert.Equal(2, offered);
                Assert.Equal(DialogResult.OK, picker.DialogResult);
                // Choosing row 0 returns the item whose code ends in 01, so that item is listed
                // first.
                Assert.Equal(ids[0], picker.RefID);
                Assert.Equal(prefix + "01 - 矿泉水", picker.RefNo + " - " + picker.RefName);
            }
        }

        [Fact]
        public void NoMatchOffersAnEmptyPickerToSearchAgainOrCancel()
        {
            using (frmSelect picker = new frmSelect())
            using (Timer closer = new Timer())
            {
                int offered = -1;
                bool inside = false;
                closer.Interval = 50;
                closer.Tick += delegate
                {
                    if (!picker.Visible)
                    {
                        return;
                    }
                    closer.Stop();
                    offered = picker.DataGrid.Rows.Count;
                    Button cancel = (Button)picker.Controls.Find("btnCancel", true)[0];
                    // 确定 and 取消 stand inside the window, where a click reaches them.
                    inside = cancel.Parent.ClientRectangle.Contains(cancel.Bounds) && cancel.Parent.ClientRectangle.Contains(((Button)picker.Controls.Find("btnOK", true)[0]).Bounds);
                    cancel.PerformClick();
                };
                closer.Start();
                picker.TemplateID = "商品";
                // The suffix 99 matches no item, yet the picker still opens with an empty grid.
                picker.FilterText = prefix + "99";
                picker.Init();

                Assert.Equal(0, offered);
                Assert.True(inside);
                Assert.Equal(DialogResult.Cancel, picker.DialogResult);
                // Cancel leaves RefID as an empty string, not null.
                Assert.Equal("", picker.RefID);
            }
        }
    }
}
