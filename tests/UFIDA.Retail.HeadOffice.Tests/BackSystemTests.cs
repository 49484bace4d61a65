/*
 * Tests head-office handlers that reach the back system, calling each by name through
 * HeadOffice.Call with an XML filter built from HeadOffice.Filter pairs. Each test instance makes
 * its own account, an Organization row coded 001 and a BackSystem setting, and the store GUID
 * doubles as the id of every store-side row a test adds. Results are read through HeadOffice.Table
 * or HeadOffice.Error, or straight from the back system's database; Dispose deletes by both ids,
 * the account's rows last.
 */
using System;
using System.Data.SqlClient;
using Xunit;

namespace UFIDA.Retail.HeadOffice.Tests
{
    /// <summary>
    /// The head office's jobs that go through the organization's back system (connparam ServerName: the ERP
    /// stand-in, stubs/U8Erp/start): the store's credit query (handler OweCustomer) and the e-invoice handler
    /// (einvoice), which takes its token from the back system and posts the invoice to the e-invoice service.
    /// </summary>
    public class BackSystemTests : IDisposable
    {
        /// <summary>
        /// Opened directly to see what the e-invoice handler wrote into the back system's own
        /// database.
        /// </summary>
        private const string Erp = "Data Source=127.0.0.1,1433;Initial Catalog=U8Erp;User ID=sa;Password=RetailPos1";
        private readonly string account = Guid.NewGuid().ToString();
        private readonly string store = Guid.NewGuid().ToString();

        public BackSystemTests()
        {
            // HeadOffice.Execute takes parameter names and values in pairs after the SQL; the org
            // and account ids are the same GUID.
            HeadOffice.Execute("INSERT INTO Organization (fchrOrgID, fchrAccountID, fchrOrgCode, fchrOrgName) VALUES (@id, @id, '001', N'零售账套')", "@id", account);
            HeadOffice.Execute("INSERT INTO Setting (fchrAccountID, fchrParamterCode, fchrValue) VALUES (@id, 'BackSystem', 'U8SCM')", "@id", account);
        }

        /// <summary>
        /// Deletes every table any test may fill, whichever test ran; a delete matching nothing
        /// does no harm.
        /// </summary>
        public void Dispose()
        {
            HeadOffice.Execute("DELETE FROM AdjacentStore WHERE fchrStoreID = @id", "@id", store);
            HeadOffice.Execute("DELETE FROM Warehouse WHERE fchrWarehouseID = @id", "@id", store);
            HeadOffice.Execute("DELETE FROM Item WHERE fchrItemID = @id", "@id", store);
            HeadOffice.Execute("DELETE FROM EinvoiceTokenInfo WHERE fchrAccountID = @id", "@id", account);
            HeadOffice.Execute("DELETE FROM StoreDefine WHERE fchrStoreDefineID = @id", "@id", store);
            HeadOffice.Execute("DELETE FROM EinvoiceOrg WHERE fchrEinvoiceOrgID = @id", "@id", store);
            HeadOffice.Execute("DELETE FROM Customer WHERE fchrCustomerID = @id", "@id", store);
            HeadOffice.Execute("DELETE FROM Setting WHERE fchrAccountID = @id", "@id", account);
            HeadOffice.Execute("DELETE FROM Organization WHERE fchrAccountID = @id", "@id", account);
        }

        [Fact]
        public void ACreditQueryAnswersTheCreditTheBackSystemLeavesTheCustomer()
        {
            // Customer C002 and department D01 are not inserted here, so the expected 1800 and
            // 10000 come from the back system's data.
            string query = "<data><Filter>" + HeadOffice.Filter("fintType", 0) + HeadOffice.Filter("CustomerCode", "C002") + HeadOffice.Filter("DepartmentCode", "D01")
                + HeadOffice.Filter("AccountID", account) + HeadOffice.Filter("Language", "zh-CN") + "</Filter></data>";

            System.Data.DataRow credit = HeadOffice.Table(HeadOffice.Call("OweCustomer", query, true)).Rows[0];

            Assert.Equal(1800m, Convert.ToDecimal(credit["CustomerValue"]));
            Assert.Equal(10000m, Convert.ToDecimal(credit["DepValue"]));
        }

        [Fact]
        public void AnInvoiceIsUploadedWithTheBackSystemsToken()
        {
            // fchrU8Code 001 matches the organization's code, and the store row then points at
            // this EinvoiceOrg and Customer, all keyed by the store GUID.
            HeadOffice.Execute("INSERT INTO EinvoiceOrg (fchrEinvoiceOrgID, fchrU8Code, cSalerTaxRegNo, cSalerName) VALUES (@id, '001', '91110000000000000X', N'门店公司')", "@id", store);
            HeadOffice.Execute("INSERT INTO Customer (fchrCustomerID, fchrCustomer) VALUES (@id, 'C001')", "@id", store);
            HeadOffice.Execute("INSERT INTO StoreDefine (fchrStoreDefineID, fchrAccountID, fchrStoreCode, fchrEinvoiceOrgID, fchrCusomerID) VALUES (@id, @account, 'S37', @id, @id)", "@id", store, "@account", account);
            // A fresh sale id, which the back system keeps as cGUID, so the check below finds only
            // this upload.
            string sale = Guid.NewGuid().ToString();
            string query = "<data><Filter>" + HeadOffice.Filter("fintType", 0) + HeadOffice.Filter("AccountID", account) + HeadOffice.Filter("fchrStoreDefineID", store)
                + HeadOffice.Filter("fchrRetailVouchID", sale) + HeadOffice.Filter("fchrCode", "LS0001") + HeadOffice.Filter("JSHJ", "100.00") + "</Filter></data>";

            // A null Error means no failure was reported; cLSDBH must then hold the LS0001 sent as
            // fchrCode.
            Assert.Null(HeadOffice.Error(HeadOffice.Call("einvoice", query, true)));
            using (SqlConnection conn = new SqlConnection(Erp))
            using (SqlCommand cmd = new SqlCommand("SELECT cLSDBH FROM Einvoice WHERE cGUID = @id", conn))
            {
                cmd.Parameters.AddWithValue("@id", sale);
                conn.Open();
                Assert.Equal("LS0001", cmd.ExecuteScalar());
            }
        }

        [Fact]
        public void AnAccountWithoutEinvoicingGetsTheServicesRefusal()
        {
            // The expected refusal names code 009, so it follows from this change rather than the
            // 001 every test starts with.
            HeadOffice.Execute("UPDATE Organization SET fchrOrgCode = '009' WHERE fchrAccountID = @id", "@id", account);
            string query = "<data><Filter>" + HeadOffice.Filter("fintType", 2) + HeadOffice.Filter("AccountID", account) + "</Filter></data>";

            Assert.Equal("账套009未开通电子发票", HeadOffice.Error(HeadOffice.Call("einvoice", query, true)));
        }
    
        /// <summary>Handler StoreStocks: a store whose neighbour is a warehouse of the back system gets its stock from there.</summary>
        [Fact]
        public void AWarehouseNeighboursStockComesFromTheBackSystem()
        {
            HeadOffice.Execute("INSERT INTO StoreDefine (fchrStoreDefineID, fchrAccountID, fchrStoreCode, fchrStoreName, fchrStoreType, fbitOnline, fbitUsed) VALUES (@id, @account, 'S37', 'Store 37', '02', 0, 1)", "@id", store, "@account", account);
            HeadOffice.Execute("INSERT INTO Warehouse (fchrWarehouseID, fchrAccountID, fchrWhCode, fchrWhName) VALUES (@id, @account, 'WH01', N'总仓')", "@id", store, "@account", account);
            // Store and warehouse share the store GUID, and AdjacentStore pairs it with itself, so
            // the store's neighbour is warehouse WH01.
            HeadOffice.Execute("INSERT INTO AdjacentStore (fchrStoreID, fchrAdjacentStoreID) VALUES (@id, @id)", "@id", store);
            HeadOffice.Execute("INSERT INTO Item (fchrItemID, fchrAccountID, fchrItemCode, fchrItemName) VALUES (@id, @account, 'INV01', N'总仓商品')", "@id", store, "@account", account);
            string query = "<data><Filter>" + HeadOffice.Filter("fchrStoreID", store) + HeadOffice.Filter("fchrAccountID", account)
                + HeadOffice.Filter("fchrItemID", store) + HeadOffice.Filter("fintQuantityIsZero", 0) + "</Filter></data>";

            System.Data.DataTable stocks = HeadOffice.Table(HeadOffice.Call("StoreStocks", query, false));

            Assert.Equal(1, stocks.Rows.Count);
            Assert.Equal("INV01", stocks.Rows[0]["fchrItemCode"]);
            // The quantity 18 is not inserted here, so it comes from the back system.
            Assert.Equal(18m, Convert.ToDecimal(stocks.Rows[0]["flotQuantity"]));
        }
    }
}
