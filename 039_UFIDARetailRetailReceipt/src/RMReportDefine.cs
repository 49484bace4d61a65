/*
 * Builds query-form and report-column definitions for user-defined receipt fields, using rows read
 * from RMUserDefBase through SqlAccess. DocumentTemplateForReport appends query Cells under the
 * dom's QueryConfig node, one per field for reference and text fields and two for range fields. It
 * chooses the builder per row from fintDataSource and fchrType, and each builder adds its markup
 * by reassigning InnerXml. DocumentTemplateForQuerying works on filter XML: it merges each field's
 * Start/End MyFilter pair into one MyFilter whose Value is "start|end". The two column-table
 * methods turn header-class and body-class field rows into report column rows, taking format and
 * alignment from fchrType.
 */
using System;
using System.Data;
using System.Text;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Report;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
    internal class RMReportDefine
    {
        #region 常量
        private const int RMReportDefineCount = 16;

        #endregion

        #region 设置查询模版XmlDocument

        /// <summary>
        /// 设置查询模版XmlDocument
        /// </summary>
        public XmlDocument DocumentTemplateForQuerying(XmlDocument dom, XmlElement queryData)
        {
            // Reads header-class ('单据头') fields flagged fbitInputList, ordered by fchruid; unlike
            // the other queries here it does not also require fbitUsed.
            DataTable dataTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString,
                "SELECT * FROM RMUserDefBase WHERE fchrClass = '单据头' AND fbitInputList = 1 ORDER BY fchruid");
            // With no matching fields the filter XML is left untouched; dom itself is never
            // modified here, since all edits go to queryData's owner document.
            if (dataTable == null || dataTable.Rows.Count == 0)
            {
                return dom;
            }
            foreach (System.Data.DataRow dr in dataTable.Rows)
            {
                // For a field whose fchrItem is "X", the bounds are looked up as MyFilter nodes
                // with Field "XStart" and "XEnd".
                string startField = dr["fchrItem"] + "Start";  //下限条件
                string endField = dr["fchrItem"] + "End";      //上限条件
                string prmStart = string.Format("//MyFilter[@Field='{0}']", startField);
                string prmEnd = string.Format("//MyFilter[@Field='{0}']", endField);
                XmlNode formNodeStart = queryData.SelectSingleNode(prmStart);
                XmlNode formNodeEnd = queryData.SelectSingleNode(prmEnd);
                // Either node may be absent; string.Empty is the supplied default for a missing
                // Value.
                string valueStart = XmlNodeHelper.GetAttribute(formNodeStart, "Value", string.Empty);
                string valueEnd = XmlNodeHelper.GetAttribute(formNodeEnd, "Value", string.Empty);

                // Only fields with at least one bound are merged, e.g. start "10" and end "" give
                // "10|". When both are empty, any existing Start/End nodes stay as they are.
                if (valueStart != string.Empty || valueEnd != string.Empty)
                {
                    string valueString = string.Format("{0}|{1}", valueStart, valueEnd);
                    //生成节点
                    if (formNodeStart != null) formNodeStart.ParentNode.RemoveChild(formNodeStart);
                    if (formNodeEnd != null) formNodeEnd.ParentNode.RemoveChild(formNodeEnd);

                    XmlElement nodeRange = queryData.OwnerDocument.CreateElement("MyFilter");
                    string fieldName = dr["fchrItem"].ToString();
                    XmlNodeHelper.AddAttribute(nodeRange, "Field", fieldName);
                    XmlNodeHelper.AddAttribute(nodeRange, "Value", valueString);
                    // The new node goes under queryData's first child, not necessarily where the
                    // removed nodes were.
                    queryData.FirstChild.AppendChild(nodeRange);
                }
            }
            return dom;
        }



        private string GetEndParameterName(int i)
        {
            return string.Format("fchrVIPCusDefine{0}End", i);
        }
        private string GetStartParameterName(int i)
        {
            return string.Format("fchrVIPCusDefine{0}Start", i);
        }

        #endregion

        #region 设置报表XmlDocument

        /// <summary>
        /// 设置报表Dom
        /// </summary>
        public XmlDocument DocumentTemplateForReport(XmlDocument dom)
        {
            // Without a QueryConfig node there is nowhere to add cells, so the template is
            // returned unchanged.
            XmlNode xnQueryConfig = dom.SelectSingleNode("//QueryConfig");
            if (xnQueryConfig == null)
            {
                return dom;
            }

            // Uses fields that are in use and flagged fbitInputWhere, in fchruid order, so cells
            // appear in that order.
            DataTable dataTable = GetRMReportDefineTable();
            foreach (System.Data.DataRow dr in dataTable.Rows)
            {
                string dataSource = Convert.ToString(dr["fintDataSource"]);
                // Only "1" selects the reference picker; any other value, including DBNull (which
                // Convert.ToString turns into ""), takes the non-reference path.
                if (dataSource=="1")
                {
                    this.AddReferQueryNode(dr, xnQueryConfig);
                }
                else
                {
                    this.AddNonReferQueryNode(dr, xnQueryConfig);
                }
               
            }
            return dom;
        }

        /// <summary>
        /// 添加参照的查询节点
        /// </summary>
        /// <param name="drCurrent">字段信息</param>
        /// <param name="xnQueryConfig">父节点</param>
        private void AddReferQueryNode(System.Data.DataRow drCurrent, XmlNode xnQueryConfig)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            string fchrDicDbName = Convert.ToString(drCurrent["fchrDicDbName"]);
            string fchrItem = Convert.ToString(drCurrent["fchrItem"]);
            // The picker lists this field's RMUserDefine values ordered by fintAutoID; single
            // quotes in the field name are doubled so the SQL literal stays intact.
            string sql = string.Format(
                "select RMUserDefine.fintAutoID,  RMUserDefine.fchrValue from RMUserDefine join RMUserDefBase on RMUserDefine.fchrUserDefBasePKID = RMUserDefBase.fchrUserDefBasePKID and RMUserDefBase.fchrDicDbName='{0}' order by RMUserDefine.fintAutoID",
                fchrDicDbName.Replace("'", "''"));
            
            sb.AppendFormat("<Cell ControlType=\"6\" Name=\"{0}\" Caption=\"{1}\" >", fchrDicDbName, fchrItem);
            sb.Append("<InitParams Type=\"查询模板\">");
            // Names starting with "fchrUH" use a template named "ref_" plus the name with every
            // "fchr" removed, e.g. "fchrUHArea" gives "ref_UHArea". Other fields use the generic
            // template with the custom SQL above and return IDs.
            if (fchrDicDbName.Substring(0, 6) == "fchrUH")  //引用销售单系统档案
            {
                sb.Append("<Template Value=\"" + "ref_" + fchrDicDbName.Replace("fchr", "") + "\"/>");
            }
            else
            {
                sb.Append("<Template Value=\"Ref_VIPCusDefine\" Returntype=\"ID\"/>");
                sb.AppendFormat("<CustomSQL Value=\"{0}\" />", sql);
            }
            // These fixed settings give a 700×600 multi-select picker with up to 50 choices and a
            // page size of 10000.
            sb.Append("<PageNumber Value=\"10000\"/>");
            sb.Append("<SelectFormWidth Value=\"700\"/>");
            sb.Append("<SelectFormHeight Value=\"600\"/>");
            sb.Append("<AllowExclude Value=\"false\"/>");
            sb.Append("<SelectedPanelVisible Value=\"true\"/>");
            sb.Append("<SelectedPanelHeight Value=\"150\"/>");
            sb.Append("<IsCustomFilter Value=\"false\"/>");
            sb.Append("<MultiSelect Value=\"true\" />");
            sb.Append("<MaxSelectCount Value=\"50\"/>");
            sb.Append("</InitParams>");
            sb.Append("</Cell>");

            // Assigning InnerXml reparses the whole existing content plus the new markup, so the
            // appended text must be well-formed XML. Previously obtained child node references no
            // longer belong to the node afterwards.
            xnQueryConfig.InnerXml += sb.ToString();
        }

        /// <summary>
        /// 添加非参照型的查询节点
        /// </summary>
        /// <param name="drCurrent">字段信息</param>
        /// <param name="xnQueryConfig">父节点</param>
        private void AddNonReferQueryNode(System.Data.DataRow drCurrent, XmlNode xnQueryConfig)
        {
            string fchrType = Convert.ToString(drCurrent["fchrType"]);
            // Only the "文本" type gets a single free-text cell; every other type, including an
            // empty one, becomes a lower/upper range pair.
            if (fchrType == "文本")
            {
                this.AddTextQueryNode(drCurrent, xnQueryConfig);
            }
            else
            {
                this.AddRangeQueryNode(drCurrent, xnQueryConfig, fchrType);
            }
        }

        /// <summary>
        /// 添加范围性的查询节点
        /// </summary>
        /// <param name="drCurrent"></param>
        /// <param name="xnQueryConfig"></param>
        /// <param name="dataType">数据类型：整型、日期、数字</param>
        private void AddRangeQueryNode(System.Data.DataRow drCurrent, XmlNode xnQueryConfig, string dataType)
        {
            string strformat = string.Empty;
            string contronltype = "1";
            // Maps the type to a Format string: 整型 gives "int", 数字 gives "double", 日期 gives
            // "yyyy-MM-dd" and switches the control type to 3. Any other type keeps control type 1
            // with an empty format.
            switch (dataType)
            {
                case "整型":
                    strformat = "int";
                    break;
                case "日期":
                    strformat = "yyyy-MM-dd";
                    contronltype = "3";
                    break;
                case "数字":
                    strformat = "double";
                    break;
                default:
                    strformat = string.Empty;
                    break;
            }
            string fchrDicDbName = Convert.ToString(drCurrent["fchrDicDbName"]);
            string fchrItem = Convert.ToString(drCurrent["fchrItem"]);
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            // Emits two cells, Name+"Start" with operator >= and Name+"End" with <=. The operators
            // are written as entities because the text is parsed as XML. For example, date field
            // "fchrDefine1" gives cells "fchrDefine1Start" and "fchrDefine1End" with ControlType
            // 3.
            if (contronltype != "3")
            {
                sb.AppendFormat("<Cell ControlType=\"{3}\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\" Operator=\"&gt;=\" LMark=\"'\" RMark=\"'\" />",
                    fchrDicDbName + "Start", fchrItem + "下限", strformat, contronltype);
                sb.AppendFormat("<Cell ControlType=\"{3}\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\" Operator=\"&lt;=\" LMark=\"'\" RMark=\"'\" />",
                    fchrDicDbName + "End", fchrItem + "上限", strformat, contronltype);
            }
            else
            {
                // Date cells additionally show an unchecked checkbox.
                sb.AppendFormat("<Cell ControlType=\"{3}\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\" Operator=\"&gt;=\" LMark=\"'\" RMark=\"'\" ShowCheckBox=\"true\" Checked=\"False\" />",
                    fchrDicDbName + "Start", fchrItem + "下限", strformat, contronltype);
                sb.AppendFormat("<Cell ControlType=\"{3}\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\" Operator=\"&lt;=\" LMark=\"'\" RMark=\"'\" ShowCheckBox=\"true\" Checked=\"False\" />",
                    fchrDicDbName + "End", fchrItem + "上限", strformat, contronltype);
            }
            xnQueryConfig.InnerXml += sb.ToString();
        }

        /// <summary>
        /// 添加文本型的查询节点
        /// </summary>
        /// <param name="drCurrent"></param>
        /// <param name="xnQueryConfig"></param>
        private void AddTextQueryNode(System.Data.DataRow drCurrent, XmlNode xnQueryConfig)
        {
            string fchrDicDbName = Convert.ToString(drCurrent["fchrDicDbName"]);
            string fchrItem = Convert.ToString(drCurrent["fchrItem"]);
            // A text field becomes one plain control-type-1 cell with no operator, named by
            // fchrDicDbName.
            string strXml = string.Format("<Cell ControlType=\"1\" Name=\"{0}\" Caption=\"{1}\" />", fchrDicDbName, fchrItem);
            xnQueryConfig.InnerXml += strXml;
        }
        #endregion

        #region 获取自定义字段信息表
        /// <summary>
        /// 获取自定义字段信息表
        /// </summary>
        /// <returns></returns>
        private DataTable GetRMReportDefineTable()
        {
            // Supplies the query-form fields: header class, in use and flagged fbitInputWhere,
            // ordered by fchruid.
            string sql = @"SELECT * FROM RMUserDefBase WHERE fchrClass='单据头' AND fbitUsed='1' AND fbitInputWhere='1' ORDER BY fchruid ";
            DataTable dataTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
            return dataTable;
        }
        #endregion

        #region 设置报表列格式

        /// <summary>
        /// Produces one report column per header field, in query order, with Caption from fchrItem
        /// and MappingName from fchrDicDbName. Width is fixed at 100, sorting, totals and filtering
        /// are off, and column locking is allowed. Any exception is shown to the user and null is
        /// returned, so callers must handle a null table.
        /// </summary>
        public DataTable GetRMReportDefineColumnsTable(object sender, ReportEventArgs e)
        {
            try
            {
                DataTable dt = ReportHelper.CreateReportColumnsTable();
                DataTable dataTable = this.GetRMReportDefineTable(e);
                foreach (System.Data.DataRow dr in dataTable.Rows)
                {
                    DataRow r = dt.NewRow();
                    r = dt.NewRow();
                    r["Caption"] = dr["fchrItem"];
                    r["MappingName"] = dr["fchrDicDbName"].ToString();
                    string format = this.GetRMReportDefineColumnFormat(dr);
                    r["Format"] = format;
                    r["Width"] = "100";
                    string align = GetRMReportDefineColumnAlign(dr);
                    r["Align"] = align;
                    r["AllowSort"] = "0";
                    r["AllowTotal"] = "0";
                    r["Hidden"] = "0";
                    r["AllowColLock"] = "1";
                    r["ColLockState"] = "0";
                    r["AllowRowSummary"] = "0";
                    r["ShowSummary"] = "0";
                    r["ShowSummaryType"] = "0";
                    r["AllowFilter"] = "0";
                    dt.Rows.Add(r);
                }

                return dt;
            }
            catch (System.Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
                return null;
            }
        }

        #region 获取体信息
        /// <summary>
        /// 获取体信息
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public DataTable GetRMReportDefineDetailColumnsTable(object sender, ReportEventArgs e)
        {
            try
            {
                DataTable dt = ReportHelper.CreateReportColumnsTable();
                DataTable dataTable = this.GetRMReportDefineDetailTable(e);
                foreach (System.Data.DataRow dr in dataTable.Rows)
                {
                    DataRow r = dt.NewRow();

                    r = dt.NewRow();
                    r["Caption"] = dr["fchrItem"];
                    r["MappingName"] = dr["fchrDicDbName"].ToString();
                    string format = this.GetRMReportDefineColumnFormat(dr);
                    r["Format"] = format;
                    r["Width"] = "100";
                    string align = GetRMReportDefineColumnAlign(dr);
                    r["Align"] = align;
                    r["AllowSort"] = "0";
                    r["AllowTotal"] = "0";
                    r["Hidden"] = "0";
                    r["AllowColLock"] = "1";
                    r["ColLockState"] = "0";
                    r["AllowRowSummary"] = "0";
                    r["ShowSummary"] = "0";
                    r["ShowSummaryType"] = "0";
                    r["AllowFilter"] = "0";

                    dt.Rows.Add(r);
                }

                return dt;
            }
            catch (System.Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
                return null;
            }
        }

        #endregion


        /// <summary>
        /// 设置报表列对齐属性
        /// </summary>
        /// <param name="drCurrent"></param>
        /// <returns></returns>
        private string GetRMReportDefineColumnAlign(System.Data.DataRow drCurrent)
        {
            string fchrType = Convert.ToString(drCurrent["fchrType"]);
            // Text and date columns get "0"; numbers, integers and any other type get "2".
            switch (fchrType)
            {
                case "文本":
                case "日期":
                    return "0";
                default:
                    return "2";
            }
        }

        /// <summary>
        /// 设置报表列格式属性
        /// </summary>
        /// <param name="drCurrent"></param>
        /// <returns></returns>
        private string GetRMReportDefineColumnFormat(System.Data.DataRow drCurrent)
        {
            // The digit count comes from ftinDecimalDigits, although it is stored in a variable
            // named fchrDicDbName.
            string fchrType = Convert.ToString(drCurrent["fchrType"]);
            string fchrDicDbName = drCurrent["ftinDecimalDigits"].ToString();
            // Numbers get a pattern from DecimalToFormat, dates get "D", and every other type gets
            // an empty format.
            if (fchrType == "数字")
            {
                return DecimalToFormat(fchrDicDbName);
            }
            else if (fchrType == "日期")
            {
                return "D";
            }
            else
            {
                return string.Empty;
            }
        }
        #endregion

        #region 获取自定义字段信息表
        /// <summary>
        /// 获取自定义字段信息表
        /// </summary>
        /// <returns></returns>
        private DataTable GetRMReportDefineTable(ReportEventArgs e)
        {
            // Supplies the report-column fields: header class, in use and flagged fbitInputList.
            // The e argument does not affect the query.
            string sql = @"SELECT * FROM RMUserDefBase WHERE fchrClass='单据头' AND fbitUsed='1' AND fbitInputList='1' ORDER BY fchruid ";
            DataTable dataTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
            return dataTable;
        }
        #endregion

        #region 获取自定义字段信息表
        /// <summary>
        /// 获取自定义字段信息表
        /// </summary>
        /// <returns></returns>
        private DataTable GetRMReportDefineDetailTable(ReportEventArgs e)
        {
            // Same as the header query but for body-class ('单据体') fields.
            string sql = @"SELECT * FROM RMUserDefBase WHERE fchrClass='单据体' AND fbitUsed='1' AND fbitInputList='1' ORDER BY fchruid ";
            DataTable dataTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
            return dataTable;
        }
        #endregion

        #region 生成数字格式字符串
        /// <summary>
        /// 生成数字格式字符串
        /// </summary>
        /// <param name="decimalDigits"></param>
        /// <returns></returns>
        private string DecimalToFormat(string decimalDigits)
        {
            // Null or empty input, including a DBNull digit column converted by ToString, gives
            // "#0" with no decimals.
            if (decimalDigits == null || decimalDigits == "")
            {
                return "#0";
            }
            // Appends one "0" per digit: "2" gives "#0.00", while "0" or a negative count gives
            // "#0.". Non-numeric text makes Convert.ToInt32 throw FormatException.
            string format = "#0.";
            int count = Convert.ToInt32(decimalDigits);
            for (int i = 0; i < count; i++)
            {
                format += "0";
            }
            return format;
        }

        #endregion
    }
}
