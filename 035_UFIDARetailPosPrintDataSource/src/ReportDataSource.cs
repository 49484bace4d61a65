/*
 * Holds one report data source: a name, a display text and a list of tables, plus Tag and Frm,
 * which it only stores. FromXmlNode fills it from a data-source element. For each child element it
 * creates a ReportParameterTable or a ReportDataTable according to the TableType attribute, and
 * lets that table read its own element. GetTable finds a table by name, ignoring case and
 * surrounding spaces. ToString returns Text, so lists and trees show the display text.
 */
using System;
using System.Collections.Generic;
using UFIDA.Retail.PosPrint.Interfaces;
using System.Xml;
using System.Windows.Forms;
using UFIDA.Retail.PosPrint.Utility;
using System.ComponentModel;
using System.Drawing.Design;
using UFIDA.Retail.PosPrint.Common;
using System.Security.Cryptography.X509Certificates;
using System.ComponentModel.Design.Serialization;

namespace  UFIDA.Retail.PosPrint.DataSource
{
    /// <summary>
    /// 报表数据源
    /// </summary>
    public class ReportDataSource : IReportDataSource
    {

        private string name;
        private string text;
        /// <summary>
        /// The constructor creates this list empty, so FromXmlNode and GetTable work without a null
        /// check. The setter can replace it, including with null.
        /// </summary>
        private List<IReportDataSourceTable> tables;
        private object tag;

        object frm;

        /// <summary>
        /// 数据源的名称
        /// </summary>
        [UCategory("RES_STR_INFO_0013", "外观", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UDescription("RES_STR_INFO_0030", "数据源的名称", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UDisplayName("RES_STR_INFO_0012", "名称", typeof(UFIDA_Retail_PosPrint_DataSource))]
        public string Name
        {
            get { return name; }
            set { name = value; }
        }
        /// <summary>
        /// 数据源的显示文本
        /// </summary>
        [UDescription("RES_STR_INFO_0031", "数据源的显示文本", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UDisplayName("RES_STR_INFO_0019", "文本", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UCategory("RES_STR_INFO_0013", "外观", typeof(UFIDA_Retail_PosPrint_DataSource))]
        public string Text
        {
            get { return text; }
            set { text = value; }
        }
        /// <summary>
        /// 数据源的表集合
        /// </summary>
        [Editor(typeof(ReportTableCollectionEditor), typeof(UITypeEditor)),
        UCategory("RES_STR_INFO_0010", "集合", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UDescription("RES_STR_INFO_0032", "数据源的表集合", typeof(UFIDA_Retail_PosPrint_DataSource)),
        UDisplayName("RES_STR_INFO_0033", "表集合", typeof(UFIDA_Retail_PosPrint_DataSource))]
        public List<IReportDataSourceTable> Tables
        {
            get { return tables; }
            set { tables = value; }
        }

        /// <summary>
        /// Browsable(false) hides it from the property grid, and nothing in this class reads it.
        /// </summary>
        [UCategory("RES_STR_INFO_0016", "数据"),
        Browsable(false),
        UDisplayName("RES_STR_INFO_0035", "附加属性"),
        UDescription("RES_STR_INFO_0034", "数据源的附加属性")]
        public object Tag
        {
            get
            {
                return tag;
            }
            set
            {
                tag = value;
            }
        }


        [Browsable(false)]
        public object Frm
        {
            get { return frm; }
            set { frm = value; }
        }

        public ReportDataSource()
        {
            Tables = new List<IReportDataSourceTable>();
        }

        #region IReportDataSource 成员

        /// <summary>
        /// 从节点中获取数据源表
        /// </summary>
        /// <param name="xnDataSource">数据源表节点</param>
        public void FromXmlNode(XmlNode xnDataSource)
        {
            Name = XmlHelper.GetAttributeValue(xnDataSource, "Name");
            Text = XmlHelper.GetAttributeValue(xnDataSource, "Text");




            // Every child node is treated as a table element and must carry a TableType attribute.
            // Without one, the lookup below throws a NullReferenceException.
            foreach (XmlNode xnDataSourceTable in xnDataSource.ChildNodes)
            {
                ReportDataSourceTable table = null;
                // Only the exact value "ParameterTable" gives a parameter table. Any other value,
                // including different casing, gives a ReportDataTable.
                if (xnDataSourceTable.Attributes["TableType"].Value == "ParameterTable")
                {
                    table = new ReportParameterTable();
                }
                else
                {
                    table = new ReportDataTable();
                }

                table.FromXmlNode(xnDataSourceTable);
                // Tables are appended, so a second FromXmlNode call on the same instance keeps the
                // earlier tables and adds the new set after them.
                Tables.Add(table);
            }

        }



        #endregion

        /// <summary>
        /// 根据名称获取数据源表
        /// </summary>
        /// <param name="tableName"></param>
        /// <returns></returns>
        public IReportDataSourceTable GetTable(string tableName)
        {
            foreach (IReportDataSourceTable table in Tables)
            {
                // Both names are trimmed and upper-cased, so " orders " matches "ORDERS". A null
                // name on either side throws, and when nothing matches the method returns null.
                if (tableName.Trim().ToUpper() == table.Name.Trim().ToUpper())
                {
                    return table;
                }
            }
            return null;
        }
        public override string ToString()
        {
            return Text;
        }
    }
}
