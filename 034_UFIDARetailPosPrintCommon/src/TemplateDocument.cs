/*
 * Holds one print template: its layout tree, field list, data sources and parameters, read from
 * and written to an XML file whose root element is Template. Loading resolves a file path (custom
 * template directory first, then the standard one) and applies the UI-culture resource file. It
 * then clears the collections through Initialize and fills them through LoadXmlDocument:
 * base-template fields and parameters first, then the file's own fields, layout, data sources and
 * parameters. Saving rebuilds the XML through GetXmlDocument and writes it as UTF-8 into the
 * custom template directory. The print methods point the context at this document and let the
 * layout fill data before producing output.
 */
using System;
using System.Collections.Generic;
using System.Text;
using UFIDA.Retail.PosPrint.Interfaces;
using System.IO;
using System.Xml;
using System.ComponentModel;
using UFIDA.Retail.PosPrint.Common.Layout;
using System.Data;
using UFIDA.Retail.PosPrint.Utility;
using System.Drawing;
using System.Drawing.Design;
using System.Globalization;
using System.Resources;
using UFIDA.Retail.Common;
using System.Text.RegularExpressions;

namespace UFIDA.Retail.PosPrint.Common
{
    /// <summary>
    /// Also serves as an entry in a template list: ToXmlNode writes its descriptive attributes,
    /// ToString shows the caption and CompareTo orders entries by Name.
    /// </summary>
    public class TemplateDocument : ITemplateDocument, IComparable
    {        
		private string name;
        [UDisplayName("RES_STR_INFO_0029", "名称")]
        [UCategory("RES_STR_INFO_0027", "外观")]
        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        private string caption;
        [UCategory("RES_STR_INFO_0027", "外观")]
        [UDisplayName("RES_STR_INFO_0045", "标题")]
        public string Caption
        {
            get { return caption; }
            set { caption = value; }
        }

        private string fileName;
        [UCategory("RES_STR_INFO_0043", "数据")]
        [UDisplayName("RES_STR_INFO_0054", "文件名称")]
        [Editor(typeof(TemplateDocumentFileNameEditor), typeof(UITypeEditor))]
        public string FileName
        {
            get { return fileName; }
            set { fileName = value; }
        }

        string _condition;
        [UCategory("RES_STR_INFO_0027", "外观")]
        [UDisplayName("RES_STR_INFO_0055", "隐藏条件")]
        public string Condition
        {
            // Used here only by ToXmlNode, which writes the attribute only when the value is
            // non-empty.
            get { return _condition; }
            set { _condition = value; }
        }

        /// <summary>
        /// Holds parameters from the base template and from this file's Parameters node; names are
        /// unique across the two because LoadReportParameters skips any name already present.
        /// </summary>
        private List<IReportParameter> parameters;
        [Browsable(false)]
        public List<IReportParameter> Parameters
        {
            get { return parameters; }
            set { parameters = value; }
        }

        /// <summary>
        /// Fields copied from a base template are marked ReportFieldType.Specail; AddFieldsNode
        /// leaves them out when saving, and LoadBaseTemplate adds them back when loading.
        /// </summary>
        private List<ReportField> fields;
        [Browsable(false)]
        public List<ReportField> Fields
        {
            get { return fields; }
            set { fields = value; }
        }

		public TemplateDocument()
		{
			// The collections start empty rather than null, so GetDataSource, IsFieldExist and the
			// other lookups work before any load.
			Initialize();
		}

        /// <summary>
        /// Replaced by a fresh ReportLayoutElement on every Initialize, so anything holding the old
        /// instance no longer sees this document's layout after a reload.
        /// </summary>
        private UFIDA.Retail.PosPrint.Common.Layout.ReportLayoutElement layout;
        [Browsable(false)]
        public UFIDA.Retail.PosPrint.Common.Layout.ReportLayoutElement Layout
        {
            get { return layout; }
            set { layout = value; }
        }

        private List<IReportDataSource> dataSources;
        [Browsable(false)]
        public List<IReportDataSource> DataSources
        {
            get { return dataSources; }
            set { dataSources = value; }
        }

        /// <summary>
        /// Must be set before loading any template that has a DataSources node, because
        /// LoadReportDataSource resolves each data source by name through it.
        /// </summary>
        private IReportDataSourceManager reportDataSourceManager;
        [Browsable(false)]
        public IReportDataSourceManager ReportDataSourceManager
        {
            get { return reportDataSourceManager; }
            set { reportDataSourceManager = value; }
        }

        /// <summary>
        /// Read from the root's BaseTemplate attribute by Load(string, bool) and written back by
        /// GetXmlDocument; FromXmlString leaves it as it was.
        /// </summary>
        private string baseTemplate;
        [Browsable(false)]
        public string BaseTemplate
        {
            get { return baseTemplate; }
            set { baseTemplate = value; }
        }

        //是否小票打印
        [UDisplayName("RES_STR_INFO_0057", "是否小票打印")]
        [DefaultValue(true)]
        [UDescription("RES_STR_INFO_0056", "是否小票打印模板")]
        public bool IsPosPrint
        {
            get { return isPosPrint; }
            set { isPosPrint = value; }
        }
        //是否标签打印
        [DefaultValue(false)]
        [UDisplayName("RES_STR_INFO_1057", "是否标签打印")]
        [UDescription("RES_STR_INFO_1056", "是否标签打印模板")]
        public bool IsPrintLabel
        {
            get { return isPrintLabel; }
            set { isPrintLabel = value; }
        }
        //是否合并打印
        [DefaultValue(true)]
        [UDescription("RES_STR_INFO_0058", "是否附加打印模板")]
        [UDisplayName("RES_STR_INFO_0059", "是否附加打印")]
        public bool IsMultiPrint
        {
            get { return isMultiPrint; }
            set { isMultiPrint = value; }
        }

        private bool isPosPrint;
        private bool isPrintLabel;
        private bool isMultiPrint;

        //以下是合并打印使用的模板打印模式
        PrintMode tempPrintMode;
        /// <summary>
        /// DefaultValue here also affects only the property grid; the field keeps the enum's zero
        /// value until it is set.
        /// </summary>
        [UDescription("RES_STR_INFO_0067", "模板打印模式")]
        [DefaultValue(PrintMode.Default)]
        [UDisplayName("RES_STR_INFO_0067", "模板打印模式")]
        public PrintMode TempPrintMode
        {
            get { return tempPrintMode; }
            set { tempPrintMode = value; }
        }
        //是否可用
        bool enabled;
        [Browsable(false)]
        public bool Enabled
        {
            get { return enabled; }
            set { enabled = value; }
        }

        /// <summary>
        /// 加载模板数据
        /// </summary>
        public void Load()
        {
            // Name is only checked, never used to find the file; the path comes from FileName
            // through Load(bool).
            if (Name == null || Name == string.Empty)
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0006);

            Initialize();
            // Passing false means the custom template folder is searched before the standard one.
            Load(false);
        }

        /// <summary>
        /// 根据数据源名称获取数据源
        /// </summary>
        /// <param name="dataSourceName"></param>
        /// <returns></returns>
        public IReportDataSource GetDataSource(string dataSourceName)
        {
            foreach (IReportDataSource dataSource in this.DataSources)
            {
                if (dataSource.Name == dataSourceName)
                    return dataSource;
            }

            return null;
        }

        public ILayoutElement GetLayoutElement(string name)
        {
            // Delegates the search to the layout tree; it cannot fail on a null Layout after
            // construction, because Initialize always creates one.
            return this.Layout.GetLayoutElement(name);
        }

        /// <summary>
        /// 是否是标签打印
        /// </summary>
        /// <returns></returns>
        public bool GetPrintLabel()
        {
            return IsPrintLabel;
        }

        private void Initialize()
        {
            // Replaces each collection with a new empty one, so repeated loads on the same object
            // start over instead of appending.
            this.Fields = new List<ReportField>();
            this.layout = new ReportLayoutElement();
            this.DataSources = new List<IReportDataSource>();
            this.Parameters = new List<IReportParameter>();
        }

        public void Load(string templateFileName)
        {
            Load(templateFileName, false);
        }

        public void Load(string templateFileName, bool resetDefault)
        {
            // resetDefault is negated: with true, the custom folder is skipped and the standard
            // template (or its culture variant) is used.
            string templateFilePath = GetTemplateFilePath(templateFileName, !resetDefault);
            // Falls back to the name as given, so a full path or a path relative to the working
            // directory also works when the directory lookup finds nothing.
            templateFilePath = File.Exists(templateFilePath) ? templateFilePath : templateFileName;
            XmlDocument xdTemplate = new XmlDocument();
            // With no resolver, external DTDs and entities referenced in the file are not fetched.
            xdTemplate.XmlResolver = null;
            if (File.Exists(templateFilePath))
            {
                xdTemplate.Load(templateFilePath);
                // Text in the template is replaced from a resource file picked by the
                // UICultureName system setting, so the same XML shows text in the configured
                // language.
                xdTemplate.ApplyXmlResource(Tools.GetResFile(templateFilePath, new CultureInfo(SysPara.GetString("UICultureName"))));
            }
            else
            {
                // 不存在的情况下创建一个XML文件，为客户创建模板提供便利
                TemplateManager.Instance.CreateXmlFile(this);
                // This branch loads the file just created and applies no culture resources.
                xdTemplate.Load(templateFilePath);
            }

            // Read before Initialize, which leaves BaseTemplate untouched, so the value stays
            // available to callers after loading.
            this.BaseTemplate = XmlHelper.GetAttributeValue(xdTemplate.DocumentElement, "BaseTemplate");

            Initialize();
            LoadXmlDocument(xdTemplate);
        }

        /// <summary>
        /// 加载模板数据
        /// </summary>
        /// <param name="resetDefault">是否重置到出厂值</param>
        public void Load(bool resetDefault)
        {
            if (Name == null || Name == string.Empty)
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0006);

            Initialize();
            Load(this.FileName, resetDefault);
        }

        private void LoadXmlDocument(XmlDocument xdTemplate)
        {
            // The base template must come first: its fields and parameters are already present
            // when this file's own entries arrive. Duplicate fields from this file then replace
            // them, while duplicate parameters from this file are skipped.
            LoadBaseTemplate(xdTemplate);
            LoadReportFileds(xdTemplate);
            LoadReportLayout(xdTemplate);
            LoadReportDataSource(xdTemplate);
            LoadReportParameters(xdTemplate);
        }

        private void LoadReportParameters(XmlDocument xdTemplate)
        {
            XmlNode xnParameters = xdTemplate.SelectSingleNode("/Template/Parameters");
            if (xnParameters == null) return;

            foreach (XmlNode xnParameter in xnParameters.ChildNodes)
            {
                // The first parameter with a given name wins, so a base-template parameter hides
                // one with the same name in this file. It also keeps parameters that
                // GetXmlDocument saved from the base template from being added twice on reload.
                bool isAdd = true;
                ReportParameter rp = new ReportParameter();
                rp.Name = XmlHelper.GetAttributeValue(xnParameter, "Name");
                rp.DataType = XmlHelper.GetAttributeValue(xnParameter, "DataType");
                rp.Text = XmlHelper.GetAttributeValue(xnParameter, "Text");

                foreach (ReportParameter parameter in this.Parameters)
                {
                    if (rp.Name == parameter.Name)
                    {
                        isAdd = false;
                    }
                }
                if (isAdd)
                {
                    this.Parameters.Add(rp);
                }

            }
        }

        private void LoadReportDataSource(XmlDocument xdTemplate)
        {
            XmlNode xnDataSources = xdTemplate.SelectSingleNode("/Template/DataSources");
            if (xnDataSources == null) return;

            foreach (XmlNode xn in xnDataSources.ChildNodes)
            {
                string sourceName = XmlHelper.GetAttributeValue(xn, "Name");
                // Data sources are stored in the file by name only; the manager supplies the
                // actual object, so the XML holds no table definitions.
                IReportDataSource dataSource = this.ReportDataSourceManager.GetDataSourceByName(sourceName);
                this.DataSources.Add(dataSource);
            }
        }

        private void LoadReportLayout(XmlDocument xdTemplate)
        {
            XmlNode xnLayout = xdTemplate.SelectSingleNode("/Template/Layout");
            if (xnLayout == null) return;

            // Fills the layout created by Initialize in place; the parsing is done by the layout
            // element itself.
            this.Layout.FromXmlNode(xnLayout);
        }

        private void LoadReportFileds(XmlDocument xdTemplate)
        {
            XmlNode xnFields = xdTemplate.SelectSingleNode("/Template/Fields");
            if (xnFields == null) return;

            foreach (XmlNode xnField in xnFields.ChildNodes)
            {
                ReportField field = new ReportField();
                field.FromXmlNode(xnField);
                // A later field replaces an earlier one with the same name and moves to the end of
                // the list. For example, with base fields A and B and a file field A, the list
                // becomes B, A.
                if (IsExist(field))
                {
                    RemoveField(field.Name);
                }
                Fields.Add(field);
            }
        }

        private void RemoveField(string name)
        {
            // The index loop runs forward while removing, so Count shrinks as matches are taken
            // out.
            for (int i = 0; i < Fields.Count; i++)
            {
                ReportField rpField = Fields[i];
                if (rpField.Name == name)
                {
                    Fields.Remove(rpField);
                }
            }
        }


        private void Remove(ReportField field)
        {
            if (field == null) return;
            RemoveField(field.Name);
        }

        private void LoadBaseTemplate(XmlDocument xdTemplate)
        {
            // Loads a whole separate TemplateDocument from disk; that document may name its own
            // base template, so loading follows the chain.
            TemplateDocument baseTemplate = GetBaseTemplate(xdTemplate);
            if (baseTemplate == null) return;

            foreach (ReportField field in baseTemplate.Fields)
            {
                // Marking the copied fields keeps them out of this template's saved Fields node,
                // while they remain usable for printing.
                field.Type = ReportFieldType.Specail;
                this.Fields.Add(field);
            }

            foreach (ReportParameter parameter in baseTemplate.Parameters)
            {
                this.Parameters.Add(parameter);
            }
        }

        /// <summary>
        /// 根据字段名称判断该字段是否存在
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public bool IsFieldExist(string name)
        {
            foreach (ReportField field in Fields)
            {
                if (field.Name == name)
                    return true;
            }

            return false;
        }

        public bool IsExist(ReportField field)
        {
            if (field == null)
                return false;

            return IsFieldExist(field.Name);
        }

        private TemplateDocument GetBaseTemplate(XmlDocument xdTemplate)
        {
            // A missing attribute and a blank or whitespace-only value both mean no base template.
            if (xdTemplate.DocumentElement.Attributes["BaseTemplate"] == null)
                return null;

            string baseTemplateName = xdTemplate.DocumentElement.Attributes["BaseTemplate"].Value.Trim();
            if (baseTemplateName == string.Empty)
                return null;

            // The new document gets no ReportDataSourceManager; only its fields and parameters are
            // taken over by LoadBaseTemplate.
            TemplateDocument baseTemplate = new TemplateDocument();
            baseTemplate.Load(baseTemplateName);
            return baseTemplate;
        }

        private string GetTemplateFilePath(string templateFileName)
        {
            CultureInfo ci = new CultureInfo(SysPara.GetString("UICultureName"));

            FileInfo fi = new FileInfo(templateFileName);
            // Builds a culture-suffixed name in the custom folder. For example, "Sale.xml" with UI
            // culture zh-CN becomes "Sale" and then "Sale_zh-CN.xml". The extension is used as a
            // regex pattern and every match is removed.
            string otherCultureFileName = Regex.Replace(templateFileName, fi.Extension, "",
                RegexOptions.IgnoreCase);
            if (!otherCultureFileName.EndsWith("_" + ci.Name,StringComparison.CurrentCultureIgnoreCase))
                otherCultureFileName = otherCultureFileName + "_" + ci.Name + fi.Extension;
            string customPath = Path.Combine(PosPrintConfig.Instance.CustomTemplateDirectory, otherCultureFileName);
            if (File.Exists(customPath))
                return customPath;

            string path = Path.Combine(PosPrintConfig.Instance.TemplateDirectory, templateFileName);
            return path;
        }

        //有下划线区分资源，为了兼容以前只根据文件名查找。
        //规则是先找Custome目录下的带下划线的资源文件
        //如果没有找到那么找Custome下的不带资源名的资源文件
        //如果没有找到那么找原目录下的带资源名的资源文件
        //如果没有找到那么找原目录下的不带资源名的资源文件
        private string GetTemplateFilePath(string templateFileName, bool searchCustomFolder)
        {
            // When searchCustomFolder is true and the culture-specific name from
            // Tools.GetTemplateFile exists in the custom folder, it wins; the .xml extension is
            // always added here, whatever the input had.
            if (searchCustomFolder)
            {
                string newFileName = Tools.GetTemplateFile(Path.GetFileNameWithoutExtension(templateFileName));
                string customPath = Path.Combine(PosPrintConfig.Instance.CustomTemplateDirectory, newFileName + ".xml");
                if (File.Exists(customPath))
                    return customPath;
            }
            string path = Path.Combine(PosPrintConfig.Instance.TemplateDirectory, templateFileName);
            // Tools.GetTemplateFileFullName may turn the standard path into a culture-specific
            // variant; if that file is missing, the plain path is returned even if it does not
            // exist either.
            string customPath1 = Tools.GetTemplateFileFullName(path);
            if (File.Exists(customPath1))
                return customPath1;
            return path;
        }

        public void Save(string templateFileName)
        {
            // Saving always targets the custom template directory, so the standard template is
            // never overwritten and Load(true) can still reach it.
            string otherCutlureTemplatePath = Tools.GetTemplateFileFullName(Path.Combine(PosPrintConfig.Instance.CustomTemplateDirectory, templateFileName));
            if (!Directory.Exists(PosPrintConfig.Instance.CustomTemplateDirectory))
            {
                Directory.CreateDirectory(PosPrintConfig.Instance.CustomTemplateDirectory);
            }
            XmlDocument doc = GetXmlDocument();
            //在保存的时候N处表示“换行符”被替换为了字符12291而不是用NewLine替换，在重新打开的时候会报错。
            //正确的作法应该是使用OutXml重新加载
            doc.InnerXml = doc.DocumentElement.OuterXml;
            XmlDeclaration xmldecl;
            //UTF-8不可进行修改，打印服务解析文件编码视UTF-8为标准编码。
            xmldecl = doc.CreateXmlDeclaration("1.0", "utf-8", null);
            // The declaration is inserted after InnerXml is reset, because resetting replaces the
            // whole document content.
            doc.InsertBefore(xmldecl, doc.DocumentElement);
            // This first save is outside the try block, so a failure here reaches the caller
            // unchanged; the StreamWriter save below then overwrites the same file.
            doc.Save(otherCutlureTemplatePath);
            StreamWriter writer = null;
            try
            {
                // Encoding.UTF8 writes a byte order mark at the start of the file.
                writer = new StreamWriter(otherCutlureTemplatePath, false, Encoding.UTF8);//解决打印服务解析出错,乱码问题  
                doc.Save(writer); 
            }
            catch (Exception)
            {
                // The caught exception is replaced by a new one whose message is the resource text
                // formatted with the target path.
                throw new Exception(string.Format(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0007, otherCutlureTemplatePath));
            }
            finally
            {
                if (writer != null)
                    writer.Close();
            }
        }

        public string ToXmlString()
        {
            // Gives the same content Save would write, formatted by XmlHelper, but without the XML
            // declaration.
            XmlDocument xdTemplate = GetXmlDocument();
            string strTemplate = XmlHelper.FormatXmlString(xdTemplate.OuterXml);
            return strTemplate;
        }

        public void FromXmlString(string xmlString)
        {
            // Unlike Load(string, bool), this reads no file and applies no culture resources; the
            // string is parsed as given, and BaseTemplate is not read from it.
            Initialize();
            XmlDocument xdTemplate = new XmlDocument();
            xdTemplate.XmlResolver = null;
            xdTemplate.LoadXml(xmlString);
            LoadXmlDocument(xdTemplate);
        }

        private XmlDocument GetXmlDocument()
        {
            XmlDocument xdTemplate = new XmlDocument();
            XmlNode xnRootNode = xdTemplate.CreateElement("Template");
            // The root carries only the BaseTemplate attribute; name, caption and print flags
            // belong to the list entry written by ToXmlNode.
            XmlHelper.AddAttribute(xdTemplate, xnRootNode, "BaseTemplate", this.BaseTemplate);

            xdTemplate.AppendChild(xnRootNode);

            // Children are written in the order Layout, Fields, DataSources, Parameters. Loading
            // finds each node by path, so the order itself does not matter when reading back.
            AddLayoutNode(xdTemplate);
            AddFieldsNode(xdTemplate);
            AddDataSourcesNode(xdTemplate);
            AddParametersNode(xdTemplate);
            return xdTemplate;
        }

        private void AddParametersNode(XmlDocument xdTemplate)
        {
            XmlNode xnParameters = xdTemplate.CreateElement("Parameters");
            // Parameters taken from the base template are written too; on reload,
            // LoadReportParameters skips them because the base template loads first.
            foreach (IReportParameter parameter in this.Parameters)
            {
                XmlNode xnParameter = xdTemplate.CreateElement("ReportParameter");
                XmlHelper.AddAttribute(xdTemplate, xnParameter, "Name", parameter.Name);
                XmlHelper.AddAttribute(xdTemplate, xnParameter, "Text", parameter.Text);
                XmlHelper.AddAttribute(xdTemplate, xnParameter, "DataType", parameter.DataType);
                xnParameters.AppendChild(xnParameter);
            }
            xdTemplate.DocumentElement.AppendChild(xnParameters);
        }

        private void AddDataSourcesNode(XmlDocument xdTemplate)
        {
            XmlNode xnDataSources = xdTemplate.CreateElement("DataSources");
            foreach (IReportDataSource dataSource in this.DataSources)
            {
                XmlNode xnDataSource = xdTemplate.CreateElement("DataSource");
                // Only the name is written; loading needs ReportDataSourceManager to turn it back
                // into a data source.
                XmlHelper.AddAttribute(xdTemplate, xnDataSource, "Name", dataSource.Name);
                xnDataSources.AppendChild(xnDataSource);
            }
            xdTemplate.DocumentElement.AppendChild(xnDataSources);
        }

        private void AddLayoutNode(XmlDocument xdTemplate)
        {
            XmlNode xnLayout = this.Layout.ToXmlNode(xdTemplate);
            xdTemplate.DocumentElement.AppendChild(xnLayout);
        }

        private void AddFieldsNode(XmlDocument xdTemplate)
        {
            XmlNode fieldsNode = xdTemplate.CreateElement("Fields");
            foreach (ReportField field in this.Fields)
            {
                if (field.Type == ReportFieldType.Specail) continue;

                XmlNode fieldNode = field.ToXmlNode(xdTemplate);
                fieldsNode.AppendChild(fieldNode);
            }
            xdTemplate.DocumentElement.AppendChild(fieldsNode);
        }

        public void Save()
        {
            // A null or empty FileName makes Save a silent no-op rather than an error.
            if (FileName == null || FileName == string.Empty)
                return;

            Save(FileName);
        }

        public ReportParameter GetParameterByName(string paramName)
        {
            // Returns null both when the list is null and when no parameter has the name; callers
            // cannot tell the two apart.
            if (this.Parameters == null)
                return null;

            foreach (ReportParameter param in Parameters)
            {
                if (param.Name == paramName)
                    return param;
            }

            return null;
        }

        public IReportParameter GetParameter(string parameterName)
        {
            if (this.Parameters == null)
                return null;

            foreach (IReportParameter param in Parameters)
            {
                if (param.Name == parameterName)
                    return param;
            }

            return null;
        }

        public void SetParameter(string parameterName, object parameterValue)
        {
            if (this.Parameters == null)
                return;

            // An unknown name is ignored without error, so a misspelled parameter simply keeps its
            // old value.
            IReportParameter reportParameter = GetParameter(parameterName);
            if (reportParameter == null)
                return;

            reportParameter.Value = parameterValue;
        }

        public bool ContainsParameter(string parameterName)
        {
            foreach (IReportParameter param in Parameters)
            {
                if (param.Name == parameterName)
                    return true;
            }
            return false;
        }

        public DataTable GetSourceTable(string sourceTable, IValueParseContext context)
        {
            // Accepts the form "[Source.Table]". For example, "[Sales.Detail]" becomes
            // "Sales.Detail", giving data source "Sales" and table "Detail". Any name that does
            // not split into exactly two parts throws.
            sourceTable = sourceTable.TrimStart(new char[] { '[' });
            sourceTable = sourceTable.TrimEnd(new char[] { ']' });

            string[] tableArray = sourceTable.Split(new char[] { '.' });
            if (tableArray.Length != 2)
                throw new ArgumentException(string.Format(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0008, sourceTable));

            string dataSourceName = tableArray[0];
            string tableName = tableArray[1];
            IReportDataSource dataSource = GetDataSource(dataSourceName);
            // A missing data source or table gives null rather than an exception; only a malformed
            // name throws.
            if (dataSource == null)
                return null;

            IReportDataSourceTable _table = dataSource.GetTable(tableName);
            if (_table == null)
                return null;

            DataTable table = _table.GetSourceTable(context);
            return table;
        }

        public TemplateDocument Copy()
        {
            TemplateDocument document = new TemplateDocument();
            // The manager must be set before FromXmlString, because loading the data sources
            // resolves each one through it.
            document.ReportDataSourceManager = this.ReportDataSourceManager;
            document.Name = this.Name;
            document.IsPosPrint = this.IsPosPrint;
            document.IsMultiPrint = this.IsMultiPrint;
            document.IsPrintLabel = this.IsPrintLabel;
            // The copy is made by a full XML round trip, so it shares no fields, layout or
            // parameter objects with this document. Caption, FileName, Condition, TempPrintMode,
            // Enabled and BaseTemplate are not carried over.
            document.FromXmlString(this.ToXmlString());
            return document;
        }

        public XmlElement ToXmlNode(XmlDocument doc)
        {
            XmlElement element = doc.CreateElement("Template");
            element.SetAttribute("Name", Name);
            element.SetAttribute("Caption", Caption);
            element.SetAttribute("FileName", FileName);
            if (!string.IsNullOrEmpty(Condition))
            {
                element.SetAttribute("Condition", Condition);
            }
            // Booleans are written with bool.ToString, as "True" or "False"; IsMultiPrint and
            // TempPrintMode are not written.
            element.SetAttribute("IsPosPrint", IsPosPrint.ToString());
            element.SetAttribute("IsPrintLabel", IsPrintLabel.ToString());
            return element;
        }

        public List<object> GetPosPrintImages(FillDataContext context)
        {
            // The context is pointed at this document before filling, so the layout reads its data
            // through this template. FillData must run before the images are produced.
            context.TemplateDocument = this;
            this.Layout.FillData(context);
            List<object> images = this.Layout.GetPosPrintImages(context);
            return images;
        }

        public List<Image> GetPrintImages(FillDataContext context)
        {
            context.TemplateDocument = this;
            this.Layout.FillData(context);
            List<Image> images = this.Layout.GetPrintImages(context);
            return images;
        }

        public string GetPrintText(FillDataContext context)
        {
            context.TemplateDocument = this;
            this.Layout.FillData(context);
            string text = this.Layout.GetPrintText(context);
            return text;
        }

        #region ITemplateDocument 成员

        public override string ToString()
        {
            return this.Caption;
        }

        #endregion

        #region IComparable 成员

        /// <summary>
        /// The argument's name is compared with this name, which reverses the usual order. For
        /// example, with this "A" and other "B", the result is positive, so a sort puts B before A,
        /// giving descending names. Any other object type compares as equal.
        /// </summary>
        public int CompareTo(object obj)
        {
            if (obj is TemplateDocument)
            {
                TemplateDocument doc = obj as TemplateDocument;
                return doc.Name.CompareTo(this.Name);
            }
            return 0;
        }

        #endregion

        internal List<object> GetPrintTextAndImage(FillDataContext context)
        {
            // Same fill-then-generate order as the other print methods, with log lines around each
            // step to show how long filling and generation take.
            context.TemplateDocument = this;
            Logger.WriteLine("开始填充数据...");
            this.Layout.FillData(context);
            Logger.WriteLine("填充数据完成");
            Logger.WriteLine("开始生成文本和图片...");
            List<object> objects = this.Layout.GetPrintTextAndImage(context);
            Logger.WriteLine("生成文本和图片完成");
            return objects;
        }

    }
}
