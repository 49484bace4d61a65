using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using Xunit;

namespace UFIDA.Retail.Discount.Tests
{
    /// <summary>
    /// The save's check of the sale's serial numbers (使用序列号, with the number count and status controlled):
    /// each number must be in stock (viewSerialNoInVouch) for the line's item; without positions every given
    /// attribute is compared, with positions the line's position and only the attributes the item is kept by.
    /// </summary>
    public class SerialNumberTests : IDisposable
    {
        private readonly Store store = new Store();
        private readonly string item = Guid.NewGuid().ToString();
        private readonly string sn = "SN" + Guid.NewGuid().ToString("N").Substring(0, 12);

        public SerialNumberTests()
        {
            string vouch = Guid.NewGuid().ToString();
            string line = Guid.NewGuid().ToString();
            store.Insert("Item", "fchrItemID", item, "fchrItemCode", "SN" + item.Substring(0, 8), "fchrItemName", "手机",
                "fbitSerialNo", 1, "fbitBatch", 0, "fbitValidDay", 0, "fbitfree1", 0);
            store.Insert("InOutVouch", "fchrInOutVouchID", vouch, "fchrCode", "SNTEST" + sn, "fchrVouchType", "C18");
            store.Insert("InOutVouchDetail", "fchrInOutVouchDetailID", line, "fchrInOutVouchID", vouch, "fchrItemID", item,
                "flotQuantity", 1, "fchrPosID", "POS-A", "fchrfree1", "黑色");
            store.Insert("InOutSerialNO", "fchrID", Guid.NewGuid().ToString(), "fchrReceiptID", vouch, "fchrReceiptDetailID", line, "fchrSN", sn);
            Parameters("1", "0");
        }

        public void Dispose()
        {
            Parameters("0", "0");
            store.Dispose();
        }

        private static void Parameters(string serialNumbers, string positions)
        {
            SysPara.AddSysPara("IsSerialNO", serialNumbers);
            SysPara.AddSysPara("InOutVouchCtrlSN_Quantity", serialNumbers);
            SysPara.AddSysPara("InOutVouchCtrlSN_Status", serialNumbers);
            SysPara.AddSysPara("IsPosManage", positions);
        }

        /// <summary>The save's check of every line; the message boxes it shows are closed.</summary>
        private static bool Check(ItemData items)
        {
            int row = -1;
            using (Timer timer = new Timer())
            {
                timer.Interval = 100;
                timer.Tick += delegate
                {
                    foreach (Form form in new List<Form>(Forms()))
                    {
                        form.Close();
                    }
                };
                timer.Start();
                return items.CheckFreeSuccee(false, ref row);
            }
        }

        private static IEnumerable<Form> Forms()
        {
            foreach (Form form in Application.OpenForms)
            {
                yield return form;
            }
        }

        [Fact]
        public void EachSerialNumberMustBeInStockForTheLine()
        {
            Sale sale = new Sale();
            ModelItem line = sale.Add(item, "手机", 1, 1999);
            line.IsSerialNo = true;
            line.RetailVouchDetailID = Guid.NewGuid().ToString();
            line.ItemRow["fchrPosID"] = "POS-A";
            line.ItemRow["fchrFree1"] = "白色";
            DataSet ds = new DataSet();
            ds.Tables.Add(sale.Items);
            DataTable serials = ds.Tables.Add("DTSerialNo");
            serials.Columns.Add("fchrReceiptDetailID");
            serials.Columns.Add("fchrSN");
            serials.Columns.Add("fchrErrorInfo");
            serials.Rows.Add(line.RetailVouchDetailID, sn, "");

            // The stock's number is black: compared without positions, the white line's number is not in stock.
            Assert.False(Check(sale.Items));
            Assert.NotEqual("", serials.Rows[0]["fchrErrorInfo"]);

            // With positions the item's colour is not compared (it is not kept by colour), the position is.
            Parameters("1", "1");
            Assert.True(Check(sale.Items));
            line.ItemRow["fchrPosID"] = "POS-B";
            Assert.False(Check(sale.Items));
        }
    }
}
