using System;
using System.Data;
using UFIDA.Retail.Utility;
using Xunit;

namespace UFIDA.Retail.Utility.Tests
{
    public class DESCryptoServiceHelperTests
    {
        [Fact]
        public void StoreRequestDecryptsToTheSameText()
        {
            // The store sends its request XML encrypted; the head office decrypts it.
            string request = "<Query fchrVipCode='V001' fchrName='张三' />";
            string sent = DESCryptoServiceHelper.Encrypt(request);

            Assert.NotEqual(request, sent);
            Assert.Equal(request, DESCryptoServiceHelper.Decrypt(sent));
        }

        [Fact]
        public void HeadOfficeDataSetAnswerReadsBackInTheStore()
        {
            // The head office answers with Encrypt(EncodeDataSet(ds)); the store reads it with
            // DecodeDataSet(Decrypt(answer)), and the column types come back with the rows.
            DataSet ds = new DataSet("Result");
            DataTable table = ds.Tables.Add("Stocks");
            table.Columns.Add("fchrItemCode", typeof(string));
            table.Columns.Add("flotQuantity", typeof(double));
            table.Rows.Add("I001", 12.5);

            string answer = DESCryptoServiceHelper.Encrypt(NetworkUtility.EncodeDataSet(ds));
            DataSet read = NetworkUtility.DecodeDataSet(DESCryptoServiceHelper.Decrypt(answer));

            Assert.Equal(typeof(double), read.Tables["Stocks"].Columns["flotQuantity"].DataType);
            Assert.Equal("I001", read.Tables["Stocks"].Rows[0]["fchrItemCode"]);
            Assert.Equal(12.5, read.Tables["Stocks"].Rows[0]["flotQuantity"]);
        }
    }
}
