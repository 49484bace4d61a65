/*
 * Builds a temporary installation from two embedded resources, runs every release's upgrade step
 * on it, and checks the receipt template and the control panel settings with XPath. One test
 * asserts the nodes each release adds, moves or renames. The other runs the whole sequence twice
 * and requires both files to come out as identical text, so each step has to recognise its own
 * earlier changes. The steps get only the installation root, and the files sit beneath it under
 * Data/XML/Receipt and bin.
 */
using System.IO;
using System.Xml;
using UFIDA.Retail.UpdateXMLFile;
using Xunit;

namespace UFIDA.Retail.Tools.Tests
{
    public class UpdateXmlFileTests
    {
        /// <summary>
        /// This is the template's name on disk, which differs from the name of the resource it is
        /// written from; both tests write and read the file under this name.
        /// </summary>
        private const string TemplateName = "单据_零售单模板.xml";

        /// <summary>An installation folder with an old sale-receipt template and control panel settings.</summary>
        private static TestFolder OldInstallation()
        {
            // The caller owns the returned folder and disposes it, which deletes the whole
            // temporary tree.
            TestFolder install = new TestFolder();
            install.Write(TestFolder.Resource("RetailReceiptTemplate.xml"), "Data", "XML", "Receipt", TemplateName);
            install.Write(TestFolder.Resource("ControlPanelConfig.xml"), "bin", "UFIDA.Retail.ControlPanel.exe.Config");
            return install;
        }

        /// <summary>The upgrade steps in release order, as an upgrade from the oldest release runs them.</summary>
        private static void RunAllSteps(string installPath)
        {
            // Both tests call this one sequence, so a step appended here is checked for repeat
            // runs at once, but its own additions are checked only by asserts written for it in
            // the first test.
            UpdateFor1010.UpdateForMultiLanguage(installPath);
            UpdateFor1100.UpdateForXml1100(installPath);
            UpdateFor1110.UpdateForXml1110(installPath);
            UpdateFor1200.UpdateForXML1200(installPath);
            UpdateFor1210.UpdateForXML1210(installPath);
            UpdateFor1250.UpdateForXML1250(installPath);
            UpdateFor1300.UpdateForXML1300(installPath);
        }

        private static XmlDocument Load(string path)
        {
            XmlDocument document = new XmlDocument();
            document.Load(path);
            return document;
        }

        private static string NameAfter(XmlNode node)
        {
            // Checks direct adjacency: the next sibling must be an element, so a missing node ends
            // the test with a NullReferenceException and an intervening comment node with an
            // InvalidCastException, rather than with an assertion message.
            return ((XmlElement)node.NextSibling).GetAttribute("Name");
        }

        [Fact]
        public void StepsBringAnOldTemplateAndSettingsToTheCurrentLayout()
        {
            using (TestFolder install = OldInstallation())
            {
                RunAllSteps(install.Path);

                XmlDocument template = Load(install.Combine("Data", "XML", "Receipt", TemplateName));
                XmlNode keys = template.SelectSingleNode("Root/单据功能描述区");
                // 1100: keys named and grouped, Esc first, the grid flags set.
                Assert.Equal("Exit", ((XmlElement)keys.FirstChild).GetAttribute("Name"));
                Assert.Equal("退货", ((XmlElement)keys.SelectSingleNode("功能键[@Name='ChangeStatus']")).GetAttribute("Text"));
                Assert.NotNull(keys.SelectSingleNode("功能键[@Name='ShowVipInfo']"));
                Assert.NotNull(keys.SelectSingleNode("功能键[@Name='日结']"));
                Assert.Null(keys.SelectSingleNode("功能键[@Key='F1']"));
                // Because the query selects the attribute node and reads its Value, a missing
                // member or attribute fails with a NullReferenceException, not with a failed
                // Equal.
                Assert.Equal("1", template.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrItemCode']/@IsInGrid").Value);
                Assert.Equal("0", template.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrBarCode']/@IsInGrid").Value);
                // 1110: the promotion view key beside the group key, the member's end date after the last custom field.
                Assert.Equal("ViewSalesPromotion", NameAfter(keys.SelectSingleNode("功能键[@Name='SalesPromotionGroup']")));
                // The node that follows the last custom field must be the end date, so this checks
                // its position as well as its presence.
                XmlNode end = template.SelectSingleNode("Root/VipConsumer/BaseInfo/Member[@MappingName='fchrVIPCusDefine26']").NextSibling;
                Assert.Equal("fdtmEnd", ((XmlElement)end).GetAttribute("MappingName"));
                Assert.Equal("DateTime", ((XmlElement)end).GetAttribute("DataType"));
                Assert.Equal("int", template.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fintvaliddays']/@DataType").Value);
                // 1200: pick-up keys after the credit key, consumption columns beside their neighbours, numbered last.
                Assert.Equal("PickUpSelf", NameAfter(keys.SelectSingleNode("功能键[@Name='OweCustomer']")));
                Assert.Equal("ChangeNo", NameAfter(keys.SelectSingleNode("功能键[@Name='PickUpSelf']")));
                XmlNode list = template.SelectSingleNode("Root/VipConsumer/ConsumerList");
                Assert.Equal("fchrCode", NameAfter(list.SelectSingleNode("Column[@Caption='单据日期']")));
                Assert.Equal("fchrPromotionTitle", NameAfter(list.SelectSingleNode("Column[@Caption='实销金额']")));
                // Order is compared as attribute text, so "5" and "05" count as different.
                Assert.Equal("5", list.SelectSingleNode("Column[@Name='fchrPromotionTitle']/@Order").Value);
                Assert.Equal("会员卡号", list.SelectSingleNode("Column[@Name='fnarvipcardcode']/@Caption").Value);
                // following-sibling::Member[1] is the first Member after the spec field, so the
                // caption shows which member sits directly behind it.
                Assert.Equal("助记码", template.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrSpec']/following-sibling::Member[1]/@Caption").Value);
                // 1210, 1250, 1300: new columns and keys.
                Assert.NotNull(template.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='ftinItemType']"));
                Assert.NotNull(template.SelectSingleNode("Root/录入区/商品填充事件/列[@网格列='flotECMoneySum']"));
                Assert.NotNull(keys.SelectSingleNode("功能键[@Name='UYLGiftToken']"));
                Assert.NotNull(keys.SelectSingleNode("功能键[@Name='PwdChange']"));

                // 1010 and 1100: the three cultures declared and listed in the control panel settings.
                XmlDocument config = Load(install.Combine("bin", "UFIDA.Retail.ControlPanel.exe.Config"));
                // The .NET configuration system requires configSections to be the first child of
                // configuration, so the culture declarations have to be inserted there rather than
                // appended.
                Assert.Equal("configSections", config.DocumentElement.FirstChild.Name);
                Assert.Equal(3, config.SelectNodes("configuration/configSections/sectionGroup[@name='cultures']/section").Count);
                Assert.Equal("en-US", config.SelectSingleNode("configuration/cultures/culture2/@code").Value);
            }
        }

        // The patcher may run the steps again (re-applying a hot fix): nothing is added twice.
        [Fact]
        public void RunningTheStepsAgainChangesNothing()
        {
            using (TestFolder install = OldInstallation())
            {
                RunAllSteps(install.Path);
                // These snapshots are taken after one full run. The exact string comparison
                // catches formatting or attribute-order changes on re-save as well as duplicated
                // nodes.
                string template = File.ReadAllText(install.Combine("Data", "XML", "Receipt", TemplateName));
                string config = File.ReadAllText(install.Combine("bin", "UFIDA.Retail.ControlPanel.exe.Config"));

                RunAllSteps(install.Path);

                Assert.Equal(template, File.ReadAllText(install.Combine("Data", "XML", "Receipt", TemplateName)));
                Assert.Equal(config, File.ReadAllText(install.Combine("bin", "UFIDA.Retail.ControlPanel.exe.Config")));
            }
        }
    }
}
