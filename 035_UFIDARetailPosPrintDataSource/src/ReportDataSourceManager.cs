/*
 * Holds the process-wide list of report data sources, which is read lazily from an XML file and
 * rebuilt on request. The path prefers the custom file when it exists. The loaded XML is passed
 * through a resource file for the UI culture before it is parsed. Each element under the root
 * becomes a ReportDataSource that reads itself from its node. Load builds a whole new list and
 * swaps it in, so anyone still holding the old MainDataSource keeps the old objects.
 */
using System.Globalization;
using System.IO;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.PosPrint.Common;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.DataSource
{
    /// <summary>
    /// 打印模板的数据源：读取模板目录下的 DataSouceList.xml（自定义目录中的同名文件优先），按名称提供数据源
    /// </summary>
    public class ReportDataSourceManager : IReportDataSourceManager
    {
        private static ReportDataSourceManager _instance;
        /// <summary>
        /// Created on first access and then shared by every caller.
        /// </summary>
        public static ReportDataSourceManager Instance
        {
            get
            {
                if (_instance == null)
                {
                    _instance = new ReportDataSourceManager();
                }
                return _instance;
            }
        }

        private ReportMainDataSource mainDataSource;

        /// <summary>
        /// 所有数据源，第一次使用时从文件读取
        /// </summary>
        public ReportMainDataSource MainDataSource
        {
            get
            {
                // The first read triggers Load. After that, only an explicit Load rereads the
                // file.
                if (mainDataSource == null)
                {
                    Load();
                }
                return mainDataSource;
            }
        }

        /// <summary>
        /// 数据源文件的路径：自定义目录中的文件存在时用它
        /// </summary>
        public string DataSourceListFilePath
        {
            get
            {
                string customPath = PosPrintConfig.Instance.DataSourceListCustomDirectory;
                return File.Exists(customPath) ? customPath : PosPrintConfig.Instance.DataSourceListDirectory;
            }
        }

        /// <summary>
        /// (Re)reads the data sources; a missing file gives none.
        /// </summary>
        public void Load()
        {
            ReportMainDataSource dataSources = new ReportMainDataSource();
            string filePath = DataSourceListFilePath;
            if (File.Exists(filePath))
            {
                XmlDocument document = new XmlDocument();
                // A null resolver keeps external DTDs and entities from being fetched while the
                // file is read.
                document.XmlResolver = null;
                document.Load(filePath);
                // The loaded document goes through ApplyXmlResource with the resource file Tools
                // finds for this path and the UICultureName culture, before any node is read.
                document.ApplyXmlResource(Tools.GetResFile(filePath, new CultureInfo(SysPara.GetString("UICultureName"))));
                // The root element's name becomes the list's name, which the manage form writes
                // back as the root element on save.
                dataSources.Name = document.DocumentElement.Name;
                foreach (XmlNode xnDataSource in document.DocumentElement.ChildNodes)
                {
                    // Comment and whitespace nodes are skipped. Every element child is read as a
                    // data source, whatever its element name.
                    if (xnDataSource.NodeType != XmlNodeType.Element)
                    {
                        continue;
                    }
                    ReportDataSource dataSource = new ReportDataSource();
                    dataSource.FromXmlNode(xnDataSource);
                    dataSources.DataSources.Add(dataSource);
                }
            }
            // The field is assigned only after parsing finishes, so an exception while reading
            // leaves the previous list in place.
            mainDataSource = dataSources;
        }

        public IReportDataSource GetDataSourceByName(string dataSourceName)
        {
            // The lookup goes through MainDataSource, so the first call loads the file, and then
            // through that list's name indexer.
            return MainDataSource[dataSourceName];
        }
    }
}
