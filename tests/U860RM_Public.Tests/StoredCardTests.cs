/*
 * Exercises the stored-value card component ClsStoredCard against the back-office database,
 * handing each call the connection string and a request XML shaped the way the till builds it.
 * xUnit creates a new instance for every test, so the constructor and Dispose run around each one.
 * The constructor inserts one store, one card with a balance of 100 and password PW1, and the
 * card's org row, all keyed by fresh GUIDs so rows from different runs never meet. Dispose deletes
 * what the component may have written for the card before the card and store themselves. Execute
 * and Scalar open a fresh connection per call; Balance reads the card's amount through Scalar.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using U860RM_Public.U860RM_Public;
using Xunit;

namespace U860RM_Public.Tests
{
    /// <summary>
    /// The stored-value card calls as the head office's handlers make them: the
    /// back-office connection string and the till's request XML, on the back-office database.
    /// </summary>
    public class StoredCardTests : IDisposable
    {
        /// <summary>
        /// The helpers and the component under test both connect with this one string, so the
        /// component sees the rows the constructor inserts and the asserts see what the component
        /// writes.
        /// </summary>
        const string BackOffice = "Data Source=127.0.0.1,1433;Initial Catalog=RetailBackOffice;User ID=sa;Password=RetailPos1";

        /// <summary>
        /// A fresh value for each test instance, so each test gets its own account, store and card
        /// rows.
        /// </summary>
        readonly string account = Guid.NewGuid().ToString();
        readonly string store = Guid.NewGuid().ToString();
        readonly string card = Guid.NewGuid().ToString();
        /// <summary>
        /// The card code is "T" plus the first 12 hex digits of a dash-free GUID, 13 characters in
        /// all (e.g. T3f2a9c0b1d4e). Requests name the card by this code, while the id keys the
        /// rows.
        /// </summary>
        readonly string code = "T" + Guid.NewGuid().ToString("N").Substring(0, 12);

        public StoredCardTests()
        {
            // The store is marked used and shares the card's account; requests name it by its id.
            Execute("INSERT INTO StoreDefine (fchrStoreDefineID, fchrAccountID, fchrStoreCode, fchrStoreName, fbitUsed) VALUES (@id, @account, 'S01', 'Store', 1)", "@id", store, "@account", account);
            // The card starts with a balance of 100 and password PW1. The tests' expected balances
            // of 90 and 100 and the password change all start from these values.
            Execute("INSERT INTO StoredCard (fchrStoredCardID, fchrAccountID, fchrStoredCardCode, flotAmount, flotDiscount, fchrPassword, fintState, fbitIsStop, fbitNoused, fbitUE) VALUES (@id, @account, @code, 100, 0, 'PW1', 0, 0, 0, 0)",
                "@id", card, "@account", account, "@code", code);
            Execute("INSERT INTO StoredCardOrg (fchrStoredCardID, fchrAccountID) VALUES (@id, @account)", "@id", card, "@account", account);
        }

        public void Dispose()
        {
            // Removes the card's movement and operating-log rows first, then its org row, the card
            // and the store. Each statement runs on its own connection, so one that throws stops
            // the ones after it.
            Execute("DELETE FROM StoredCardRecord WHERE fchrStoredCardID=@id", "@id", card);
            Execute("DELETE FROM StoredCardOperatingLog WHERE fchrStoredCardID=@id", "@id", card);
            Execute("DELETE FROM StoredCardOrg WHERE fchrStoredCardID=@id", "@id", card);
            Execute("DELETE FROM StoredCard WHERE fchrStoredCardID=@id", "@id", card);
            Execute("DELETE FROM StoreDefine WHERE fchrStoreDefineID=@id", "@id", store);
        }

        /// <summary>
        /// Builds one filter element of the till's XML. Both values go in through string.Format
        /// without escaping, so they must not contain quotes or angle brackets. For example,
        /// Filter("fintType", 2) yields Field="fintType" ... Value="2".
        /// </summary>
        static string Filter(string field, object value)
        {
            return string.Format("<MyFilter Field=\"{0}\" Expression=\"=\" LMark=\"\" Value=\"{1}\" RMark=\"\"/>", field, value);
        }

        /// <summary>A movement as the till spells it (SpellXmlForRecharge / SpellXml).</summary>
        string Movement(int type, decimal amount, string gathering)
        {
            // Wraps seven filters in <data><Filter>…</Filter></data>: type, card code, store id,
            // amount, operator, the gathering-detail id naming the payment, and language. Callers
            // wrap the result in <Root>.
            return "<data><Filter>" + Filter("fintType", type) + Filter("fchrStoredCode", code) + Filter("fchrStoreDefineID", store)
                + Filter("flotAmount", amount) + Filter("fchrOperator", "cashier") + Filter("fchrGatheringVouchDetailID", gathering)
                + Filter("Language", "zh-CN") + "</Filter></data>";
        }

        static void Execute(string sql, params object[] nameValues)
        {
            using (SqlConnection conn = new SqlConnection(BackOffice))
            using (SqlCommand cmd = new SqlCommand(sql, conn))
            {
                for (int i = 0; i < nameValues.Length; i += 2) cmd.Parameters.AddWithValue((string)nameValues[i], nameValues[i + 1]);
                conn.Open();
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Binds parameters the same way as Execute. Returns the first column of the first row,
        /// null when no row comes back, or DBNull when that column is NULL.
        /// </summary>
        static object Scalar(string sql, params object[] nameValues)
        {
            using (SqlConnection conn = new SqlConnection(BackOffice))
            using (SqlCommand cmd = new SqlCommand(sql, conn))
            {
                for (int i = 0; i < nameValues.Length; i += 2) cmd.Parameters.AddWithValue((string)nameValues[i], nameValues[i + 1]);
                conn.Open();
                return cmd.ExecuteScalar();
            }
        }

        decimal Balance()
        {
            // If the card row is missing, Scalar returns null and Convert.ToDecimal turns it into
            // 0. A NULL amount comes back as DBNull, and the conversion throws.
            return Convert.ToDecimal(Scalar("SELECT flotAmount FROM StoredCard WHERE fchrStoredCardID=@id", "@id", card));
        }

        // MethodID 14: payments made offline are applied once, however often the till sends them.
        [Fact]
        public void OfflinePaymentsAreAppliedOnce()
        {
            // The component writes its message into this ref object; the test expects an empty
            // string when nothing went wrong.
            object error = "";
            // A type-2 movement of 10 under a single gathering id. Sent twice, it must take the
            // balance from 100 to 90, not to 80.
            string request = "<Root MethodID=\"14\">" + Movement(2, 10, "G4-" + card) + "</Root>";
            new ClsStoredCard().setCardReceipts(BackOffice, request, ref error);
            new ClsStoredCard().setCardReceipts(BackOffice, request, ref error);
            Assert.Equal("", error);
            Assert.Equal(90m, Balance());
        }

        // MethodID 9 and 10: the password check, and a changed password.
        [Fact]
        public void PasswordIsCheckedAndChanged()
        {
            // One instance serves all three calls, so the check after the change goes through the
            // same object.
            ClsStoredCard component = new ClsStoredCard();
            object error = "";
            // The wrong password comes first. The error must carry the refusal text, and the
            // stored password is still PW1.
            component.CheckCardPW(BackOffice, string.Format("<Param fchrStoreDefineID='{0}' fchrStoredCardCode='{1}' fchrPassword='WRONG' fchrType='1' Language='zh-CN'/>", store, code), ref error);
            Assert.Contains("密码错误", error.ToString());

            // The same error variable is reused, so the change must overwrite the earlier refusal
            // with an empty string for the next assert to pass.
            component.SetCardPW(BackOffice, string.Format("<Param fchrStoredCardCode='{0}' fchrStoreDefineID='{1}' fchrPassword='PW2' fchrOperator='cashier' Language='zh-CN'/>", code, store), ref error);
            Assert.Equal("", error);
            // PW2 then passes the check only if SetCardPW stored it in the form CheckCardPW
            // compares against.
            component.CheckCardPW(BackOffice, string.Format("<Param fchrStoreDefineID='{0}' fchrStoredCardCode='{1}' fchrPassword='PW2' fchrType='1' Language='zh-CN'/>", store, code), ref error);
            Assert.Equal("", error);
        }

        // MethodID 5: a stopped card takes no payment.
        [Fact]
        public void StorePasswordMatchesTheGeneratedCards()
        {
            // Cards made at the head office keep their password as ClsStoredCard encrypts it; the store's
            // typed password goes through EncryptCardPassword before CheckCardPW compares the two.
            Assert.Equal("123456", ClsStoredCard.Decrypt(UFIDA.Retail.Utility.DESCryptoServiceHelper.EncryptCardPassword("123456"), "CHANGEME"));
        }

        /// <summary>
        /// Stops the card, then tries a payment of 10 through setCardAmounts. The refusal must say
        /// the card is stopped, and the balance must stay at 100.
        /// </summary>
        [Fact]
        public void StoppedCardTakesNoPayment()
        {
            object error = "", reply = "";
            // fbitIsStop='1' asks for the stop, and flotAmount repeats the current balance of 100;
            // only error is checked, not reply.
            new ClsStoredCard().SetCardStopOrStart(BackOffice, string.Format("<Param fchrStoredCardID='{0}' fchrStoredCardCode='{1}' strOperator='cashier' flotAmount='100' fbitIsStop='1' fchrStoreDefineID='{2}' Language='zh-CN'/>", card, code, store), ref reply, ref error);
            Assert.Equal("", error);
            // Uses its own gathering id ("G5-" rather than the offline test's "G4-"), and this
            // Root carries no MethodID.
            new ClsStoredCard().setCardAmounts(BackOffice, "<Root>" + Movement(2, 10, "G5-" + card) + "</Root>", ref error);
            Assert.Contains("已停用", error.ToString());
            Assert.Equal(100m, Balance());
        }

        // MethodID 13: the card maker binds a physical card to a card code, and to one card only.
        [Fact]
        public void PhysicalCardIsBoundToOneCard()
        {
            // scid is "SC" plus the card id's first 8 characters (e.g. SC3f2a9c0b), so it differs
            // from run to run just as the card id does.
            string scid = "SC" + card.Substring(0, 8);
            object reply = "", error = "";
            // First bind: the card has no physical id yet, so setSCID stores scid on it and
            // reports no error.
            new ClsStoredCard().setSCID(BackOffice, string.Format("<Param fchrAccountID='{0}' fchrOperator='admin' fchrSCCode='{1}' fchrSCID='{2}' Language='zh-CN'/>", account, code, scid), ref reply, ref error);
            Assert.Equal("", error);
            Assert.Equal(scid, Scalar("SELECT fchrSCID FROM StoredCard WHERE fchrStoredCardID=@id", "@id", card));

            // Renames this card to code+"X" and clears its physical id, then inserts a second card
            // (id card+"B", code code+"B") that holds scid. The physical id now belongs to another
            // card.
            Execute("UPDATE StoredCard SET fchrSCID=NULL, fchrStoredCardCode=@other WHERE fchrStoredCardID=@id", "@other", code + "X", "@id", card);
            Execute("INSERT INTO StoredCard (fchrStoredCardID, fchrAccountID, fchrStoredCardCode, flotAmount, fchrSCID, fbitNoused) VALUES (@id, @account, @code, 0, @scid, 0)",
                "@id", card + "B", "@account", account, "@code", code + "B", "@scid", scid);
            // Dispose deletes only by the first card's id, so this finally removes the second card
            // even when the assert fails.
            try
            {
                // Binding the same physical id to code+"X" must be refused with the component's
                // exact message.
                new ClsStoredCard().setSCID(BackOffice, string.Format("<Param fchrAccountID='{0}' fchrOperator='admin' fchrSCCode='{1}' fchrSCID='{2}' Language='zh-CN'/>", account, code + "X", scid), ref reply, ref error);
                Assert.Equal("该卡已制作为其他储值卡！", error);
            }
            finally
            {
                Execute("DELETE FROM StoredCard WHERE fchrStoredCardID=@id", "@id", card + "B");
            }
        }

        // Handler VIP_U8: the ERP's members update the member file by id, and new ones are added.
        [Fact]
        public void ErpMembersUpdateAndAddMembers()
        {
            // Two fresh member ids: known exists beforehand as "Old name", and added does not
            // exist yet.
            string known = Guid.NewGuid().ToString(), added = Guid.NewGuid().ToString();
            Execute("INSERT INTO VIPConsumer (fchrVIPConsumerID, fnarConsumerName) VALUES (@id, 'Old name')", "@id", known);
            try
            {
                // The members are sent as a DataSet named NewDataSet with one table VIP,
                // serialized through GetXml and GetXmlSchema. The cU8Only column travels alongside
                // the two member columns.
                DataSet members = new DataSet("NewDataSet");
                DataTable table = members.Tables.Add("VIP");
                table.Columns.Add("fchrVIPConsumerID");
                table.Columns.Add("fnarConsumerName");
                table.Columns.Add("cU8Only");
                table.Rows.Add(known, "New name", "x");
                table.Rows.Add(added, "Added", "y");
                // The test expects inserted to come back as the string "1", matching the one
                // member that was new; the known one is renamed in place.
                object inserted = "", error = "";
                new ClsStoredCard().SynchoU8VIPInfo(BackOffice, members.GetXml(), members.GetXmlSchema(), ref inserted, ref error);

                Assert.Equal("", error);
                Assert.Equal("1", inserted);
                Assert.Equal("New name", Scalar("SELECT fnarConsumerName FROM VIPConsumer WHERE fchrVIPConsumerID=@id", "@id", known));
                Assert.Equal("Added", Scalar("SELECT fnarConsumerName FROM VIPConsumer WHERE fchrVIPConsumerID=@id", "@id", added));
            }
            finally
            {
                // Dispose does not know these ids, so both are deleted here whether or not the
                // asserts pass.
                Execute("DELETE FROM VIPConsumer WHERE fchrVIPConsumerID IN (@id, @added)", "@id", known, "@added", added);
            }
        }
    }
}
