using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Discount;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.GatheringReceipt.Tests;
using UFIDA.Retail.PosPrint.Tests;
using Xunit;

namespace UFIDA.Retail.RetailReceipt.Tests
{
    /// <summary>
    /// The cashier's sale screen: opened from its menu row as the control panel opens a business window,
    /// items scanned into the item box, a line's quantity changed with the quantity key; a sale paid in the
    /// payment screen, a return, a sale held and resumed, each saved and printed as the program does; the menu's
    /// sale settings and day-end close dialogs.
    /// </summary>
    public sealed partial class SaleScreenTests : IDisposable
    {
        private const string ConnectionString = "Data Source=127.0.0.1,1433;Initial Catalog=RetailStore;User ID=sa;Password=RetailPos1;Connect Timeout=30";
        private static readonly string Root = Path.GetFullPath(Path.Combine(Application.StartupPath, ".."));
        private static readonly string Template = Path.Combine(Root, "Data/XML/Receipt/单据_零售单模板.xml");
        private const string CashSettleID = "00000000-0000-0000-0001-000000000001";
        private readonly List<string> items = new List<string>();
        private readonly List<string> sales = new List<string>();
        private readonly byte[] template = File.ReadAllBytes(Template);
        private readonly Form mainWindow = new Form();
        private FormRetail screen;
        private DataTable closeSettings;
        private List<string> reportsBefore;

        public SaleScreenTests()
        {
            SysPara.AddSysPara("SysConn", ConnectionString);
            SysPara.AddSysPara("DataPath", Path.Combine(Root, "Data"));
            SysPara.AddSysPara("UICultureName", "zh-CN");
            // The store and its settings as the program loads them at its start, then the login's values.
            SysPara.LoadStoreDefine();
            SysPara.LoadSetting();
            // The receipt printer of the settings (the control panel's .exe.config): the CUPS PDF queue.
            SysPara.AddSysPara("PosPrintName", Printers.Pdf);
            // The administrator's rights, as the login keeps them.
            DataRow rights = Query("SELECT fbitAllowReturn, fbitAllowChange, fbitAllowNegative, fbitAllowOpenDrawer, fbitAllowRemedy FROM Operator WHERE fchrId = @p0", "00000000-0000-0000-0000-000000000001").Rows[0];
            SysPara.AddSysPara("fbitAllowReturn", rights["fbitAllowReturn"]);
            SysPara.AddSysPara("fbitReturnMustRefer", rights["fbitAllowChange"]);
            SysPara.AddSysPara("fbitAllowNegative", rights["fbitAllowNegative"]);
            SysPara.AddSysPara("fbitAllowOpenDrawer", rights["fbitAllowOpenDrawer"]);
            SysPara.AddSysPara("fbitAllowRemedy", rights["fbitAllowRemedy"]);
            SysPara.AddSysPara("操作员ID", "00000000-0000-0000-0000-000000000001");
            SysPara.AddSysPara("操作员名称", "测试员");
            SysPara.AddSysPara("OperatorName", "测试员");
            SysPara.AddSysPara("班次名称", "早班");
            SysPara.AddSysPara("班次ID", "Q0000000-0000-0000-0000-000000000001");
            SysPara.AddSysPara("营业员ID", "00000000-0000-0000-0000-000000000002");
            SysPara.AddSysPara("营业员名称", "营业员甲");
            SysPara.AddSysPara("EmployeeCode", "E01");
            SysPara.AddSysPara("LoginDate", DateTime.Now);
            SysPara.AddSysPara("AutoJumpNextLine", false);
        }

        [Fact]
        public void ScannedItemsAndAChangedQuantityMakeTheTotals()
        {
            AddItem("6939000000011", "T039A", "测试商品甲", 12.5);
            AddItem("6939000000028", "T039B", "测试商品乙", 3.2);
            OpenScreen();

            Scan("6939000000011");
            Scan("6939000000028");
            Assert.Equal(2, screen.ItemData.Count);
            Assert.Equal("T039A", screen.ItemData.Rows[0]["fchrItemCode"]);
            Assert.Equal(15.7, Math.Round(screen.ItemData.FactSellMoneyTotal, 2));

            // The second line is the current one after a scan; the quantity key asks for its new quantity.
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("frmInputBox", delegate(Form box)
                {
                    box.Controls.Find("txtInput", true)[0].Text = "3";
                    ((Button)box.Controls.Find("btnOK", true)[0]).PerformClick();
                });
                PressKey(Keys.F3);
                Dialogs.Pump(300);
            }

            Assert.Equal(3d, Convert.ToDouble(screen.ItemData.Rows[1]["flotQuantity"]));
            Assert.Equal(9.6, Math.Round(Convert.ToDouble(screen.ItemData.Rows[1]["flotMoney"]), 2));
            UControlShowTextNew totals = (UControlShowTextNew)screen.Controls.Find("ucRetailInfo", true)[0];
            Assert.Equal(4d, totals.Quantity);
            Assert.Equal(22.1, Math.Round(totals.Money, 2));
        }

        /// <summary>
        /// The totals box lies on the white of its panel: the names of its four rows and the 合计 and 优惠 amounts are
        /// drawn in other colours, so the cashier reads all four rows.
        /// </summary>
        [Fact]
        public void TheTotalsBoxShowsItsFourRowsOnItsPanel()
        {
            OpenScreen();
            UControlShowTextNew totals = (UControlShowTextNew)screen.Controls.Find("ucRetailInfo", true)[0];
            foreach (string label in new[] { "labQuantityName", "labMoneyName", "label1", "labTotalMoney", "label2", "labDiscountMoney" })
            {
                Assert.NotEqual(totals.Parent.BackColor.ToArgb(), totals.Controls.Find(label, true)[0].ForeColor.ToArgb());
            }
        }

        /// <summary>
        /// The shipped template's columns show each line's 单价 and 金额 whole on the 1280x1024 screen; the grid's own arrow
        /// buttons scroll nothing under Mono, so the grid shows a horizontal scroll bar to the columns past its edge.
        /// </summary>
        [Fact]
        public void TheLinesGridShowsEachLinesPriceAndAmount()
        {
            AddItem("6939000004601", "T046A", "测试商品甲", 12.5);
            AddItem("6939000004618", "T046B", "测试商品乙", 3.2);
            OpenScreen();
            Scan("6939000004601");
            Scan("6939000004618");
            UControlDataGrid grid = screen.myGridView;
            foreach (string column in new string[] { "flotPrice", "flotMoney" })
            {
                Assert.InRange(grid.GetColumnDisplayRectangle(grid.Columns[column].Index, false).Right, 0, grid.ClientSize.Width);
            }
            Assert.Contains(grid.Controls.OfType<HScrollBar>(), bar => bar.Visible);
        }

        /// <summary>
        /// A weighed item with 1.25 kg on the stand-in scale: the screen, on a page of the main window's tab
        /// control, connects to the scale when its page is shown; the line takes the weight and its amount
        /// (1.25 x 8.00), and the sale is saved so.
        /// </summary>
        [Fact]
        public void AWeighedItemIsSoldByTheScalesWeight()
        {
            string item = AddItem("6939000000103", "T039W", "测试称重品", 8);
            AddStock(item, 10);
            string port = Path.Combine(Environment.CurrentDirectory, "COM1");
            Process scale = Process.Start(new ProcessStartInfo("bash", string.Format("\"{0}\" \"{1}\" 1.25", Path.Combine(Root, "stubs", "SerialScale", "scale"), port)) { UseShellExecute = false });
            try
            {
                for (int i = 0; i < 50 && !File.Exists(port); i++)
                {
                    System.Threading.Thread.Sleep(100);
                }
                screen = (FormRetail)OpenFromMenu("0101");
                Crownwood.DotNetMagic.Controls.TabControl tabs = new Crownwood.DotNetMagic.Controls.TabControl { Dock = DockStyle.Fill };
                mainWindow.Controls.Add(tabs);
                mainWindow.Show();
                tabs.TabPages.Add(new Crownwood.DotNetMagic.Controls.TabPage("零售单", screen, false));
                Scan("6939000000103");
                for (int i = 0; i < 50 && Convert.ToDouble(screen.ItemData.Rows[0]["flotQuantity"]) != 1.25; i++)
                {
                    Dialogs.Pump(100);
                }
                Assert.Equal(1.25, Convert.ToDouble(screen.ItemData.Rows[0]["flotQuantity"]));
                Assert.Equal(10.0, Convert.ToDouble(screen.ItemData.Rows[0]["flotMoney"]), 2);
            }
            finally
            {
                Process.Start("kill", scale.Id.ToString()).WaitForExit();
                scale.WaitForExit();
            }
            Pay(Keys.F2, "10");
            DataRow line = Query("SELECT flotQuantity, flotMoney FROM RetailVouchDetail WHERE fchrRetailVouchID = @p0", SaleOf(item)["fchrRetailVouchID"]).Rows[0];
            Assert.Equal(1.25, Convert.ToDouble(line["flotQuantity"]));
            Assert.Equal(10.0, Convert.ToDouble(line["flotMoney"]), 2);
        }

        /// <summary>
        /// The touch screen's sale screen (IsTouchPanel): its item picker opens with the store's item categories, and a
        /// tap on a category and then on its item's button sells that item.
        /// </summary>
        [Fact]
        public void TheTouchSaleScreenSellsAnItemByTheButtonsOfItsCategories()
        {
            string type = Guid.NewGuid().ToString();
            Execute("INSERT INTO ItemType (fchrItemTypeID, fchrItemTypeCode, fchrItemType, fchrItemTypeName, fintLevel, fbitEnd) VALUES (@p0, N'T39', N'T39', N'测试类别', 1, 1)", type);
            string item = AddItem("6939000000394", "T039M", "测试馒头", 1.5);
            Execute("UPDATE Item SET fchrItemTypeID = @p0 WHERE fchrItemID = @p1", type, item);
            SysPara.AddSysPara("IsTouchPanel", true);
            try
            {
                OpenScreen();
                Control category = null;
                for (int i = 0; i < 100 && category == null; i++)
                {
                    Dialogs.Pump(50);
                    category = Find(screen, "测试类别");
                }
                Assert.NotNull(category);
                ((Button)category).PerformClick();
                Dialogs.Pump(100);
                Panel buttons = Dialogs.Field<Panel>(screen.FrmItemPicker, "ItemPanel");
                ((Button)buttons.Controls[0].Controls[0]).PerformClick();
                Dialogs.Pump(100);
                Assert.Equal(1, screen.ItemData.Count);
                Assert.Equal("T039M", screen.ItemData.Rows[0]["fchrItemCode"]);
            }
            finally
            {
                SysPara.AddSysPara("IsTouchPanel", false);
                Execute("DELETE FROM ItemType WHERE fchrItemTypeID = @p0", type);
            }
        }

        private static Control Find(Control parent, string text)
        {
            foreach (Control child in parent.Controls)
            {
                Control found = child.Text == text ? child : Find(child, text);
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }

        /// <summary>
        /// A scale label (a barcode rule: 22, five digits of item code, five of the amount it was weighed for, a check
        /// digit) typed into the item box gives its item for that amount, and the quantity the amount buys at its price.
        /// </summary>
        [Fact]
        public void AScaleLabelGivesItsItemWithTheAmountAndQuantity()
        {
            AddItem("6939000000110", "81234", "称重苹果", 10);
            string rule = Guid.NewGuid().ToString();
            Execute("INSERT INTO barCodeRule (fchrRuleID, fchrRuleCode, fintType, fintLen, fbitUsed, ftinBulkCargo) VALUES (@p0, 'T039SCALE', 0, 13, 1, 1)", rule);
            Execute("INSERT INTO barcoderuledetail (fchrRuleDetailID, fchrRuleID, fchrItemCode, fintStartPosition, fintLen, fintFormatType) VALUES (@p0, @p1, '1', 3, 5, 0), (@p2, @p1, '110', 8, 5, 0)",
                Guid.NewGuid().ToString(), rule, Guid.NewGuid().ToString());
            try
            {
                OpenScreen();
                Scan("2281234012505");
                Assert.Equal(1, screen.ItemData.Count);
                Assert.Equal("81234", screen.ItemData.Rows[0]["fchrItemCode"]);
                Assert.Equal(1.25, Convert.ToDouble(screen.ItemData.Rows[0]["flotQuantity"]), 6);
                Assert.Equal(12.5, Math.Round(screen.ItemData.FactSellMoneyTotal, 2));
            }
            finally
            {
                Execute("DELETE FROM barcoderuledetail WHERE fchrRuleID = @p0", rule);
                Execute("DELETE FROM barCodeRule WHERE fchrRuleID = @p0", rule);
            }
        }

        /// <summary>
        /// The cashier's sale: two items scanned, the save key opens the payment screen, 20 in cash is
        /// taken for 15.70 and the change shown; the sale and its payment are saved, the stock taken, the
        /// receipt printed on the receipt printer, and the screen is empty for the next customer.
        /// </summary>
        [Fact]
        public void ASalePaidInCashIsSavedTakesTheStockAndPrintsTheReceipt()
        {
            string first = AddItem("6939000000035", "T039C", "测试商品丙", 12.5);
            string second = AddItem("6939000000042", "T039D", "测试商品丁", 3.2);
            AddStock(first, 10);
            AddStock(second, 10);
            OpenScreen();
            Scan("6939000000035");
            Scan("6939000000042");
            Assert.Equal(2, screen.ItemData.Count);

            DateTime since = Printers.Now();
            string change = Pay(Keys.F2, "20");
            Assert.Equal("4.30", change);

            DataRow sale = SaleOf(first);
            Assert.StartsWith("LS", Convert.ToString(sale["fchrCode"]));
            Assert.Equal(0, Convert.ToInt32(sale["fbitNegative"]));
            Assert.Equal(15.7, Convert.ToDouble(sale["flotSaleGathered"]), 2);
            Assert.StartsWith("SK", Convert.ToString(sale["fchrGathCode"]));
            Assert.Equal(15.7, Convert.ToDouble(sale["flotGatheringMoney"]), 2);
            Assert.Equal(4.3, Convert.ToDouble(sale["flotChangeMoney"]), 2);
            Assert.Equal(2, Query("SELECT 1 FROM RetailVouchDetail WHERE fchrRetailVouchID = @p0", sale["fchrRetailVouchID"]).Rows.Count);
            DataTable paid = Query("SELECT flotMoney FROM GatheringVouchDetail WHERE fchrGatheringVouchID = @p0 ORDER BY flotMoney DESC", sale["fchrGatheringVouchID"]);
            Assert.Equal(new[] { 20.0, -4.3 }, paid.Rows.Cast<DataRow>().Select(r => Math.Round(Convert.ToDouble(r["flotMoney"]), 2)).ToArray());
            Assert.Equal(9d, Stock(first));
            Assert.Equal(9d, Stock(second));

            List<string> receipts = Printers.WaitForPrints(since, Convert.ToString(sale["fchrCode"]), 1);
            Assert.Single(receipts);
            foreach (string expected in new[] { "销售小票", "测试商品丙", "测试商品丁", "12.50", "3.20", "15.70", "20.00", "4.30" })
            {
                Assert.Contains(expected, receipts[0]);
            }
            Assert.Equal(0, screen.ItemData.Count);
        }

        /// <summary>The payment screen opens with the amount owed in its cash row; confirmed untouched, that amount is paid.</summary>
        [Fact]
        public void TheAmountThePaymentScreenOpensWithIsPaidWhenConfirmed()
        {
            string item = AddItem("6939000000165", "T029P", "测试商品丑", 12.5);
            AddStock(item, 10);
            OpenScreen();
            Scan("6939000000165");
            Assert.Equal("0.00", Pay(Keys.F2, null));
            DataRow sale = SaleOf(item);
            Assert.Equal(12.5, Convert.ToDouble(sale["flotGatheringMoney"]), 2);
            Assert.Equal(0d, Convert.ToDouble(sale["flotChangeMoney"]), 2);
        }

        /// <summary>The cashier confirms by keyboard: Return in the cash amount moves on, a second Return confirms.</summary>
        [Fact]
        public void ReturnTwiceInThePaymentScreenConfirms()
        {
            string item = AddItem("6939000000172", "T029R", "测试商品寅", 7.5);
            AddStock(item, 10);
            OpenScreen();
            Scan("6939000000172");
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("FormPay", delegate(Form form)
                {
                    FormPay pay = (FormPay)form;
                    pay.myGridView.CurrentCell = pay.myGridView["flotMoney", CashRow(pay)];
                    pay.myGridView.BeginEdit(true);
                    pay.myGridView.EditingControl.Focus();
                    for (int i = 0; i < 2 && pay.Visible; i++)
                    {
                        // A typed key goes first to the focused control's PreProcessMessage, as the message loop hands it.
                        Control focused = Focused(pay);
                        Message key = Message.Create(focused.Handle, 0x0100, (IntPtr)Keys.Return, IntPtr.Zero);
                        focused.PreProcessMessage(ref key);
                        Dialogs.Pump(200);
                    }
                    if (pay.Visible)
                    {
                        Dialogs.Field<UButton>(pay, "btnCancel").PerformClick();
                    }
                });
                PressKey(Keys.F2);
                Dialogs.Pump(300);
            }
            Assert.Equal(7.5, Convert.ToDouble(SaleOf(item)["flotGatheringMoney"]), 2);
        }

        /// <summary>
        /// The return dialog's quantity refused (a barcode typed after "-1") with Return: the refusal is told
        /// once, not again for the amount or after every OK, and the corrected quantity goes on.
        /// </summary>
        [Fact]
        public void ARefusedReturnQuantityIsToldAndTheDialogGoesOn()
        {
            SysPara.AddSysPara("fbitReturnMustRefer", 0);
            AddStock(AddItem("6939000000196", "T007N", "测试商品辰", 6.6), 10);
            OpenScreen();
            int told = 0;
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("frmReimbursement", delegate(Form form)
                {
                    TextBox box = Dialogs.InnerBox(Dialogs.Field<UNumbericText>(form, "txtQuantity"));
                    using (Timer corrector = new Timer { Interval = 100 })
                    {
                        // Should the message come back without end, the cashier's correction ends it.
                        corrector.Tick += delegate { if (dialogs.Messages.Count > 6) box.Text = "-1"; };
                        corrector.Start();
                        box.Focus();
                        box.Text = "-16901234567890";
                        Dialogs.Key(box, Keys.Return);
                        Dialogs.Pump(1000);
                    }
                    told = dialogs.Messages.Count;
                    box.Text = "-1";
                    Dialogs.Key(box, Keys.Return);
                    Dialogs.Pump(300);
                    Dialogs.Field<UButton>(form, "btnOK").PerformClick();
                });
                dialogs.On("FormSelectReturnType", delegate(Form form) { Dialogs.Field<UButton>(form, "btnMustRefer").PerformClick(); });
                PressKey(Keys.F5);
                Scan("6939000000196");
                Dialogs.Pump(300);
            }
            Assert.Equal(1, told);
            Assert.Equal(-6.6, Convert.ToDouble(screen.ItemData.Rows[0]["flotMoney"]), 2);
        }

        /// <summary>
        /// The return dialog's 取消 drops what was typed in it: the scanned item stays the one piece
        /// returned at its price that the scan put in, as the quantity prompt of a sale leaves its line.
        /// </summary>
        [Fact]
        public void TheReturnDialogsCancelLeavesTheScannedLineAsItWas()
        {
            SysPara.AddSysPara("fbitReturnMustRefer", 0);
            AddStock(AddItem("6939000000240", "T007Q", "测试商品午", 4.4), 10);
            OpenScreen();
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("frmReimbursement", delegate(Form form)
                {
                    Dialogs.InnerBox(Dialogs.Field<UNumbericText>(form, "txtQuantity")).Text = "-3";
                    Dialogs.Field<UButton>(form, "btnCancel").PerformClick();
                });
                dialogs.On("FormSelectReturnType", delegate(Form form) { Dialogs.Field<UButton>(form, "btnMustRefer").PerformClick(); });
                PressKey(Keys.F5);
                Scan("6939000000240");
                Dialogs.Pump(300);
            }
            Assert.Equal(-1d, Convert.ToDouble(screen.ItemData.Rows[0]["flotQuantity"]), 2);
            Assert.Equal(-4.4, Convert.ToDouble(screen.ItemData.Rows[0]["flotMoney"]), 2);
        }

        /// <summary>Return on an emptied amount of the payment grid moves on (a 0 is meant for it), with no error.</summary>
        [Fact]
        public void ReturnOnAnEmptyAmountInThePaymentScreenGoesOn()
        {
            string item = AddItem("6939000000189", "T029Z", "测试商品卯", 7.5);
            AddStock(item, 10);
            OpenScreen();
            Scan("6939000000189");
            Exception thrown = null;
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("FormPay", delegate(Form form)
                {
                    FormPay pay = (FormPay)form;
                    pay.myGridView.CurrentCell = pay.myGridView["flotMoney", CashRow(pay)];
                    pay.myGridView.BeginEdit(true);
                    pay.myGridView.EditingControl.Text = "";
                    pay.myGridView.EditingControl.Focus();
                    Control focused = Focused(pay);
                    Message key = Message.Create(focused.Handle, 0x0100, (IntPtr)Keys.Return, IntPtr.Zero);
                    try
                    {
                        focused.PreProcessMessage(ref key);
                    }
                    catch (Exception e)
                    {
                        thrown = e;
                    }
                    Dialogs.Pump(200);
                    Dialogs.Field<UButton>(pay, "btnCancel").PerformClick();
                });
                PressKey(Keys.F2);
                Dialogs.Pump(300);
                Assert.Empty(dialogs.Messages);
            }
            Assert.Null(thrown);
        }

        private static Control Focused(Control control)
        {
            foreach (Control child in control.Controls)
            {
                Control focused = Focused(child);
                if (focused != null)
                {
                    return focused;
                }
            }
            return control.Focused ? control : null;
        }

        /// <summary>
        /// Two customers in a row: after the first sale is paid the screen is empty and takes items again;
        /// the second sale, its line discounted on site, is paid and saved, and the reprint key prints the last
        /// receipt once more.
        /// </summary>
        [Fact]
        public void TwoSalesInARowAndTheLastReceiptReprinted()
        {
            string first = AddItem("6939000000103", "T039J", "测试商品癸", 3.5);
            string second = AddItem("6939000000110", "T039K", "测试商品子", 6.8);
            AddStock(first, 10);
            AddStock(second, 10);
            OpenScreen();
            Scan("6939000000103");
            Assert.Equal("1.50", Pay(Keys.F2, "5"));
            Assert.Equal(0, screen.ItemData.Count);
            Assert.True(screen.refItem.Enabled);

            // The second line discounted to 90% with F7 (an operator allowed down to 50%, as the login keeps it).
            Scan("6939000000110");
            SysPara.AddSysPara("fintDiscountType", 1);
            SysPara.AddSysPara("fintDiscountRatio", 50);
            SysPara.AddSysPara("fintDiscountRatioHighLimit", 100);
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("frmInputDiscount", delegate(Form box)
                {
                    ((UFIDA.Retail.Components.UNumbericText)box.Controls.Find("txtDiscountRate", true)[0]).ControlValue = "90";
                    ((Button)box.Controls.Find("btnOK1", true)[0]).PerformClick();
                });
                PressKey(Keys.F7);
                Dialogs.Pump(300);
            }
            Assert.Equal("3.88", Pay(Keys.F2, "10"));
            Assert.Equal(3.5, Convert.ToDouble(SaleOf(first)["flotSaleGathered"]), 2);
            DataRow sale = SaleOf(second);
            Assert.Equal(6.12, Convert.ToDouble(sale["flotSaleGathered"]), 2);

            DateTime since = Printers.Now();
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.Answer = DialogResult.Yes;
                PressKey(Keys.Control | Keys.P);
                Dialogs.Pump(300);
            }
            List<string> receipts = Printers.WaitForPrints(since, "重打第2次", 1);
            Assert.Single(receipts);
            Assert.Contains(Convert.ToString(sale["fchrCode"]), receipts[0]);
            Assert.Contains("6.12", receipts[0]);
        }

        /// <summary>
        /// A return without the original receipt: the return key and its mode, the item scanned as a
        /// returned line, the save key refunds it in cash. It is saved as a return slip (negative, TH)
        /// with its refund (TK), the stock comes back and the return receipt prints.
        /// </summary>
        [Fact]
        public void AReturnIsRefundedSavedAsAReturnSlipAndPutsTheStockBack()
        {
            string item = AddItem("6939000000059", "T039E", "测试商品戊", 8.8);
            AddStock(item, 10);
            // A cashier whose returns need not refer to a sale (the operator's 退货必须参照原单 off).
            SysPara.AddSysPara("fbitReturnMustRefer", 0);
            // ...who may not return: a supervisor, picked with his password, authorizes the return.
            SysPara.AddSysPara("fbitAllowReturn", 0);
            OpenScreen();
            string asked = null;
            using (Dialogs dialogs = new Dialogs { Answer = DialogResult.Yes })
            {
                dialogs.On("FormSelectReturnType", delegate(Form form) { Dialogs.Field<UButton>(form, "btnMustRefer").PerformClick(); });
                dialogs.On("frmInputOperator", delegate(Form form)
                {
                    asked = Dialogs.Field<Label>(form, "lblDesc").Text;
                    string key = UFIDA.Retail.Common.Tools.CreateEncryptKey();
                    string xml = "<r><fintExpired>-1</fintExpired><fdtmLastUpdated></fdtmLastUpdated><fbitAllowOpenDrawer>1</fbitAllowOpenDrawer><fbitAllowReturn>1</fbitAllowReturn><fbitAllowNegative>1</fbitAllowNegative><fbitAllowChange>0</fbitAllowChange><fchrId>S1</fchrId><fchrName>主管</fchrName><fchrSalt>" + key + "</fchrSalt><fchrPassword>" + UFIDA.Retail.Common.Tools.Encrypt("9", key) + "</fchrPassword></r>";
                    form.GetType().GetMethod("refEmployee_FillControl", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] { null, new gerenalEventAgrs("", "", "", xml, null) });
                    Dialogs.Field<UTextInfo>(form, "txtPassword1").ControlValue = "9";
                    form.GetType().GetMethod("btnOK_Click", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] { null, EventArgs.Empty });
                });
                dialogs.On("frmReimbursement", delegate(Form form) { Dialogs.Field<UButton>(form, "btnOK").PerformClick(); });
                PressKey(Keys.F5);
                Scan("6939000000059");
                Dialogs.Pump(300);
                Assert.Equal(new[] { "当前设置不允许退货，是否授权退货？" }, dialogs.Messages);
            }
            Assert.Equal("请授权人输入操作员和口令进行退货授权", asked);
            Assert.Equal(-8.8, Convert.ToDouble(screen.ItemData.Rows[0]["flotMoney"]), 2);

            DateTime since = Printers.Now();
            Pay(Keys.F2, "-8.8");

            DataRow back = SaleOf(item);
            Assert.StartsWith("TH", Convert.ToString(back["fchrCode"]));
            Assert.Equal(1, Convert.ToInt32(back["fbitNegative"]));
            Assert.StartsWith("TK", Convert.ToString(back["fchrGathCode"]));
            Assert.Equal(8.8, Convert.ToDouble(back["flotGatheringMoney"]), 2);
            // Refunded at once, it is not offered to 退款 again.
            Assert.Equal(2, Convert.ToInt32(Query("SELECT ftinPayment FROM RetailVouch WHERE fchrRetailVouchID = @p0", back["fchrRetailVouchID"]).Rows[0][0]));
            Assert.Equal(11d, Stock(item));
            List<string> receipts = Printers.WaitForPrints(since, Convert.ToString(back["fchrCode"]), 1);
            Assert.Single(receipts);
            Assert.Contains("退货小票", receipts[0]);
        }

        /// <summary>
        /// A return against the sale: two items sold, then the return key's 选单退货 lists what that sale
        /// (found by its number) can still give back; one line is picked and refunded. The return slip
        /// refers to the sale and to its line, its stock comes back, and the same line is not offered again.
        /// </summary>
        [Fact]
        public void ALineReturnedAgainstItsSaleIsRefundedOnceAndRefersToTheSale()
        {
            string first = AddItem("6939000000073", "T039G", "测试商品庚", 12.5);
            string second = AddItem("6939000000080", "T039H", "测试商品辛", 3.2);
            AddStock(first, 10);
            AddStock(second, 10);
            OpenScreen();
            Scan("6939000000073");
            Scan("6939000000080");
            Pay(Keys.F2, "20");
            DataRow sale = Query("SELECT v.fchrRetailVouchID, v.fchrCode, d.fchrRetailVouchDetailID FROM RetailVouch v INNER JOIN RetailVouchDetail d ON d.fchrRetailVouchID = v.fchrRetailVouchID WHERE d.fchrItemID = @p0", first).Rows[0];
            sales.Add(Convert.ToString(sale["fchrRetailVouchID"]));

            List<string> offered = ReturnAgainst(Convert.ToString(sale["fchrCode"]), "T039G");
            Assert.Equal(new[] { "T039G", "T039H" }, offered.ToArray());
            Assert.Equal(1, screen.ItemData.Count);
            Assert.Equal(-1d, Convert.ToDouble(screen.ItemData.Rows[0]["flotQuantity"]));
            Assert.Equal(-12.5, Convert.ToDouble(screen.ItemData.Rows[0]["flotMoney"]), 2);
            Pay(Keys.F2, "-12.5");

            DataTable back = Query("SELECT v.fchrRetailVouchID, v.fchrCode, v.fbitNegative, v.fchrCoRetailVouchID, d.fchrCoRetailDetailID, d.flotQuantity, g.fchrCode AS fchrGathCode, g.flotGatheringMoney FROM RetailVouch v INNER JOIN RetailVouchDetail d ON d.fchrRetailVouchID = v.fchrRetailVouchID LEFT JOIN GatheringVouch g ON g.fchrGatheringVouchID = v.fchrGatheringVouchID WHERE d.fchrItemID = @p0 AND v.fchrRetailVouchID <> @p1", first, sale["fchrRetailVouchID"]);
            Assert.Equal(1, back.Rows.Count);
            sales.Add(Convert.ToString(back.Rows[0]["fchrRetailVouchID"]));
            Assert.StartsWith("TH", Convert.ToString(back.Rows[0]["fchrCode"]));
            Assert.Equal(1, Convert.ToInt32(back.Rows[0]["fbitNegative"]));
            Assert.Equal(sale["fchrRetailVouchID"], back.Rows[0]["fchrCoRetailVouchID"]);
            Assert.Equal(sale["fchrRetailVouchDetailID"], back.Rows[0]["fchrCoRetailDetailID"]);
            Assert.Equal(-1d, Convert.ToDouble(back.Rows[0]["flotQuantity"]));
            Assert.StartsWith("TK", Convert.ToString(back.Rows[0]["fchrGathCode"]));
            Assert.Equal(12.5, Convert.ToDouble(back.Rows[0]["flotGatheringMoney"]), 2);
            Assert.Equal(10d, Stock(first));
            Assert.Equal(9d, Stock(second));

            // The returned line is not offered a second time; only the other one is left to return.
            offered = ReturnAgainst(Convert.ToString(sale["fchrCode"]), null);
            Assert.Equal(new[] { "T039H" }, offered.ToArray());
            Assert.Equal(0, screen.ItemData.Count);
        }

        /// <summary>
        /// The return key's 选单退货: the list of the sale's returnable lines is queried by the sale's number
        /// and the line of the item code given is ticked by a click on its 选择 box and taken onto the screen (none: the list is left).
        /// Returns the item codes the list offered.
        /// </summary>
        private List<string> ReturnAgainst(string saleCode, string itemCode)
        {
            List<string> offered = new List<string>();
            bool ticked = false;
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("FormSelectReturnType", delegate(Form form) { Dialogs.Field<UButton>(form, "btnNormal").PerformClick(); });
                dialogs.On("frmQuery", delegate(Form form)
                {
                    Dialogs.InnerBox(form.Controls.Find("fchrCode", true)[0]).Text = saleCode;
                    Dialogs.Field<Button>(form, "btnOk").PerformClick();
                });
                dialogs.On("frmList", delegate(Form form)
                {
                    ((Button)form.Controls.Find("btnQuery", true)[0]).PerformClick();
                    ExUltraGrid grid = ((ExPageGrid)((frmList)form).Init.ListGrid).DataGrid;
                    DataTable lines = ((DataSet)grid.DataSource).Tables[ApplicationConstraints.DetailTableName];
                    foreach (DataRow line in lines.Rows)
                    {
                        offered.Add(Convert.ToString(line["fchrItemCode"]));
                        if (Convert.ToString(line["fchrItemCode"]) == itemCode)
                        {
                            // The cashier clicks the line's 选择 box: it shows its tick.
                            DataGridView view = (DataGridView)grid.Controls[0];
                            DataGridViewCell box = view.Rows[lines.Rows.IndexOf(line)].Cells[ApplicationConstraints.SelectColumnName];
                            Rectangle place = view.GetCellDisplayRectangle(box.ColumnIndex, box.RowIndex, false);
                            IntPtr at = (IntPtr)(((place.Y + place.Height / 2) << 16) | (place.X + place.Width / 2));
                            MethodInfo wndProc = typeof(Control).GetMethod("WndProc", BindingFlags.Instance | BindingFlags.NonPublic);
                            wndProc.Invoke(view, new object[] { Message.Create(view.Handle, 0x201 /* WM_LBUTTONDOWN */, (IntPtr)1, at) });
                            wndProc.Invoke(view, new object[] { Message.Create(view.Handle, 0x202 /* WM_LBUTTONUP */, IntPtr.Zero, at) });
                            Application.DoEvents();
                            ticked = Convert.ToBoolean(box.EditedFormattedValue);
                        }
                    }
                    if (itemCode == null)
                    {
                        form.Close();
                        return;
                    }
                    ((Button)form.Controls.Find("btnOK", true)[0]).PerformClick();
                });
                PressKey(Keys.F5);
                Dialogs.Pump(300);
                Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
            }
            Assert.Equal(itemCode != null, ticked);
            return offered;
        }

        /// <summary>
        /// A sale put on hold with the hold key (it keeps a sale number), the screen cleared, then the
        /// same key with an empty screen lists the held sales; the one picked comes back with its item's name
        /// and unit, and paying it
        /// saves it under its number in the held one's place.
        /// </summary>
        [Fact]
        public void AHeldSaleIsResumedAndSavedInItsPlace()
        {
            string item = AddItem("6939000000066", "T039F", "测试商品己", 6.6);
            AddStock(item, 10);
            OpenScreen();
            string heldID;
            string heldCode;
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("FormSuspend", delegate(Form form) { Dialogs.Field<UButton>(form, "btnOK1").PerformClick(); });
                Scan("6939000000066");
                PressKey(Keys.F6);
                Assert.Equal(0, screen.ItemData.Count);
                DataRow held = SaleOf(item);
                heldID = Convert.ToString(held["fchrRetailVouchID"]);
                heldCode = Convert.ToString(held["fchrCode"]);
                Assert.Equal(2, Convert.ToInt32(held["fbitNegative"]));
                Assert.StartsWith("LS", heldCode);

                dialogs.On("frmSelect", delegate(Form form)
                {
                    TextBox filter = Dialogs.Field<TextBox>(form, "txtFilter");
                    filter.Text = heldCode;
                    Dialogs.Key(filter, Keys.Enter);
                    Dialogs.Field<Button>(form, "btnOK").PerformClick();
                });
                PressKey(Keys.F6);
                Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
            }
            Assert.Equal(1, screen.ItemData.Count);
            Assert.Equal("T039F", screen.ItemData.Rows[0]["fchrItemCode"]);
            Assert.Equal("测试商品己", screen.ItemData.Rows[0]["fchrItemName"]);
            Assert.Equal("个", screen.ItemData.Rows[0]["fchrUnitName"]);

            Pay(Keys.F2, "10");
            DataRow sale = SaleOf(item);
            Assert.NotEqual(heldID, Convert.ToString(sale["fchrRetailVouchID"]));
            Assert.Equal(heldCode, Convert.ToString(sale["fchrCode"]));
            Assert.Equal(0, Convert.ToInt32(sale["fbitNegative"]));
            Assert.Equal(9d, Stock(item));
        }

        /// <summary>
        /// The sale settings (零售单设置, a dialog of the menu): the item picker's share of the screen set to 80
        /// and saved with OK into the sale template, the rest kept; the sale screen opened next gives the picker
        /// that width.
        /// </summary>
        [Fact]
        public void TheSaleSettingsSavedWithOKShapeTheSaleScreen()
        {
            using (Form config = OpenFromMenu("0102"))
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("FormConfig", delegate(Form form)
                {
                    Dialogs.Field<ComboBox>(form, "cmbPercentage").SelectedItem = "80";
                    Dialogs.Field<Button>(form, "btOK").PerformClick();
                });
                config.ShowDialog(mainWindow);
                Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
            }
            // The picker's side, which the dialog shows only for the touch panel, keeps the template's value.
            System.Xml.XmlDocument saved = new System.Xml.XmlDocument();
            saved.Load(Template);
            Assert.Equal("Buttom", saved.SelectSingleNode("Root/ItemPicker/@Direction").Value);
            OpenScreen();
            Assert.Equal(700, Dialogs.Field<Panel>(screen, "GroupItemPick").Width);
        }

        /// <summary>
        /// The sale settings' 对齐方式 of a grid column: its right-aligned entry picked for 商品编码 and saved with OK
        /// is written to the template as Right and shown again when the dialog is opened anew; 数量, looked at on the way,
        /// stays Right.
        /// </summary>
        [Fact]
        public void AColumnsAlignmentPickedInTheSaleSettingsIsKept()
        {
            string shown = null;
            ConfigDialog(delegate(Form form)
            {
                TreeView columns = Dialogs.Field<TreeView>(form, "trColumn");
                columns.SelectedNode = columns.Nodes.Cast<TreeNode>().First(n => ((System.Xml.XmlElement)n.Tag).GetAttribute("MappingName") == "flotQuantity");
                columns.SelectedNode = columns.Nodes[0];
                Dialogs.Field<ComboBox>(form, "cbAlign").SelectedIndex = 2;
                Dialogs.Field<Button>(form, "btOK").PerformClick();
            });
            System.Xml.XmlDocument saved = new System.Xml.XmlDocument();
            saved.Load(Template);
            Assert.Equal("Right", saved.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrItemCode']/@Align").Value);
            Assert.Equal("Right", saved.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='flotQuantity']/@Align").Value);
            ConfigDialog(delegate(Form form)
            {
                ComboBox align = Dialogs.Field<ComboBox>(form, "cbAlign");
                shown = align.Text == (string)align.Items[2] ? "right" : align.Text;
                form.Close();
            });
            Assert.Equal("right", shown);
        }

        private void ConfigDialog(Action<Form> handler)
        {
            using (Form config = OpenFromMenu("0102"))
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("FormConfig", handler);
                config.ShowDialog(mainWindow);
                Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
            }
        }

        /// <summary>
        /// The day-end close (零售日报, a dialog of the menu), keeping held and unpaid sales: a paid sale is
        /// summed into a report (the sale keeps its ID) whose line for the item holds the sale's quantity and money.
        /// </summary>
        [Fact]
        public void TheDayEndCloseSumsThePaidSalesIntoAReport()
        {
            string item = AddItem("6939000000097", "T039I", "测试商品壬", 4.5);
            AddStock(item, 10);
            OpenScreen();
            Scan("6939000000097");
            Scan("6939000000097");
            Pay(Keys.F2, "10");
            string sale = Convert.ToString(SaleOf(item)["fchrRetailVouchID"]);
            screen.Dispose();
            screen = null;
            // The close sums every sale not yet closed and saves its settings: both are put back afterwards.
            closeSettings = Query("SELECT fchrID, fchrValue FROM BaseParameterData");
            reportsBefore = Query("SELECT fchrRetailReportID FROM RetailReport").Rows.Cast<DataRow>().Select(r => Convert.ToString(r[0])).ToList();

            using (Form close = OpenFromMenu("0103"))
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("frmRetailReport", delegate(Form form)
                {
                    Dialogs.Field<CheckBox>(form, "chkSuspend").Checked = false;
                    Dialogs.Field<CheckBox>(form, "chkNoPay").Checked = false;
                    Dialogs.Field<Button>(form, "btnOK").PerformClick();
                    form.Close();
                });
                close.ShowDialog(mainWindow);
                Assert.Contains("日结完成！", dialogs.Messages);
            }

            DataTable report = Query("SELECT d.flotQuantity, d.flotMoney FROM RetailVouch v INNER JOIN RetailReportDetail d ON d.fchrRetailReportID = v.fchrRetailReportID WHERE v.fchrRetailVouchID = @p0 AND d.fchrItemID = @p1", sale, item);
            Assert.Equal(1, report.Rows.Count);
            Assert.Equal(2d, Convert.ToDouble(report.Rows[0]["flotQuantity"]));
            Assert.Equal(9.0, Convert.ToDouble(report.Rows[0]["flotMoney"]), 2);
        }

        /// <summary>
        /// The day-end close dialog shows its stored batch size between its labels ("按 40 条记录汇总"), and the
        /// number is drawn on the screen, left of the spinner's buttons.
        /// </summary>
        [Fact]
        public void TheDayEndCloseShowsItsStoredBatchSize()
        {
            closeSettings = Query("SELECT fchrID, fchrValue FROM BaseParameterData");
            reportsBefore = Query("SELECT fchrRetailReportID FROM RetailReport").Rows.Cast<DataRow>().Select(r => Convert.ToString(r[0])).ToList();
            Execute("UPDATE BaseParameterData SET fchrValue = '40' WHERE fchrID = 'BBC52D43-71EE-493F-BA8D-3D0E8DDB3603'");
            string shown = null;
            int dark = 0;
            using (Form close = OpenFromMenu("0103"))
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("frmRetailReport", delegate(Form form)
                {
                    NumericUpDown count = Dialogs.Field<NumericUpDown>(form, "numMax");
                    shown = Dialogs.Field<Label>(form, "label1").Text + count.Text + Dialogs.Field<Label>(form, "label2").Text;
                    count.Refresh();
                    System.Drawing.Rectangle box = count.RectangleToScreen(new System.Drawing.Rectangle(0, 0, count.Width - 20, count.Height));
                    using (System.Drawing.Bitmap shot = new System.Drawing.Bitmap(box.Width, box.Height))
                    using (System.Drawing.Graphics graphics = System.Drawing.Graphics.FromImage(shot))
                    {
                        graphics.CopyFromScreen(box.Location, System.Drawing.Point.Empty, box.Size);
                        dark = Enumerable.Range(0, box.Width * box.Height).Count(i => shot.GetPixel(i % box.Width, i / box.Width).GetBrightness() < 0.4f);
                    }
                    form.Close();
                });
                close.ShowDialog(mainWindow);
            }
            Assert.Equal("按40条记录汇总", shown);
            Assert.True(dark > 0);
        }

        private void OpenScreen()
        {
            screen = (FormRetail)OpenFromMenu("0101");
            screen.Show();
            Application.DoEvents();
        }

        /// <summary>Presses the key that opens the payment screen, takes the money in cash and confirms; returns the change shown.</summary>
        private string Pay(Keys key, string cash)
        {
            string change = null;
            string outside = "";
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("FormPay", delegate(Form form)
                {
                    FormPay pay = (FormPay)form;
                    // The screen stands in the screen's working area, with its 取消 and 结算 inside it.
                    foreach (string name in new string[] { "btnCancel", "btnConfirm" })
                    {
                        Control button = Dialogs.Field<Control>(pay, name);
                        System.Drawing.Rectangle bounds = button.RectangleToScreen(button.ClientRectangle);
                        if (!Screen.PrimaryScreen.WorkingArea.Contains(bounds) || !pay.Bounds.Contains(bounds))
                        {
                            outside += name + " " + bounds + " in " + pay.Bounds + " ";
                        }
                    }
                    // No cash given: the amount the screen opens with is confirmed as it stands.
                    if (cash != null)
                    {
                        pay.myGridView.CurrentCell = pay.myGridView["flotMoney", CashRow(pay)];
                        pay.myGridView.BeginEdit(true);
                        pay.myGridView.EditingControl.Text = cash;
                        pay.myGridView.EndEdit();
                    }
                    change = pay.labEffectMoneyValue.Text;
                    Dialogs.Field<UButton>(pay, "btnConfirm").PerformClick();
                    if (pay.Visible)
                    {
                        // Not saved: the payment is cancelled so that the test ends.
                        Dialogs.Field<UButton>(pay, "btnCancel").PerformClick();
                    }
                });
                PressKey(key);
                Dialogs.Pump(300);
                Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
            }
            Assert.True(outside == "", outside + "outside " + Screen.PrimaryScreen.WorkingArea);
            return change;
        }

        /// <summary>The saved sale (or held sale) holding the item, with its payment.</summary>
        private DataRow SaleOf(string item)
        {
            DataTable sale = Query("SELECT v.fchrRetailVouchID, v.fchrCode, v.fbitNegative, v.fchrGatheringVouchID, v.flotGatheringMoney AS flotSaleGathered, g.fchrCode AS fchrGathCode, g.flotGatheringMoney, g.flotChangeMoney FROM RetailVouch v LEFT JOIN GatheringVouch g ON g.fchrGatheringVouchID = v.fchrGatheringVouchID WHERE v.fchrRetailVouchID IN (SELECT fchrRetailVouchID FROM RetailVouchDetail WHERE fchrItemID = @p0)", item);
            foreach (DataRow row in sale.Rows)
            {
                sales.Add(Convert.ToString(row["fchrRetailVouchID"]));
            }
            Assert.Equal(1, sale.Rows.Count);
            return sale.Rows[0];
        }

        private static double Stock(string item)
        {
            return Convert.ToDouble(Query("SELECT SUM(flotQuantity) FROM ItemStocks WHERE fchrItemID = @p0", item).Rows[0][0]);
        }

        private static int CashRow(FormPay pay)
        {
            foreach (DataGridViewRow row in pay.myGridView.Rows)
            {
                if (Convert.ToString(row.Cells["colSettleID"].Value) == CashSettleID)
                {
                    return row.Index;
                }
            }
            return -1;
        }

        /// <summary>The business window of a menu row, created as the control panel creates it: the
        /// row's assembly and class with (the main window, the row's template), or with none when the row has no template.</summary>
        private Form OpenFromMenu(string menuName)
        {
            DataTable menu = Query("SELECT m.fchrAssembly, m.fchrClassType, s.fchrTemplate FROM Menu m INNER JOIN SubMenu s ON s.fchrMenuName = m.fchrMenuName WHERE m.fchrMenuName = @p0", menuName);
            DataRow row = menu.Rows[0];
            string template = Convert.ToString(row["fchrTemplate"]);
            object[] args = template.Length > 0 ? new object[] { mainWindow, template } : null;
            return (Form)Activator.CreateInstance(Convert.ToString(row["fchrAssembly"]), Convert.ToString(row["fchrClassType"]), true,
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

        private string AddItem(string barcode, string code, string name, double price)
        {
            string id = Guid.NewGuid().ToString();
            items.Add(id);
            Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName, fchrBarCode, fchrUnitName, flotQuotePrice, ftinItemModel) VALUES (@p0, @p1, @p2, @p3, N'个', @p4, 1)",
                id, code, name, barcode, price);
            return id;
        }

        private static void AddStock(string item, double quantity)
        {
            Execute("INSERT INTO ItemStocks (fchrItemStocksID, fchrItemID, flotQuantity) VALUES (@p0, @p1, @p2)", Guid.NewGuid().ToString(), item, quantity);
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
            if (closeSettings != null)
            {
                foreach (DataRow setting in closeSettings.Rows)
                {
                    Execute("UPDATE BaseParameterData SET fchrValue = @p1 WHERE fchrID = @p0", setting["fchrID"], setting["fchrValue"]);
                }
                foreach (DataRow report in Query("SELECT fchrRetailReportID FROM RetailReport").Rows)
                {
                    if (!reportsBefore.Contains(Convert.ToString(report[0])))
                    {
                        Execute("UPDATE RetailVouch SET fchrRetailReportID = NULL WHERE fchrRetailReportID = @p0", report[0]);
                        Execute("DELETE FROM RetailReportDetail WHERE fchrRetailReportID = @p0", report[0]);
                        Execute("DELETE FROM RetailReport WHERE fchrRetailReportID = @p0", report[0]);
                    }
                }
            }
            foreach (string id in sales)
            {
                Execute("DELETE FROM GatheringVouchDetail WHERE fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM RetailVouch WHERE fchrRetailVouchID = @p0)", id);
                Execute("DELETE FROM GatheringVouch WHERE fchrGatheringVouchID IN (SELECT fchrGatheringVouchID FROM RetailVouch WHERE fchrRetailVouchID = @p0)", id);
                Execute("DELETE FROM RetailVouchDetail WHERE fchrRetailVouchID = @p0", id);
                Execute("DELETE FROM RetailVouch WHERE fchrRetailVouchID = @p0", id);
            }
            foreach (string id in items)
            {
                Execute("DELETE FROM ItemStocks WHERE fchrItemID = @p0", id);
                Execute("DELETE FROM Item WHERE fchrItemID = @p0", id);
            }
        }
    }
}
