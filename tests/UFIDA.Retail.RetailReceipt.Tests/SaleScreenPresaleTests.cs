using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.GatheringReceipt.Tests;
using Xunit;

namespace UFIDA.Retail.RetailReceipt.Tests
{
    public sealed partial class SaleScreenTests
    {
        /// <summary>
        /// Presale (IsPreSale, as 参数设置 switches it on): the presale key takes the delivery details, the item is
        /// scanned and a deposit paid; the presale is saved with its deposit and takes no stock. The delivery key lists it,
        /// the picked one comes back with its item and the balance is paid: delivered, the stock taken.
        /// </summary>
        [Fact]
        public void APresaleIsTakenPaidAndDeliveredAndTakesTheStockAtDelivery()
        {
            string item = AddItem("6939000000127", "T039P", "测试预售品", 50);
            AddStock(item, 10);
            SysPara.AddSysPara("IsPreSale", "1");
            SysPara.AddSysPara("fbitRetailPre", true);
            SysPara.AddSysPara("fbitRetailDeliver", true);
            SysPara.AddSysPara("RetailVouchPrintAfterSave", "0");
            OpenScreen();
            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("FormUHSetting", delegate(Form form) { ((UFormBase)form).btnOK.PerformClick(); });
                PressKey(Keys.Control | Keys.O);
                Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
            }
            Assert.Equal(1, screen.ItemData.PresellState);
            Scan("6939000000127");
            Pay(Keys.F2, "20");
            DataRow presale = Query("SELECT fchrCode, fintPresellState, flotMoneySum, flotGatheringMoney FROM RetailVouch WHERE fchrRetailVouchID = @p0", SaleOf(item)["fchrRetailVouchID"]).Rows[0];
            Assert.Equal(2, Convert.ToInt32(presale["fintPresellState"]));
            Assert.Equal(50d, Convert.ToDouble(presale["flotMoneySum"]));
            Assert.Equal(20d, Convert.ToDouble(presale["flotGatheringMoney"]));
            Assert.Equal(10d, Stock(item));

            using (Dialogs dialogs = new Dialogs())
            {
                dialogs.On("frmSelect", delegate(Form form)
                {
                    TextBox filter = Dialogs.Field<TextBox>(form, "txtFilter");
                    filter.Text = Convert.ToString(presale["fchrCode"]);
                    Dialogs.Key(filter, Keys.Enter);
                    Dialogs.Field<Button>(form, "btnOK").PerformClick();
                });
                PressKey(Keys.Control | Keys.U);
                Assert.True(dialogs.Messages.Count == 0, string.Join(" | ", dialogs.Messages.ToArray()));
            }
            Assert.Equal(1, screen.ItemData.Count);
            Pay(Keys.F2, "30");
            DataRow delivered = Query("SELECT fintPresellState, flotGatheringMoney FROM RetailVouch WHERE fchrRetailVouchID = @p0", SaleOf(item)["fchrRetailVouchID"]).Rows[0];
            Assert.Equal(4, Convert.ToInt32(delivered["fintPresellState"]));
            Assert.Equal(50d, Convert.ToDouble(delivered["flotGatheringMoney"]));
            Assert.Equal(9d, Stock(item));
        }

        /// <summary>
        /// The presale, delivery and cancel keys on a bill that already has lines say so and leave the bill a plain
        /// sale with its lines.
        /// </summary>
        [Fact]
        public void ThePresaleKeysOnABillWithLinesSaySoAndKeepTheSale()
        {
            AddItem("6939000000134", "T039Q", "测试预售品乙", 50);
            SysPara.AddSysPara("IsPreSale", "1");
            SysPara.AddSysPara("fbitRetailPre", true);
            SysPara.AddSysPara("fbitRetailDeliver", true);
            SysPara.AddSysPara("fbitRetailReturn", true);
            OpenScreen();
            Scan("6939000000134");
            using (Dialogs dialogs = new Dialogs())
            {
                foreach (Keys key in new[] { Keys.O, Keys.U, Keys.T })
                {
                    PressKey(Keys.Control | key);
                    Dialogs.Pump(300);
                }
                Assert.Equal(new[] { "单据中已有商品，不能预订！", "单据中已有商品，不能发货！", "单据中已有商品，不能退订！" }, dialogs.Messages);
            }
            Assert.Equal(0, screen.ItemData.PresellState);
            Assert.Equal(1, screen.ItemData.Count);
        }
    }
}
