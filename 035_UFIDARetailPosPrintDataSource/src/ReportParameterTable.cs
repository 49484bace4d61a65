/*
 * Supplies a data table taken from a template parameter instead of querying a source. FromXmlNode
 * must run first: it sets the parameter name, table name and columns from an XML element.
 * GetSourceTable then looks that parameter up in the context's template document and returns the
 * named table from the DataSet held in its value.
 */
using UFIDA.Retail.PosPrint.Interfaces;
using System.Data;
using System.Xml;
using System.ComponentModel;
using UFIDA.Retail.PosPrint.Utility;

namespace UFIDA.Retail.PosPrint.DataSource
{
    public class ReportParameterTable : ReportDataSourceTable
    {
        private string parmeterName;
        private string tableName;

        [Browsable(true)]
        [Description("参数名称")]
        [DisplayName("参数名称")]
        [ReadOnly(false)]
        [Category("数据")]
        public string ParmeterName
        {
            get { return parmeterName; }
            set { parmeterName = value; }
        }

        [Browsable(true)]
        [ReadOnly(false)]
        [Description("数据表的名称")]
        [DisplayName("表名")]
        [Category("数据")]
        public string TableName
        {
          get { return tableName; }
          set { tableName = value; }
        }

        public override void FromXmlNode(XmlNode xnDataSourceTable)
        {
            this.Name = XmlHelper.GetAttributeValue(xnDataSourceTable, "Name");
            this.Text = XmlHelper.GetAttributeValue(xnDataSourceTable, "Text");
            this.parmeterName = XmlHelper.GetAttributeValue(xnDataSourceTable, "ParmeterName");
            this.TableName = XmlHelper.GetAttributeValue(xnDataSourceTable, "TableName");
            // The type label is fixed here and is not read from the XML.
            this.TableType = "参数表";
            // Every child node becomes a column and is appended to the existing list, so loading
            // twice into the same instance gives duplicate columns.
            foreach (XmlNode xnColumn in xnDataSourceTable.ChildNodes)
            {
                ReportDataSourceColumn column = new ReportDataSourceColumn();
                column.FromXmlNode(xnColumn);
                Columns.Add(column);
            }
        }

        /// <summary>
        /// Delegates to the virtual GetParameterTable so subclasses can change the lookup without
        /// overriding this entry point.
        /// </summary>
        public override DataTable GetSourceTable(IValueParseContext context)
        {           
            return this.GetParameterTable(context);
        }

        public virtual DataTable GetParameterTable(IValueParseContext context)
        {            
            IReportParameter rp = context.TemplateDocument.GetParameter(this.ParmeterName);
            // If the value is not a DataSet, the as cast yields null and indexing it throws; if
            // the DataSet has no table with that name, the Tables indexer returns null.
            return (rp.Value as DataSet).Tables[this.TableName];
        }
    }
}
