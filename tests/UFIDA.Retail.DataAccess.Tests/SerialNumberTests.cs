using System;
using Xunit;

namespace UFIDA.Retail.DataAccess.Tests
{
    /// <summary>
    /// Data's serial-number checks over the serial numbers of saved in/out vouchers (view viewSerialNoInVouch):
    /// SNIsExists compares every attribute it is given; SNIsExistsByPosID compares the position and only the
    /// batch and free attributes the item is kept by.
    /// </summary>
    public class SerialNumberTests : IDisposable
    {
        private readonly string batchItem = Guid.NewGuid().ToString();
        private readonly string plainItem = Guid.NewGuid().ToString();
        private readonly string vouch = Guid.NewGuid().ToString();
        private readonly string line1 = Guid.NewGuid().ToString();
        private readonly string line2 = Guid.NewGuid().ToString();
        private readonly string sn = "SN" + Guid.NewGuid().ToString("N").Substring(0, 12);

        public SerialNumberTests()
        {
            Store.Open();
            Store.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName, fbitSerialNo, fbitBatch, fbitValidDay, fbitfree1) VALUES (@p0, @p1, @p2, 1, 1, 0, 1)", batchItem, "SNB001", "批次手机");
            Store.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName, fbitSerialNo, fbitBatch, fbitValidDay, fbitfree1) VALUES (@p0, @p1, @p2, 1, 0, 0, 0)", plainItem, "SNP001", "普通手机");
            Store.Execute("INSERT INTO InOutVouch (fchrInOutVouchID, fchrCode, fchrVouchType) VALUES (@p0, @p1, 'C18')", vouch, "SNTEST" + sn);
            Store.Execute("INSERT INTO InOutVouchDetail (fchrInOutVouchDetailID, fchrInOutVouchID, fchrItemID, flotQuantity, fchrPosID, fchrbatchcode, fchrfree1) VALUES (@p0, @p1, @p2, 1, @p3, @p4, @p5)",
                line1, vouch, batchItem, "POS-A", "B2031", "黑色");
            Store.Execute("INSERT INTO InOutVouchDetail (fchrInOutVouchDetailID, fchrInOutVouchID, fchrItemID, flotQuantity, fchrbatchcode, fchrfree1) VALUES (@p0, @p1, @p2, 1, @p3, @p4)",
                line2, vouch, plainItem, "B2031", "白色");
            Store.Execute("INSERT INTO InOutSerialNO (fchrID, fchrReceiptID, fchrReceiptDetailID, fchrSN) VALUES (@p0, @p1, @p2, @p3)", Guid.NewGuid().ToString(), vouch, line1, sn);
            Store.Execute("INSERT INTO InOutSerialNO (fchrID, fchrReceiptID, fchrReceiptDetailID, fchrSN) VALUES (@p0, @p1, @p2, @p3)", Guid.NewGuid().ToString(), vouch, line2, sn + "P");
        }

        public void Dispose()
        {
            Store.Execute("DELETE FROM InOutSerialNO WHERE fchrReceiptID = @p0", vouch);
            Store.Execute("DELETE FROM InOutVouchDetail WHERE fchrInOutVouchID = @p0", vouch);
            Store.Execute("DELETE FROM InOutVouch WHERE fchrInOutVouchID = @p0", vouch);
            Store.Execute("DELETE FROM Item WHERE fchrItemID IN (@p0, @p1)", batchItem, plainItem);
        }

        private static bool Exists(string sn, string item, string free1, string batch)
        {
            return new Data().SNIsExists(sn, item, free1, "", "", "", "", "", "", "", "", "", batch, "");
        }

        private static bool ExistsAt(string sn, string pos, string item, string free1, string batch)
        {
            return new Data().SNIsExistsByPosID(sn, pos, item, free1, "", "", "", "", "", "", "", "", "", batch, "");
        }

        [Fact]
        public void SNIsExistsComparesEachGivenAttribute()
        {
            Assert.True(Exists(sn, batchItem, "黑色", "B2031"));
            Assert.True(Exists(sn, batchItem, "", ""));
            Assert.False(Exists(sn, batchItem, "白色", ""));
            Assert.False(Exists(sn, batchItem, "", "B2099"));
            Assert.False(Exists(sn, plainItem, "", ""));
            Assert.False(Exists(sn + "X", batchItem, "", ""));
        }

        [Fact]
        public void SNIsExistsByPosIDComparesOnlyWhatTheItemIsKeptBy()
        {
            Assert.True(ExistsAt(sn, "POS-A", batchItem, "黑色", "B2031"));
            Assert.False(ExistsAt(sn, "POS-B", batchItem, "黑色", "B2031"));
            Assert.False(ExistsAt(sn, "", batchItem, "黑色", "B2031"));
            Assert.False(ExistsAt(sn, "POS-A", batchItem, "黑色", "B2099"));

            // The plain item has no position, no batch and no free attribute: those given are not compared.
            Assert.True(ExistsAt(sn + "P", "", plainItem, "红色", "B2099"));
            Assert.False(ExistsAt(sn + "P", "POS-A", plainItem, "", ""));
        }
    }
}
