using System;
using System.Data;
using Xunit;

namespace UFIDA.Retail.DataAccess.Tests
{
    /// <summary>
    /// 其他入库单 saved through Data.Save with its data source template (Data/XML/DataSource/Save_OtherIn.xml)
    /// and its number from ReceiptNoRule's rule "其他入库单" (Data/XML/Assemblys/ReceiptNoRule.xml: QR + yyyyMMdd
    /// + four digits).
    /// </summary>
    public class VoucherSaveTests
    {
        public VoucherSaveTests()
        {
            Store.Open();
        }

        private static void Clean(string prefix)
        {
            Store.DeleteInOutVouchers("fchrCode", prefix + "%");
        }

        /// <summary>The voucher as the screen hands it over: table Main (one row) and table Detail.</summary>
        private static DataSet Voucher(DateTime date, string memo, params double[][] lines)
        {
            DataSet voucher = new DataSet();
            voucher.ExtendedProperties["TemplateID"] = "Save_OtherIn";
            DataTable main = voucher.Tables.Add("Main");
            foreach (string column in new[] { "fchrInOutVouchID", "fchrCode", "fchrVouchType", "fchrMemo" })
            {
                main.Columns.Add(column, typeof(string));
            }
            main.Columns.Add("fdtmDate", typeof(DateTime));
            main.Rows.Add("", "", "C18", memo, date);
            DataTable detail = voucher.Tables.Add("Detail");
            foreach (string column in new[] { "fchrInOutVouchDetailID", "fchrInOutVouchID", "fchrItemID" })
            {
                detail.Columns.Add(column, typeof(string));
            }
            foreach (string column in new[] { "flotQuantity", "flotPrice", "flotMoney" })
            {
                detail.Columns.Add(column, typeof(double));
            }
            foreach (double[] line in lines)
            {
                detail.Rows.Add("", "", Guid.NewGuid().ToString(), line[0], line[1], line[0] * line[1]);
            }
            return voucher;
        }

        [Fact]
        public void SaveWritesHeadAndLinesWithANewReceiptNumber()
        {
            DateTime date = new DateTime(2031, 3, 14, 9, 30, 0);
            Clean("QR20310314");
            try
            {
                Store.Execute("INSERT INTO InOutVouch (fchrInOutVouchID, fchrCode, fdtmDate, fchrVouchType) VALUES (@p0, @p1, @p2, @p3)",
                    Guid.NewGuid().ToString(), "QR203103140041", date, "C18");

                string outXml = "";
                string error = "";
                new Data().Save("<Data/>", Voucher(date, "到货入库", new[] { 3.0, 2.5 }, new[] { 4.0, 1.25 }), ref outXml, ref error);

                Assert.Equal("", error);
                DataTable head = Store.Query("SELECT fchrInOutVouchID, fchrCode, fchrVouchType, fchrMemo, fdtmDate FROM InOutVouch WHERE fchrMemo = @p0 AND fchrCode LIKE @p1", "到货入库", "QR20310314%");
                Assert.Equal(1, head.Rows.Count);
                string id = head.Rows[0]["fchrInOutVouchID"].ToString();
                Assert.Equal("QR203103140042", head.Rows[0]["fchrCode"]);
                Assert.Equal("C18", head.Rows[0]["fchrVouchType"]);
                Assert.Equal(date, (DateTime)head.Rows[0]["fdtmDate"]);
                Assert.Equal("<Data><fchrInOutVouchID Title=\"单据ID\" Value=\"" + id + "\"/><fchrCode Title=\"单据号\" Value=\"QR203103140042\"/></Data>", outXml);

                DataTable lines = Store.Query("SELECT flotQuantity, flotPrice, flotMoney FROM InOutVouchDetail WHERE fchrInOutVouchID = @p0 ORDER BY flotQuantity", id);
                Assert.Equal(2, lines.Rows.Count);
                Assert.Equal(7.5, Convert.ToDouble(lines.Rows[0]["flotMoney"]));
                Assert.Equal(5.0, Convert.ToDouble(lines.Rows[1]["flotMoney"]));
                Assert.Equal(4.0, Convert.ToDouble(lines.Rows[1]["flotQuantity"]));
            }
            finally
            {
                Clean("QR20310314");
            }
        }

        [Fact]
        public void ReceiptNumberStartsAtOneAndFollowsTheLargestOfItsDay()
        {
            DateTime date = new DateTime(2031, 3, 15);
            Clean("QR20310315");
            try
            {
                string error = "";
                Assert.Equal("QR203103150001", ReceiptNoRule.SetNewReceiptNo("其他入库单", date, ref error));
                Assert.Equal("", error);

                Store.Execute("INSERT INTO InOutVouch (fchrInOutVouchID, fchrCode) VALUES (@p0, @p1)", Guid.NewGuid().ToString(), "QR203103150009");
                Store.Execute("INSERT INTO InOutVouch (fchrInOutVouchID, fchrCode) VALUES (@p0, @p1)", Guid.NewGuid().ToString(), "QR203103150123");
                // Only codes of the rule's full length count: a longer code of the same day is not a serial.
                Store.Execute("INSERT INTO InOutVouch (fchrInOutVouchID, fchrCode) VALUES (@p0, @p1)", Guid.NewGuid().ToString(), "QR2031031599999");
                Assert.Equal("QR203103150124", ReceiptNoRule.SetNewReceiptNo("其他入库单", date, ref error));
                Assert.Equal("", error);

                // A type the rules do not name gets no number and no error.
                Assert.Equal("", ReceiptNoRule.SetNewReceiptNo("没有的单据", date, ref error));
                Assert.Equal("", error);
            }
            finally
            {
                Clean("QR20310315");
            }
        }

        [Fact]
        public void SaveWithEveryLineDeletedIsRefusedAndLeavesNothing()
        {
            DateTime date = new DateTime(2031, 3, 16);
            Clean("QR20310316");
            try
            {
                DataSet voucher = Voucher(date, "全部删行", new[] { 1.0, 9.9 });
                voucher.AcceptChanges();
                voucher.Tables["Detail"].Rows[0].Delete();

                string outXml = "";
                string error = "";
                new Data().Save("<Data/>", voucher, ref outXml, ref error);

                Assert.Equal("单据表体不能为空！", error);
                Assert.Equal(0, Store.Query("SELECT 1 FROM InOutVouch WHERE fchrMemo = @p0", "全部删行").Rows.Count);
            }
            finally
            {
                Clean("QR20310316");
            }
        }
    }
}
