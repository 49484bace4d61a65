/*
 * Checks how template formulas evaluate. The template has one formula field, Total = Plus(@A,@B),
 * and five parameters. Each expression goes through FunctionParserFactory with one shared
 * FillDataContext, and the test asserts the raw value that comes back.
 */
using UFIDA.Retail.Common;
using UFIDA.Retail.PosPrint.Common;
using UFIDA.Retail.PosPrint.Common.ValueParse;
using Xunit;

namespace UFIDA.Retail.PosPrint.Tests
{
    /// <summary>
    /// The formulas of a template's texts, as the text filler parses them (a Format attribute
    /// wraps the value in Format(value, format, type)).
    /// </summary>
    public class FormulaTests
    {
        /// <summary>
        /// Returns the parser's object untyped, so each assertion also pins the result's type: a
        /// number for $Total and Len, a string for Format, a bool for EqualString.
        /// </summary>
        private static object Parse(string value, FillDataContext context)
        {
            return FunctionParserFactory.GetValueParser(value, context).Parse();
        }

        [Fact]
        public void FieldsFormatsAndConditions()
        {
            // SysPara is static, so this culture setting stays in place for any test that runs
            // after this one in the same process.
            SysPara.AddSysPara("UICultureName", "zh-CN");
            TemplateDocument template = new TemplateDocument();
            template.FromXmlString("<Template><Fields><Field Name=\"Total\" Value=\"Plus(@A,@B)\" Type=\"Formula\" /></Fields>"
                + "<Parameters><ReportParameter Name=\"A\" /><ReportParameter Name=\"B\" /><ReportParameter Name=\"MoneyFormat\" />"
                + "<ReportParameter Name=\"Code\" /><ReportParameter Name=\"Sold\" /></Parameters></Template>");
            template.SetParameter("A", 12.5);
            template.SetParameter("B", 3.25);
            template.SetParameter("MoneyFormat", "0.00");
            template.SetParameter("Code", "LS01");
            template.SetParameter("Sold", new System.DateTime(2024, 5, 6, 10, 20, 30));
            FillDataContext context = new FillDataContext();
            context.TemplateDocument = template;

            Assert.Equal(15.75, System.Convert.ToDouble(Parse("$Total", context)));
            Assert.Equal("15.75", Parse("Format($Total, @MoneyFormat, Decimal)", context));
            // The "000.0" format pads the integer part to three digits, so 12.5 becomes "012.5".
            Assert.Equal("012.5", Parse("Format(@A, 000.0, Number)", context));
            Assert.Equal("2024-05-06", Parse("Format(@Sold, yyyy-MM-dd, DateTime)", context));
            // A field the template does not define formats to an empty string rather than failing.
            Assert.Equal("", Parse("Format($Missing, 0.00, Decimal)", context));
            Assert.Equal(true, Parse("EqualString(@Code, LS01)", context));
            Assert.Equal(false, Parse("Not(EqualString(@Code, LS01))", context));
            // Len counts the characters of "LS01": 4.
            Assert.Equal(4, Parse("Len(@Code)", context));
        }
    }
}
