/*
 * Describes one column of a report data-source table: its name, its display text, the field it
 * maps to, a data type string and a Decrypt flag. The property grid edits the data type through a
 * custom type converter. FromXmlNode copies each value from the attribute of the same name on a
 * column element. ReportDataTable.FromXmlNode calls it once for each child of a table element.
 */
using System.ComponentModel;
using UFIDA.Retail.PosPrint.Interfaces;
using System.Drawing.Design;
using UFIDA.Retail.PosPrint.Utility;
using System.Xml;
using UFIDA.Retail.PosPrint.Common;
using System.Security.Cryptography.X509Certificates;
using System.ComponentModel.Design.Serialization;
using System.ComponentModel.Design;
using System.Windows.Forms;

namespace  UFIDA.Retail.PosPrint.DataSource
{
    /// <summary>
    /// 报表的数据源列
    /// </summary>
    public class ReportDataSourceColumn : IReportDataSourceColumn
    {
        string name;
        string text;
        string mappingName;
        string dataType;
        /// <summary>
        /// Decrypt has no category, description or display-name attributes, so the property grid
        /// lists it under its plain name in the default category.
        /// </summary>
        bool decrypt;

        /// <summary>
        /// 数据列的名称
        /// </summary>
        [UDescription("RES_STR_INFO_0024", "数据列的名称", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UDisplayName("RES_STR_INFO_0012", "名称", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UCategory("RES_STR_INFO_0013", "外观", typeof(UFIDA_Retail_PosPrint_DataSource))]
        public string Name
        {
            get { return name; }
            set { name = value; }
        }
        /// <summary>
        /// 数据列的文本
        /// </summary>
        [UCategory("RES_STR_INFO_0013", "外观", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UDescription("RES_STR_INFO_0025", "数据列的文本", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UDisplayName("RES_STR_INFO_0019", "文本", typeof(UFIDA_Retail_PosPrint_DataSource))]
        public string Text
        {
            get { return text; }
            set { text = value; }
        }


        /// <summary>
        /// 数据列的映射字段名称
        /// </summary>
        [UDescription("RES_STR_INFO_0026", "数据列的映射字段名称", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UDisplayName("RES_STR_INFO_0027", "映射字段名称", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UCategory("RES_STR_INFO_0016", "数据", typeof(UFIDA_Retail_PosPrint_DataSource))]
        public string MappingName
        {
            get { return mappingName; }
            set { mappingName = value; }
        }
        /// <summary>
        /// 数据列的类型
        /// </summary>
        [UDescription("RES_STR_INFO_0028", "数据列的类型", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UDisplayName("RES_STR_INFO_0029", "数据类型", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UCategory("RES_STR_INFO_0016", "数据", typeof(UFIDA_Retail_PosPrint_DataSource)),
        TypeConverter(typeof(ReportDataSourceColumnDataTypeConverter))
        ]
        public string DataType
        {
            // Holds the raw attribute text from XML. The type converter affects only how the grid
            // shows and edits this value, not what FromXmlNode accepts.
            get { return dataType; }
            set { dataType = value; }
        }

        public bool Decrypt
        {
            get { return decrypt; }
            set { decrypt = value; }
        }

        #region IReportDataSourceColumn 成员

        /// <summary>
        ///  从节点中获取数据源
        /// </summary>
        /// <param name="xnDataSourceColumn">数据源节点</param>
        public void FromXmlNode(XmlNode xnDataSourceColumn)
        {
            // Each property receives exactly what XmlHelper.GetAttributeValue returns. Nothing is
            // trimmed or validated here, so the values go on to the report as they appear in the
            // file.
            Name = XmlHelper.GetAttributeValue(xnDataSourceColumn, "Name");
            Text = XmlHelper.GetAttributeValue(xnDataSourceColumn, "Text");
            MappingName = XmlHelper.GetAttributeValue(xnDataSourceColumn, "MappingName");
            DataType = XmlHelper.GetAttributeValue(xnDataSourceColumn, "DataType");
            // Only the exact text "True" turns Decrypt on. Values such as "true", "1" or "yes" all
            // leave it false.
            Decrypt = XmlHelper.GetAttributeValue(xnDataSourceColumn, "Decrypt") == "True";

        }


        #endregion
    }
}
