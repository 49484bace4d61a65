/*
 * Builds query-form templates and report column definitions for the requisition voucher's
 * user-defined fields. DocumentTemplateForQuerying first runs the shared ExteriorOperate template
 * step, then merges each paired Start/End MyFilter of the 16 header and 16 detail custom slots
 * into one filter whose value is "start|end". DocumentTemplateForRequireReport and
 * GetCusDefineColumnsTable both read the same RMUserDefBase definitions. The first turns each
 * definition into Cell markup under QueryConfig, and the second turns each into a report column
 * row. No state is kept between calls, and every call that needs definitions queries the database
 * again.
 */
using System;
using System.Data;
using System.Text;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Report;
using UFIDA.Retail.Utility;
namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// Has no fields besides a constant, so each public method can be called on its own without any
    /// setup order.
    /// </summary>
    public class RequireVouchCusDefine
    {
        #region 输入模板定义
        /// <summary>
        ///  范围自定义查询参数
        /// </summary>
        private const int RequireCusDefineCount = 16;
        /// <summary>
        /// 提供输入模板
        /// </summary>
        public XmlDocument DocumentTemplateForQuerying(XmlDocument dom, XmlElement queryData)
        {
            // The dom returned here is what the method finally returns; the later loops only edit
            // queryData in place.
            ExteriorOperate exteriorOperate = new ExteriorOperate();
            dom = exteriorOperate.DocumentTemplateForQuerying(dom, queryData);

            #region 增加单据头自定义查询条件
            // For header slot x, the filter names are fchrRequireVouchCDef{x}Start and
            // fchrRequireVouchCDef{x}End.
            for (int x = 1; x <= RequireCusDefineCount; x++)
            {
                string startParameterName = GetStartParameterName(x);
                string endParameterName = GetEndParameterName(x);
                // Because the XPath starts with "//", SelectSingleNode searches the whole owner
                // document, not just the queryData subtree, and takes the first match.
                string xpathStart = string.Format("//MyFilter[@Field='{0}']", startParameterName);
                string xpathEnd = string.Format("//MyFilter[@Field='{0}']", endParameterName);

                XmlNode xnStart = queryData.SelectSingleNode(xpathStart);
                XmlNode xnEnd = queryData.SelectSingleNode(xpathEnd);
                // The empty-string default is the value the test below compares against, so an
                // absent bound counts as not entered.
                string startValue = XmlNodeHelper.GetAttribute(xnStart, "Value", string.Empty);
                string endValue = XmlNodeHelper.GetAttribute(xnEnd, "Value", string.Empty);
                // When both bounds are empty, the original filter nodes are left exactly as they
                // were.
                if (startValue != string.Empty || endValue != string.Empty)
                {
                    // For example, start "5" and end "" give "5|", and only an end of "9" gives
                    // "|9"; the separator is always present.
                    string value = string.Format("{0}|{1}", startValue, endValue);
                    if (xnStart != null)
                    {
                        // The separate Start and End filters are removed so that only the merged
                        // field reaches whatever consumes queryData.
                        xnStart.ParentNode.RemoveChild(xnStart);
                    }
                    if (xnEnd != null)
                    {
                        xnEnd.ParentNode.RemoveChild(xnEnd);
                    }
                    XmlElement element = queryData.OwnerDocument.CreateElement("MyFilter");
                    string fieldName = "fchrRequireVouchCDef" + x.ToString();
                    XmlNodeHelper.AddAttribute(element, "Field", fieldName);
                    XmlNodeHelper.AddAttribute(element, "Value", value);
                    // The merged filter goes under queryData's first child, so queryData must have
                    // a child node or this throws.
                    queryData.FirstChild.AppendChild(element);
                }
            }
            #endregion

            #region 增加单据体自定义查询条件
            // Same merge as the header loop, but for detail slots named
            // fchrRequireVouchDetailCDef{x}Start and End.
            for (int x = 1; x <= RequireCusDefineCount; x++)
            {
                string startParameterName = GetDetailStartParameterName(x);
                string endParameterName = GetDetailEndParameterName(x);
                string xpathStart = string.Format("//MyFilter[@Field='{0}']", startParameterName);
                string xpathEnd = string.Format("//MyFilter[@Field='{0}']", endParameterName);

                XmlNode xnStart = queryData.SelectSingleNode(xpathStart);
                XmlNode xnEnd = queryData.SelectSingleNode(xpathEnd);
                string startValue = XmlNodeHelper.GetAttribute(xnStart, "Value", string.Empty);
                string endValue = XmlNodeHelper.GetAttribute(xnEnd, "Value", string.Empty);
                if (startValue != string.Empty || endValue != string.Empty)
                {
                    string value = string.Format("{0}|{1}", startValue, endValue);
                    if (xnStart != null)
                    {
                        xnStart.ParentNode.RemoveChild(xnStart);
                    }
                    if (xnEnd != null)
                    {
                        xnEnd.ParentNode.RemoveChild(xnEnd);
                    }
                    XmlElement element = queryData.OwnerDocument.CreateElement("MyFilter");
                    string fieldName = "fchrRequireVouchDetailCDef" + x.ToString();
                    XmlNodeHelper.AddAttribute(element, "Field", fieldName);
                    XmlNodeHelper.AddAttribute(element, "Value", value);
                    queryData.FirstChild.AppendChild(element);
                }
            }
            #endregion
            return dom;
        }
        /// <summary>
        /// 获取结束参数名称
        /// </summary>
        private string GetEndParameterName(int i)
        {
            // For example, 3 gives "fchrRequireVouchCDef3End"; these four helpers must match the
            // field names the query form emits.
            return string.Format("fchrRequireVouchCDef{0}End", i);
        }
        /// <summary>
        /// 获取单据体自定义结束参数名称
        /// </summary>
        private string GetDetailEndParameterName(int i)
        {
            return string.Format("fchrRequireVouchDetailCDef{0}End", i);
        }
        /// <summary>
        /// 获取起始参数名称
        /// </summary>
        private string GetStartParameterName(int i)
        {
            return string.Format("fchrRequireVouchCDef{0}Start", i);
        }
        /// <summary>
        /// 获取单据体自定义起始参数名称
        /// </summary>
        private string GetDetailStartParameterName(int i)
        {
            return string.Format("fchrRequireVouchDetailCDef{0}Start", i);
        }

        /// <summary>
        /// Appends one or two Cell elements to QueryConfig for each custom-field definition row, in
        /// fchrUID order.
        /// </summary>
        public XmlDocument DocumentTemplateForRequireReport(XmlDocument dom)
        {
            // Without a QueryConfig node, the dom is returned untouched and the database is not
            // queried.
            XmlNode xnQueryConfig = dom.SelectSingleNode("//QueryConfig");
            if (xnQueryConfig == null)
            {
                return dom;
            }
            DataTable dtCusDefine = GetRequireCusDefineTable();
            foreach (DataRow drCurrent in dtCusDefine.Rows)
            {
                // The value is compared as a string; a DBNull converts to an empty string and so
                // takes the non-reference path.
                string dataSource = Convert.ToString(drCurrent["fintDataSource"]);
                if (dataSource == "1")
                {
                    AddReferQueryNode(drCurrent, xnQueryConfig);
                }
                else
                {
                    AddNonReferQueryNode(drCurrent, xnQueryConfig);
                }
            }
            return dom;
        }

        private void AddReferQueryNode(DataRow drCurrent, XmlNode xnQueryConfig)
        {
            StringBuilder sbE = new StringBuilder();
            // The column name also becomes the Cell Name, which links the entered value to this
            // field.
            string dicDbName = Convert.ToString(drCurrent["fchrDicDbName"]);
            string caption = Convert.ToString(drCurrent["fchrItem"]);
            // 查询SQL
            string customSql = string.Format("select RMUserDefine.fintAutoID,  RMUserDefine.fchrValue from RMUserDefine join RMUserDefBase on RMUserDefine.fchrUserDefBasePKID = RMUserDefBase.fchrUserDefBasePKID and RMUserDefBase.fchrDicDbName='{0}' order by RMUserDefine.fintAutoID", dicDbName.Replace("'", "''"));
            // 控件数据
            sbE.AppendFormat("<Cell ControlType=\"6\" Name=\"{0}\" Caption=\"{1}\" >", dicDbName, caption);
            sbE.Append("<InitParams Type=\"查询模板\">");
            // The picker uses the Ref_CDefDefine template and returns IDs, which are the
            // fintAutoID values selected by CustomSQL.
            sbE.Append("<Template Value=\"Ref_CDefDefine\" Returntype=\"ID\"/>");
            sbE.Append("<PageNumber Value=\"10000\"/>");
            sbE.Append("<SelectFormWidth Value=\"700\"/>");
            sbE.Append("<SelectFormHeight Value=\"600\"/>");
            sbE.Append("<AllowExclude Value=\"false\"/>");
            sbE.Append("<SelectedPanelVisible Value=\"true\"/>");
            sbE.Append("<SelectedPanelHeight Value=\"150\"/>");
            sbE.Append("<IsCustomFilter Value=\"false\"/>");
            // Multi-select is on and capped at 50 selections.
            sbE.Append("<MultiSelect Value=\"true\" />");
            sbE.Append("<MaxSelectCount Value=\"50\"/>");
            sbE.AppendFormat("<CustomSQL Value=\"{0}\" />", customSql);
            sbE.Append("</InitParams>");
            sbE.Append("</Cell>");
            // Appending through InnerXml serializes the existing children, adds the new text and
            // reparses all of it, so the combined markup must be well-formed XML.
            xnQueryConfig.InnerXml += sbE.ToString();
        }

        private void AddNonReferQueryNode(DataRow drCurrent, XmlNode xnQueryConfig)
        {
            string dataType = Convert.ToString(drCurrent["fchrType"]);
            // Only the type "文本" gets a single free-text cell; every other type, including an
            // empty one, gets a Start/End pair.
            if (dataType == "文本")
            {
                AddTextQueryNode(drCurrent, xnQueryConfig);
            }
            else
            {
                AddRangeQueryNode(drCurrent, xnQueryConfig, dataType);
            }
        }

        private void AddRangeQueryNode(DataRow drCurrent, XmlNode xnQueryConfig, string dataType)
        {
            string format = string.Empty;
            // Maps the type to a Format attribute; an unrecognized type still gets range cells,
            // just with an empty format.
            switch (dataType)
            {
                case "整型":
                    format = "int";
                    break;
                case "日期":
                    format = "D";
                    break;
                case "数字":
                    format = "double";
                    break;
                default:
                    format = string.Empty;
                    break;
            }
            string dicDbName = Convert.ToString(drCurrent["fchrDicDbName"]);
            string caption = Convert.ToString(drCurrent["fchrItem"]);
            StringBuilder sbE = new StringBuilder();

            // Date ranges use ControlType 3 with an unchecked checkbox, so an untouched bound can
            // be told apart from a chosen date.
            if (dataType == "日期")
            {
                // For a field named CDef2 captioned Size, the cells are CDef2Start "Size开始" and
                // CDef2End "Size结束", and they match the Start/End names merged in the querying
                // method.
                sbE.AppendFormat("<Cell ControlType=\"3\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\" ShowCheckBox=\"true\" Checked=\"False\" />", dicDbName + "Start", caption + "开始", format);
                sbE.AppendFormat("<Cell ControlType=\"3\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\" ShowCheckBox=\"true\" Checked=\"False\" />", dicDbName + "End", caption + "结束", format);
            }
            else
            {
                // Non-date ranges use a ControlType 1 input carrying the int or double format
                // chosen above.
                sbE.AppendFormat("<Cell ControlType=\"1\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\"   />", dicDbName + "Start", caption + "开始", format);
                sbE.AppendFormat("<Cell ControlType=\"1\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\"   />", dicDbName + "End", caption + "结束", format);
            }
            xnQueryConfig.InnerXml += sbE.ToString();
        }

        private void AddTextQueryNode(DataRow drCurrent, XmlNode xnQueryConfig)
        {
            string dicDbName = Convert.ToString(drCurrent["fchrDicDbName"]);
            string caption = Convert.ToString(drCurrent["fchrItem"]);
            // A text field gets one plain input with no Start/End suffix, so its value is not
            // merged by the querying method.
            string strE = string.Format("<Cell ControlType=\"1\" Name=\"{0}\" Caption=\"{1}\" />", dicDbName, caption);
            xnQueryConfig.InnerXml += strE;
        }

        private DataTable GetRequireCusDefineTable()
        {
            //得到自定义项                 
            string sqlString = "select * from RMUserDefBase where (fchrClass='要货单头' or fchrClass='要货单体') and fbitUsed='1' and fbitInputList='1' order by fchrUID asc";
            // Reads header and detail definitions that have both fbitUsed and fbitInputList set to
            // '1', ordered by fchrUID.
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlString);
            return dt;
        }
        #endregion

        /// <summary>
        /// Builds one report column per custom-field definition; on any exception it shows the
        /// message and returns null, so callers must handle null.
        /// </summary>
        public DataTable GetCusDefineColumnsTable(object sender, ReportEventArgs e)
        {
            try
            {
                //返回结果
                DataTable dtReportColums = ReportHelper.CreateReportColumnsTable();
                DataTable dtCdefine = GetRequireCusDefineTable(e);
                foreach (DataRow drCurrent in dtCdefine.Rows)
                {
                    DataRow drColums = dtReportColums.NewRow();

                    drColums = dtReportColums.NewRow();
                    drColums["Caption"] = drCurrent["fchrItem"];
                    // MappingName is the field's column name, so the report data must contain a
                    // column with exactly that name.
                    drColums["MappingName"] = drCurrent["fchrDicDbName"].ToString();
                    string format = GetRequireCusDefineColumnFormat(drCurrent);
                    drColums["Format"] = format;
                    // Every custom column gets width 100, with sorting, totals, summaries and
                    // filtering off and column locking allowed but not active.
                    drColums["Width"] = "100";
                    string align = GetRequireCusDefineColumnAlign(drCurrent);
                    drColums["Align"] = align;
                    drColums["AllowSort"] = "0";
                    drColums["AllowTotal"] = "0";
                    drColums["Hidden"] = "0";
                    drColums["AllowColLock"] = "1";
                    drColums["ColLockState"] = "0";
                    drColums["AllowRowSummary"] = "0";
                    drColums["ShowSummary"] = "0";
                    drColums["ShowSummaryType"] = "0";
                    drColums["AllowFilter"] = "0";
                    dtReportColums.Rows.Add(drColums);
                }
                return dtReportColums;
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
                return null;
            }
        }

        private string GetRequireCusDefineColumnAlign(DataRow drCurrent)
        {
            // Text and date columns get "0" and every other type gets "2", so numeric columns
            // align differently from text.
            string dataType = Convert.ToString(drCurrent["fchrType"]);
            switch (dataType)
            {
                case "文本":
                case "日期":
                    return "0";
                default:
                    return "2";
            }
        }

        private string GetRequireCusDefineColumnFormat(DataRow drCurrent)
        {
            string dataType = Convert.ToString(drCurrent["fchrType"]);
            string dicDbName = drCurrent["fchrDicDbName"].ToString();
            // Numeric columns take a per-field format from Tools.GetItemCDefFormat, dates use "D",
            // and text or unknown types have no format.
            switch (dataType)
            {
                case "数字":
                    return Tools.GetItemCDefFormat(dicDbName);
                case "日期":
                    return "D";
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Runs the same definition query as the parameterless overload, so both the query template
        /// and the report columns list the same fields in the same order.
        /// </summary>
        private DataTable GetRequireCusDefineTable(ReportEventArgs e)
        {
            //得到自定义项                 
            string sqlString = "select * from RMUserDefBase where (fchrClass='要货单头' or fchrClass='要货单体') and fbitUsed='1' and fbitInputList='1' order by fchrUID asc";
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlString);
            return dt;
        }
    }
}
