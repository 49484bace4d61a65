/*
 * Saves a sale through RetailDataHelper.SaveVouch in one transaction on the store database, then
 * checks what lands there and, for members, in the head-office database. NewSale builds the
 * session from the sale screen's layout file: two lines, a head and a cash payment. Save begins a
 * transaction, runs SaveVouch, and commits only when the save succeeds and commit is asked for;
 * otherwise it rolls back. The constructor sets static SysPara values and gives the first item 10
 * in stock, and Dispose deletes what a save may leave. Scalar and Execute bind their values as
 * @p0, @p1 and so on, in order.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Data.Classes;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Business.Session.VouchSession;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Utility;
using Xunit;

namespace UFIDA.Retail.Business.Data.Tests
{
    /// <summary>
    /// Saving a sale as the sale screen's save does (SaveRetailBill.TransactionSave): the sale's head
    /// (ModelRetailVouch), its lines (ItemData laid out by the sale screen's template) and its cash payment
    /// go through RetailDataHelper.SaveVouch in one transaction of the store database (stand-in).
    /// </summary>
    public class RetailDataHelperTests : IDisposable
    {
        /// <summary>
        /// Store database: sales, payments, stock, the session journal and the point rules.
        /// </summary>
        private const string ConnectionString = "Data Source=127.0.0.1,1433;Initial Catalog=RetailStore;User ID=sa;Password=RetailPos1;Connect Timeout=30";
        /// <summary>
        /// Head-office database, used here only for members and their point records.
        /// </summary>
        private const string BackOffice = "Data Source=127.0.0.1,1433;Initial Catalog=RetailBackOffice;User ID=sa;Password=RetailPos1;Connect Timeout=30";
        /// <summary>
        /// Repository root, one folder above the test binaries' folder; NewSale finds the sale
        /// screen layout file from here.
        /// </summary>
        private static readonly string Root = Path.GetFullPath(Path.Combine(Application.StartupPath, ".."));
        /// <summary>
        /// A fresh value for each test instance. The sale code is "LS" plus 10 hex digits, and the
        /// payment code is "SK" plus the sale code, which is how Dispose finds both.
        /// </summary>
        private readonly string itemA = Guid.NewGuid().ToString();
        private readonly string itemB = Guid.NewGuid().ToString();
        private readonly string settle = Guid.NewGuid().ToString();
        private readonly string code = "LS" + Guid.NewGuid().ToString("N").Substring(0, 10);

        public RetailDataHelperTests()
        {
            // SysPara is static, so these values stay set for later tests in the same process.
            // Money, quantity and price each keep 2 decimal places.
            SysPara.AddSysPara("SysConn", ConnectionString);
            SysPara.AddSysPara("MoneyDecimalDigits", 2);
            SysPara.AddSysPara("QuantityDecimalDigits", 2);
            SysPara.AddSysPara("PriceDecimalDigits", 2);
            // Only itemA starts with stock (10); itemB has none, so selling 1 of it leaves -1.
            Execute("INSERT INTO ItemStocks (fchrItemStocksID, fchrItemID, flotQuantity) VALUES (@p0, @p1, 10)", Guid.NewGuid().ToString(), itemA);
        }

        public void Dispose()
        {
            // Deletes the payment detail, payment, sale lines, sale and stock. The last statement
            // removes every type-0 journal row, not only this test's.
            Execute("DELETE FROM GatheringVouchDetail WHERE fchrSettleID = @p0", settle);
            Execute("DELETE FROM GatheringVouch WHERE fchrCode = @p0", "SK" + code);
            Execute("DELETE FROM RetailVouchDetail WHERE fchrItemID IN (@p0, @p1)", itemA, itemB);
            Execute("DELETE FROM RetailVouch WHERE fchrCode = @p0", code);
            Execute("DELETE FROM ItemStocks WHERE fchrItemID IN (@p0, @p1)", itemA, itemB);
            Execute("DELETE FROM VouchSession WHERE fintType = 0");
        }

        /// <summary>
        /// 毛巾 2 × 12.50 and 牙刷 1 × 5.00 (30.00), paid 50.00 in cash with 20.00 change.
        /// </summary>
        private RetailSession NewSale()
        {
            // The lines take their layout from the sale screen's template node Root/开单实体区.
            XmlDocument layout = new XmlDocument();
            layout.Load(Path.Combine(Root, "tests/UFIDA.Retail.Discount.Tests/SaleScreen.xml"));
            ItemData lines = new ItemData();
            lines.XmlItemNode = (XmlElement)layout.SelectSingleNode("Root/开单实体区");
            // 2 × 12.5 = 25 plus 1 × 5 = 5 gives 30.00, the amount the payment rows carry.
            AddLine(lines, itemA, "毛巾", 2, 12.5);
            AddLine(lines, itemB, "牙刷", 1, 5);

            // The head carries only a code and a date. GetRetailVouch turns it into mainData,
            // whose first row the member tests then extend.
            ModelRetailVouch head = new ModelRetailVouch();
            head.Code = code;
            head.Date = DateTime.Now;

            DataSet payment = new DataSet();
            // WHERE 1=2 returns no rows, so each fill yields an empty Main or Detail table with
            // the database's columns, ready for the new rows.
            SqlAccess.FillDataset(ConnectionString, CommandType.Text, "SELECT * FROM GatheringVouch WHERE 1=2", payment, "Main");
            SqlAccess.FillDataset(ConnectionString, CommandType.Text, "SELECT * FROM GatheringVouchDetail WHERE 1=2", payment, "Detail");
            DataRow main = payment.Tables["Main"].NewRow();
            main["fchrCode"] = "SK" + code;
            // 30 gathered and 20 given as change, meaning 50 was handed over for the 30.00 sale.
            main["flotGatheringMoney"] = 30.0;
            main["flotChangeMoney"] = 20.0;
            payment.Tables["Main"].Rows.Add(main);
            DataRow cash = payment.Tables["Detail"].NewRow();
            // The settle id is what Dispose uses to delete the payment detail.
            cash["fchrSettleID"] = settle;
            cash["flotMoney"] = 30.0;
            payment.Tables["Detail"].Rows.Add(cash);

            RetailSession session = new RetailSession();
            session.mainData = head.GetRetailVouch();
            session.detailData = lines;
            session.billData = payment;
            session.payString = "收";
            return session;
        }

        /// <summary>
        /// Each line gets its own GUID and ftinItemModel 1, and its money is quantity × price, e.g.
        /// 2 × 12.5 = 25.
        /// </summary>
        private static void AddLine(ItemData lines, string itemId, string name, double quantity, double price)
        {
            DataRow row = lines.NewRow();
            row["GUID"] = Guid.NewGuid().ToString();
            row["fchrItemID"] = itemId;
            row["fchrItemName"] = name;
            row["ftinItemModel"] = 1;
            row["flotQuantity"] = quantity;
            row["flotQuotePrice"] = price;
            row["flotPrice"] = price;
            row["flotMoney"] = quantity * price;
            lines.Rows.InsertAt(row, lines.Count);
        }

        /// <summary>
        /// Returns SaveVouch's result. The transaction rolls back on failure and also when commit
        /// is false, so the save runs in full but leaves no rows behind.
        /// </summary>
        private static bool Save(RetailSession session, bool commit, ref string message)
        {
            using (SqlConnection connection = new SqlConnection(SysPara.ConnectionString))
            {
                SqlAccess.Open(connection);
                IDbTransaction transaction = SqlAccess.BeginTransaction(connection);
                bool isContinue = false;
                bool saved = new RetailDataHelper().SaveVouch(session, transaction, ref isContinue, ref message);
                if (saved && commit)
                {
                    transaction.Commit();
                }
                else
                {
                    transaction.Rollback();
                }
                return saved;
            }
        }

        [Fact]
        public void ASaleIsSavedWithItsLinesPaymentAndStock()
        {
            RetailSession session = NewSale();
            string message = "";
            Assert.True(Save(session, true, ref message), message);

            // The saved sale is found by its code, and its id then keys the line and payment
            // queries.
            string id = Convert.ToString(Scalar("SELECT fchrRetailVouchID FROM RetailVouch WHERE fchrCode = @p0", code));
            Assert.False(string.IsNullOrEmpty(id));
            Assert.Equal(2, Convert.ToInt32(Scalar("SELECT COUNT(*) FROM RetailVouchDetail WHERE fchrRetailVouchID = @p0", id)));
            Assert.Equal(30.0, Convert.ToDouble(Scalar("SELECT SUM(flotMoney) FROM RetailVouchDetail WHERE fchrRetailVouchID = @p0", id)));
            string gathering = Convert.ToString(Scalar("SELECT fchrGatheringVouchID FROM GatheringVouch WHERE fchrRetailVouchID = @p0", id));
            Assert.Equal(gathering, Convert.ToString(Scalar("SELECT fchrGatheringVouchID FROM RetailVouch WHERE fchrRetailVouchID = @p0", id)));
            Assert.Equal(30.0, Convert.ToDouble(Scalar("SELECT flotMoney FROM GatheringVouchDetail WHERE fchrGatheringVouchID = @p0", gathering)));
            // Stock drops by the quantities sold: itemA 10 − 2 = 8, and itemB 0 − 1 = −1.
            Assert.Equal(8.0, Convert.ToDouble(Scalar("SELECT SUM(flotQuantity) FROM ItemStocks WHERE fchrItemID = @p0", itemA)));
            Assert.Equal(-1.0, Convert.ToDouble(Scalar("SELECT SUM(flotQuantity) FROM ItemStocks WHERE fchrItemID = @p0", itemB)));
            // SaveVouch also writes the new sale id onto the session's bulkDataSet lines.
            Assert.Equal(id, session.bulkDataSet.Tables["RetailVouchDetail"].Rows[0]["fchrRetailVouchID"]);
        }

        [Fact]
        public void ASaleInterruptedAfterItsJournalIsRepairedBeforeTheNextSave()
        {
            RetailSession session = NewSale();
            string message = "";
            // The save runs but is rolled back, so no sale row exists. The session is then written
            // to the journal as though the program had stopped between journal and commit.
            Assert.True(Save(session, false, ref message), message);
            Assert.Null(Scalar("SELECT fchrRetailVouchID FROM RetailVouch WHERE fchrCode = @p0", code));
            VouchSessionAgent journal = new VouchSessionAgent();
            journal.data = session;
            Assert.True(journal.InsertSession());

            // The factory must return a RetailDataHelper. Its first repair returns false and names
            // the sale's code, leaves the sale saved with fbitExport set, and empties the type-0
            // journal, so a second repair finds nothing and returns true.
            IRepaireDataHelper helper = DataHelperFactory.GetDataHelper();
            Assert.IsType<RetailDataHelper>(helper);
            Assert.False(helper.DealUnNormalVouch());
            Assert.Contains(code, helper.Message);
            Assert.True(Convert.ToBoolean(Scalar("SELECT fbitExport FROM RetailVouch WHERE fchrCode = @p0", code)));
            Assert.Equal(0, Convert.ToInt32(Scalar("SELECT COUNT(*) FROM VouchSession WHERE fintType = 0")));
            Assert.True(DataHelperFactory.GetDataHelper().DealUnNormalVouch());
        }

        /// <summary>
        /// A member paying 100 of her 500 points for 10.00 of the sale (积分抵款 on the sale screen) has them taken
        /// at the head office (stubs/Xsp4/start and its database) while the sale is saved.
        /// </summary>
        [Fact]
        public void PointsPayingPartOfASaleAreTakenFromTheMemberAtTheHeadOffice()
        {
            // The finally removes this head-office member whatever the asserts do.
            string member = HeadOfficeMember();
            try
            {
                RetailSession session = NewSale();
                // The member pays 100 points, worth 10.00, toward the 30.00 sale.
                session.mainData.Rows[0]["fchrVipConsumerID"] = member;
                session.mainData.Rows[0]["flotPointPay"] = 100;
                session.mainData.Rows[0]["flotPointPayMoney"] = 10;
                string message = "";
                Assert.True(Save(session, true, ref message), message);

                // The sum must be 400, which is 500 + (−100), so the head office records the
                // points paid as a negative total.
                Assert.Equal(400m, Convert.ToDecimal(ScalarIn(BackOffice, "SELECT flotInitialTotal + fintPointPayTotal FROM VIPConsumer WHERE fchrVIPConsumerID = @p0", member)));
            }
            finally
            {
                RemoveHeadOfficeMember(member);
            }
        }

        /// <summary>
        /// The sale of 30.00 earns its member 3 points under her card class's rule (1 point for every 10.00): kept on
        /// the sale and, with the points kept online, sent to the head office once the sale is committed, as the
        /// sale screen's save does.
        /// </summary>
        [Fact]
        public void AMemberSaleEarnsThePointsOfHerCardClassAtTheHeadOffice()
        {
            string member = HeadOfficeMember();
            string rule = Guid.NewGuid().ToString();
            string cardClass = Guid.NewGuid().ToString();
            // Because SysPara is static, the finally resets this to "0", and the rule and card
            // class rows are deleted there too.
            SysPara.AddSysPara("VipPointOnLine", "1");
            // The rule gives 1 point for every 10 of money, so the 30.00 sale earns 30 / 10 × 1 =
            // 3 points.
            Execute("INSERT INTO VIPCardAddPointRule (fchrAddPointRuleID, fchrAddPointRuleCode, flotMoney, flotPoint) VALUES (@p0, 'T27', 10, 1)", rule);
            Execute("INSERT INTO VIPCardClass (fchrVIPCardClassID, fchrVIPCardClassCode, fchrVIPCardClassName, fchrAddPointRuleID) VALUES (@p0, 'T27', N'银卡', @p1)", cardClass, rule);
            try
            {
                RetailSession session = NewSale();
                session.mainData.Rows[0]["fchrVipConsumerID"] = member;
                session.mainData.Rows[0]["fchrVIPCardClassID"] = cardClass;
                string message = "";
                Assert.True(Save(session, true, ref message), message);
                // The head-office update starts only after the commit and does not finish before
                // this call returns, which is why the total is polled below.
                Assert.True(VIPOnlineOperater.SavePointAsyncAfterSave(ref message), message);

                Assert.Equal(3.0, Convert.ToDouble(Scalar("SELECT flotCurrentPoint FROM RetailVouch WHERE fchrCode = @p0", code)));
                // Polls up to 100 times, 100 ms apart (about 10 seconds), until fintTotal is no
                // longer 0; NULL counts as 0. The assert after the loop still runs if time runs
                // out.
                for (int i = 0; i < 100 && Convert.ToDecimal(ScalarIn(BackOffice, "SELECT ISNULL(fintTotal, 0) FROM VIPConsumer WHERE fchrVIPConsumerID = @p0", member)) == 0; i++)
                {
                    System.Threading.Thread.Sleep(100);
                }
                Assert.Equal(3m, Convert.ToDecimal(ScalarIn(BackOffice, "SELECT fintTotal FROM VIPConsumer WHERE fchrVIPConsumerID = @p0", member)));
            }
            finally
            {
                SysPara.AddSysPara("VipPointOnLine", "0");
                Execute("DELETE FROM VIPCardClass WHERE fchrVIPCardClassID = @p0", cardClass);
                Execute("DELETE FROM VIPCardAddPointRule WHERE fchrAddPointRuleID = @p0", rule);
                RemoveHeadOfficeMember(member);
            }
        }

        /// <summary>
        /// A member with 500 points at the head office (stubs/Xsp4/start and its database), which the store saves with.
        /// </summary>
        private static string HeadOfficeMember()
        {
            // Loads the store definition, sets ReceiveMethod and the head-office web server
            // settings in both SysPara and AppConfig with no proxy, then inserts the member with
            // 500 initial points.
            string member = Guid.NewGuid().ToString();
            SysPara.LoadStoreDefine();
            SysPara.AddSysPara("ReceiveMethod", "2");
            AppConfig.Instance.WebServerAddress = "127.0.0.1";
            AppConfig.Instance.WebServerPort = 8080;
            SysPara.AddSysPara("WebServerAddress", "127.0.0.1");
            SysPara.AddSysPara("WebServerPort", "8080");
            SysPara.AddSysPara("EnableProxy", false);
            ExecuteIn(BackOffice, "INSERT INTO VIPConsumer (fchrVIPConsumerID, fnarConsumerName, flotInitialTotal) VALUES (@p0, N'李雷', 500)", member);
            return member;
        }

        private static void RemoveHeadOfficeMember(string member)
        {
            // Point records go first, then the member.
            ExecuteIn(BackOffice, "DELETE FROM VIPPointRecord WHERE fchrVIPConsumerID = @p0", member);
            ExecuteIn(BackOffice, "DELETE FROM VIPConsumer WHERE fchrVIPConsumerID = @p0", member);
        }

        private static object Scalar(string sql, params object[] values)
        {
            return ScalarIn(ConnectionString, sql, values);
        }

        private static object ScalarIn(string database, string sql, params object[] values)
        {
            using (SqlConnection connection = new SqlConnection(database))
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                for (int i = 0; i < values.Length; i++)
                {
                    command.Parameters.AddWithValue("@p" + i, values[i]);
                }
                connection.Open();
                object value = command.ExecuteScalar();
                return value == DBNull.Value ? null : value;
            }
        }

        private static void Execute(string sql, params object[] values)
        {
            ExecuteIn(ConnectionString, sql, values);
        }

        /// <summary>
        /// Same positional binding; each call opens its own connection outside any transaction Save
        /// holds.
        /// </summary>
        private static void ExecuteIn(string database, string sql, params object[] values)
        {
            using (SqlConnection connection = new SqlConnection(database))
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                for (int i = 0; i < values.Length; i++)
                {
                    command.Parameters.AddWithValue("@p" + i, values[i]);
                }
                connection.Open();
                command.ExecuteNonQuery();
            }
        }
    }
}
