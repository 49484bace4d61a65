/*
 * Tests PromotionByExcel.BackXml on the back-office database; the method turns sheet rows sent as
 * XML into promotion detail XML. The constructor adds one item type and one item under a fresh
 * account, with a random item code. The test sends one row with that code and one with a code that
 * matches no item, then checks the SubCond/Data and SubCond/Error nodes of the result. Dispose
 * removes the item before its type.
 */
using System;
using System.Data.SqlClient;
using System.Xml;
using UFIDA.U8.RM.Lib.Business.U8RM_PromtionNet;
using Xunit;

namespace UFIDA.U8.RM.Lib.Business.U8RM_PromtionNet.Tests
{
    /// <summary>The Excel import of a promotion's items, on the back-office database of the login.</summary>
    public class PromotionByExcelTests : IDisposable
    {
        const string BackOffice = "Data Source=127.0.0.1,1433;Initial Catalog=RetailBackOffice;User ID=sa;Password=RetailPos1";

        readonly string account = Guid.NewGuid().ToString();
        readonly string item = Guid.NewGuid().ToString();
        readonly string type = Guid.NewGuid().ToString();
        /// <summary>
        /// A P followed by ten hex digits of a new GUID gives an eleven-character code that other
        /// rows are unlikely to share.
        /// </summary>
        readonly string code = "P" + Guid.NewGuid().ToString("N").Substring(0, 10);

        public PromotionByExcelTests()
        {
            Execute("INSERT INTO ItemType (fchrItemTypeID, fchrAccountID, fchrItemType, fchrItemTypeName) VALUES (@id, @account, 'T1', 'Type 1')", "@id", type, "@account", account);
            Execute("INSERT INTO Item (fchrItemID, fchrAccountID, fchrItemCode, fchrItemName, fchrItemTypeID, fchrUnit, fchrSpec) VALUES (@id, @account, @code, 'Tea', @type, 'box', '')",
                "@id", item, "@account", account, "@code", code, "@type", type);
        }

        public void Dispose()
        {
            Execute("DELETE FROM Item WHERE fchrItemID=@id", "@id", item);
            Execute("DELETE FROM ItemType WHERE fchrItemTypeID=@id", "@id", type);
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

        // The sheet's rows become promotion detail rows of the known items; unknown codes are reported.
        [Fact]
        public void SheetRowsBecomeDetailRowsAndUnknownCodesAreReported()
        {
            // The first row names the item inserted above, at a promotion price of 9.5; the second
            // uses a code that has no item.
            string sheet = "<Sheet beginrow='1'><Row fchrItemCode='" + code + "' fchrItemName='Tea' ftinSpecial='0' flotPromotionPrice='9.5'/>"
                + "<Row fchrItemCode='NOSUCH' fchrItemName='Ghost' ftinSpecial='0' flotPromotionPrice='1'/></Sheet>";
            string error = "";
            string result = new PromotionByExcel().BackXml("<u OrgID='" + account + "' uid='admin' name='admin'/>", sheet, ref error);

            // An unknown code does not fail the call: the error stays empty and the problem is
            // reported in the result's Error node.
            Assert.Equal("", error);
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(result);
            // The item key is expected in upper case between braces, so the lower-case GUID string
            // made above is upper-cased for the match.
            Assert.Contains("<fchrItemID Value=\"{" + item.ToUpper() + "}\" />", doc.SelectSingleNode("SubCond/Data").OuterXml);
            Assert.Contains("9.5", doc.SelectSingleNode("SubCond/Data").OuterXml);
            // The unknown code comes back lower-cased in parentheses, followed by the row's item
            // name.
            Assert.Contains("(nosuch)Ghost不存在。", doc.SelectSingleNode("SubCond/Error").InnerText);
        }
    }
}
