using System;
using System.Data;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using Xunit;

namespace UFIDA.Retail.HeadOffice.Tests
{
    /// <summary>Handler Deposit through the store's DepositOnlineOperator: a member's deposit voucher is saved and its lines answered.</summary>
    public class DepositTests : IDisposable
    {
        private readonly string depositID = Guid.NewGuid().ToString();

        /// <summary>The store's settings (HeadOffice's) are in place before the first call, whichever class runs first.</summary>
        public DepositTests()
        {
            System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(HeadOffice).TypeHandle);
        }

        public void Dispose()
        {
            HeadOffice.Execute("DELETE FROM DepositVouchDetail WHERE fchrDepositID = @id", "@id", depositID);
            HeadOffice.Execute("DELETE FROM DepositVouch WHERE fchrDepositID = @id", "@id", depositID);
        }

        private DataSet Save(DepositInfo deposit, ref string error)
        {
            DataTable lines = new DataTable();
            foreach (string column in new[] { "fchrItemID", "fchrBatchCode", "fdtmProduceDate", "fchrSelectedUnitID", "fchrSelectedUnitName", "flotQuantity", "fchrDepositUnitID",
                "fchrDepositUnitName", "flotDepositQuantity", "fchrMemo", "flotBeforeQuantity", "flotAfterQuantity", "flotPrice" })
            {
                lines.Columns.Add(column);
            }
            for (int i = 1; i <= 10; i++) lines.Columns.Add("fchrFree" + i);
            DataRow line = lines.NewRow();
            line["fchrItemID"] = Guid.NewGuid().ToString();
            line["fchrSelectedUnitName"] = "bottle";
            line["flotQuantity"] = "6";
            line["flotDepositQuantity"] = "6";
            line["flotPrice"] = "12.5";
            lines.Rows.Add(line);
            deposit.DepositID = depositID;
            deposit.AccountID = Guid.NewGuid().ToString();
            deposit.StoreDefineID = Guid.NewGuid().ToString();
            deposit.Date = "2024-05-01";
            deposit.Code = "D0001";
            deposit.Maker = "cashier";
            deposit.VouchType = "0";
            deposit.VipConsumerID = Guid.NewGuid().ToString();
            deposit.DetailData = lines;
            return DepositOnlineOperator.SaveDepositVouch(deposit, ref error);
        }

        [Fact]
        public void ADepositVoucherIsSavedWithItsLines()
        {
            string error = "";
            DataSet saved = Save(new DepositInfo(), ref error);

            Assert.Equal("", error);
            Assert.Equal(6m, Convert.ToDecimal(saved.Tables[0].Rows[0]["flotDepositQuantity"]));
            Assert.Equal("D0001", HeadOffice.Scalar("SELECT fchrCode FROM DepositVouch WHERE fchrDepositID = @id", "@id", depositID));
        }

        [Fact]
        public void TheStoresDepositVouchersAreListedByItem()
        {
            string error = "";
            DepositInfo deposit = new DepositInfo();
            Save(deposit, ref error);
            SysPara.AddSysPara("StoreId", deposit.StoreDefineID);
            QueryVouchListFilter filter = new QueryVouchListFilter();
            filter.OperatorType = DepositOnlineOperatorType.QueryVouchLixt;
            filter.VouchType = "0";
            filter.PageSize = 20;
            filter.PageIndex = 1;

            DataSet list = DepositOnlineOperator.GetVouchList(filter, ref error);
            Assert.Equal("", error);
            Assert.Equal("D0001", Assert.Single(list.Tables[0].Select())["fchrCode"]);

            filter.ItemIDs = Guid.NewGuid().ToString();
            Assert.Empty(DepositOnlineOperator.GetVouchList(filter, ref error).Tables[0].Rows);
        }
    }
}
