using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Windows.Forms;
using Xunit;

namespace UFIDA.Retail.DualView.Tests
{
    public class FormDualViewTests
    {
        // A sale as the sale screen hands it on (Tools.DisplayDoubleScreen → MainWindow.DisplayHandler):
        // the form's Tag and RefreshForm. Its lines fill the customer's grid and totals, the current
        // line shows in the sale panel; an empty sale clears both.
        [Fact]
        public void SaleLinesReachTheCustomerScreen()
        {
            using (FormDualView form = new FormDualView())
            {
                form.DesignModel = false;
                form.Show();

                DataTable lines = new DataTable();
                foreach (string column in new[] { "fchrItemCode", "fchrItemName", "fchrUnitName" })
                {
                    lines.Columns.Add(column);
                }
                foreach (string column in new[] { "flotQuantity", "flotPrice", "flotQuotePrice", "flotMoney" })
                {
                    lines.Columns.Add(column, typeof(double));
                }
                lines.Rows.Add("0101", "矿泉水", "瓶", 2, 1.5, 2, 3);
                lines.Rows.Add("0102", "面包", "个", 1, 4.5, 5, 4.5);
                form.Tag = new Dictionary<string, object>
                {
                    { "RetailInfo", lines }, { "ItemCode", "0102" }, { "ItemName", "面包" }, { "UnitName", "个" },
                    { "Quantity", "1.00" }, { "Price", "4.50" }, { "FactSellMoney", "4.50" },
                    { "FactSellMoneyTotal", "7.50" }, { "QuantityTotal", "3.00" }
                };
                form.RefreshForm();

                DataGridView grid = (DataGridView)form.ucMain.Controls.Find("dataGridViewRetail", true)[0];
                Assert.Equal(2, grid.Rows.Count);
                Assert.Equal("矿泉水", grid.Rows[0].Cells["ColItemName"].Value);
                Assert.Equal(4.5, grid.Rows[1].Cells["ColAmount"].Value);
                Assert.Equal(1, grid.CurrentRow.Index);
                Assert.Equal("7.50", form.ucMain.Controls.Find("lblAmount", true)[0].Text);
                Assert.Equal("3.00", form.ucMain.Controls.Find("lblQuantity", true)[0].Text);
                Assert.Equal("面包", form.ucRetail.Controls.Find("lblItemName", true)[0].Text);
                Assert.Equal("4.50", form.ucRetail.Controls.Find("lblAmount", true)[0].Text);
                Assert.True(form.ucRetail.IsRetail);

                form.Tag = null;
                form.RefreshForm();
                Assert.Equal(0, grid.Rows.Count);
                Assert.Equal(string.Empty, form.ucRetail.Controls.Find("lblItemName", true)[0].Text);
                Assert.False(form.ucRetail.IsRetail);
            }
        }

        // The layout staff set in design mode is saved under Data/XML/Config/Custom and is the next
        // screen's layout: here the promotions area shown only during a sale.
        [Fact]
        public void SavedLayoutIsTheNextScreensLayout()
        {
            Saving("ucText", () =>
            {
                using (FormDualView design = new FormDualView())
                {
                    design.Show();
                    design.ucText.Config.PlayerVisible = PlayerVisible.RetailShown;
                    design.ucText.SaveConfigToFile();
                }

                using (FormDualView form = new FormDualView())
                {
                    form.DesignModel = false;
                    form.Show();
                    Assert.Equal(PlayerVisible.RetailShown, form.ucText.Config.PlayerVisible);
                    Assert.False(form.ucText.Visible);

                    form.Tag = new Dictionary<string, object> { { "ItemName", "面包" } };
                    form.RefreshForm();
                    Assert.True(form.ucText.Visible);
                }
            });
        }

        // 确定 in the settings window saves every area; the next screen keeps the font each area showed
        // (the sale grid's area, whose totals row is laid out for it).
        [Fact]
        public void SavedSettingsKeepTheAreasFont()
        {
            Saving("ucMain", () =>
            {
                System.Drawing.Font shown;
                using (FormDualView design = new FormDualView())
                {
                    design.Show();
                    shown = design.ucMain.Font;
                    design.ucMain.SaveConfigToFile();
                }

                using (FormDualView form = new FormDualView())
                {
                    form.DesignModel = false;
                    form.Show();
                    Assert.Equal(shown.Size, form.ucMain.Font.Size);
                    Assert.Equal(shown.Style, form.ucMain.Font.Style);
                }
            });
        }

        // Runs a test that saves an area's settings file, then puts the folder back as it was.
        private static void Saving(string area, Action test)
        {
            string dir = Path.Combine(new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.FullName, "Data", "XML", "Config", "Custom");
            string file = Path.Combine(dir, area + ".cfg");
            string made = Directory.Exists(dir) ? null : Directory.Exists(Path.GetDirectoryName(dir)) ? dir : Path.GetDirectoryName(dir);
            byte[] kept = File.Exists(file) ? File.ReadAllBytes(file) : null;
            try
            {
                test();
                Assert.True(File.Exists(file));
            }
            finally
            {
                if (kept != null)
                {
                    File.WriteAllBytes(file, kept);
                }
                else if (made != null)
                {
                    Directory.Delete(made, true);
                }
                else
                {
                    File.Delete(file);
                }
            }
        }
    }
}
