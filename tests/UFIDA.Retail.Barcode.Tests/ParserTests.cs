/*
 * Tests Parser.DoParse on the store database with two rules that are both 13 long. The constructor
 * adds an item with barcode 6901939621257, a weighed item with code 90123 and no barcode, a plain
 * rule and a scale rule, each with its detail rows. Dispose deletes the details, the rules and
 * then the items. Each test builds a parser for one template id, then checks the returned
 * DataSet's DTDetail and other tables, or the false result and its error text.
 */
using System;
using System.Data;
using UFIDA.Retail.Barcode;
using UFIDA.Retail.Tests;
using Xunit;

namespace UFIDA.Retail.Barcode.Tests
{
    /// <summary>
    /// The barcode rules of the store: a plain rule (the whole code is the item's barcode) and a
    /// scale-label rule (prefix 22, five digits of item code, five of amount, a check digit), both
    /// of length 13, with the shipped field relations (BarCodeRuleRelate).
    /// </summary>
    public class ParserTests : IDisposable
    {
        /// <summary>
        /// A fresh value for each test instance, so every test has its own rules and items.
        /// </summary>
        private readonly string plainRule = Guid.NewGuid().ToString();
        private readonly string scaleRule = Guid.NewGuid().ToString();
        private readonly string cola = Guid.NewGuid().ToString();
        private readonly string apples = Guid.NewGuid().ToString();

        public ParserTests()
        {
            StoreDatabase.Prepare();
            StoreDatabase.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName, fchrBarCode, flotQuotePrice) VALUES (@p0, @p1, @p2, @p3, 3.5)", cola, "T9COLA", "可口可乐", "6901939621257");
            StoreDatabase.Execute("INSERT INTO Item (fchrItemID, fchrItemCode, fchrItemName, flotQuotePrice) VALUES (@p0, @p1, @p2, 9.8)", apples, "90123", "苹果(称重)");
            // Both rules are of type 0, in use and 13 long; only ftinBulkCargo differs, 0 for the
            // plain rule and 1 for the scale rule.
            StoreDatabase.Execute("INSERT INTO barCodeRule (fchrRuleID, fchrRuleCode, fintType, fintLen, fbitUsed, ftinBulkCargo) VALUES (@p0, 'T9PLAIN', 0, 13, 1, 0)", plainRule);
            StoreDatabase.Execute("INSERT INTO barCodeRule (fchrRuleID, fchrRuleCode, fintType, fintLen, fbitUsed, ftinBulkCargo) VALUES (@p0, 'T9SCALE', 0, 13, 1, 1)", scaleRule);
            // Each detail maps a field to a 1-based start and length. The plain rule takes field
            // "22" over all 13 characters. The scale rule takes field "1" from 3 for 5 and field
            // "104" from 8 for 5.
            Detail(plainRule, "22", 1, 13);
            Detail(scaleRule, "1", 3, 5);
            Detail(scaleRule, "104", 8, 5);
        }

        public void Dispose()
        {
            StoreDatabase.Execute("DELETE FROM barcoderuledetail WHERE fchrRuleID IN (@p0, @p1)", plainRule, scaleRule);
            StoreDatabase.Execute("DELETE FROM barCodeRule WHERE fchrRuleID IN (@p0, @p1)", plainRule, scaleRule);
            StoreDatabase.Execute("DELETE FROM Item WHERE fchrItemID IN (@p0, @p1)", cola, apples);
        }

        /// <summary>
        /// Every detail row gets its own GUID and format type 0.
        /// </summary>
        private static void Detail(string rule, string field, int start, int length)
        {
            StoreDatabase.Execute("INSERT INTO barcoderuledetail (fchrRuleDetailID, fchrRuleID, fchrItemCode, fintStartPosition, fintLen, fintFormatType) VALUES (@p0, @p1, @p2, @p3, @p4, 0)",
                Guid.NewGuid().ToString(), rule, field, start, length);
        }

        /// <summary>
        /// The parser reads its rules through ConnectString; TemplateID names the caller,
        /// Ref_BarCodeForSale or Ref_ScanBarCodeInOutItem here.
        /// </summary>
        private static Parser SaleParser(string template)
        {
            Parser parser = new Parser();
            parser.ConnectString = StoreDatabase.ConnectionString;
            parser.TemplateID = template;
            return parser;
        }

        [Fact]
        public void PlainBarcodeGivesTheItemWhoseBarcodeItIs()
        {
            DataSet data;
            string error;
            // The error text doubles as the assert message, so a failed parse shows its reason.
            Assert.True(SaleParser("Ref_BarCodeForSale").DoParse("6901939621257", out data, out error), error);
            DataRow item = data.Tables["DTDetail"].Rows[0];
            Assert.Equal("T9COLA", item["fchrItemCode"]);
            Assert.Equal(cola, item["存货id"]);
            Assert.Equal("6901939621257", data.Tables["other"].Rows[0]["fchrBarcodeScanned"]);
            // A plain code carries no amount, so the other table has no flotMoney column at all.
            Assert.False(data.Tables["other"].Columns.Contains("flotMoney"));
        }

        [Fact]
        public void ScaleLabelGivesTheItemAndTheAmountInMoneyDigits()
        {
            DataSet data;
            string error;
            // In 2290123012345, characters 3–7 are 90123, the item code, and characters 8–12 are
            // 01234, read as 12.34 with two decimal places. The final 5 falls in neither detail.
            Assert.True(SaleParser("Ref_BarCodeForSale").DoParse("2290123012345", out data, out error), error);
            Assert.Equal("90123", data.Tables["DTDetail"].Rows[0]["fchrItemCode"]);
            Assert.Equal(12.34, Convert.ToDouble(data.Tables["other"].Rows[0]["flotMoney"]), 6);
        }

        [Fact]
        public void ScaleLabelAmountIsRefusedOutsideTheSale()
        {
            DataSet data;
            string error;
            // The same scale label under the in/out template must return false.
            Assert.False(SaleParser("Ref_ScanBarCodeInOutItem").DoParse("2290123012345", out data, out error));
        }

        [Fact]
        public void CodeOfALengthNoRuleHasIsNotParsed()
        {
            DataSet data;
            string error;
            // This code is 17 characters long and both rules are 13, so no rule matches and the
            // exact message comes back.
            Assert.False(SaleParser("Ref_BarCodeForSale").DoParse("12345678901234567", out data, out error));
            Assert.Equal("没有找到条码规则！", error);
        }
    }
}
