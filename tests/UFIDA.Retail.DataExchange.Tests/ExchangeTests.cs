/*
 * Runs the store-to-head-office exchange end to end against two SQL Server databases and the head
 * office's web service. The constructor seeds the back office with a registered store, its data
 * consumer, one item and one employee, all keyed by fresh GUIDs. Dispose removes those rows and
 * any sale rows from both databases. Every SQL statement goes through Command, which binds the
 * same seven named parameters, so the seeding, the assertions and the cleanup all refer to the
 * same keys. The tests drive ExchangeServer directly for the registered flow, and they drive Agent
 * over HTTP only for the licence refusal.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Web.Services.Protocols;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataExchange.Front;
using UFIDA.Retail.DataExchange.Server;
using Xunit;

namespace UFIDA.Retail.DataExchange.Tests
{
    using DataItemAccessModeType = UFIDA.Retail.DataExchange.Front.DataItemAccessModeType;
    using DataItemInfo = UFIDA.Retail.DataExchange.Front.DataItemInfo;
    using DataItemStatusType = UFIDA.Retail.DataExchange.Front.DataItemStatusType;

    /// <summary>
    /// The store's data exchange with the head office: the head office's web service (WsCore.asmx, the web
    /// application running under stubs/Xsp4) refuses it with the error of its licence read; behind the licence,
    /// a registered store downloads its items and employees into the store database (CDXSTask's import) and
    /// uploads a sale, which then stands in the back office.
    /// </summary>
    public class ExchangeTests : IDisposable
    {
        /// <summary>
        /// Both connection strings reach the same server and login, and differ only in catalog, so
        /// the back office and the store are separate databases on one instance.
        /// </summary>
        const string BackOffice = "Data Source=127.0.0.1,1433;Initial Catalog=RetailBackOffice;User ID=sa;Password=RetailPos1";
        const string Store = "Data Source=127.0.0.1,1433;Initial Catalog=RetailStore;User ID=sa;Password=RetailPos1";

        /// <summary>
        /// xUnit builds one instance per test, so each test gets its own keys, and its rows never
        /// meet another test's queries or cleanup.
        /// </summary>
        private readonly string account = Guid.NewGuid().ToString();
        private readonly string storeId = Guid.NewGuid().ToString();
        private readonly string userId = Guid.NewGuid().ToString();
        private readonly string regKey = Guid.NewGuid().ToString();
        private readonly string itemId = Guid.NewGuid().ToString();
        private readonly string employeeId = Guid.NewGuid().ToString();
        private readonly string saleId = Guid.NewGuid().ToString();
        /// <summary>
        /// The server works on the back office database, the same one the constructor seeds.
        /// </summary>
        private readonly ExchangeServer server = new ExchangeServer(BackOffice);

        public ExchangeTests()
        {
            // Points the store side (CDXSTask's import and upload reads) at the store database
            // before any test runs.
            SysPara.AddSysPara("SysConn", Store);
            // The store is marked used (fbitUsed 1) under the test's account, which the item and
            // employee rows below share.
            Run(BackOffice, "INSERT INTO StoreDefine (fchrStoreDefineID, fchrAccountID, fchrStoreCode, fchrStoreName, fbitUsed) VALUES (@store, @account, 'X01', N'试点店', 1)");
            // The consumer's id and onlycode are both the user GUID, and its regkey is the key
            // ValidateUser and RequestData must be given; a different key fails in
            // AnUnregisteredStoreGetsNothing.
            Run(BackOffice, "INSERT INTO DataConsumer (id, regkey, onlycode, fchrStoreDefineID) VALUES (@user, @key, @user, @store)");
            // The quote price 2.5 is what the download test later reads back from the store
            // database.
            Run(BackOffice, "INSERT INTO Item (fchrItemID, fchrAccountID, fchrItemCode, fchrItemName, flotQuotePrice) VALUES (@item, @account, 'X-1', N'矿泉水', 2.5)");
            Run(BackOffice, "INSERT INTO Employee (fchrEmployeeID, fchrAccountID, fchrStoreDefineID, fchrEmployeeCode, fchrEmployeeName) VALUES (@employee, @account, @store, 'E-1', N'张三')");
        }

        public void Dispose()
        {
            // The same four sale tables are written in the store and reached in the back office by
            // the upload test.
            foreach (string table in new[] { "RetailVouch", "RetailVouchDetail", "GatheringVouch", "GatheringVouchDetail" })
            {
                // The back office copies are found by store ID, which the upload carries over (see
                // the RetailVouch check at the end of the upload test).
                Run(BackOffice, "DELETE FROM " + table + " WHERE fchrStoreDefineID = @store");
                // In the store, every sale row, headers and details alike, was inserted with @sale
                // both as its own key and as its parent's ID. So filtering Retail tables on
                // fchrRetailVouchID and Gathering tables on fchrGatheringVouchID removes all four
                // rows.
                Run(Store, "DELETE FROM " + table + " WHERE " + (table.StartsWith("Retail") ? "fchrRetailVouchID" : "fchrGatheringVouchID") + " = @sale");
            }
            // The consumer's dataitem rows go before the consumer, and the consumer goes before
            // the store it points to.
            Run(BackOffice, "DELETE FROM dataitem WHERE dataconsumerid = @user; DELETE FROM DataConsumer WHERE id = @user; DELETE FROM StoreDefine WHERE fchrStoreDefineID = @store");
            Run(BackOffice, "DELETE FROM Item WHERE fchrItemID = @item; DELETE FROM Employee WHERE fchrEmployeeID = @employee");
            // The store copies of the item and employee exist only after the download test, and
            // deleting them is harmless otherwise.
            Run(Store, "DELETE FROM Item WHERE fchrItemID = @item; DELETE FROM Employee WHERE fchrEmployeeID = @employee");
        }

        [Fact]
        public void TheHeadOfficeRefusesTheExchangeWithTheLicenceReadsError()
        {
            // The test relies on the licence read failing in this environment, and the assertion
            // makes that a precondition.
            string licenceError;
            LicenseInfo.ReadLicenseInfo(out licenceError);
            Assert.False(string.IsNullOrEmpty(licenceError));
            Agent agent = new Agent();
            // The agent talks to the head office web service over HTTP on port 8080, not to the
            // in-process ExchangeServer.
            agent.RemoteHost = "http://127.0.0.1:8080";

            XmlDocument answer = new XmlDocument();
            // ValidateUser answers with an XML document whose root carries pass and desc
            // attributes; here pass is 0 and desc is the licence error read above.
            answer.LoadXml(agent.ValidateUser(userId, regKey, false));
            Assert.Equal("0", answer.DocumentElement.GetAttribute("pass"));
            Assert.Equal(licenceError, answer.DocumentElement.GetAttribute("desc"));

            string message = null;
            DataSet stores = null;
            // Even with empty arguments the call is refused, with the licence error as its
            // message.
            Assert.False(agent.GetRegisteInfos("", "", ref message, ref stores));
            Assert.Equal(licenceError, message);
            // A refused data request surfaces as a SoapException, and CDXSTask.AnswerText pulls
            // the server's text out of it, which again equals the licence error.
            SoapException refused = Assert.Throws<SoapException>(() => agent.RequestData(userId, regKey, "Item", true, DateTime.MinValue, false));
            Assert.Equal(licenceError, CDXSTask.AnswerText(refused));
        }

        [Fact]
        public void AStoreDownloadsItsItemsAndEmployeesAndUploadsASale()
        {
            // The seeded consumer and key pass validation (pass="1").
            Assert.Contains("pass=\"1\"", server.ValidateUser(userId, regKey));
            // The item list is parsed the same way the store side parses it, giving DataItemInfo
            // objects whose Status the import updates.
            DataItemCollection items = Items(server.GetDataItemList(userId, regKey));
            CDXSTask task = new CDXSTask(false, false, false);

            foreach (string name in new[] { "Item", "Employee" })
            {
                DataItemInfo item = items.Find(name);
                item.Size = 0;
                // Each download is requested as a full one, since DateTime.MinValue sets no lower
                // time bound, and is imported into the store database. A successful import sets
                // the item's status to Imported.
                task.ImportData(item, server.RequestData(userId, regKey, name, true, DateTime.MinValue, false));
                Assert.Equal(DataItemStatusType.Imported, item.Status);
            }
            // The price comes back as a numeric column, so it is converted before comparing with
            // 2.5.
            Assert.Equal(2.5, Convert.ToDouble(Scalar(Store, "SELECT flotQuotePrice FROM Item WHERE fchrItemID = @item")));
            Assert.Equal("张三", Scalar(Store, "SELECT fchrEmployeeName FROM Employee WHERE fchrEmployeeID = @employee"));

            // One sale of two units at 5 in total, with its line, its payment header and a payment
            // line, all keyed by @sale.
            Run(Store, "INSERT INTO RetailVouch (fchrRetailVouchID, fchrCode, fchrStoreDefineID, fdtmDate, flotGatheringMoney) VALUES (@sale, 'LS-X1', @store, GETDATE(), 5)");
            Run(Store, "INSERT INTO RetailVouchDetail (fchrRetailVouchDetailID, fchrRetailVouchID, fchrItemID, fchrEmployeeID, flotQuantity, flotMoney) VALUES (@sale, @sale, @item, @employee, 2, 5)");
            Run(Store, "INSERT INTO GatheringVouch (fchrGatheringVouchID, fchrCode, fchrRetailVouchID, flotGatheringMoney) VALUES (@sale, 'SK-X1', @sale, 5)");
            Run(Store, "INSERT INTO GatheringVouchDetail (fchrGatheringVouchDetailID, fchrGatheringVouchID, fchrSettleID, flotMoney) VALUES (@sale, @sale, '01', 5)");
            foreach (string name in new[] { "RetailVouch", "RetailVouchDetail", "GatheringVouch", "GatheringVouchDetail" })
            {
                // Before each upload the server must not already report OK for that table, so the
                // OK afterwards comes from this upload.
                Assert.NotEqual("OK", server.GetUploadStatus(userId, regKey, name));
                // ReadUploadData picks the rows of that table out of the store database for the
                // upload item.
                DataSet rows = task.ReadUploadData(items.Find(name));
                MemoryStream data = new MemoryStream();
                // The rows are written as XML with the schema included, and the resulting bytes
                // are what UploadData receives.
                rows.WriteXml(data, XmlWriteMode.WriteSchema);
                server.UploadData(userId, regKey, name, data.ToArray(), false);
                Assert.Equal("OK", server.GetUploadStatus(userId, regKey, name));
            }
            // The uploaded header stands in the back office under the registered store's ID.
            Assert.Equal(storeId, Scalar(BackOffice, "SELECT fchrStoreDefineID FROM RetailVouch WHERE fchrRetailVouchID = @sale"));
            Assert.Equal(2.0, Convert.ToDouble(Scalar(BackOffice, "SELECT flotQuantity FROM RetailVouchDetail WHERE fchrRetailVouchID = @sale")));
            // The payment line is reached through its header's link to the sale, which shows that
            // the header and its details arrived together.
            Assert.Equal("01", Scalar(BackOffice, "SELECT d.fchrSettleID FROM GatheringVouchDetail d INNER JOIN GatheringVouch g ON g.fchrGatheringVouchID = d.fchrGatheringVouchID WHERE g.fchrRetailVouchID = @sale"));
        }

        [Fact]
        public void AnUnregisteredStoreGetsNothing()
        {
            // A wrong key fails validation with pass="0" instead of an exception.
            Assert.Contains("pass=\"0\"", server.ValidateUser(userId, "wrong key"));
            // Requesting data with a wrong key throws instead of returning an empty answer.
            Assert.Throws<InvalidOperationException>(() => server.RequestData(userId, "wrong key", "Item", true, DateTime.MinValue, false));
            // With the right key the list call goes through, so the exception below comes from the
            // upload itself.
            server.GetDataItemList(userId, regKey);
            // Item is a table the store downloads, and uploading to it is refused even for a
            // registered consumer with the right key.
            Assert.Throws<InvalidOperationException>(() => server.UploadData(userId, regKey, "Item", new byte[0], false));
        }

        /// <summary>The items of the list as CDXSTask.GetAllDataItemList reads them.</summary>
        private static DataItemCollection Items(string xml)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xml);
            DataItemCollection items = new DataItemCollection();
            // Only DataItem elements directly under the root are read.
            foreach (XmlElement node in doc.DocumentElement.SelectNodes("DataItem"))
            {
                DataItemInfo item = new DataItemInfo();
                item.Name = node.GetAttribute("Name");
                item.Title = node.GetAttribute("Title");
                item.ContentType = node.GetAttribute("ContentType");
                item.Format = node.GetAttribute("Format");
                // Any AccessMode other than exactly "Upload", an empty or missing attribute
                // included, becomes Download.
                item.AccessMode = node.GetAttribute("AccessMode") == "Upload" ? DataItemAccessModeType.Upload : DataItemAccessModeType.Download;
                items.Add(item);
            }
            return items;
        }

        private void Run(string connection, string sql)
        {
            // Each call opens its own connection and disposes it with the command, so no
            // connection outlives a statement.
            using (SqlConnection conn = new SqlConnection(connection))
            using (SqlCommand cmd = Command(conn, sql))
            {
                conn.Open();
                cmd.ExecuteNonQuery();
            }
        }

        private object Scalar(string connection, string sql)
        {
            using (SqlConnection conn = new SqlConnection(connection))
            using (SqlCommand cmd = Command(conn, sql))
            {
                conn.Open();
                // Returns the first column of the first row, or null when the query finds no row.
                return cmd.ExecuteScalar();
            }
        }

        private SqlCommand Command(SqlConnection conn, string sql)
        {
            // Every command binds all seven parameters whether its SQL uses them or not, so any
            // statement in the tests may name any of them.
            SqlCommand cmd = new SqlCommand(sql, conn);
            cmd.Parameters.AddWithValue("@account", account);
            cmd.Parameters.AddWithValue("@store", storeId);
            cmd.Parameters.AddWithValue("@user", userId);
            cmd.Parameters.AddWithValue("@key", regKey);
            cmd.Parameters.AddWithValue("@item", itemId);
            cmd.Parameters.AddWithValue("@employee", employeeId);
            cmd.Parameters.AddWithValue("@sale", saleId);
            return cmd;
        }
    }
}
