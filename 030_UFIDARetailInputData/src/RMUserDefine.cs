/*
 * Builds control and grid-column definitions for user-defined items into XML layout documents.
 * Each loader reads rows of RMUserDefBase and fills one reused RMUserDefBase object per row. It
 * passes that object to controlXml, which turns it into a Control element, and then inserts the
 * element after the last control already in the section. LoadXml adds filter-query controls to
 * DetailControl. LoadMainXml adds disabled header controls and then detail grid columns through
 * AddGrid. LoadMainXml_Edit adds editable header and detail controls. New controls take row
 * numbers that continue from the Crow value of the last existing control, and DecimalToFormat
 * supplies numeric display formats to both controls and columns.
 */
using System;
using System.Data;
using System.Linq;
using System.Text;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// 自定义项基本信息
    /// </summary>
    public class RMUserDefine
    {
        #region 查询界面

        /// <summary>
        /// 加载过滤界面自定义项查询控件的参数
        /// </summary>
        /// <param name="dom">xml</param>
        /// <returns>返回xml</returns>
        public XmlDocument LoadXml(XmlDocument dom)
        {
            DataSet ds = new DataSet();
            // Only 商品 items whose fchrDicDbName is fchrItemCDef followed by a number from 1 to 16
            // are read; for example fchrItemCDef3 becomes 3 after the REPLACE and passes the range
            // test. Ordering by fchruid fixes the order in which the new controls are inserted.
            ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, "select * from RMUserDefBase where fchrClass = '商品' and ( cast(REPLACE(fchrDicDbName,'fchrItemCDef','') as int) between 1 and 16) order by fchruid");
            // With no matching rows the document is returned untouched, without looking up
            // DetailControl at all.
            if (ds == null || ds.Tables.Count <= 0 || ds.Tables[0].Rows.Count == 0)
                return dom;
            // One object is reused for every row, so any field not assigned in a given iteration
            // still holds whatever an earlier row left in it.
            RMUserDefBase userDef = new RMUserDefBase();
            #region 自定义项添加
            //单据体
            XmlNode detailControl = dom.SelectSingleNode("//Data/DetailControl");
            XmlNode lastControlDetail = detailControl.LastChild;
            // ChildNodes[5] is the sixth child of the last control, which in the layout controlXml
            // produces is the Crow element; new controls therefore start on the row after it.
            int rowDetail = Convert.ToInt32(lastControlDetail.ChildNodes[5].Attributes["Value"].Value);//控件行数，判断是否在同一行必须

            int i = rowDetail;
            // Moving insertion point: each new control goes after the previous new one, so the
            // added controls keep query order after the existing ones.
            XmlNode LastControlNodeDetail = lastControlDetail;
            userDef.ctlEnable = true;

            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                // The row counter advances for every data row, including rows rejected by the flag
                // test below, so skipped items leave unused row numbers.
                i += 1;
                userDef.DetailctlName = "过滤查询";
                // Reset on each row so the detail filter SQL only reaches controls built from a
                // row that assigns it.
                userDef.InincludedSQL = string.Empty;

                userDef.Class = dr["fchrClass"].ToString();
                // Only rows flagged both for query input and as in use get controls; the
                // empty-string test catches a DBNull fbitInputWhere before the bool cast.
                if (!dr["fbitInputWhere"].ToString().Equals("") && (bool)dr["fbitInputWhere"] && (bool)dr["fbitUsed"])
                {
                    //数据来源
                    userDef.dataSource = Convert.ToInt32(dr["fintDataSource"]);
                    // Filter controls map 文本 to type 16, 5 or 4, 日期 to 18, and both 数字 and 整型 to
                    // 8.
                    if (dr["fchrType"].ToString() == "文本")
                    {
                        if (userDef.dataSource == 1)
                        {
                            // Multi-select text items become type 16, which controlXml renders
                            // with a comma-separated value list read from RMUserDefine.
                            if ((bool)dr["fbitMultiInput"])
                            {
                                userDef.ctlType = "16";//多选控件
                            }
                            else
                            {
                                userDef.ctlType = "5";//下拉选择文本框
                                // The template name strips the type prefixes and upper-cases the
                                // rest; for example fchrItemCDef3 becomes ref_ITEMCDEF3.
                                userDef.template = "ref_" + dr["fchrDicDbName"].ToString().Replace("fchr", "")
                                    .Replace("flot", "").Replace("fdtm", "").Replace("fint", "").ToUpper();
                            }
                        }
                        else
                        {
                            userDef.ctlType = "4";//文本
                        }
                        if (dr["fchrClass"].ToString() == "单据体")
                        {
                            // {0} is left unfilled here; the condition matches vouchers that have
                            // at least one RetailVouchDetail line whose column equals that value.
                            userDef.InincludedSQL = "fchrRetailVouchID in (SELECT DISTINCT  fchrRetailVouchID FROM RetailVouchDetail WHERE " + dr["fchrDicDbName"].ToString() + "  =  '{0}')";
                        }
                    }
                    else if (dr["fchrType"].ToString() == "日期")
                    {
                        //日期
                        userDef.ctlType = "18";//日期
                        userDef.Format = "yyyy-MM-dd";
                    }
                    else if (dr["fchrType"].ToString() == "数字")
                    {
                        //数字
                        userDef.ctlType = "8";//数字
                        // For example ftinDecimalDigits 2 gives #0.00 and an empty value gives #0.
                        userDef.Format = DecimalToFormat(dr["ftinDecimalDigits"].ToString());
                    }
                    else if (dr["fchrType"].ToString() == "整型")
                    {
                        //整型
                        userDef.ctlType = "8";//数字
                        userDef.Format = "#0";
                    }
                    userDef.userDef_BasePKID = dr["fchrUserDefBasePKID"].ToString();
                    userDef.multiInput = Convert.ToBoolean(dr["fbitMultiInput"]);//是否多选
                    userDef.ctlName = dr["fchrDicDbName"].ToString();//控件名称
                    // Numeric and integer items produce a pair of controls on the same row; this
                    // first one is the lower bound and keeps the plain column name.
                    if (dr["fchrType"].ToString() == "数字" || dr["fchrType"].ToString() == "整型")
                    {
                        userDef.ctlName = dr["fchrDicDbName"].ToString();//控件名称
                        userDef.ctlCaption = dr["fchrItem"].ToString() + "下限";//控件说明
                    }
                    else
                    {
                        userDef.ctlCaption = dr["fchrItem"].ToString();//控件说明
                    }
                    userDef.ctlCrow = i.ToString();//控件行
                    // controlXml only builds the node; placing it in the section is done here.
                    XmlNode newNodeDetail = controlXml(dom, userDef);
                    detailControl.InsertAfter(newNodeDetail, LastControlNodeDetail);
                    LastControlNodeDetail = newNodeDetail;
                    //数字做了两个控件的特殊处理
                    if (dr["fchrType"].ToString() == "数字" || dr["fchrType"].ToString() == "整型")
                    {
                        // The upper-bound control takes the column name plus Name, so the pair
                        // have distinct names while sharing row i.
                        userDef.ctlName = dr["fchrDicDbName"].ToString() + "Name";//控件名称
                        userDef.ctlCaption = dr["fchrItem"].ToString() + "上限";//控件说明
                        userDef.ctlCrow = i.ToString();//控件行
                        XmlNode newNodeDetail1 = controlXml(dom, userDef);
                        detailControl.InsertAfter(newNodeDetail1, LastControlNodeDetail);
                        LastControlNodeDetail = newNodeDetail1;
                    }
                }
            }
            #endregion
            // dom is modified in place; the same instance is returned.
            return dom;
        }

        #endregion

        #region 单据界面
        /// <summary>
        /// 加载单据界面自定义项查询控件的参数
        /// </summary>
        /// <param name="dom">xml</param>
        /// <returns></returns>
        public XmlDocument LoadMainXml(XmlDocument dom)
        {
            DataSet ds = new DataSet();
            // Reads every header item, used or not; unused ones are skipped inside the loop.
            ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, "select * from RMUserDefBase where fchrClass='单据头' order by fchruid");
            // An empty header result returns early, which also skips adding the detail grid
            // columns further down.
            if (ds == null || ds.Tables.Count <= 0 || ds.Tables[0].Rows.Count == 0)
                return dom;
            RMUserDefBase userDef = new RMUserDefBase();
            #region 自定义项添加
            //单据头
            XmlNode mainControl = dom.SelectSingleNode("//Data/MainControl");
            XmlNode lastControl = mainControl.LastChild;
            // Same Crow lookup as in LoadXml, here on the last control under MainControl.
            int row = Convert.ToInt32(lastControl.ChildNodes[5].Attributes["Value"].Value);//控件行数，判断是否在同一行必须

            int Ndisplay = row;
            XmlNode LastControlNode = lastControl;
            userDef.ctlEnable = true;

            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                // Incremented before the fbitUsed check, so unused items still consume a row
                // number.
                Ndisplay += 1;
                userDef.DetailctlName = "查看";
                // Cleared each row because only the date and numeric branches assign a format.
                userDef.Format = string.Empty;
                if ((bool)dr["fbitUsed"])
                {
                    userDef.TextDataType = "text";
                    // With ctlEnable false, controlXml adds an EnableControl false child unless
                    // the item is multi-select.
                    userDef.ctlEnable = false;
                    userDef.dataSource = Convert.ToInt32(dr["fintDataSource"]);//0:自定义 1:基础资料
                    if (dr["fchrType"].ToString() == "文本")
                    {
                        // Type 1 has no dedicated branch in controlXml, so a text item gets only
                        // the common child elements.
                        userDef.ctlType = "1";//文本
                        userDef.ctlTextMaxLen = dr["fintLength"].ToString();
                    }
                    else if (dr["fchrType"].ToString() == "日期")
                    {
                        // Dates use type 4 with TextDataType date, so controlXml adds TextMaxLen
                        // and a TextLeave event, then TextDataType and Format elements.
                        userDef.ctlType = "4";//日期
                        userDef.TextDataType = "date";
                        userDef.Format = "D";
                    }
                    else if (dr["fchrType"].ToString() == "数字")
                    {
                        userDef.ctlType = "8";//数字
                        if (!dr["ftinDecimalDigits"].ToString().Equals(""))
                        {
                            int i = Convert.ToInt32(dr["ftinDecimalDigits"]);
                        }
                        userDef.Format = DecimalToFormat(dr["ftinDecimalDigits"].ToString());
                        // A TextMaxLen other than 10 makes controlXml write double.MinValue and
                        // double.MaxValue as bounds; this applies to 19 here and to the 9 used for
                        // integers below.
                        userDef.ctlTextMaxLen = "19";
                    }
                    else if (dr["fchrType"].ToString() == "整型")
                    {
                        userDef.ctlType = "8";//数字
                        userDef.Format = "#0";
                        userDef.ctlTextMaxLen = "9";
                    }
                    userDef.userDef_BasePKID = dr["fchrUserDefBasePKID"].ToString();
                    userDef.multiInput = Convert.ToBoolean(dr["fbitMultiInput"]);//是否多选
                    userDef.ctlIsclear = "1";
                    userDef.ctlName = dr["fchrDicDbName"].ToString();//控件名称
                    userDef.ctlCaption = dr["fchrItem"].ToString();//控件说明
                    userDef.ctlCrow = Ndisplay.ToString();//控件行
                    XmlNode newNode = controlXml(dom, userDef);
                    mainControl.InsertAfter(newNode, LastControlNode);
                    LastControlNode = newNode;
                }
            }
            #region 单据体
            DataSet ds1 = new DataSet();
            ds1 = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, "select * from RMUserDefBase where fchrClass='单据体' order by fchruid");
            // Detail items become grid columns rather than controls here; list false targets
            // DataGrid rather than ListGrid.
            AddGrid(dom, ds1, false, false);
            #endregion
            #endregion
            return dom;
        }
        /// <summary>
        /// 添加表格
        /// </summary>
        /// <param name="dom">xml资源文件</param>
        /// <param name="ds">dataset数据</param>
        /// <param name="hide">是否隐藏</param>
        /// <param name="list">是否单据列表</param>
        private void AddGrid(XmlDocument dom, DataSet ds, bool hide, bool list)
        {
            // Always empty, so each MappingName is exactly the result of
            // Tools.GetStringColumnValue on the column name.
            string field = "";
            XmlNode root;
            XmlNode copyroot;
            //清单界面添加自定义项
            if (list)
            {
                // The list view copies the Field mapped to 主表id and the voucher view copies the
                // one mapped to fchritemcode; that template field must exist under the chosen
                // grid.
                root = dom.SelectSingleNode("//Data/ListGrid");
                copyroot = root.SelectSingleNode("Field[@MappingName='主表id']");
            }
            else
            {
                root = dom.SelectSingleNode("//Data/DataGrid");
                copyroot = root.SelectSingleNode("Field[@MappingName='fchritemcode']");
            }
            XmlNode newroot;
            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                // Cloning keeps every attribute of the template, so only the ones reassigned below
                // change, and each attribute assigned here must already exist on it.
                newroot = copyroot.Clone();
                newroot.Attributes["Caption"].Value = Tools.GetStringColumnValue(dr["fchrItem"].ToString());
                newroot.Attributes["MappingName"].Value = Tools.GetStringColumnValue(dr["fchrDicDbName"].ToString()) + field;
                // DataType Q with Align 2 is used for both numeric kinds, D with Align 0 for
                // dates, and T with an empty format for everything else.
                if (dr["fchrType"].ToString() == "数字")
                {
                    newroot.Attributes["DataType"].Value = "Q";
                    newroot.Attributes["Format"].Value = DecimalToFormat(dr["ftinDecimalDigits"].ToString());
                    newroot.Attributes["Align"].Value = "2";
                }
                else if (dr["fchrType"].ToString() == "整型")
                {
                    newroot.Attributes["DataType"].Value = "Q";
                    newroot.Attributes["Format"].Value = "#0";
                    newroot.Attributes["Align"].Value = "2";
                }
                else if (dr["fchrType"].ToString() == "日期")
                {
                    newroot.Attributes["DataType"].Value = "D";
                    newroot.Attributes["Format"].Value = "D";
                    newroot.Attributes["Align"].Value = "0";
                }
                else
                {
                    newroot.Attributes["DataType"].Value = "T";
                    newroot.Attributes["Format"].Value = "";
                    newroot.Attributes["Align"].Value = "0";
                }
                newroot.Attributes["Style"].Value = "";
                // A column is visible only when the item is in use and flagged for lists. Its
                // width is fintLength plus 100: for example 20 gives 120, and a null length gives
                // 100.
                if ((bool)dr["fbitUsed"] && (bool)dr["fbitInputList"])
                {
                    newroot.Attributes["Width"].
                        Value = Convert.ToString(Convert.ToInt32((dr["fintLength"] is DBNull ? 0 : dr["fintLength"])) + 100);
                    newroot.Attributes["Hidden"].Value = "0";
                }
                else
                {
                    // Hidden columns are still appended, with zero width, so their mapping remains
                    // in the grid.
                    newroot.Attributes["Width"].Value = "0";
                    newroot.Attributes["Hidden"].Value = "1";

                }
                newroot.Attributes["Controls"].Value = "NO";
                newroot.Attributes["Properties"].Value = "NO";
                // Appended at the end of the grid, after any existing fields, in query order.
                root.AppendChild(newroot);
            }
        }
        #endregion
        /// <summary>
        /// 生成自定义项控件参数
        /// </summary>
        /// <param name="doc">xml</param>
        /// <param name="userDef">自定义的所需属性</param>
        /// <returns></returns>
        public XmlNode controlXml(XmlDocument doc, RMUserDefBase userDef)
        {
            //控件结点Control
            XmlNode controlRoot = doc.CreateNode(XmlNodeType.Element, "Control", "");
            // Child elements are added in a fixed order: Name, Width, Height, Caption, Position,
            // Crow, Isclear. The loaders read Crow back as ChildNodes[5], so this order must be
            // kept.
            XmlElement controlNode = (XmlElement)controlRoot;
            controlNode.SetAttribute("Assembly", userDef.assembly);
            controlNode.SetAttribute("ControlType", userDef.ctlType);
            //子结点1,控件名称Name
            XmlNode nameRoot = doc.CreateNode(XmlNodeType.Element, "Name", "");
            XmlElement nameNode = (XmlElement)nameRoot;
            nameNode.SetAttribute("Value", userDef.ctlName);
            controlRoot.AppendChild(nameNode);
            //子结点2,控件宽度Width
            XmlNode widthRoot = doc.CreateNode(XmlNodeType.Element, "Width", "");
            XmlElement widthNode = (XmlElement)widthRoot;
            // Width, Height, Position and Assembly are copied from the object as they are; none of
            // the loaders in this class assign them.
            widthNode.SetAttribute("Value", userDef.ctlWidth);
            controlRoot.AppendChild(widthNode);
            //子结点3,控件高度Height
            XmlNode heightRoot = doc.CreateNode(XmlNodeType.Element, "Height", "");
            XmlElement heightNode = (XmlElement)heightRoot;
            heightNode.SetAttribute("Value", userDef.ctlHeight);
            controlRoot.AppendChild(heightNode);
            //子结点4,控件显示的文本Caption
            XmlNode captionRoot = doc.CreateNode(XmlNodeType.Element, "Caption", "");
            XmlElement captionNode = (XmlElement)captionRoot;
            // A colon is appended to every caption, so a caption X is shown as "X:".
            captionNode.SetAttribute("Value", userDef.ctlCaption + ":");
            controlRoot.AppendChild(captionNode);
            //子结点5,控件的坐标Position
            XmlNode positionRoot = doc.CreateNode(XmlNodeType.Element, "Position", "");
            XmlElement positionNode = (XmlElement)positionRoot;
            positionNode.SetAttribute("Value", userDef.ctlPosition);
            controlRoot.AppendChild(positionNode);
            //子结点6,控件的行Crow
            XmlNode crowRoot = doc.CreateNode(XmlNodeType.Element, "Crow", "");
            XmlElement crowNode = (XmlElement)crowRoot;
            crowNode.SetAttribute("Value", userDef.ctlCrow);
            controlRoot.AppendChild(crowNode);
            //子结点7,控件的清除Isclear
            XmlNode isclearRoot = doc.CreateNode(XmlNodeType.Element, "Isclear", "");
            XmlElement isclearNode = (XmlElement)isclearRoot;
            isclearNode.SetAttribute("Value", userDef.ctlIsclear);
            controlRoot.AppendChild(isclearNode);

            //xml后续需要控制的信息
            if (userDef.DetailctlName == "补录信息")
            {
                XmlNode ConditionRoot = doc.CreateNode(XmlNodeType.Element, "Condition", "");
                XmlElement ConditionNode = (XmlElement)ConditionRoot;
                ConditionNode.SetAttribute("Value", userDef.Condition);
                controlRoot.AppendChild(ConditionNode);
            }
            // Disabled single-value controls get EnableControl false; the multi-select list branch
            // below handles disabling through a ReadOnly attribute instead.
            if (!userDef.ctlEnable && !userDef.multiInput)
            {
                XmlNode enableControlRoot = doc.CreateNode(XmlNodeType.Element, "EnableControl", "");
                XmlElement enableControlNode = (XmlElement)enableControlRoot;
                enableControlNode.SetAttribute("Value", "false");
                controlRoot.AppendChild(enableControlNode);
            }
            //根据不同控件添加对应的子节点
            if (userDef.ctlType == "4")
            {
                //控件录入最大长度TextMaxLen
                XmlNode lengthRoot = doc.CreateNode(XmlNodeType.Element, "TextMaxLen", "");
                XmlElement lengthNode = (XmlElement)lengthRoot;
                lengthNode.SetAttribute("Value", userDef.ctlTextMaxLen);
                controlRoot.AppendChild(lengthNode);
                //控件事件
                XmlNode eventRoot = doc.CreateNode(XmlNodeType.Element, "Event", "");
                XmlNode childNode = doc.CreateNode(XmlNodeType.Element, "Name", "");
                XmlElement childElement = (XmlElement)childNode;
                childElement.SetAttribute("Value", "TextLeave");
                eventRoot.AppendChild(childNode);
                controlRoot.AppendChild(eventRoot);
            }
            else if (userDef.ctlType == "8")
            {
                //控件的InitParams
                if (userDef.DetailctlName == "过滤查询")
                {
                    XmlNode initRoot = doc.CreateNode(XmlNodeType.Element, "InitParams", "");
                    XmlElement initnode = (XmlElement)initRoot;
                    initnode.SetAttribute("AllowNull", "True");
                    initnode.SetAttribute("DefaultValue", userDef.defaultVal);
                    initnode.SetAttribute("MaxValue", "1000000000");
                    initnode.SetAttribute("MinValue", "-1000000000");
                    initnode.SetAttribute("MustInput", "0");
                    controlRoot.AppendChild(initnode);

                }
                else
                {
                    //控件是否必须录入Mustinput
                    XmlNode mustinputRoot = doc.CreateNode(XmlNodeType.Element, "Mustinput", "");
                    // Outside filter queries, numeric controls are marked as required.
                    XmlElement mustinputNode = (XmlElement)mustinputRoot;
                    mustinputNode.SetAttribute("Value", "1");
                    controlRoot.AppendChild(mustinputNode);


                    XmlNode initRoot = doc.CreateNode(XmlNodeType.Element, "InitParams", "");
                    XmlElement initnode = (XmlElement)initRoot;
                    // A TextMaxLen of exactly 10 selects int bounds; any other value, such as 19
                    // or 9, selects double bounds.
                    if (userDef.ctlTextMaxLen == "10")
                    {
                        initnode.SetAttribute("MaxValue", int.MaxValue.ToString());
                        initnode.SetAttribute("MinValue", int.MinValue.ToString());

                    }
                    else
                    {
                        initnode.SetAttribute("MaxValue", double.MaxValue.ToString());
                        initnode.SetAttribute("MinValue", double.MinValue.ToString());
                    }
                    controlRoot.AppendChild(initnode);
                }
                //控件录入最大长度TextMaxLen
                XmlNode lengthRoot = doc.CreateNode(XmlNodeType.Element, "TextMaxLen", "");
                XmlElement lengthNode = (XmlElement)lengthRoot;
                lengthNode.SetAttribute("Value", userDef.ctlTextMaxLen);
                controlRoot.AppendChild(lengthNode);
                //控件的Format
                XmlNode formatRoot = doc.CreateNode(XmlNodeType.Element, "Format", "");
                XmlElement formatNode = (XmlElement)formatRoot;
                formatNode.SetAttribute("Value", userDef.Format);
                controlRoot.AppendChild(formatNode);
            }
            else if (userDef.ctlType == "2" || userDef.ctlType == "13")
            {
                // Editable date controls get SQL that finds the earliest and latest stored values
                // of the column, reading retailvouchDetail for 单据体 items and retailvouch
                // otherwise.
                if (userDef.DetailctlName != "查看")
                {
                    //控件的Format
                    XmlNode formatRoot = doc.CreateNode(XmlNodeType.Element, "DateFormat", "");
                    XmlElement formatNode = (XmlElement)formatRoot;
                    formatNode.SetAttribute("Value", userDef.Format);
                    StringBuilder sb = new StringBuilder();
                    sb.Append("select top 1 ");
                    sb.Append(userDef.ctlName);
                    if (userDef.Class == "单据体")
                    {
                        sb.Append(" from retailvouchDetail");
                    }
                    else
                    {
                        sb.Append(" from retailvouch");
                    }
                    sb.AppendFormat(" where {0} is not null", userDef.ctlName);
                    sb.Append(" order by ");
                    sb.Append(userDef.ctlName);
                    //控件的InitParams
                    XmlNode initRoot = doc.CreateNode(XmlNodeType.Element, "InitParams", "");
                    XmlNode beginDateRoot = doc.CreateNode(XmlNodeType.Element, "BeginDate", "");
                    XmlElement beginDateNode = (XmlElement)beginDateRoot;
                    beginDateNode.SetAttribute("Type", "SQL");
                    beginDateNode.SetAttribute("Value", sb.ToString());
                    XmlNode endDateRoot = doc.CreateNode(XmlNodeType.Element, "EndDate", "");
                    XmlElement endDateNode = (XmlElement)endDateRoot;
                    endDateNode.SetAttribute("Type", "SQL");
                    // Appending DESC changes the builder after BeginDate has already taken its
                    // string, so BeginDate sorts ascending and yields the earliest value, while
                    // EndDate sorts descending and yields the latest.
                    endDateNode.SetAttribute("Value", sb.Append(" DESC").ToString());

                    initRoot.AppendChild(beginDateRoot);
                    initRoot.AppendChild(endDateRoot);

                    // DateFormat is placed before InitParams within the control.
                    controlRoot.AppendChild(formatNode);
                    controlRoot.AppendChild(initRoot);
                }
                else
                {
                    // 查看 controls skip the range SQL and instead get TextLeave and TextValidating
                    // events.
                    XmlNode formatRoot = doc.CreateNode(XmlNodeType.Element, "DateFormat", "");
                    XmlElement formatNode = (XmlElement)formatRoot;
                    formatNode.SetAttribute("Value", userDef.Format);

                    controlRoot.AppendChild(formatNode);
                    //控件事件
                    XmlNode eventRoot = doc.CreateNode(XmlNodeType.Element, "Event", "");
                    XmlNode childNodeLeave = doc.CreateNode(XmlNodeType.Element, "Name", "");
                    XmlElement childElementLeave = (XmlElement)childNodeLeave;
                    childElementLeave.SetAttribute("Value", "TextLeave");
                    XmlNode childNodeValid = doc.CreateNode(XmlNodeType.Element, "Name", "");
                    XmlElement childElementValid = (XmlElement)childNodeValid;
                    childElementValid.SetAttribute("Value", "TextValidating");

                    eventRoot.AppendChild(childNodeLeave);
                    eventRoot.AppendChild(childNodeValid);
                    controlRoot.AppendChild(eventRoot);
                }

            }
            else if (userDef.ctlType == "16" || userDef.ctlType == "9" || userDef.ctlType == "5")
            {
                if (userDef.multiInput)
                {
                    //sql语句
                    StringBuilder sb = new StringBuilder();
                    // Multi-select lists read this item's values from RMUserDefine, with
                    // fintAutoID as key and fchrAlias as sort order. Values are wrapped and
                    // separated by commas and capped at 200 characters.
                    sb.AppendFormat("select fchrValue,fintAutoID from RMUserDefine where fchrUserDefBasePKID ='{0}' order by fchrAlias", userDef.userDef_BasePKID);
                    //初始化参数
                    XmlNode initRoot = doc.CreateNode(XmlNodeType.Element, "InitParams", "");
                    XmlElement initnode = (XmlElement)initRoot;
                    initnode.SetAttribute("DataSourceType", "SQL");
                    initnode.SetAttribute("CommandText", sb.ToString());
                    initnode.SetAttribute("ValueColumnName", "fchrValue");
                    initnode.SetAttribute("KeyColumnName", "fintAutoID");
                    initnode.SetAttribute("LeftMark", @",");
                    initnode.SetAttribute("RightMark", ",");
                    initnode.SetAttribute("Separator", @",");
                    initnode.SetAttribute("MaxValueLength", "200");//自定义项最大长度
                    // ReadOnly is only set when the control is disabled.
                    if (!userDef.ctlEnable)
                    {
                        initnode.SetAttribute("ReadOnly", "true");
                    }
                    controlRoot.AppendChild(initRoot);
                }
                else if ((userDef.DetailctlName == "过滤查询" || userDef.DetailctlName == "补录信息") && userDef.ctlType == "5")
                {
                    // Single-value lookups for filters and 补录信息 use the template name built by the
                    // loader; PageNumber is fixed at 15 here regardless of the object's pageNumber
                    // field.
                    XmlNode initRoot = doc.CreateNode(XmlNodeType.Element, "InitParams", "");
                    ((XmlElement)initRoot).SetAttribute("Value", userDef.ctlInitParamsValue);
                    //template
                    XmlNode templateRoot = doc.CreateNode(XmlNodeType.Element, "Template", "");
                    ((XmlElement)templateRoot).SetAttribute("Value", userDef.template);
                    //pagenumber
                    XmlNode pageNumberRoot = doc.CreateNode(XmlNodeType.Element, "PageNumber", "");
                    ((XmlElement)pageNumberRoot).SetAttribute("Value", "15");
                    //usetext
                    XmlNode usetestRoot = doc.CreateNode(XmlNodeType.Element, "UseTextValue", "");
                    ((XmlElement)usetestRoot).SetAttribute("Value", "True");
                    //多选
                    XmlNode multiSelectRoot = doc.CreateNode(XmlNodeType.Element, "MultiSelect", "");
                    // 补录信息 lookups select a single value and also receive a Condition element
                    // directly under the control, while filter lookups allow several values.
                    if (userDef.DetailctlName == "补录信息")
                    {
                        ((XmlElement)multiSelectRoot).SetAttribute("Value", "false");

                        XmlNode condtoinRoot = doc.CreateNode(XmlNodeType.Element, "Condition", "");
                        ((XmlElement)condtoinRoot).SetAttribute("Value", userDef.Condition);
                        controlRoot.AppendChild(condtoinRoot);
                    }
                    else
                    {
                        ((XmlElement)multiSelectRoot).SetAttribute("Value", "true");
                    }

                    // InitParams children are ordered Template, PageNumber, MultiSelect,
                    // UseTextValue.
                    initRoot.AppendChild(templateRoot);
                    initRoot.AppendChild(pageNumberRoot);
                    initRoot.AppendChild(multiSelectRoot);
                    initRoot.AppendChild(usetestRoot);
                    controlRoot.AppendChild(initRoot);
                }
                else
                {
                    //普通下拉控件
                    StringBuilder sb = new StringBuilder();
                    //控件的InitParams
                    XmlNode initRoot = doc.CreateNode(XmlNodeType.Element, "InitParams", "");
                    ((XmlElement)initRoot).SetAttribute("Type", "SQL");
                    // All other cases become a combo box whose rows expose fchrValue as Display
                    // and fintAutoID as Value, filtered by this item's key.
                    sb.AppendFormat("select fchrValue as Display,fintAutoID as [Value] from RMUserDefine where fchrUserDefBasePKID ='{0}' order by fchrAlias", userDef.userDef_BasePKID);
                    ((XmlElement)initRoot).SetAttribute("Value", sb.ToString());
                    ((XmlElement)initRoot).SetAttribute("DefaultProperty", "ControlValue");

                    controlRoot.AppendChild(initRoot);
                    //控件事件
                    XmlNode eventRoot = doc.CreateNode(XmlNodeType.Element, "Event", "");
                    XmlNode childNode = doc.CreateNode(XmlNodeType.Element, "Name", "");
                    XmlElement childElement = (XmlElement)childNode;
                    childElement.SetAttribute("Value", "TextLeave");
                    XmlNode childNodeselect = doc.CreateNode(XmlNodeType.Element, "Name", "");
                    XmlElement childElementselect = (XmlElement)childNodeselect;
                    childElementselect.SetAttribute("Value", "comboBoxSelectedIndexChanged");
                    // The combo box reacts both when the text is left and when the selected index
                    // changes.
                    eventRoot.AppendChild(childNode);
                    eventRoot.AppendChild(childElementselect);
                    controlRoot.AppendChild(eventRoot);
                }
            }
            // Regardless of control type, date data adds TextDataType and a further Format element
            // after the type-specific children.
            if (userDef.TextDataType == "date")
            {
                XmlNode textDataTypeRoot = doc.CreateNode(XmlNodeType.Element, "TextDataType", "");
                XmlElement textDataTypeNode = (XmlElement)textDataTypeRoot;
                textDataTypeNode.SetAttribute("Value", userDef.TextDataType);
                controlRoot.AppendChild(textDataTypeNode);
                //控件的Format
                XmlNode formatRoot = doc.CreateNode(XmlNodeType.Element, "Format", "");
                XmlElement formatNode = (XmlElement)formatRoot;
                formatNode.SetAttribute("Value", userDef.Format);
                controlRoot.AppendChild(formatNode);
            }
            // Added only when set, which in this class happens only for 文本 rows of class 单据体 in
            // LoadXml.
            if (!String.IsNullOrEmpty(userDef.InincludedSQL))
            {
                XmlNode includedSQLRoot = doc.CreateNode(XmlNodeType.Element, "InincludedSQL", "");
                XmlElement includedSQLNode = (XmlElement)includedSQLRoot;
                includedSQLNode.SetAttribute("Value", userDef.InincludedSQL);
                controlRoot.AppendChild(includedSQLNode);
            }

            // The node is created by doc but not attached; the caller inserts it.
            return controlRoot;
        }
        /// <summary>
        /// 自定义项小数位转化为控件显示格式
        /// </summary>
        /// <param name="decimalDigits"></param>
        /// <returns></returns>
        private string DecimalToFormat(string decimalDigits)
        {
            // Missing digits fall back to the integer format #0.
            if (decimalDigits == null || decimalDigits == "")
                return "#0";
            string tformat = "#0.";
            // Non-numeric input makes Convert.ToInt32 throw a FormatException. Zero or negative
            // digits never enter the loop, so 0 gives #0. and 3 gives #0.000.
            int decimals = Convert.ToInt32(decimalDigits);
            for (int i = 0; i < decimals; i++)
            {
                tformat += "0";
            }
            return tformat;
        }

        /// <summary>
        /// 加载单据界面编辑时自定义项查询控件的参数
        /// </summary>
        /// <param name="dom">xml</param>
        /// <returns></returns>
        public XmlDocument LoadMainXml_Edit(XmlDocument dom)
        {
            DataSet ds = new DataSet();
            // Unlike LoadMainXml, every header item gets a control; unused ones are marked through
            // Condition instead of being skipped.
            ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, "select * from RMUserDefBase where fchrClass='单据头' order by fchruid");
            // An empty header result does not return here; the detail section below still runs on
            // its own query.
            if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count != 0)
            {
                RMUserDefBase userDef = new RMUserDefBase();
                userDef = new RMUserDefBase();
                #region 自定义项添加
                //单据头
                XmlNode mainControl = dom.SelectSingleNode("//Data/MainControl");
                XmlNode lastControl = mainControl.LastChild;
                // Same Crow lookup as the other loaders, taken from the last MainControl child.
                int row = Convert.ToInt32(lastControl.ChildNodes[5].Attributes["Value"].Value);//控件行数，判断是否在同一行必须

                int Ndisplay = row;
                XmlNode LastControlNode = lastControl;
                userDef.ctlEnable = true;

                foreach (DataRow dr in ds.Tables[0].Rows)
                {
                    Ndisplay += 1;
                    // 补录信息 makes controlXml emit a Condition element and, for lookups,
                    // single-select.
                    userDef.DetailctlName = "补录信息";
                    userDef.Format = string.Empty;
                    userDef.Condition = "";
                    if (!(bool)dr["fbitUsed"])
                    {
                        // Condition False is written into the control of an item that is not in
                        // use.
                        userDef.Condition = "False";
                    }
                    userDef.TextDataType = "text";
                    userDef.ctlEnable = false; //是否补录不在此处进行控制；
                    userDef.dataSource = Convert.ToInt32(dr["fintDataSource"]);
                    if (dr["fchrType"].ToString() == "文本")
                    {
                        if (userDef.dataSource == 1)
                        {
                            //单值下拉控件
                            userDef.ctlType = "5";
                            // ctlInitParamsValue ends up as the InitParams Value attribute of the
                            // lookup.
                            userDef.ctlInitParamsValue = " 查询模板";
                            userDef.template = "ref_" + dr["fchrDicDbName"].ToString().Replace("fchr", "")
                                    .Replace("flot", "").Replace("fdtm", "").Replace("fint", "").ToUpper();
                            userDef.pageNumber = "15";
                        }
                        else
                        {
                            //文本控件
                            userDef.ctlType = "4";
                            userDef.ctlTextMaxLen = dr["fintLength"].ToString();
                        }
                    }
                    else if (dr["fchrType"].ToString() == "日期")
                    {
                        //日期
                        userDef.ctlType = "4";//日期控件
                        userDef.TextDataType = "date";
                        userDef.Format = "D";
                        userDef.ctlTextMaxLen = "10";
                    }
                    else if (dr["fchrType"].ToString() == "数字")
                    {
                        //数字
                        userDef.ctlType = "8";//数字
                        if (!dr["ftinDecimalDigits"].ToString().Equals(""))
                        {
                            int i = Convert.ToInt32(dr["ftinDecimalDigits"]);
                        }
                        userDef.Format = DecimalToFormat(dr["ftinDecimalDigits"].ToString());
                        userDef.ctlTextMaxLen = "19";
                    }
                    else if (dr["fchrType"].ToString() == "整型")
                    { //整型
                        userDef.ctlType = "8";//数字
                        userDef.Format = "#0";
                        // Integers here use TextMaxLen 10, so controlXml gives them int.MinValue
                        // to int.MaxValue bounds, unlike the 9 used in LoadMainXml.
                        userDef.ctlTextMaxLen = "10";
                    }
                    userDef.userDef_BasePKID = dr["fchrUserDefBasePKID"].ToString();
                    userDef.multiInput = Convert.ToBoolean(dr["fbitMultiInput"]);//是否多选
                    userDef.ctlIsclear = "1";
                    userDef.ctlName = dr["fchrDicDbName"].ToString();//控件名称
                    userDef.ctlCaption = dr["fchrItem"].ToString();//控件说明
                    userDef.ctlCrow = Ndisplay.ToString();//控件行
                    // Set back to true just before building, so controlXml adds neither
                    // EnableControl nor ReadOnly for these controls.
                    userDef.ctlEnable = true;
                    XmlNode newNode = controlXml(dom, userDef);
                    mainControl.InsertAfter(newNode, LastControlNode);
                    LastControlNode = newNode;
                }
                #endregion
            }
            #region 单据体
            DataSet dsDetail = new DataSet();
            // Detail items here become editable controls under DetailControl, not grid columns as
            // in LoadMainXml.
            dsDetail = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, "select * from RMUserDefBase where fchrClass='单据体' order by fchruid");

            if (dsDetail != null && dsDetail.Tables.Count > 0 && dsDetail.Tables[0].Rows.Count != 0)
            {
                RMUserDefBase userDef = new RMUserDefBase();

                #region 自定义项添加
                //单据体
                XmlNode detailControl = dom.SelectSingleNode("//Data/DetailControl");
                XmlNode lastControlDetail = detailControl.LastChild;
                // Row numbering for detail controls continues from the Crow of the last existing
                // DetailControl child.
                int rowDetail = Convert.ToInt32(lastControlDetail.ChildNodes[5].Attributes["Value"].Value);//控件行数，判断是否在同一行必须

                int i = rowDetail;
                XmlNode LastControlNodeDetail = lastControlDetail;
                userDef.ctlEnable = true;

                foreach (DataRow dr in dsDetail.Tables[0].Rows)
                {
                    i += 1;
                    // Same type mapping as the header loop above, applied to 单据体 items.
                    userDef.DetailctlName = "补录信息";
                    userDef.Format = string.Empty;
                    userDef.Condition = "";
                    if (!(bool)dr["fbitUsed"])
                    {
                        userDef.Condition = "False";
                    }
                    userDef.TextDataType = "text";
                    userDef.ctlEnable = false; //是否补录不在此处进行控制；
                    userDef.dataSource = Convert.ToInt32(dr["fintDataSource"]);
                    if (dr["fchrType"].ToString() == "文本")
                    {
                        if (userDef.dataSource == 1)
                        {
                            //单值下拉控件
                            userDef.ctlType = "5";
                            userDef.ctlInitParamsValue = " 查询模板";
                            userDef.template = "ref_" + dr["fchrDicDbName"].ToString().Replace("fchr", "")
                                    .Replace("flot", "").Replace("fdtm", "").Replace("fint", "").ToUpper();
                            userDef.pageNumber = "15";
                        }
                        else
                        {
                            //文本控件
                            userDef.ctlType = "4";
                            userDef.ctlTextMaxLen = dr["fintLength"].ToString();
                        }
                    }
                    else if (dr["fchrType"].ToString() == "日期")
                    {
                        //日期
                        userDef.ctlType = "4";//日期控件
                        userDef.TextDataType = "date";
                        userDef.Format = "D";
                        userDef.ctlTextMaxLen = "10";
                    }
                    else if (dr["fchrType"].ToString() == "数字")
                    {
                        //数字
                        userDef.ctlType = "8";//数字
                        if (!dr["ftinDecimalDigits"].ToString().Equals(""))
                        {
                            int id = Convert.ToInt32(dr["ftinDecimalDigits"]);
                        }
                        userDef.Format = DecimalToFormat(dr["ftinDecimalDigits"].ToString());
                        userDef.ctlTextMaxLen = "19";
                    }
                    else if (dr["fchrType"].ToString() == "整型")
                    { //整型
                        userDef.ctlType = "8";//数字
                        userDef.Format = "#0";
                        userDef.ctlTextMaxLen = "10";
                    }
                    userDef.userDef_BasePKID = dr["fchrUserDefBasePKID"].ToString();
                    userDef.multiInput = Convert.ToBoolean(dr["fbitMultiInput"]);//是否多选
                    userDef.ctlIsclear = "1";
                    userDef.ctlName = dr["fchrDicDbName"].ToString();//控件名称
                    userDef.ctlCaption = dr["fchrItem"].ToString();//控件说明
                    userDef.ctlCrow = i.ToString();//控件行
                    userDef.ctlEnable = true;
                    XmlNode newNodeDetail = controlXml(dom, userDef);
                    detailControl.InsertAfter(newNodeDetail, LastControlNodeDetail);
                    LastControlNodeDetail = newNodeDetail;
                }
                #endregion
            }
            #endregion
            // Both sections modify dom in place; the same instance is returned.
            return dom;
        }
    }
}
