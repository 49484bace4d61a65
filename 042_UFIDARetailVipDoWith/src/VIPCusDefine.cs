/*
 * Builds the VIP custom-item parts of query and report templates and the report's custom-item
 * columns. DocumentTemplateForQuerying walks items 1 to 26 and folds each pair of Start/End
 * MyFilter elements into one filter whose Value is "start|end". DocumentTemplateForReport reads
 * the item definitions from RMUserDefBase and appends one Cell per item under QueryConfig. Items
 * with data source 1 get a picker cell, text items get a single cell, and all other types get a
 * Start/End pair. GetCusDefineColumnsTable turns the list-enabled definitions into report column
 * rows. No state is kept between calls, and each report method runs its own database query.
 */
using System;
using System.Text;
using System.Xml;
using UFIDA.Retail.Busniness.LogicLayer;

using System.Data;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.Report;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Business.Common;

namespace UFIDA.Retail.VipDoWith
{
    /// <summary>
    /// VIP会员的自定义项。增加了2012-07月自定义项个数到26个
    /// </summary>
    public class VIPCusDefine
    {
        /// <summary>
        /// 自定义项的个数
        /// </summary>
        private const int VIPCusDefineCount = 26;

        #region 2012-07自定义项扩充（XML查询模板时）

        #region private

        /// <summary>
        /// 自定义项查询模板时
        /// </summary>
        /// <returns></returns>
        public XmlDocument DocumentTemplateForQuerying(XmlDocument dom, XmlElement queryData)
        {
            // The count is fixed at 26, so filters for any higher item number pass through
            // untouched.
            for (int i = 1; i <= VIPCusDefineCount; i++)
            {
                string start = this.GetStartParameterName(i);

                string end = this.GetEndParameterName(i);

                // A path starting with // is searched from the root of the whole document that
                // owns queryData, not only below queryData.
                string startXPath = string.Format("//MyFilter[@Field='{0}']", start);

                string endXPath = string.Format("//MyFilter[@Field='{0}']", end);

                XmlNode startNode = queryData.SelectSingleNode(startXPath);

                XmlNode endNode = queryData.SelectSingleNode(endXPath);

                //取Value属性值
                string startValue = XmlNodeHelper.GetAttribute(startNode, "Value", string.Empty);

                string endValue = XmlNodeHelper.GetAttribute(endNode, "Value", string.Empty);

                //如果有起始或结束查询条件
                //合成两个节点
                if (!(startValue == string.Empty && endValue == string.Empty))
                {
                    //结合Start和End的值，拼成一个Value值
                    string value = string.Format("{0}|{1}", startValue, endValue);

                    //移除该节点
                    if (startNode != null)
                    {
                        // The separate bounds are removed so that only the merged filter is left
                        // for this item.
                        startNode.ParentNode.RemoveChild(startNode);
                    }

                    if (endNode != null)
                    {
                        endNode.ParentNode.RemoveChild(endNode);
                    }

                    // The element is created from queryData's own document, because a node from
                    // another document could not be appended there.
                    XmlElement elementRoot = queryData.OwnerDocument.CreateElement("MyFilter");

                    string field = "fchrVIPCusDefine" + i.ToString();
                    // 属性 - 影响的属性
                    XmlNodeHelper.AddAttribute(elementRoot, "Field", field);
                    XmlNodeHelper.AddAttribute(elementRoot, "Value", value);

                    //增加自定义项信息到结果集，只增加Value属性
                    queryData.FirstChild.AppendChild(elementRoot);
                }
            }

            return dom;
        }

        /// <summary>
        /// 返回结束参数名
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        private string GetEndParameterName(int i)
        {
            // For example, i = 3 gives fchrVIPCusDefine3End.
            return string.Format("fchrVIPCusDefine{0}End", i);
        }

        /// <summary>
        /// 返回起始参数名
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        private string GetStartParameterName(int i)
        {
            // For example, i = 3 gives fchrVIPCusDefine3Start, which matches the Start cell that
            // AddRangeQueryNode builds for an item named fchrVIPCusDefine3.
            return string.Format("fchrVIPCusDefine{0}Start", i);
        }
        #endregion

        #endregion

        #region 2012-07自定义项扩充（报表模板时）
        /// <summary>
        /// 为报表查询条件添加自定义项系列节点
        /// </summary>
        /// <param name="dom"></param>
        /// <returns></returns>
        public XmlDocument DocumentTemplateForReport(XmlDocument dom)
        {
            //查询条件
            XmlNode xnQueryConfig = dom.SelectSingleNode("//QueryConfig");

            // Without a QueryConfig node, the document is returned unchanged and the database is
            // never queried.
            if (xnQueryConfig == null)
            {
                return dom;
            }

            //自定义项的信息表
            DataTable vipCusDefineTable = GetVIPCusDefineTable();

            // Rows arrive sorted by item number, so the cells are appended in that order.
            foreach (DataRow dr in vipCusDefineTable.Rows)
            {
                //从其他表取数，还是从自定义表里取数
                string dataSource = Convert.ToString(dr["fintDataSource"]);

                // The value is compared as a string, so any other value, including an empty one,
                // goes to the non-reference branch.
                if (dataSource == "1")  //从其他表取数，通过引用实现，自定义项通过引用实现
                {
                    AddReferQueryNode(dr, xnQueryConfig);   //1.添加引用查询节点
                }
                else //从自定义他表取数
                {
                    //自定义的增加查询条件节点
                    AddNonReferQueryNode(dr, xnQueryConfig);
                }
            }
            return dom;
        }

        /// <summary>
        /// 2.添加引用查询节点
        /// </summary>
        /// <param name="drCurrent"></param>
        /// <param name="xnQueryConfig"></param>
        private void AddReferQueryNode(DataRow drCurrent, XmlNode xnQueryConfig)
        {
            StringBuilder strB = new StringBuilder();

            //自定义项的编码 单据主表 fchrCusdefine...
            string name = Convert.ToString(drCurrent["fchrDicDbName"]);
            // 自定义项的主题 fchrName...
            string caption = Convert.ToString(drCurrent["fchrItem"]);

            //SQL 语句
            string strSql = string.Format("select RMUserDefine.fintAutoID,  RMUserDefine.fchrValue from RMUserDefine join RMUserDefBase on RMUserDefine.fchrUserDefBasePKID = RMUserDefBase.fchrUserDefBasePKID and RMUserDefBase.fchrDicDbName='{0}' order by RMUserDefine.fintAutoID", name.Replace("'", "''"));

            // The picker cell is named by the item's fchrDicDbName and captioned by fchrItem. Its
            // SQL lists that item's values, with single quotes in the name doubled for the SQL
            // literal.
            strB.AppendFormat("<Cell ControlType=\"6\" Name=\"{0}\" Caption=\"{1}\" >", name, caption);
            strB.Append("<InitParams Type=\"查询模板\">");
            //类型
            strB.Append("<Template Value=\"Ref_VIPCusDefine\" Returntype=\"ID\"/>");
            //每次返回行数
            strB.Append("<PageNumber Value=\"10000\"/>");

            //新增
            strB.Append("<SelectFormWidth Value=\"700\"/>");
            strB.Append("<SelectFormHeight Value=\"600\"/>");
            strB.Append("<AllowExclude Value=\"false\"/>");
            strB.Append("<SelectedPanelVisible Value=\"true\"/>");
            strB.Append("<SelectedPanelHeight Value=\"150\"/>");
            strB.Append("<IsCustomFilter Value=\"false\"/>");
            strB.Append("<MultiSelect Value=\"true\" />");
            strB.Append("<MaxSelectCount Value=\"50\"/>");

            // The query built above is carried in the template for the picker to run.
            strB.AppendFormat("<CustomSQL Value=\"{0}\" />", strSql);

            //节点闭合
            strB.Append("</InitParams>");
            strB.Append("</Cell>");
            // Appending through InnerXml reparses the whole existing content of QueryConfig
            // together with the new markup each time.
            xnQueryConfig.InnerXml += strB.ToString();
        }

        /// <summary>
        /// 非引用查询节点增加查询条件节点
        /// </summary>
        /// <param name="drCurrent"></param>
        /// <param name="xnQueryConfig"></param>
        private void AddNonReferQueryNode(DataRow drCurrent, XmlNode xnQueryConfig)
        {
            string dataType = Convert.ToString(drCurrent["fchrType"]);

            // Text items are matched by the exact string "文本". Every other type, including an
            // empty one, is handled as a range.
            if (dataType == "文本")    //文本型的
            {
                AddTextQueryNode(drCurrent, xnQueryConfig);
            }
            else    //其他类型
            {
                AddRangeQueryNode(drCurrent, xnQueryConfig, dataType);
            }
        }

        /// <summary>
        /// 非引用查询节点-(整型、数字、日期型)
        /// </summary>
        /// <param name="drCurrent"></param>
        /// <param name="xnQueryConfig"></param>
        private void AddRangeQueryNode(DataRow drCurrent, XmlNode xnQueryConfig, string dataType)
        {
            string format = string.Empty;

            string dicDbName = Convert.ToString(drCurrent["fchrDicDbName"]);

            string fchrItem = Convert.ToString(drCurrent["fchrItem"]);

            StringBuilder strB = new StringBuilder();

            //分情况
            switch (dataType)
            {
                case "整型":
                    format = "int";
                    strB.AppendFormat("<Cell ControlType=\"1\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\" />", dicDbName + "Start", fchrItem + "开始", format);
                    strB.AppendFormat("<Cell ControlType=\"1\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\" />", dicDbName + "End", fchrItem + "结束", format);
                    break;
                case "日期":
                    format = "D";
                    // Only date cells carry the checkbox attributes, and they use format "D".
                    strB.AppendFormat("<Cell ControlType=\"3\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\" ShowCheckBox=\"1\" Checked=\"0\"/>", dicDbName + "Start", fchrItem + "开始", format);
                    strB.AppendFormat("<Cell ControlType=\"3\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\" ShowCheckBox=\"1\" Checked=\"0\"/>", dicDbName + "End", fchrItem + "结束", format);
                    break;
                case "数字":
                    format = "double";
                    strB.AppendFormat("<Cell ControlType=\"1\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\" />", dicDbName + "Start", fchrItem + "开始", format);
                    strB.AppendFormat("<Cell ControlType=\"1\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\" />", dicDbName + "End", fchrItem + "结束", format);
                    break;
                // A type not listed above still gets a Start/End pair, but with an empty Format.
                default:
                    format = string.Empty;
                    strB.AppendFormat("<Cell ControlType=\"1\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\" />", dicDbName + "Start", fchrItem + "开始", format);
                    strB.AppendFormat("<Cell ControlType=\"1\" Name=\"{0}\" Caption=\"{1}\" Format=\"{2}\" />", dicDbName + "End", fchrItem + "结束", format);
                    break;
            }

            xnQueryConfig.InnerXml += strB.ToString();
        }
        /// <summary>
        /// 非引用查询节点-文本
        /// </summary>
        /// <param name="drCurrent"></param>
        /// <param name="xnQueryConfig"></param>
        private void AddTextQueryNode(DataRow drCurrent, XmlNode xnQueryConfig)
        {
            string dicDbName = Convert.ToString(drCurrent["fchrDicDbName"]);

            string fchrItem = Convert.ToString(drCurrent["fchrItem"]);

            // This is one cell with the plain item name and no Start/End suffix, so the query-side
            // merge leaves its filter alone.
            string nodeStr = string.Format("<Cell ControlType=\"1\" Name=\"{0}\" Caption=\"{1}\" />", dicDbName, fchrItem);

            xnQueryConfig.InnerXml += nodeStr;
        }
        /// <summary>
        /// 获取自定义项信息表
        /// </summary>
        /// <returns></returns>
        private DataTable GetVIPCusDefineTable()
        {
            // This selects items of class vip客户 that are in use and enabled for query input.
            // Characters from position 17 onward are cast to int, so for a name like
            // fchrVIPCusDefine12 the suffix "12" sorts numerically and item 2 comes before item
            // 10.
            string strSql = "select * from RMUserDefBase where fchrClass='vip客户' and fbitUsed='1' and fbitInputWhere='1' order by convert(int, substring(fchrDicDbName, 17, 4000))";

            DataTable vipCusDefineTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);

            return vipCusDefineTable;
        }

        #endregion

        #region 2012-07自定义项扩充（报表取数时）
        /// <summary>
        /// 在报表上取数时，返回自定义项的列信息表
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        /// <returns></returns>
        public DataTable GetCusDefineColumnsTable(object sender, ReportEventArgs e)
        {
            // Any exception is shown in a message box and the method returns null instead of a
            // table, so callers must handle null.
            try
            {
                FrmReport form = sender as FrmReport;

                bool isMonthVIP = false;

                // Only this exact template ID switches the MappingName to the raw item name.
                if (form.TemplateID == "报表_VIP积分近效期预警表_R")
                {
                    isMonthVIP = true;
                }

                DataTable newTable = ReportHelper.CreateReportColumnsTable();

                DataTable vipCusDefineTable = GetVIPCusDefineTable(e);

                foreach (DataRow dr in vipCusDefineTable.Rows)
                {
                    DataRow newDr = newTable.NewRow();

                    newDr = newTable.NewRow();

                    newDr["Caption"] = dr["fchrItem"];
                    //（文本，日期，整型，数字）

                    if (!isMonthVIP)
                    {
                        // For other reports the mapped column gets a Name suffix, for example
                        // fchrVIPCusDefine2Name.
                        newDr["MappingName"] = dr["fchrDicDbName"].ToString() + "Name";
                    }
                    else
                    {
                        newDr["MappingName"] = dr["fchrDicDbName"].ToString();
                    }

                    // Numbers take their format from Tools, dates take "D", and every other type
                    // gets an empty string.
                    string format = GetVIPCusDefineColumnFormat(dr);
                    newDr["Format"] = format;
                    newDr["Width"] = "100";
                    //对齐方式
                    string align = GetVIPCusDefineColumnAlign(dr);

                    newDr["Align"] = align;
                    // Every custom column has these same fixed settings: no sorting, totals,
                    // summaries or filtering, but column locking is allowed.
                    newDr["AllowSort"] = "0";
                    newDr["AllowTotal"] = "0";
                    newDr["Hidden"] = "0";
                    newDr["AllowColLock"] = "1";
                    newDr["ColLockState"] = "0";
                    newDr["AllowRowSummary"] = "0";
                    newDr["ShowSummary"] = "0";
                    newDr["ShowSummaryType"] = "0";

                    newDr["AllowFilter"] = "0";

                    newTable.Rows.Add(newDr);
                }

                return newTable;
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Text and date columns return "0", and every other type returns "2".
        /// </summary>
        private string GetVIPCusDefineColumnAlign(DataRow drCurrent)
        {
            string dataType = Convert.ToString(drCurrent["fchrType"]);

            switch (dataType)
            {
                case "文本":
                case "日期":
                    return "0";
                default:
                    return "2";     //右对齐
            }
        }

        /// <summary>
        /// 返回某行自定义项的格式化字符串
        /// </summary>
        /// <param name="drCurrent"></param>
        /// <returns></returns>
        private string GetVIPCusDefineColumnFormat(DataRow drCurrent)
        {
            string dataType = Convert.ToString(drCurrent["fchrType"]);

            string cusName = drCurrent["fchrDicDbName"].ToString();

            //如果是数字
            if (dataType == "数字")
            {
                // The numeric format is looked up by the item's fchrDicDbName.
                return Tools.GetItemCDefFormat(cusName);
            }
            else if (dataType == "日期")
            {
                return "D";
            }
            else
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// 获取自定义的表
        /// </summary>
        /// <param name="e"></param>
        /// <returns></returns>
        private DataTable GetVIPCusDefineTable(ReportEventArgs e)
        {
            // This uses the same ordering as the query-template lookup, but it filters on
            // fbitInputList instead of fbitInputWhere, so the set of columns can differ from the
            // set of query cells.
            string strSql = "select * from RMUserDefBase where fchrClass='VIP客户' and fbitUsed='1' and fbitInputList='1' order by convert(int, substring(fchrDicDbName, 17, 4000))";

            DataTable vipCusDefineTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);

            return vipCusDefineTable;
        }

        #endregion

    }
}
