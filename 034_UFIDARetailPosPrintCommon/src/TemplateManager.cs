/*
 * Keeps one lazily created TemplateManager that, on first access, reads the template list XML (the
 * custom copy if it exists, otherwise the default), localizes it and builds one TemplateDocument
 * per child element. Callers then look templates up by name, write the list back with SaveXml, and
 * create or delete the individual template files. Load runs inside the constructor, while the
 * reportDataSourceManager field is still null, so every loaded document receives null as its
 * ReportDataSourceManager.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using UFIDA.Retail.Common;
using UFIDA.Retail.PosPrint.Common.ValueParse;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Utility;


namespace UFIDA.Retail.PosPrint.Common
{
    public class TemplateManager
    {
        /// <summary>
        /// Built on the first read of Instance and reused for every later read; the list is loaded
        /// only at that moment.
        /// </summary>
        private static TemplateManager _instance;
        private IReportDataSourceManager reportDataSourceManager;
        /// <summary>
        /// Stays null when the loaded XML has no Templates root, and GetTemplateDocument and
        /// SaveXml enumerate it without a null check.
        /// </summary>
        private List<TemplateDocument> templates;
        private TemplateDocument currentTemplateDocument;

        public static TemplateManager Instance
        {
            get
            {
                if (_instance == null)
                {
                    _instance = new TemplateManager();
                }
                return _instance;
            }
        }

        private TemplateManager() {
            Load();
        }
        [System.ComponentModel.Browsable(false)]
        public IReportDataSourceManager ReportDataSourceManager
        {
            get { return reportDataSourceManager; }
            set { reportDataSourceManager = value; }
        }
        
        [System.ComponentModel.DisplayName("模版集合")]
        [System.ComponentModel.Category("数据")]
        public List<TemplateDocument> Templates
        {
            get { return templates; }
            set { templates = value; }
        }

        public TemplateDocument CurrentTemplateDocument
        {
            get { return currentTemplateDocument; }
            set { currentTemplateDocument = value; }
        }

    
        private void Load()
        {
            XmlDocument xmlDocument = new XmlDocument();
            // The culture from the UICultureName system parameter chooses the resource file whose
            // strings ApplyXmlResource applies to the loaded document.
            CultureInfo ci = new CultureInfo(SysPara.GetString("UICultureName"));
            // The custom list takes precedence, so once SaveXml has written it, the default list
            // is no longer read.
            if (File.Exists(PosPrintConfig.Instance.TemplateListCustomFilePath))
            {
                 xmlDocument.Load(PosPrintConfig.Instance.TemplateListCustomFilePath);
                 Tools.ApplyXmlResource(xmlDocument, Tools.GetResFile(PosPrintConfig.Instance.TemplateListCustomFilePath, ci));
            }
            else
            {
                xmlDocument.Load(PosPrintConfig.Instance.TemplateListFilePath);
                Tools.ApplyXmlResource(xmlDocument, Tools.GetResFile(PosPrintConfig.Instance.TemplateListFilePath, ci));
            }
            // Selecting from the document node matches only a root element named Templates;
            // otherwise Load returns before Templates is assigned.
            XmlNode tempatesNode = xmlDocument.SelectSingleNode("Templates");
            if (tempatesNode == null)
                return;
            Templates = new List<TemplateDocument>();
            // Each child must carry Name, Caption and FileName attributes, because a missing one
            // makes the indexer return null and .Value then throws.
            foreach (XmlNode node in tempatesNode)
            {
                TemplateDocument td = new TemplateDocument();
                td.ReportDataSourceManager = this.ReportDataSourceManager;
                td.Name = node.Attributes["Name"].Value;
                td.Caption = node.Attributes["Caption"].Value;
                td.FileName = node.Attributes["FileName"].Value;
                if (node.Attributes["Condition"] != null)
                {
                    td.Condition = node.Attributes["Condition"].Value;
                }
                // IsPosPrint defaults to true and IsMultiPrint to false, while IsPrintLabel keeps
                // TemplateDocument's own default. Convert.ToBoolean accepts "true" or "false" in
                // any case and throws FormatException for other text.
                td.IsPosPrint = true;
                if (node.Attributes["IsPosPrint"] != null)
                {
                    td.IsPosPrint = Convert.ToBoolean(node.Attributes["IsPosPrint"].Value);
                }
                

                td.IsMultiPrint = false;
                if (node.Attributes["IsMultiPrint"] != null)
                {
                    td.IsMultiPrint = Convert.ToBoolean(node.Attributes["IsMultiPrint"].Value);
                }
                if (node.Attributes["IsPrintLabel"] != null)
                {
                    td.IsPrintLabel = Convert.ToBoolean(node.Attributes["IsPrintLabel"].Value);
                }
                td.TempPrintMode = PrintMode.Default;
                // Matching is case-insensitive. For example, "TextAndImage" lowers to
                // "textandimage" and gives PrintMode.TextAndImage, while an unknown value leaves
                // PrintMode.Default.
                if (node.Attributes["PrintMode"] != null && !string.IsNullOrWhiteSpace(node.Attributes["PrintMode"].Value))
                {
                    string tempPrintMode = node.Attributes["PrintMode"].Value;
                    switch (tempPrintMode.ToLower())
                    {
                        case "text":
                            td.TempPrintMode = PrintMode.Text;
                            break;
                        case "image":
                            td.TempPrintMode = PrintMode.Image;
                            break;
                        case "textandimage":
                            td.TempPrintMode = PrintMode.TextAndImage;
                            break;
                        case "esc":
                            td.TempPrintMode = PrintMode.ESC;
                            break;
                        case "mt":
                            td.TempPrintMode = PrintMode.MT;
                            break;
                        case "digi":
                            td.TempPrintMode = PrintMode.DIGI;
                            break;
                    }   
                }
                td.Enabled = this.GetTempateEnabled(node);
                this.Templates.Add( td);
            }
        }

        /// <summary>
        /// Returns true when Condition is absent or empty. Otherwise the expression is evaluated
        /// through FunctionParserFactory with a null second argument, and the result is converted
        /// to bool, so a non-boolean result throws.
        /// </summary>
        private bool GetTempateEnabled(XmlNode xnTemplate)
        {
            string expression = string.Empty;
            if (xnTemplate.Attributes["Condition"] != null)
            {
                expression = xnTemplate.Attributes["Condition"].Value;
            }
            // 判断条件
            if (expression == string.Empty) { return true; }
            FunctionParser parser = FunctionParserFactory.GetValueParser(expression, null);               

            bool result = Convert.ToBoolean(parser.Parse());
            return result;
        }

        /// <summary>
        /// Performs a linear, case-sensitive scan in which the first match wins among duplicate
        /// names, and returns null when nothing matches.
        /// </summary>
        public TemplateDocument GetTemplateDocument( string templateName)
        {
            foreach (TemplateDocument templeteDocument in this.Templates)
            {
                if (templeteDocument.Name == templateName)
                {
                    return templeteDocument;
                }
            }
            return null;
        }

        /// <summary>
        /// Reloads whichever file Load would read so that the root element is kept, then replaces
        /// its contents with each template's ToXmlNode in list order. The result is always saved to
        /// the custom path.
        /// </summary>
        public void SaveXml()
        {
            XmlDocument doc = new XmlDocument();
            if (File.Exists(PosPrintConfig.Instance.TemplateListCustomFilePath))
            {
                FileAttributes fa = File.GetAttributes(PosPrintConfig.Instance.TemplateListCustomFilePath);
                doc.Load(PosPrintConfig.Instance.TemplateListCustomFilePath);
            }
            else
            {
                FileAttributes fa = File.GetAttributes(PosPrintConfig.Instance.TemplateListFilePath);
                doc.Load(PosPrintConfig.Instance.TemplateListFilePath);
                Tools.ApplyXmlResource(doc, Tools.GetResFile(PosPrintConfig.Instance.TemplateListFilePath, new CultureInfo(SysPara.GetString("UICultureName"))));
            
            }
            

            //移除旧的Templates 节点，创建新的节点
            XmlElement root = doc.DocumentElement;
            // RemoveAll clears the root's attributes as well as its children, so only what
            // ToXmlNode produces survives.
            root.RemoveAll();
            foreach (TemplateDocument document in this.Templates)
            {
                XmlElement ele = document.ToXmlNode(doc);
                root.AppendChild(ele);
            }
            // The exception is rethrown as a plain Exception carrying only the message, so callers
            // lose the original type.
            try
            {
                doc.Save(PosPrintConfig.Instance.TemplateListCustomFilePath);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Writes a new template file containing only an empty Template root. Its BaseTemplate
        /// attribute comes from the baseTemplate appSetting in the config file under
        /// TemplateDirectory. A missing key throws here, outside the try block.
        /// </summary>
        public void CreateXmlFile(TemplateDocument templateDocument)
        {
            XmlDocument doc = new XmlDocument();
            XmlDeclaration xmldecl;
            xmldecl = doc.CreateXmlDeclaration("1.0", "UTF-8", null);
            XmlElement root = doc.CreateElement("Template");
            ExeConfigurationFileMap configMap = new ExeConfigurationFileMap();
            string templateDirectory = PosPrintConfig.Instance.TemplateDirectory;
            configMap.ExeConfigFilename = Path.Combine(templateDirectory, ApplicationConstants.ConfigFileName);
            System.Configuration.Configuration config= ConfigurationManager.OpenMappedExeConfiguration(configMap, ConfigurationUserLevel.None);
            string strappSetting = config.AppSettings.Settings["baseTemplate"].Value;
            root.SetAttribute("BaseTemplate", strappSetting);
            doc.AppendChild(root);
            doc.InsertBefore(xmldecl, root);
            try
            {
                // GetFullPath resolves a relative name against the current directory. If no file
                // is found there, the passed document's FileName is rewritten, for example
                // "Sale.xml" becomes TemplateDirectory + "\Sale.xml", and that rewritten value
                // persists on the caller's object.
                if (!File.Exists(Path.GetFullPath(templateDocument.FileName)))
                {
                    templateDocument.FileName = PosPrintConfig.Instance.TemplateDirectory + "\\" + templateDocument.FileName;
                }
                doc.Save(templateDocument.FileName);
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
            }
        }

        public void DeleteXmlFile(TemplateDocument templateDocument)
        {
            // Tries the name relative to TemplateDirectory first and falls back to FileName as
            // given, which covers names already rewritten by CreateXmlFile.
            string filePath = PosPrintConfig.Instance.TemplateDirectory + "\\" + templateDocument.FileName;
            if (!File.Exists(filePath))
            {
                filePath = templateDocument.FileName;
            }
            try
            {
                File.Delete(filePath);
            }
            catch (Exception ex){
                RetailMessageBox.ShowError(ex.Message);
            }
        }

        public void DeleteCustomerXmlFile(TemplateDocument templateDocument)
        {
            // Keeps only the text after the last backslash, for example "C:\T\Sale.xml" gives
            // "Sale.xml". With no backslash, LastIndexOf returns -1 and the whole name is kept.
            string fileNamePath = templateDocument.FileName.Substring(templateDocument.FileName.LastIndexOf('\\') + 1);
            string filePath = PosPrintConfig.Instance.CustomTemplateDirectory + "\\" + fileNamePath;
            filePath = Path.GetFullPath(filePath);
            // A missing custom file is not an error; the method returns silently.
            if (!File.Exists(filePath))
            {
                return;
            }
            try
            {
                File.Delete(filePath);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }
    }
}
