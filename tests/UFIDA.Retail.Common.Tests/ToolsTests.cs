/*
 * Covers the static helpers in Tools and UserAssemblys. These read column and XML values with
 * fallbacks, build number formats and template file names from SysPara, evaluate menu conditions,
 * encrypt passwords with a salt, build connection strings and bill dates, and look up rows. The
 * constructor clears SysPara, creates a unique temporary folder containing XML/Receipt and stores
 * it as the DataPath setting. The template, resource and assembly tests resolve their files
 * against that folder. Dispose clears the settings again and deletes the folder with its contents.
 */
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Resources;
using System.Xml;
using UFIDA.Retail.Common;
using Xunit;

namespace UFIDA.Retail.Common.Tests
{
    [Collection("SysPara")]
    public class ToolsTests : IDisposable
    {
        /// <summary>
        /// Root of the per-test data tree; it is created in the constructor and removed in Dispose.
        /// </summary>
        private readonly string dataPath;

        public ToolsTests()
        {
            SysPara.Clear();
            dataPath = Path.Combine(Path.GetTempPath(), "CommonTests" + Guid.NewGuid().ToString("N"));
            // CreateDirectory also creates dataPath itself, so the whole XML/Receipt path exists
            // before it is stored as a setting.
            Directory.CreateDirectory(Path.Combine(dataPath, "XML", "Receipt"));
            SysPara.AddSysPara("DataPath", dataPath);
        }

        public void Dispose()
        {
            SysPara.Clear();
            Directory.Delete(dataPath, true);
        }

        [Fact]
        public void ColumnGettersReadDbNullAndBlankAsEmpty()
        {
            // DBNull, empty text and null all read as the empty value of the getter's type.
            Assert.Equal("", Tools.GetStringColumnValue(DBNull.Value));
            Assert.Equal(0, Tools.GetDblColumnValue(""));
            Assert.Equal(0, Tools.GetIntColumnValue(DBNull.Value));
            Assert.False(Tools.GetBoolColumnValue(null));
            Assert.Equal(12.5, Tools.GetDblColumnValue("12.5"));
            // The column value need not be an int: the decimal 3.2 comes back as 3.
            Assert.Equal(3, Tools.GetIntColumnValue(3.2m));
        }

        [Fact]
        public void BoolColumnValueTakesBitsTextAndNumbers()
        {
            Assert.True(Tools.GetBoolColumnValue(true));
            Assert.True(Tools.GetBoolColumnValue("True"));
            Assert.True(Tools.GetBoolColumnValue("1"));
            Assert.False(Tools.GetBoolColumnValue("0"));
            // Text that is neither True nor a nonzero number, such as this word, reads as false.
            Assert.False(Tools.GetBoolColumnValue("否"));
        }

        [Fact]
        public void SysParaGettersReadStoredValuesAndDefaultWhenMissing()
        {
            SysPara.AddSysPara("IsGiftToken", "1");
            SysPara.AddSysPara("PriceDecimalDigits", 2);
            SysPara.AddSysPara("MaxDiscount", "0.85");
            Assert.True(Tools.GetBoolSysPara("IsGiftToken"));
            Assert.Equal(2, Tools.GetIntSysPara("PriceDecimalDigits"));
            Assert.Equal(0.85, Tools.GetDblSysPara("MaxDiscount"));
            // Unlike SysPara's own getters, which give int.MinValue for a missing key, these Tools
            // wrappers give the empty value: "" and 0.
            Assert.Equal("", Tools.GetStringSysPara("Missing"));
            Assert.Equal(0, Tools.GetIntSysPara("Missing"));
        }

        [Fact]
        public void AttributeGettersReadElementAttributes()
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml("<Field Width='80' IsDisplay='true' FontSize='10.5'><DataSource>Save_Retail</DataSource></Field>");
            XmlElement el = doc.DocumentElement;
            Assert.Equal(80, Tools.GetIntAttribute(el, "Width"));
            Assert.True(Tools.GetBoolAttribute(el, "IsDisplay"));
            // The third argument is the default used when the attribute is absent.
            Assert.True(Tools.GetBoolAttribute(el, "Missing", true));
            Assert.Equal(10.5, Tools.GetDoubleAttribute(el, "FontSize"));
            Assert.Equal("", Tools.GetStringAttribute(el, "Missing"));
            Assert.Equal("Save_Retail", Tools.GetChildNodeValue(el, "DataSource"));
        }

        [Fact]
        public void FormatTextUsesTheDigitSettingsOfEachCode()
        {
            SysPara.AddSysPara("QuantityDecimalDigits", 3);
            SysPara.AddSysPara("MoneyDecimalDigits", 2);
            // Q takes QuantityDecimalDigits and M takes MoneyDecimalDigits: 1.5 with 3 digits
            // prints as 1.500, and 2 with 2 digits prints as 2.00.
            Assert.Equal("1.500", Tools.FormatText("1.5", "Q"));
            Assert.Equal("2.00", Tools.FormatText("2", "M"));
            Assert.Equal("#0.000", Tools.GetFormatText("Q"));
            // A format that is not a code passes through, so formatting twice changes nothing.
            Assert.Equal("#0.000", Tools.GetFormatText(Tools.GetFormatText("Q")));
            // Text that is not a number comes back unchanged.
            Assert.Equal("abc", Tools.FormatText("abc", "Q"));
        }

        [Fact]
        public void ControlInitValueReplacesSettingTokensOrReadsTheSetting()
        {
            SysPara.AddSysPara("StoreId", "S01");
            XmlDocument doc = new XmlDocument();
            doc.LoadXml("<c><a Value=\"SELECT 1 WHERE fchrStoreID='%StoreId%'\"/><b Type='SysPara' Value='StoreId'/></c>");
            // An element without a Type has its %name% tokens replaced by settings. With Type
            // SysPara, Value is itself a setting name, and that setting's value is returned.
            Assert.Equal("SELECT 1 WHERE fchrStoreID='S01'", Tools.GetControlInitValue(doc.DocumentElement.FirstChild));
            Assert.Equal("S01", Tools.GetControlInitValue(doc.DocumentElement.LastChild));
        }

        [Fact]
        public void TemplateNamesCarryTheCultureExceptForChinese()
        {
            // The zh-CN culture keeps the plain file name; other cultures get an underscore and
            // the culture name before the extension.
            string path = Path.Combine(dataPath, "XML", "Receipt", "单据_零售单模板.xml");
            Assert.Equal(path, Tools.GetTemplateFileFullName(path, new CultureInfo("zh-CN")));
            Assert.Equal(Path.Combine(dataPath, "XML", "Receipt", "单据_零售单模板_en-US.xml"), Tools.GetTemplateFileFullName(path, new CultureInfo("en-US")));
            SysPara.AddSysPara("UICultureName", "en-US");
            // GetTemplateFile works on a bare name and takes the culture from the UICultureName
            // setting.
            Assert.Equal("单据_零售单模板_en-US", Tools.GetTemplateFile("单据_零售单模板"));
        }

        [Fact]
        public void XmlResourceReplacesTemplateTextsForTheCulture()
        {
            string template = Path.Combine(dataPath, "XML", "Receipt", "单据_测试.xml");
            File.WriteAllText(template, "<Root Caption='零售单'><Button Text='保存'>保存</Button><Info Text='未翻译'/></Root>");
            // GetResFile gives the resource path that belongs to this template and culture; the
            // writer fills it so that ApplyXmlResource and the event lookup have entries to read.
            string resFile = Tools.GetResFile(template, new CultureInfo("en-US"));
            using (ResXResourceWriter writer = new ResXResourceWriter(resFile))
            {
                writer.AddResource("零售单", "Retail bill");
                writer.AddResource("保存", "Save");
                writer.AddResource("库存不足", "Not enough stock");
            }
            XmlDocument doc = new XmlDocument();
            doc.Load(template);
            // Attribute values and element texts that match a key are replaced; a text with no
            // entry, like the Info element's, stays as it was.
            Tools.ApplyXmlResource(doc, resFile);
            Assert.Equal("Retail bill", doc.DocumentElement.GetAttribute("Caption"));
            Assert.Equal("<Button Text=\"Save\">Save</Button>", doc.DocumentElement.FirstChild.OuterXml);
            Assert.Equal("未翻译", ((XmlElement)doc.DocumentElement.LastChild).GetAttribute("Text"));
            // The event message lookup goes by template name and culture: en-US reads the resource
            // file, while zh-CN returns the key itself.
            Assert.Equal("Not enough stock", Tools.GetXMLEventInfoResourceByKey("单据_测试", "库存不足", new CultureInfo("en-US")));
            Assert.Equal("库存不足", Tools.GetXMLEventInfoResourceByKey("单据_测试", "库存不足", new CultureInfo("zh-CN")));
        }

        [Fact]
        public void EvaluateExpressionTestsMenuConditionsAgainstSettings()
        {
            SysPara.AddSysPara("StoreType", "加盟店");
            SysPara.AddSysPara("IsPreSale", "1");
            // contains(list, value) checks the setting against a semicolon-separated list; the
            // stored store type appears only in the second list.
            Assert.False(Tools.EvaluateExpression("contains(\"直营店;直营专柜\",\"%StoreType%\")"));
            Assert.True(Tools.EvaluateExpression("contains(\"加盟店;代销专柜\",\"%StoreType%\")"));
            // A SysPara method is called by name, and a missing setting leaves its token in place.
            Assert.True(Tools.EvaluateExpression("selsaro:IsPreSale() and \"%BackSystem%\"!=\"NC5X\""));
            Assert.False(Tools.EvaluateExpression("selsaro:IsStoreTypeZYD()"));
        }

        [Fact]
        public void XmlConditionParserAndNavigateExpressEvaluateConditions()
        {
            SysPara.AddSysPara("BackSystem", "U8SCM");
            XmlDocument doc = new XmlDocument();
            doc.LoadXml("<Root><NotCheckSNCondition Condition='\"%BackSystem%\"=\"U8SCM\"'/><Empty/></Root>");
            Assert.True(Tools.XmlConditionParser(doc.DocumentElement.FirstChild));
            Assert.False(Tools.XmlConditionParser(doc.DocumentElement.LastChild));
            // NavigateExpress returns an object, so the result is compared with boxed true and
            // false.
            Assert.Equal(true, Tools.NavigateExpress("12.5>=10"));
            Assert.Equal(false, Tools.NavigateExpress("9.5>=10"));
        }

        [Fact]
        public void OperatorPasswordNeedsItsSaltToDecrypt()
        {
            // Each CreateEncryptKey call gives a new salt, and the stored text differs from the
            // input.
            string salt = Tools.CreateEncryptKey();
            string stored = Tools.Encrypt("pass 1234", salt);
            Assert.NotEqual("pass 1234", stored);
            Assert.Equal("pass 1234", Tools.Decrypt(stored, salt));
            Assert.NotEqual(salt, Tools.CreateEncryptKey());
            string other = null;
            // Decrypting with another salt may throw CryptographicException or return other text;
            // either way the original is not returned, and a null left by the exception also
            // passes.
            try
            {
                other = Tools.Decrypt(stored, Tools.CreateEncryptKey());
            }
            catch (System.Security.Cryptography.CryptographicException)
            {
            }
            Assert.NotEqual("pass 1234", other);
            // Empty input gives empty output without an error.
            Assert.Equal("", Tools.Decrypt("", salt));
        }

        [Fact]
        public void ConnectionStringAndLocalServer()
        {
            string sql = Tools.GetConnectionString(false, "127.0.0.1,1433", "RetailStore", "sa", "RetailPos1");
            Assert.Contains("Initial Catalog=RetailStore", sql);
            Assert.Contains("User ID=sa", sql);
            Assert.Contains("Integrated Security=False", sql);
            Assert.True(Tools.IsLocalDatabase("127.0.0.1,1433"));
            Assert.True(Tools.IsLocalDatabase(".\\SQLEXPRESS"));
            Assert.False(Tools.IsLocalDatabase("10.0.0.5"));
        }

        [Fact]
        public void BillDateIsTheLoginDateAtTheCurrentTime()
        {
            // CreateBillDate keeps the date part of LoginDate and takes the current time of day,
            // which is checked here to within a minute.
            SysPara.AddSysPara("LoginDate", "2020-03-05 08:00:00");
            DateTime billDate = Tools.CreateBillDate();
            Assert.Equal(new DateTime(2020, 3, 5), billDate.Date);
            Assert.True(Math.Abs((billDate.TimeOfDay - DateTime.Now.TimeOfDay).TotalMinutes) < 1);
            // The status bar clock moves a login date of an earlier day on to today.
            Tools.SetLoginDate();
            Assert.Equal(DateTime.Today, Tools.CreateBillDate().Date);
        }

        [Fact]
        public void IndexRowIsNullOutsideTheTable()
        {
            DataTable dt = new DataTable();
            dt.Columns.Add("a");
            dt.Rows.Add("x");
            Assert.Equal("x", Tools.GetIndexRow(dt, 0)["a"]);
            // Out-of-range indexes give null and -1, and a null table counts as zero rows, instead
            // of throwing.
            Assert.Null(Tools.GetIndexRow(dt, 1));
            Assert.Equal(-1, Tools.GetRowIndex(dt, 1));
            Assert.Equal(0, Tools.GetDataTableRowCount(null));
        }

        [Fact]
        public void UserAssemblysCreatesTemplateControlsByRegisteredIds()
        {
            Directory.CreateDirectory(Path.Combine(dataPath, "XML", "Assemblys"));
            // The registry file maps short IDs to an assembly name and a control type;
            // InitAssemblys reads it from DataPath/XML/Assemblys.
            File.WriteAllText(Path.Combine(dataPath, "XML", "Assemblys", "UserAssemblys.xml"),
                "<UserAssemblys><Assembly ID='9' Name='UFIDA.Retail.Common'/><Control ID='Box' Type='UFIDA.Retail.Common.FormMessageBox'/></UserAssemblys>");
            UserAssemblys.InitAssemblys();
            // Assembly ID 9 and control ID Box resolve to FormMessageBox in this library, and the
            // using block disposes the created control.
            using (System.Windows.Forms.Control control = UserAssemblys.CreateControlInstance("9", "Box"))
            {
                Assert.IsType<FormMessageBox>(control);
            }
            // An ID that is not registered is the assembly or type name itself.
            Assert.Same(typeof(Tools).Assembly, UserAssemblys.GetAssembly("UFIDA.Retail.Common"));
            Assert.Equal("UFIDA.Retail.Common.Tools", UserAssemblys.GetControlType("UFIDA.Retail.Common.Tools"));
        }
    }
}
