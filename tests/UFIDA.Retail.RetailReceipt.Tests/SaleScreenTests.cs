using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;
using Xunit;

namespace UFIDA.Retail.RetailReceipt.Tests
{
    /// <summary>
    /// The cashier's sale screen: opened from its menu row as the control panel opens a business window,
    /// items scanned into the item box, a line's quantity changed with the quantity key.
    /// </summary>
    public sealed class SaleScreenTests : IDisposable
    {
        private const string ConnectionString = "Data Source=127.0.0.1,1433;Initial Catalog=RetailStore;User ID=sa;Password=RetailPos1;Connect Timeout=30";
        private static readonly string Root = Path.GetFullPath(Path.Combine(Application.StartupPath, ".."));
        private static readonly string Template = Path.Combine(Root, "Data/XML/Receipt/单据_零售单模板.xml");
        private readonly List<string> items = new List<string>();
        private readonly byte[] template = File.ReadAllBytes(Template);
        private readonly Form mainWindow = new Form();
        private FormRetail screen;

        public SaleScreenTests()
        {
            SysPara.AddSysPara("SysConn", ConnectionString);
            SysPara.AddSysPara("DataPath", Path.Combine(Root, "Data"));
            SysPara.AddSysPara("UICultureName", "zh-CN");
            SysPara.AddSysPara("StoreId", "00000000-0000-0000-0000-000000000039");
            SysPara.AddSysPara("StoreName", "测试门店");
            SysPara.AddSysPara("StoreType", "直营店");
            SysPara.AddSysPara("操作员ID", "00000000-0000-0000-0000-000000000001");
            SysPara.AddSysPara("操作员名称", "测试员");
            SysPara.AddSysPara("班次名称", "早班");
            SysPara.AddSysPara("营业员ID", "00000000-0000-0000-0000-000000000002");
            SysPara.AddSysPara("营业员名称", "营业员甲");
            SysPara.AddSysPara("EmployeeCode", "E01");
            SysPara.AddSysPara("LoginDate", DateTime.Now);
            SysPara.AddSysPara("PriceDecimalDigits", 2);
            SysPara.AddSysPara("QuantityDecimalDigits", 2);
            SysPara.AddSysPara("MoneyDecimalDigits", 2);
            SysPara.AddSysPara("IsTouchPanel", false);
            SysPara.AddSysPara("AutoJumpNextLine", false);
            SysPara.AddSysPara("IsCheckItemStocks", true);
            SysPara.AddSysPara("ReceiveMethod", "1");
        }

        [Fact]
        public void ScannedItemsAndAChangedQuantityMakeTheTotals()
        {
            AddItem("6939000000011", "T039A", "测试商品甲", 12.5);
            AddItem("6939000000028", "T039B", "测试商品乙", 3.2);
            screen = OpenFromMenu("0101");
            screen.Show();
            Application.DoEvents();

            Scan("6939000000011");
            Scan("6939000000028");
            Assert.Equal(2, screen.ItemData.Count);
            Assert.Equal("T039A", screen.ItemData.Rows[0]["fchrItemCode"]);
            Assert.Equal(15.7, Math.Round(screen.ItemData.FactSellMoneyTotal, 2));

            // The second line is the current one after a scan; the quantity key asks for its new quantity.
            AnswerQuantity("3");
            PressKey(Keys.F3);

            Assert.Equal(3d, Convert.ToDouble(screen.ItemData.Rows[1]["flotQuantity"]));
            Assert.Equal(9.6, Math.Round(Convert.ToDouble(screen.ItemData.Rows[1]["flotMoney"]), 2));
            UControlShowTextNew totals = (UControlShowTextNew)screen.Controls.Find("ucRetailInfo", true)[0];
            Assert.Equal(4d, totals.Quantity);
            Assert.Equal(22.1, Math.Round(totals.Money, 2));
        }

        /// <summary>The business window of a menu row, created as the control panel creates it: the
        /// row's assembly and class with (the main window, the row's template).</summary>
        private FormRetail OpenFromMenu(string menuName)
        {
            DataTable menu = Query("SELECT m.fchrAssembly, m.fchrClassType, s.fchrTemplate FROM Menu m INNER JOIN SubMenu s ON s.fchrMenuName = m.fchrMenuName WHERE m.fchrMenuName = @p0", menuName);
            DataRow row = menu.Rows[0];
            object[] args = new object[] { mainWindow, Convert.ToString(row["fchrTemplate"]) };
            return (FormRetail)Activator.CreateInstance(Convert.ToString(row["fchrAssembly"]), Convert.ToString(row["fchrClassType"]), true,
                BindingFlags.Default, null, args, CultureInfo.CurrentCulture, null).Unwrap();
        }

        /// <summary>A barcode typed into the item box and ended with Enter, as a scanner does.</summary>
        private void Scan(string barcode)
        {
            TextBox box = screen.refItem.TextBox.TextBox;
            box.Focus();
            box.Text = barcode;
            typeof(Control).GetMethod("OnKeyDown", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(box, new object[] { new KeyEventArgs(Keys.Return) });
            Application.DoEvents();
        }

        private void PressKey(Keys key)
        {
            Message message = new Message();
            typeof(Form).GetMethod("ProcessCmdKey", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(screen, new object[] { message, key });
            Application.DoEvents();
        }

        /// <summary>Types the quantity into the quantity box once it opens, and confirms it.</summary>
        private static void AnswerQuantity(string quantity)
        {
            Timer timer = new Timer { Interval = 100 };
            timer.Tick += delegate
            {
                foreach (Form form in new List<Form>(Application.OpenForms.Cast<Form>()))
                {
                    if (form.GetType().Name == "frmInputBox" && form.Visible)
                    {
                        timer.Stop();
                        Control input = form.Controls.Find("txtInput", true)[0];
                        input.Text = quantity;
                        ((Button)form.Controls.Find("btnOK", true)[0]).PerformClick();
                        timer.Dispose();
                        return;
                    }
                }
            };
            timer.Start();
        }

        private void AddItem(string barcode, string code, string name, double price)
        {
            string id = Guid.NewGuid().ToString();
            items.Add(id);
            Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName, fchrBarCode, fchrUnitName, flotQuotePrice, ftinItemModel) VALUES (@p0, @p1, @p2, @p3, N'个', @p4, 1)",
                id, code, name, barcode, price);
        }

        private static DataTable Query(string sql, params object[] values)
        {
            using (SqlConnection connection = new SqlConnection(ConnectionString))
            using (SqlCommand command = Command(connection, sql, values))
            using (SqlDataAdapter adapter = new SqlDataAdapter(command))
            {
                DataTable table = new DataTable();
                adapter.Fill(table);
                return table;
            }
        }

        private static void Execute(string sql, params object[] values)
        {
            using (SqlConnection connection = new SqlConnection(ConnectionString))
            using (SqlCommand command = Command(connection, sql, values))
            {
                connection.Open();
                command.ExecuteNonQuery();
            }
        }

        private static SqlCommand Command(SqlConnection connection, string sql, object[] values)
        {
            SqlCommand command = new SqlCommand(sql, connection);
            for (int i = 0; i < values.Length; i++)
            {
                command.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
            }
            return command;
        }

        public void Dispose()
        {
            if (screen != null)
            {
                screen.Dispose();
            }
            mainWindow.Dispose();
            // The screen writes its settings (and the folder it read them from) back into its template.
            File.WriteAllBytes(Template, template);
            foreach (string id in items)
            {
                Execute("DELETE FROM Item WHERE fchrItemID = @p0", id);
            }
        }
    }
}
