/*
 * Extends the requisition query screen with the user-defined header fields listed in
 * RMUserDefBase, and rewrites the screen's XML filter for multi-select fields. LoadXml reads the
 * field definitions, fills one shared UserDefBase per field, and calls controlXml to build a
 * Control element. That element is inserted after the last existing detail control.
 * ChangeSearchText runs when a query is submitted and passes the list form's WhereAs XML to
 * ChangeCustomDefineWhereAs. That method uses IsMultiInputCustomDefine, backed by the lazily
 * cached dtRMUserDefine table, to pick the fields to rewrite. GetWhereSQLForCustomeDefine then
 * builds an OR of LIKE conditions for each of those fields. AddGrid clones a template grid column
 * once per user-defined field.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Components;
using System.Collections;
using UFIDA.Retail.Interfaces;

namespace UFIDA.Retail.InputData
{
    public class RequireUserDefine
    {
        /// <summary>
        /// Filled on the first IsMultiInputCustomDefine call and kept for the life of this
        /// instance. If loading fails it stays null, so the next call tries again.
        /// </summary>
        private DataTable dtRMUserDefine;
        public RequireUserDefine()
        {
        }
        //要货单查询时，自定义项
        public XmlDocument LoadXml(XmlDocument dom)
        {
            DataSet ds = new DataSet();
            // Rows are ordered by fchruid, which fixes the order of the inserted controls. With no
            // rows, the document is returned unchanged.
            ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, "select * from RMUserDefBase where fchrClass='要货单头' order by fchruid");
            if (ds == null || ds.Tables.Count <= 0 || ds.Tables[0].Rows.Count == 0)
            {
                return dom;
            }
            UserDefBase userDef = new UserDefBase();
            // Requires a //Data/DetailControl node with at least one child control. The sixth
            // child of the last control must carry an integer Value, and that value is the row the
            // new controls start after.
            XmlNode detailControl = dom.SelectSingleNode("//Data/DetailControl");
            XmlNode lastChild = detailControl.LastChild;
            int crow = Convert.ToInt32(lastChild.ChildNodes[5].Attributes["Value"].Value);
            // newRow advances for every definition row, even ones skipped below. Starting from row
            // 10 with three rows where the second is skipped, the controls land on rows 11 and 13.
            int newRow = crow;
            XmlNode node = lastChild;
            // One UserDefBase is reused for all rows. Any property not assigned for a given type
            // keeps the value it had for an earlier row.
            userDef.ctlEnable = true;
            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                newRow++;
                userDef.DetailctlName = "过滤查询";
                userDef.InincludedSQL = string.Empty;
                userDef.Class = dr["fchrClass"].ToString();
                // Only used fields marked for input in the query filter get controls. The
                // empty-text check comes first because a DBNull value would throw on the bool
                // cast.
                if (!dr["fbitInputWhere"].ToString().Equals("") && (bool)dr["fbitInputWhere"] && (bool)dr["fbitUsed"])
                {
                    userDef.dataSource = Convert.ToInt32(dr["fintDataSource"]);
                    //"文本", "日期", "数字", "整型", "时间"
                    if (dr["fchrType"].ToString() == "文本")
                    {
                        // Text fields with data source 1 become reference controls (type 5) that
                        // list values from RMUserdefine. Other text fields become plain text boxes
                        // (type 4).
                        if (userDef.dataSource == 1)
                        {
                            userDef.ctlType = "5";
                            userDef.template = "Ref_CDefDetail";
                            if (dr["fchrClass"].ToString() == "要货单头")
                            {
                                userDef.InincludedSQL = string.Format("select fchrUserDefinePKID,fchrAlias,fchrValue from RMUserdefine inner join RMUserdefBase on RMUserdefine.fchrUserDefBasePKID=RMUserdefBase.fchrUserDefBasePKID where fchrDicDbName='{0}'", UFIDA.Retail.Common.Tools.GetStringColumnValue(dr["fchrDicDbName"]));
                            }
                        }
                        else
                        {
                            userDef.ctlType = "4";
                        }
                    }
                    else if (dr["fchrType"].ToString() == "日期")
                    {
                        // controlXml has no branch for type 18, so a date control gets only the
                        // common elements, plus the TextDataType check.
                        userDef.ctlType = "18";
                        userDef.Format = "yyyy-MM-dd";
                    }
                    else if (dr["fchrType"].ToString() == "数字")
                    {
                        userDef.ctlType = "8";
                        // Numeric fields take their display format from the decimal digit count.
                        // For example, "2" becomes "#0.00".
                        userDef.Format = DecimalToFormat(dr["ftinDecimalDigits"].ToString());
                    }
                    else if (dr["fchrType"].ToString() == "整型")
                    {
                        userDef.ctlType = "8";
                        userDef.Format = "#0";
                    }
                    userDef.userDef_BasePKID = dr["fchrUserDefBasePKID"].ToString();
                    userDef.multiInput = Convert.ToBoolean(dr["fbitMultiInput"]);
                    userDef.ctlName = dr["fchrDicDbName"].ToString();
                    // Numeric and integer fields produce two controls on the same row. The first
                    // is the lower bound, named fchrDicDbName; the second is the upper bound,
                    // named with "Name" appended.
                    if (dr["fchrType"].ToString() == "数字" || dr["fchrType"].ToString() == "整型")
                    {
                        userDef.ctlName = dr["fchrDicDbName"].ToString();
                        userDef.ctlCaption = dr["fchrItem"].ToString() + "下限";
                    }
                    else
                    {
                        userDef.ctlCaption = dr["fchrItem"].ToString();
                    }
                    userDef.ctlCrow = newRow.ToString();
                    XmlNode element = controlXml(dom, userDef);
                    // Each new control goes after the previous one, so the inserted controls keep
                    // the database order.
                    detailControl.InsertAfter(element, node);
                    node = element;

                    if (dr["fchrType"].ToString() == "数字" || dr["fchrType"].ToString() == "整型")
                    {
                        userDef.ctlName = dr["fchrDicDbName"].ToString() + "Name";
                        userDef.ctlCaption = dr["fchrItem"].ToString() + "上限";
                        userDef.ctlCrow = newRow.ToString();
                        XmlNode element1 = controlXml(dom, userDef);
                        detailControl.InsertAfter(element1, node);
                        node = element1;
                    }
                }
            }
            return dom;
        }

        /// <summary>
        /// For each definition row, clones the ListGrid field whose MappingName is the requisition
        /// ID and appends the clone at the end. When hide is true the mapping name keeps the bare
        /// column name and the column is hidden. Otherwise "Name" is appended to the mapping name.
        /// </summary>
        private void AddGrid(XmlDocument dom, DataSet ds, bool hide)
        {
            string endfix;
            if (hide)
            {
                endfix = "";
            }
            else
            {
                endfix = "Name";
            }
            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                XmlNode xn = dom.SelectSingleNode("//Data/ListGrid");
                XmlNode nodeNew = xn.SelectSingleNode("Field[@MappingName='要货单ID']").Clone();
                nodeNew.Attributes["Caption"].Value = UFIDA.Retail.Common.Tools.GetStringColumnValue(dr["fchrItem"].ToString());
                nodeNew.Attributes["MappingName"].Value = UFIDA.Retail.Common.Tools.GetStringColumnValue(dr["fchrDicDbName"].ToString()) + endfix;
                if (dr["fchrType"].ToString() == "数字")
                {
                    nodeNew.Attributes["DataType"].Value = "Q";
                    nodeNew.Attributes["Format"].Value = DecimalToFormat(dr["ftinDecimalDigits"].ToString());
                    nodeNew.Attributes["Align"].Value = "2";
                }
                else if (dr["fchrType"].ToString() == "日期")
                {
                    nodeNew.Attributes["DataType"].Value = "D";
                    nodeNew.Attributes["Format"].Value = "D";
                    nodeNew.Attributes["Align"].Value = "0";
                }
                else
                {
                    nodeNew.Attributes["DataType"].Value = "T";
                    nodeNew.Attributes["Format"].Value = "";
                    nodeNew.Attributes["Align"].Value = "0";
                }
                nodeNew.Attributes["Style"].Value = "";
                // Fields that are unused or not marked for the list always become hidden columns
                // of width 0.
                if ((bool)dr["fbitUsed"] && (bool)dr["fbitInputList"])
                {
                    if (hide)
                    {
                        nodeNew.Attributes["Width"].Value = "0";
                        nodeNew.Attributes["Hidden"].Value = "1";
                    }
                    else
                    {
                        // The width is fintLength plus 100. A length of 50 gives 150, and DBNull
                        // counts as 0, giving 100.
                        nodeNew.Attributes["Width"].Value = Convert.ToString(Convert.ToInt32(dr["fintLength"] is System.DBNull ? (object)0 : dr["fintLength"]) + 100);
                        nodeNew.Attributes["Hidden"].Value = "0";
                    }
                }
                else
                {
                    nodeNew.Attributes["Width"].Value = "0";
                    nodeNew.Attributes["Hidden"].Value = "1";
                }
                nodeNew.Attributes["Controls"].Value = "NO";
                nodeNew.Attributes["Properties"].Value = "NO";
                xn.AppendChild(nodeNew);
            }
        }

        /// <summary>
        /// Returns a detached Control element that the caller inserts. Name, Width, Height, Caption
        /// (with ":" appended), Position, Crow and Isclear are always added; the other children
        /// depend on ctlType and TextDataType.
        /// </summary>
        public XmlNode controlXml(XmlDocument doc, UserDefBase userDef)
        {
            XmlNode rootNode = doc.CreateNode(XmlNodeType.Element, "Control", "");
            ((XmlElement)rootNode).SetAttribute("Assembly", userDef.assembly);
            ((XmlElement)rootNode).SetAttribute("ControlType", userDef.ctlType);
            XmlNode nameNode = doc.CreateNode(XmlNodeType.Element, "Name", "");
            ((XmlElement)nameNode).SetAttribute("Value", userDef.ctlName);
            rootNode.AppendChild(nameNode);
            XmlNode widthNode = doc.CreateNode(XmlNodeType.Element, "Width", "");
            ((XmlElement)widthNode).SetAttribute("Value", userDef.ctlWidth);
            rootNode.AppendChild(widthNode);
            XmlNode heightNode = doc.CreateNode(XmlNodeType.Element, "Height", "");
            ((XmlElement)heightNode).SetAttribute("Value", userDef.ctlHeight);
            rootNode.AppendChild(heightNode);
            XmlNode cap = doc.CreateNode(XmlNodeType.Element, "Caption", "");
            ((XmlElement)cap).SetAttribute("Value", userDef.ctlCaption + ":");
            rootNode.AppendChild(cap);
            XmlNode cla = doc.CreateNode(XmlNodeType.Element, "Position", "");
            ((XmlElement)cla).SetAttribute("Value", userDef.ctlPosition);
            rootNode.AppendChild(cla);
            XmlNode cra = doc.CreateNode(XmlNodeType.Element, "Crow", "");
            ((XmlElement)cra).SetAttribute("Value", userDef.ctlCrow);
            rootNode.AppendChild(cra);
            XmlNode nodeicles = doc.CreateNode(XmlNodeType.Element, "Isclear", "");
            ((XmlElement)nodeicles).SetAttribute("Value", userDef.ctlIsclear);
            rootNode.AppendChild(nodeicles);
            // EnableControl false is written only when the control is disabled and the field is
            // not multi-input.
            if (userDef.ctlEnable == false && !userDef.multiInput)
            {
                XmlNode nodeenable = doc.CreateNode(XmlNodeType.Element, "EnableControl", "");
                ((XmlElement)nodeenable).SetAttribute("Value", "false");
                rootNode.AppendChild(nodeenable);
            }
            if (userDef.input)
            {
                XmlNode nodemust = doc.CreateNode(XmlNodeType.Element, "Mustinput", "");
                ((XmlElement)nodemust).SetAttribute("Value", "1");
                rootNode.AppendChild(nodemust);
            }
            // Plain text controls get a maximum length and a TextLeave event.
            if (userDef.ctlType == "4")// 文本
            {
                //文本输入控件
                XmlNode maxLenNode = doc.CreateNode(XmlNodeType.Element, "TextMaxLen", "");
                ((XmlElement)maxLenNode).SetAttribute("Value", userDef.ctlTextMaxLen);
                rootNode.AppendChild(maxLenNode);
                XmlNode eventNode = doc.CreateNode(XmlNodeType.Element, "Event", "");
                XmlNode eventtextNode = doc.CreateNode(XmlNodeType.Element, "Name", "");
                ((XmlElement)eventtextNode).SetAttribute("Value", "TextLeave");
                eventNode.AppendChild(eventtextNode);
                rootNode.AppendChild(eventNode);
            }
            else if (userDef.ctlType == "8")//'数字 8
            {
                XmlNode decimalDigitsNode;
                // In the filter-query variant the number may be left empty, has a default and is
                // not required. Otherwise it is mandatory. Both variants limit the value to plus
                // or minus one billion and then add TextMaxLen and Format.
                if (userDef.DetailctlName == "过滤查询")
                {
                    decimalDigitsNode = doc.CreateNode(XmlNodeType.Element, "InitParams", "");
                    ((XmlElement)decimalDigitsNode).SetAttribute("AllowNull", "True");
                    ((XmlElement)decimalDigitsNode).SetAttribute("DefaultValue", userDef.defaultVal);
                    ((XmlElement)decimalDigitsNode).SetAttribute("MaxValue", "1000000000");
                    ((XmlElement)decimalDigitsNode).SetAttribute("MinValue", "-1000000000");
                    ((XmlElement)decimalDigitsNode).SetAttribute("MustInput", "0");
                    rootNode.AppendChild(decimalDigitsNode);
                }
                else
                {
                    XmlNode nodemust = doc.CreateNode(XmlNodeType.Element, "Mustinput", "");
                    ((XmlElement)nodemust).SetAttribute("Value", "1");
                    rootNode.AppendChild(nodemust);
                    decimalDigitsNode = doc.CreateNode(XmlNodeType.Element, "InitParams", "");
                    ((XmlElement)decimalDigitsNode).SetAttribute("MaxValue", "1000000000");
                    ((XmlElement)decimalDigitsNode).SetAttribute("MinValue", "-1000000000");
                    rootNode.AppendChild(decimalDigitsNode);
                }
                //文本输入控件
                XmlNode maxLenNode = doc.CreateNode(XmlNodeType.Element, "TextMaxLen", "");
                ((XmlElement)maxLenNode).SetAttribute("Value", userDef.ctlTextMaxLen);
                rootNode.AppendChild(maxLenNode);
                //数字输入控件
                XmlNode decimalFormatNode = doc.CreateNode(XmlNodeType.Element, "Format", "");
                ((XmlElement)decimalFormatNode).SetAttribute("Value", userDef.Format);
                rootNode.AppendChild(decimalFormatNode);
            }
            else if (userDef.ctlType == "2" || userDef.ctlType == "13")
            {
                // For date types 2 and 13 in the filter query, the start and end defaults come
                // from SQL over vipconsumer. For a column X the start is "select top 1 X from
                // vipconsumer where X is not null order by X", and the end is the same text with "
                // DESC" appended. The start string is captured before that append.
                if (userDef.DetailctlName == "过滤查询")
                {
                    //日期输入控件
                    XmlNode dateFormatNode = doc.CreateNode(XmlNodeType.Element, "DateFormat", "");
                    ((XmlElement)dateFormatNode).SetAttribute("Value", userDef.Format);
                    //开始日期
                    StringBuilder beginDate = new StringBuilder();
                    beginDate.Append("select top 1 ");
                    beginDate.Append(userDef.ctlName);
                    beginDate.Append(" from vipconsumer");
                    beginDate.AppendFormat(" where {0} is not null", userDef.ctlName);
                    beginDate.Append(" order by ");
                    beginDate.Append(userDef.ctlName);
                    XmlNode initNode = doc.CreateNode(XmlNodeType.Element, "InitParams", "");
                    XmlNode beginSqlNode = doc.CreateNode(XmlNodeType.Element, "BeginDate", "");
                    ((XmlElement)beginSqlNode).SetAttribute("Type", "SQL");
                    ((XmlElement)beginSqlNode).SetAttribute("Value", beginDate.ToString());
                    XmlNode endSqlNode = doc.CreateNode(XmlNodeType.Element, "EndDate", "");
                    ((XmlElement)endSqlNode).SetAttribute("Type", "SQL");
                    ((XmlElement)endSqlNode).SetAttribute("Value", beginDate.Append(" DESC").ToString());
                    initNode.AppendChild(beginSqlNode);
                    initNode.AppendChild(endSqlNode);
                    rootNode.AppendChild(dateFormatNode);
                    rootNode.AppendChild(initNode);
                }
                else
                {
                    //日期输入控件
                    XmlNode dateFormatNode = doc.CreateNode(XmlNodeType.Element, "DateFormat", "");
                    ((XmlElement)dateFormatNode).SetAttribute("Value", userDef.Format);
                    rootNode.AppendChild(dateFormatNode);
                    XmlNode eventNode = doc.CreateNode(XmlNodeType.Element, "Event", "");
                    XmlNode eventtextNode = doc.CreateNode(XmlNodeType.Element, "Name", "");
                    ((XmlElement)eventtextNode).SetAttribute("Value", "TextLeave");
                    XmlNode eventvalidateNode = doc.CreateNode(XmlNodeType.Element, "Name", "");
                    ((XmlElement)eventvalidateNode).SetAttribute("Value", "TextValidating");
                    eventNode.AppendChild(eventtextNode);
                    eventNode.AppendChild(eventvalidateNode);
                    rootNode.AppendChild(eventNode);
                }
            }
            else if (userDef.ctlType == "16" || userDef.ctlType == "9" || userDef.ctlType == "5")//16多列表框 9单列表框 5 参照
            {
                // Reference and list controls wrap each selected value in single quotes through
                // LMark and RMark. They allow multiple selection both on the control and inside
                // InitParams.
                XmlNode LMark = doc.CreateNode(XmlNodeType.Element, "LMark", "");
                ((XmlElement)LMark).SetAttribute("Value", "'");
                rootNode.AppendChild(LMark);

                XmlNode RMark = doc.CreateNode(XmlNodeType.Element, "RMark", "");
                ((XmlElement)RMark).SetAttribute("Value", "'");
                rootNode.AppendChild(RMark);

                XmlNode MultiSelect = doc.CreateNode(XmlNodeType.Element, "MultiSelect", "");
                ((XmlElement)MultiSelect).SetAttribute("Value", "1");
                rootNode.AppendChild(MultiSelect);

                // The InitParams node carries ctlInitParamsValue as an attribute and, as children,
                // the template, paging, custom SQL and size of the selection form.
                XmlNode initNode = doc.CreateNode(XmlNodeType.Element, "InitParams", "");
                ((XmlElement)initNode).SetAttribute("Value", userDef.ctlInitParamsValue);

                XmlNode tempNode = doc.CreateNode(XmlNodeType.Element, "Template", "");
                ((XmlElement)tempNode).SetAttribute("Value", userDef.template);
                XmlNode pageNumberNode = doc.CreateNode(XmlNodeType.Element, "PageNumber", "");
                ((XmlElement)pageNumberNode).SetAttribute("Value", "15");
                XmlNode useTextValueNode = doc.CreateNode(XmlNodeType.Element, "UseTextValue", "");
                ((XmlElement)useTextValueNode).SetAttribute("Value", "True");
                XmlNode customSqlNode = doc.CreateNode(XmlNodeType.Element, "CustomSQL", "");
                ((XmlElement)customSqlNode).SetAttribute("Value", userDef.InincludedSQL);
                XmlNode selectFormwidthNode = doc.CreateNode(XmlNodeType.Element, "SelectFormWidth", "");
                ((XmlElement)selectFormwidthNode).SetAttribute("Value", "700");
                XmlNode selectFormHeightNode = doc.CreateNode(XmlNodeType.Element, "SelectFormHeight", "");
                ((XmlElement)selectFormHeightNode).SetAttribute("Value", "600");
                XmlNode panelHeightNode = doc.CreateNode(XmlNodeType.Element, "SelectedPanelHeight", "");
                ((XmlElement)panelHeightNode).SetAttribute("Value", "150");
                XmlNode panelVisibleNode = doc.CreateNode(XmlNodeType.Element, "SelectedPanelVisible", "");
                ((XmlElement)panelVisibleNode).SetAttribute("Value", "true");
                XmlNode MultiSelectNode = doc.CreateNode(XmlNodeType.Element, "MultiSelect", "");
                ((XmlElement)MultiSelectNode).SetAttribute("Value", "1");

                initNode.AppendChild(tempNode);
                initNode.AppendChild(pageNumberNode);
                initNode.AppendChild(MultiSelectNode);
                initNode.AppendChild(useTextValueNode);
                initNode.AppendChild(customSqlNode);
                initNode.AppendChild(selectFormwidthNode);
                initNode.AppendChild(selectFormHeightNode);
                initNode.AppendChild(panelHeightNode);
                initNode.AppendChild(panelVisibleNode);

                rootNode.AppendChild(initNode);
            }
            // A TextDataType of "date" adds TextDataType and Format elements whatever the control
            // type.
            if ("date" == userDef.TextDataType)
            {
                XmlNode datatypeNode = doc.CreateNode(XmlNodeType.Element, "TextDataType", "");
                ((XmlElement)datatypeNode).SetAttribute("Value", userDef.TextDataType);
                rootNode.AppendChild(datatypeNode);

                XmlNode formatNode = doc.CreateNode(XmlNodeType.Element, "Format", "");
                ((XmlElement)formatNode).SetAttribute("Value", userDef.Format);
                rootNode.AppendChild(formatNode);
            }
            return rootNode;
        }

        /// <summary>
        /// Returns "#0" for null or empty input, otherwise "#0." followed by one zero per digit.
        /// For example, "3" gives "#0.000" and "0" gives "#0.". Non-numeric text throws from
        /// Convert.ToInt32.
        /// </summary>
        private string DecimalToFormat(string decimalDigits)
        {
            if (decimalDigits == null || decimalDigits == "")
            {
                return "#0";
            }
            string format = "#0.";
            for (int i = Convert.ToInt32(decimalDigits); i > 0; i--)
            {
                format += "0";
            }
            return format;
        }

        /// <summary>
        /// 替换要货单头自定义项条件sql语句
        /// </summary>
        /// <param name="sender"></param>
        public void ChangeSearchText(object sender, ExternalMethodCallArgs args)
        {
            // The sender must be a frmQuery whose InitForm.MainForm is a frmList. Any exception,
            // including a failed cast or a bad filter XML, is logged and leaves WhereAs as it was.
            try
            {
                frmQuery frmquery = sender as frmQuery;
                frmList flist = frmquery.InitForm.MainForm as frmList;
                string whereStr = flist.WhereAs;
                if (whereStr == "") 
                    return;
                
                string changedWhereAs = ChangeCustomDefineWhereAs(whereStr);
                flist.WhereAs = changedWhereAs;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// 替换"要货单头自定义项"节点中的value中的条件
        /// </summary>
        /// <param name="whereAs"></param>
        /// <returns></returns>
        /// <remarks>
        /// 查询条件的格式是（注意包含OPE的节点）：
        /// <Node OPE="Between" Type="DateTime" Name="fdtmDate" Value="2010-06-18 00:00  2010-07-07 23:59" ChangeLink="true" RelateField="vipconsumer.fdtmDate"/>
        /// <Node OPE="LIKE" Type="String" Name="retailvouch.fchrTRemark" Value="*1" ChangeLink="true" RelateField="RetailVouch.fchrTRemark" InincludedSQL="(retailvouch.fchrTRemark LIKE  '%1' )"/>
        /// 注意：自定义项可以多选。
        /// <Node OPE="LIKE" Type="String" Name="RMUserdefine.fchrAlias" Value="1,11,111" IsFilterField="true" ChangeLink="true" RelateField="RMUserdefine.fchrAlias" InincludedSQL="( RMUserdefine.fchrAlias LIKE  '1' or RMUserdefine.fchrAlias LIKE  '11' or RMUserdefine.fchrAlias LIKE  '111')"/>
        /// 替换后为：
        /// <Node OPE="LIKE" Type="String" Name="RMUserdefine.fchrAlias" Value="1,11,111" IsFilterField="true" ChangeLink="true" RelateField="RMUserdefine.fchrAlias"/>
        /// <InincludedSQL Value=" RMUserdefine.fchrAlias LIKE  '1' or RMUserdefine.fchrAlias LIKE  '11' or RMUserdefine.fchrAlias LIKE  '111'"/>
        /// </remarks>
        private string ChangeCustomDefineWhereAs(string whereAs)
        {
            XmlDocument doc = new XmlDocument();
            // With no resolver, loading the filter XML fetches no external DTDs or entities.
            doc.XmlResolver = null;
            doc.LoadXml(whereAs);
            // Matches filter Node elements anywhere in the document whose Name contains
            // fchrRequireVouchCDef. If none match, the original string is returned untouched.
            XmlNodeList nodes = doc.SelectNodes("//Node[contains(@Name, 'fchrRequireVouchCDef')]");
            if (nodes.Count == 0) return whereAs;

            Hashtable ht = new Hashtable();

            string fieldName;
            string fieldValue;
            bool isMultiInput;
            foreach (XmlNode node in nodes)
            {
                fieldName = node.Attributes["Name"].Value;
                fieldValue = node.Attributes["Value"].Value;

                // Only multi-input fields are removed from the XML and rebuilt as SQL.
                // Single-input fields are left for the normal filter handling.
                isMultiInput = IsMultiInputCustomDefine(fieldName);
                if (isMultiInput)
                {
                    node.ParentNode.RemoveChild(node);
                    // Hashtable.Add throws on a second node with the same Name. ChangeSearchText
                    // catches that and keeps the original filter.
                    ht.Add(fieldName, fieldValue);
                }
            }
            if (ht.Count == 0) return whereAs;

            string controlValues;
            string sql;
            // Each removed field gets an InincludedSQL element under the document root. Hashtable
            // key order is not defined, so the order of these elements can vary.
            foreach (string key in ht.Keys)
            {
                controlValues = ht[key].ToString();
                sql = GetWhereSQLForCustomeDefine(key, controlValues);

                XmlElement node1 = doc.CreateElement("InincludedSQL");
                XmlAttribute att1 = doc.CreateAttribute("Value");
                att1.Value = sql;
                node1.Attributes.Append(att1);
                doc.DocumentElement.AppendChild(node1);
            }
            return doc.OuterXml;
        }

        /// <summary>
        /// 获取指定自定义项的条件sql语句
        /// </summary>
        /// <param name="fieldName"></param>
        /// <param name="selectedValues"></param>
        /// <returns></returns>
        private string GetWhereSQLForCustomeDefine(string fieldName, string selectedValues)
        {
            // The comma split must match how the query window joins selected values, and empty
            // pieces are dropped. For field F, "1,,11" gives " (( F LIKE  '1') or ( F LIKE  '11'))
            // ". If every piece is empty, the result is " () ".
            string[] selectedValueArray = selectedValues.Split(new char[] { ',' });//算法必须是查询窗口结果值的分割方式
            List<string> conditions = new List<string>();
            string condition;
            foreach (string controlValue in selectedValueArray)
            {
                if (!string.IsNullOrEmpty(controlValue))
                {
                    // Quotes are doubled to keep the value inside the literal. The value is used
                    // as a LIKE pattern, so any % or _ in it acts as a wildcard.
                    condition = string.Format("( {1} LIKE  '{0}')", controlValue.Replace("'", "''"), fieldName);
                    conditions.Add(condition);
                }
            }
            string whereStr = " (" + string.Join(" or ", conditions.ToArray()) + ") ";
            return whereStr;
        }

        /// <summary>
        /// 判断当前自定义项是简单输入or多选输入
        /// </summary>
        /// <param name="fieldName"></param>
        /// <returns></returns>
        private bool IsMultiInputCustomDefine(string fieldName)
        {
            if (dtRMUserDefine == null)
            {
                // Selects the same definitions that LoadXml turns into multi-select reference
                // controls: header class, text type, data source 1.
                string sql = @"select * from dbo.RMUserDefBase where fchrClass='要货单头' and fchrType='文本'  and fintDataSource = 1";
                try
                {
                    dtRMUserDefine = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                }
                catch (Exception ex)
                {
                    Logger.WriteLine(ex.Message);
                    // On a load failure the field is treated as simple input, so its filter node
                    // is left as it is.
                    return false;
                }
            }
            // The node's Name must equal fchrDicDbName exactly, including case, to count as
            // multi-input.
            foreach (DataRow dr in dtRMUserDefine.Rows)
            {
                if (dr["fchrDicDbName"].ToString() == fieldName)
                {
                    return true;
                }
            }

            return false;
        }
    }

}
