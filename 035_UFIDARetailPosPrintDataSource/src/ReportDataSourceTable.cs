/*
 * Describes one data table of a print data source: its name, display text, type label, column list
 * and a decrypt flag, with the first four edited through a property grid that uses localized
 * resource keys. The base GetSourceTable returns an empty DataTable and the base FromXmlNode reads
 * nothing. Subclasses such as ReportParameterTable override both to load their settings from XML
 * and produce real rows.
 */
using System.Collections.Generic;
using System.Data;
using UFIDA.Retail.PosPrint.Interfaces;
using System.Xml;
using UFIDA.Retail.PosPrint.Common;
using System.ComponentModel;
using System.Drawing.Design;
using UFIDA.Retail.PosPrint.Utility;

namespace UFIDA.Retail.PosPrint.DataSource
{
    public class ReportDataSourceTable : IReportDataSourceTable
    {
        private string name;        
        private string text;
        private string tableType;
        /// <summary>
        /// Created with the instance so Columns is non-null on a new table and subclasses can Add
        /// to it while loading; the setter can replace it with another list, including null.
        /// </summary>
        private List<IReportDataSourceColumn> columns = new List<IReportDataSourceColumn>();
        private bool decrypt;

        public ReportDataSourceTable()
        { 
        }

        [Browsable(true)]
        [ReadOnly(false)]
        [UDescriptionAttribute("RES_STR_INFO_0017", "数据表的名称", typeof(UFIDA_Retail_PosPrint_DataSource))]
        [UDisplayNameAttribute("RES_STR_INFO_0012", "名称", typeof(UFIDA_Retail_PosPrint_DataSource))]
        [UCategoryAttribute("RES_STR_INFO_0013", "外观", typeof(UFIDA_Retail_PosPrint_DataSource))]
        public string Name
        {
            get { return name; }
            set { name = value; }
        }


        [Browsable(true)]
        [ReadOnly(false)]
        [UDescriptionAttribute("RES_STR_INFO_0018", "数据表的文本", typeof(UFIDA_Retail_PosPrint_DataSource))]
        [UDisplayNameAttribute("RES_STR_INFO_0019", "文本", typeof(UFIDA_Retail_PosPrint_DataSource))]
        [UCategoryAttribute("RES_STR_INFO_0013", "外观", typeof(UFIDA_Retail_PosPrint_DataSource))]
        public string Text
        {
            get { return text; }
            set { text = value; }
        }

        /// <summary>
        /// The Editor attribute makes the property grid open ReportDataSourceColumnEditor to edit
        /// this list instead of the default collection editor.
        /// </summary>
        [Browsable(true)]
        [ReadOnly(false)]
        [UDescriptionAttribute("RES_STR_INFO_0020", "数据表的列集合", typeof(UFIDA_Retail_PosPrint_DataSource))]
        [UDisplayNameAttribute("RES_STR_INFO_0021", "列集合", typeof(UFIDA_Retail_PosPrint_DataSource))]
        [UCategoryAttribute("RES_STR_INFO_0010", "集合", typeof(UFIDA_Retail_PosPrint_DataSource))]
        [Editor(typeof(ReportDataSourceColumnEditor), typeof(UITypeEditor))]
        public List<IReportDataSourceColumn> Columns
        {
            get { return columns; }
            set { columns = value; }
        }

        [Browsable(true)]
        [ReadOnly(false)]
        [UDescriptionAttribute("RES_STR_INFO_0022", "数据表类型", typeof(UFIDA_Retail_PosPrint_DataSource))]
        [UDisplayNameAttribute("RES_STR_INFO_0022", "数据表类型", typeof(UFIDA_Retail_PosPrint_DataSource))]
        [UCategoryAttribute("RES_STR_INFO_0023", "类型", typeof(UFIDA_Retail_PosPrint_DataSource))]
        public string TableType
        {
            get { return tableType; }
            set { tableType = value; }
        }

        public bool Decrypt
        {
            get { return decrypt; }
            set { decrypt = value; }
        }

        #region IReportDataSourceTable 成员

        /// <summary>
        /// Base behaviour ignores the context and returns a fresh DataTable with no columns or rows
        /// on each call, so callers get an empty table rather than null.
        /// </summary>
        public virtual DataTable GetSourceTable(IValueParseContext context)
        {
            DataTable dataTable = new DataTable();
            return dataTable;
        }

        /// <summary>
        /// Base behaviour leaves every field as it was; overriding classes fill the properties and
        /// Columns from the element.
        /// </summary>
        public virtual void FromXmlNode(XmlNode xnDataSourceTable)
        {
            
        }

        #endregion
    }
}
