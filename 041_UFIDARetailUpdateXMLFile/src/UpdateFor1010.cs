/*
 * Brings the application config under bin up to a two-culture layout. If configSections or its
 * 'cultures' section group is missing, it is created with culture0 and culture1 sections, and a
 * missing cultures element is created with zh-CN and zh-TW entries. Each step only adds what is
 * absent, and the file is saved only when something was added, so running it again on an upgraded
 * config leaves the file untouched.
 */
using System;
using System.IO;
using System.Xml;

namespace UFIDA.Retail.UpdateXMLFile
{
    /// <summary>
    /// Holds a single static entry point and keeps no state between calls.
    /// </summary>
    public class UpdateFor1010
    {
        /// <summary>
        /// Takes the install root without a trailing separator; a missing config file or any
        /// exception ends the call with no change and no report.
        /// </summary>
        public static void UpdateForMultiLanguage(string installPath)
        {
            try
            {
                installPath = installPath + "\\bin\\UFIDA.Retail.ControlPanel.exe.Config";
                if (File.Exists(installPath))
                {
                    XmlDocument objDoc = new XmlDocument();
                    objDoc.Load(installPath);

                    XmlNode objConfigSections = objDoc.SelectSingleNode("configuration/configSections");
                    XmlNode objcultures = objDoc.SelectSingleNode("configuration/cultures");
                    XmlNode objappSettings = objDoc.SelectSingleNode("configuration/appSettings");

                    bool blnIsUpdate = false;

                    if (objConfigSections == null)
                    {
                        objConfigSections = objDoc.CreateNode(XmlNodeType.Element, "configSections", "");
                        objConfigSections.InnerXml = @"<sectionGroup name='cultures'>
                                                <section name='culture0' type='UFIDA.Retail.Common.CultureConfigurationSection,UFIDA.Retail.Common'/>
                                                <section name='culture1' type='UFIDA.Retail.Common.CultureConfigurationSection,UFIDA.Retail.Common'/>
                                            </sectionGroup>";

                        // InsertBefore with a null reference node appends at the end, so when
                        // appSettings is absent the new configSections becomes the last child of
                        // the root.
                        objDoc.DocumentElement.InsertBefore(objConfigSections, objappSettings);
                        blnIsUpdate = true;
                    }
                    else
                    {
                        // Only a group named 'cultures' counts; other section groups are left as
                        // they are and do not block the insert.
                        XmlNode objSectionCultures = objConfigSections.SelectSingleNode("sectionGroup[@name='cultures']");
                        if (objSectionCultures == null)
                        {
                            objSectionCultures = objDoc.CreateNode(XmlNodeType.Element, "sectionGroup", "");
                            ((XmlElement)objSectionCultures).SetAttribute("name", "cultures");
                            objSectionCultures.InnerXml = @"<section name='culture0' type='UFIDA.Retail.Common.CultureConfigurationSection,UFIDA.Retail.Common'/>
                                                <section name='culture1' type='UFIDA.Retail.Common.CultureConfigurationSection,UFIDA.Retail.Common'/>";
                            // The new group goes after any section groups already present.
                            objConfigSections.AppendChild(objSectionCultures);
                            blnIsUpdate = true;
                        }
                    }

                    if (objcultures == null)
                    {
                        objcultures = objDoc.CreateNode(XmlNodeType.Element, "cultures", "");
                        objcultures.InnerXml = @"<culture0 index='0'  desc='简体中文' code='zh-CN'/>
                                                <culture1 index='1' desc='繁體中文' code='zh-TW'/>";
                        objDoc.DocumentElement.InsertBefore(objcultures, objappSettings);
                        blnIsUpdate = true;
                    }

                    // Nothing is written when all three parts already existed.
                    if (blnIsUpdate)
                    {
                        objDoc.Save(installPath);
                    }
                    objDoc = null;
                }
            }
            catch (System.Exception)
            {
            }
        }
    }
}
