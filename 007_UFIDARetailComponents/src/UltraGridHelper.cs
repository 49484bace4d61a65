/*
 * Static helpers for grid and report setup. They read a header caption from an XML node, which may
 * run a SQL query, look up filter values in a query document, and build an empty column-settings
 * table whose columns are all strings. ExternalMethodCallArgs is a plain holder that pairs a
 * HandleEvent value with an XML configuration node.
 */
using System.Xml;
using System.Windows.Forms;
using System.Data;

using Infragistics.Win.UltraWinGrid;
using Infragistics.Win;

using UFIDA.Retail.Business;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.DBResource;

namespace UFIDA.Retail.Components
{
    public class UltraGridHelper
    {
        #region for Caption Query
        // 获取表头
        public static string GetCaption(XmlNode node)
		{
            // Only a direct child element named Caption counts. Without one the method returns
            // null, as it also does for any Type other than SQL, which is compared
            // case-insensitively via ToUpper.
            XmlElement xmlElementData = node.SelectSingleNode("Caption") as XmlElement;
            if (xmlElementData == null)
            {
                return null;
            }
            string sType = Tools.GetStringAttribute(xmlElementData, "Type");
            string sValue = Tools.GetStringAttribute(xmlElementData, "Value");
            switch (sType.ToUpper())
            {
                case "SQL":
                    // 包含有SQL语句的Caption
                    object oResult = SqlAccess.ExecuteScalar(Tools.GetStringSysPara("SysConn"), CommandType.Text, sValue);
                    if (oResult == null)
                    {
                        return string.Empty;
                    }
                    return oResult.ToString();
                default:
                    break;
            }
            return null;
        }

        private static object GetValue(XmlElement xmlElement)
        {
            // Returns the Value attribute's text, or null when the element has no such attribute.
            if (xmlElement.Attributes["Value"] != null)
            {
                return xmlElement.Attributes["Value"].Value;
            }
            return null;
        }
        private static string GetQueryFieldValue(string filedName, XmlDocument queryDocument )
        {
            // Scans every MyFilter element in the whole document and returns the Value of the
            // first one whose Field equals filedName exactly, or null when none matches. Each
            // MyFilter element scanned must carry a Field attribute, and the match must carry
            // Value, or the attribute access throws.
            XmlNodeList nodelist = queryDocument.GetElementsByTagName("MyFilter");
            foreach (XmlNode xNode in nodelist)
            {
                if (xNode.Attributes["Field"].Value == filedName)
                {
                    string temp = xNode.Attributes["Value"].Value;
                    return temp;
                }
            }
            return null;
        }
        #endregion

        /// <summary>
        /// Builds an empty table with 14 string columns describing report column settings. Width
        /// and the on/off flags are strings too, so readers must parse them.
        /// </summary>
        public static DataTable CreateReportColumnsTable()
        {
            DataTable dataTable = new DataTable();
            DataColumn dataColumn = new DataColumn();

            dataColumn.ColumnName = "MappingName";
            dataColumn.DataType = typeof(string);
            dataTable.Columns.Add(dataColumn);

            // Each column needs a fresh DataColumn, because a column object can belong to only one
            // table, once.
            dataColumn = new DataColumn();
            dataColumn.ColumnName = "Caption";
            dataColumn.DataType = typeof(string);
            dataTable.Columns.Add(dataColumn);

            dataColumn = new DataColumn();
            dataColumn.ColumnName = "Format";
            dataColumn.DataType = typeof(string);
            dataTable.Columns.Add(dataColumn);

            dataColumn = new DataColumn();
            dataColumn.ColumnName = "Width";
            dataColumn.DataType = typeof(string);
            dataTable.Columns.Add(dataColumn);

            dataColumn = new DataColumn();
            dataColumn.ColumnName = "Align";
            dataColumn.DataType = typeof(string);
            dataTable.Columns.Add(dataColumn);

            dataColumn = new DataColumn();
            dataColumn.ColumnName = "AllowSort";
            dataColumn.DataType = typeof(string);
            dataTable.Columns.Add(dataColumn);

            dataColumn = new DataColumn();
            dataColumn.ColumnName = "AllowTotal";
            dataColumn.DataType = typeof(string);
            dataTable.Columns.Add(dataColumn);

            dataColumn = new DataColumn();
            dataColumn.ColumnName = "Hidden";
            dataColumn.DataType = typeof(string);
            dataTable.Columns.Add(dataColumn);

            dataColumn = new DataColumn();
            dataColumn.ColumnName = "AllowColLock";
            dataColumn.DataType = typeof(string);
            dataTable.Columns.Add(dataColumn);

            dataColumn = new DataColumn();
            dataColumn.ColumnName = "ColLockState";
            dataColumn.DataType = typeof(string);
            dataTable.Columns.Add(dataColumn);

            dataColumn = new DataColumn();
            dataColumn.ColumnName = "AllowRowSummary";
            dataColumn.DataType = typeof(string);
            dataTable.Columns.Add(dataColumn);

            dataColumn = new DataColumn();
            dataColumn.ColumnName = "ShowSummary";
            dataColumn.DataType = typeof(string);
            dataTable.Columns.Add(dataColumn);

            dataColumn = new DataColumn();
            dataColumn.ColumnName = "ShowSummaryType";
            dataColumn.DataType = typeof(string);
            dataTable.Columns.Add(dataColumn);

            dataColumn = new DataColumn();
            dataColumn.ColumnName = "AllowFilter";
            dataColumn.DataType = typeof(string);
            dataTable.Columns.Add(dataColumn);

            return dataTable;
        }
    }

    /// <summary>
    /// Passes a HandleEvent value and an XML configuration node around as one argument object; both
    /// properties are plain get/set with no checks.
    /// </summary>
    public class ExternalMethodCallArgs
    {
        private HandleEvent _handleEvent;
        private XmlNode _configNode;

        public HandleEvent HandleEvent
        {
            get
            {
                return _handleEvent;
            }
            set
            {
                _handleEvent = value;
            }
        }
        public XmlNode ConfigNode
        {
            get
            {
                return _configNode;
            }
            set
            {
                _configNode = value;
            }
        }
    }
}
