/*
 * Builds and adjusts XML form templates with user-defined field settings read from the
 * RMUserDefBase table, and fills item-related controls on a live form. Each template method takes
 * or loads an XmlDocument and appends Control elements under //Data/MainControl or
 * //Data/DetailControl. It then returns the same document to the caller. The methods that read the
 * DefineName attribute of //Data/ConfigDocument pass it to the UserDefBase overloads for the
 * remaining user-defined configuration. FullItemCDefData works the other way: it reads the item id
 * from the form's "存货id" control, loads that item's row, and copies each non-empty column into the
 * form control with the matching name. Every SQL literal built from data goes through
 * EscapeSqlLiteral.
 */
using System;
using System.Data;
using System.Xml;

using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using System.Windows.Forms;
namespace UFIDA.Retail.InputData
{
    public partial class InputBarCodeData
    {
        #region 物流 要货单模板设置
        /// <summary>
        /// 要货申请单模板
        /// </summary>
        /// <param name="objDoc"></param>
        public XmlDocument DocumentTemplateReqiureCDef(XmlDocument objDoc)
        {
            // Head-level definitions come back ordered by fchruid, and that order fixes each
            // control's row. This table is also reused below to decide which fchrRequireVouchCDef
            // fields still need a placeholder control.
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString
                , string.Format("select * from RMUserDefBase where fbitUsed='1' AND  fchrClass='要货单头' and fbitInputList=1  order by fchruid  "));

            // If the template has no MainControl node, no head controls are added here.
            XmlNode mainControls = objDoc.SelectSingleNode("//Data/MainControl");
            if (mainControls != null)
            {
                // These element and string variables are reused for every row; each case assigns
                // them fresh before they are appended.
                XmlElement control = null;
                XmlElement value = null;
                XmlElement format = null;
                XmlElement defaultvalue = null;

                string decimaldigits = null;
                string formatvalue = null;

                // Each row becomes one Control element, built and appended to MainControl before
                // the next row starts.
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    string fchrDicDbName = Tools.GetStringColumnValue(dt.Rows[i]["fchrDicDbName"]);
                    control = objDoc.CreateElement("Control");
                    control.SetAttribute("Assembly", "1");
                    // The fchrtype value selects the ControlType and any Format, DefaultValue or
                    // InitParams child. A type outside the four cases gets no ControlType
                    // attribute, only the common children added after the switch.
                    switch (Tools.GetStringColumnValue(dt.Rows[i]["fchrtype"]))
                    {
                        case "日期":
                            control.SetAttribute("ControlType", "2");
                            format = objDoc.CreateElement("Format");
                            format.SetAttribute("Value", "yyyy-MM-dd");
                            control.AppendChild(format);
                            break;
                        case "文本":
                            // A text field with fintDataSource 0 is a plain text control (type 4).
                            // With 1 it is a query-template control (type 5). Any other value
                            // leaves the text control without a ControlType.
                            if (Tools.GetStringColumnValue(dt.Rows[i]["fintDataSource"]) == "0")
                            {
                                control.SetAttribute("ControlType", "4");
                            }

                            if (Tools.GetStringColumnValue(dt.Rows[i]["fintDataSource"]) == "1")//查询模板
                            {
                                control.SetAttribute("ControlType", "5");
                                format = objDoc.CreateElement("InitParams", "Value=\"查询模板\"");
                                // The CustomSQL child restricts the lookup to RMUserdefine values
                                // whose base definition has this field's fchrDicDbName. The name
                                // is escaped because it is placed inside a quoted SQL literal.
                                format.InnerXml = string.Format(
                                            "  \t<Template Value=\"Ref_CDefDetail\" />" +
                                            "\t<PageNumber Value=\"15\" /> " +
                                            "\t<IsGetNameByID Value=\"True\" />" +
                                            "\t<CustomSQL Value=\"select fchrUserDefinePKID,fchrAlias,fchrValue from RMUserdefine inner join RMUserdefBase on RMUserdefine.fchrUserDefBasePKID=RMUserdefBase.fchrUserDefBasePKID where fchrDicDbName='{0}'\" />  "
                                            , EscapeSqlLiteral(Tools.GetStringColumnValue(dt.Rows[i]["fchrDicDbName"])));
                                control.AppendChild(format);
                            }
                            break;
                        // Integers use ControlType 8 with a default of 0 and a format of "0", so
                        // no decimal places are shown.
                        case "整型":
                            control.SetAttribute("ControlType", "8");
                            defaultvalue = objDoc.CreateElement("DefaultValue");
                            defaultvalue.SetAttribute("Value", "0");
                            control.AppendChild(defaultvalue);
                            format = objDoc.CreateElement("Format");
                            formatvalue = "0";
                            format.SetAttribute("Value", formatvalue);
                            control.AppendChild(format);
                            break;
                        case "数字":
                            control.SetAttribute("ControlType", "8");
                            defaultvalue = objDoc.CreateElement("DefaultValue");
                            defaultvalue.SetAttribute("Value", "0");
                            control.AppendChild(defaultvalue);
                            format = objDoc.CreateElement("Format");
                            // The digit count comes from ftindecimaldigits; an empty value is
                            // treated as 0.
                            decimaldigits = Tools.GetStringColumnValue(dt.Rows[i]["ftindecimaldigits"]).ToString();
                            if (decimaldigits == "")
                            {
                                decimaldigits = "0";
                            }
                            // The format gets one '0' per decimal digit. For example, 2 gives
                            // "#0.00", 4 gives "#0.0000" and 0 gives "#0.". A non-numeric digit
                            // value makes Convert.ToInt32 throw out of this method.
                            formatvalue = string.Format("#0.{0}", new string('0', Convert.ToInt32(decimaldigits)));
                            format.SetAttribute("Value", formatvalue);
                            control.AppendChild(format);
                            break;
                        default:
                            break;
                    }

                    // Name ties the control to the field's fchrDicDbName. The children below are
                    // added for every row, whatever its type.
                    value = objDoc.CreateElement("Name");
                    value.SetAttribute("Value", fchrDicDbName);
                    control.AppendChild(value);
                    value = objDoc.CreateElement("Width");
                    value.SetAttribute("Value", "1");
                    control.AppendChild(value);
                    value = objDoc.CreateElement("Height");
                    value.SetAttribute("Value", "1");
                    control.AppendChild(value);
                    value = objDoc.CreateElement("Caption");
                    // The caption is the fchritem text with a colon appended.
                    value.SetAttribute("Value", Tools.GetStringColumnValue(dt.Rows[i]["fchritem"]) + ":");

                    control.AppendChild(value);
                    value = objDoc.CreateElement("Position");
                    value.SetAttribute("Value", "1");
                    control.AppendChild(value);
                    value = objDoc.CreateElement("Crow");
                    // Rows are placed from row 3 down in query order: the first definition gets
                    // Crow 3, the second 4, and so on.
                    value.SetAttribute("Value", Convert.ToString(3 + i));
                    control.AppendChild(value);
                    value = objDoc.CreateElement("TextMaxLen");
                    value.SetAttribute("Value", Tools.GetStringColumnValue(dt.Rows[i]["fintLength"]));
                    control.AppendChild(value);
                    value = objDoc.CreateElement("Mustinput");
                    // Mustinput carries fbitInput as an integer string.
                    value.SetAttribute("Value", Tools.GetIntColumnValue(dt.Rows[i]["fbitInput"]).ToString());
                    control.AppendChild(value);
                    //要货申请单风格R，录入页面备注不可编辑，否则，不可由备注新增用户定义项
                    if (objDoc.BaseURI.Contains("单据_要货申请单_R"))
                    {
                        value = objDoc.CreateElement("EnableControl");
                        value.SetAttribute("Value", "false");
                        control.AppendChild(value);
                    }
                    mainControls.AppendChild(control);
                }
            }

            //黑名单  补充要货单头模板
            if (objDoc.BaseURI.Contains("单据_要货申请单_E") || objDoc.BaseURI.Contains("单据_要货申请单_V") || objDoc.BaseURI.Contains("单据_要货申请单_R"))
            {
                XmlElement control = null;
                XmlElement value = null;
                // Covers fchrRequireVouchCDef1 through fchrRequireVouchCDef16. Any of them not
                // already emitted from the query above gets its own text control.
                for (int i = 1; i < 17; i++)
                {
                    string dicDbName = "fchrRequireVouchCDef" + i.ToString();
                    bool flag = false;//false代表需要补充
                    // Linear search over the head definitions; flag becomes true when the field
                    // already has a control.
                    foreach (DataRow data in dt.Rows)
                    {

                        if (dicDbName == Tools.GetStringColumnValue(data["fchrDicDbName"]))
                        {
                            flag = true;
                            break;
                        }

                    }
                    if (!flag)
                    {
                        // The added control has only Name, Width, Height and a Condition of type
                        // SQL with value " select 1". It has no Caption, Crow or length, unlike
                        // the controls built from definitions.
                        control = objDoc.CreateElement("Control");
                        control.SetAttribute("Assembly", "1");
                        control.SetAttribute("ControlType", "4");

                        value = objDoc.CreateElement("Name");
                        value.SetAttribute("Value", dicDbName);
                        control.AppendChild(value);
                        value = objDoc.CreateElement("Width");
                        value.SetAttribute("Value", "1");
                        control.AppendChild(value);
                        value = objDoc.CreateElement("Height");
                        value.SetAttribute("Value", "1");
                        control.AppendChild(value);
                        value = objDoc.CreateElement("Condition");
                        value.SetAttribute("Type", "SQL");
                        value.SetAttribute("Value", " select 1");
                        control.AppendChild(value);

                        //要货申请单风格R，录入页面备注不可编辑，否则，不可由备注新增用户定义项
                        if (objDoc.BaseURI.Contains("单据_要货申请单_R"))
                        {
                            value = objDoc.CreateElement("EnableControl");
                            value.SetAttribute("Value", "false");
                            control.AppendChild(value);
                        }

                        mainControls.AppendChild(control);
                    }
                }

            }

            // Body-level definitions go to DetailControl using the same per-type rules as the head
            // section. The R-style EnableControl step and the placeholder fields apply only to the
            // head.
            DataTable dttwo = SqlAccess.ExecuteDataTable(SysPara.ConnectionString
            , string.Format("select * from RMUserDefBase where fbitUsed='1' AND  fchrClass='要货单体' and fbitInputList=1   order by fchruid   "));

            // If the template has no DetailControl node, body definitions are skipped.
            XmlNode detailControls = objDoc.SelectSingleNode("//Data/DetailControl");
            if (detailControls != null)
            {
                XmlElement control = null;
                XmlElement value = null;
                XmlElement format = null;
                XmlElement defaultvalue = null;

                string decimaldigits = null;
                string formatvalue = null;

                // The Crow numbering restarts at 3 here, independent of the head rows.
                for (int i = 0; i < dttwo.Rows.Count; i++)
                {
                    string fchrDicDbName = Tools.GetStringColumnValue(dttwo.Rows[i]["fchrDicDbName"]);
                    control = objDoc.CreateElement("Control");
                    control.SetAttribute("Assembly", "1");
                    switch (Tools.GetStringColumnValue(dttwo.Rows[i]["fchrtype"]))
                    {
                        case "日期":
                            control.SetAttribute("ControlType", "2");
                            format = objDoc.CreateElement("Format");
                            format.SetAttribute("Value", "yyyy-MM-dd");
                            control.AppendChild(format);
                            break;
                        case "文本":
                            // Same text rule as the head: data source 0 gives type 4, 1 gives type
                            // 5 with query-template InitParams, and any other value gets no
                            // ControlType.
                            if (Tools.GetStringColumnValue(dttwo.Rows[i]["fintDataSource"]) == "0")
                            {
                                control.SetAttribute("ControlType", "4");
                            }

                            if (Tools.GetStringColumnValue(dttwo.Rows[i]["fintDataSource"]) == "1")//查询模板
                            {
                                control.SetAttribute("ControlType", "5");
                                format = objDoc.CreateElement("InitParams", "Value=\"查询模板\"");
                                format.InnerXml = string.Format(
                                            "  \t<Template Value=\"Ref_CDefDetail\" />" +
                                            "\t<PageNumber Value=\"15\" /> " +
                                            "\t<IsGetNameByID Value=\"True\" />" +
                                            "\t<CustomSQL Value=\"select fchrUserDefinePKID,fchrAlias,fchrValue from RMUserdefine inner join RMUserdefBase on RMUserdefine.fchrUserDefBasePKID=RMUserdefBase.fchrUserDefBasePKID where fchrDicDbName='{0}'\" />  "
                                            , EscapeSqlLiteral(Tools.GetStringColumnValue(dttwo.Rows[i]["fchrDicDbName"])));
                                control.AppendChild(format);
                            }
                            break;
                        case "整型":
                            control.SetAttribute("ControlType", "8");
                            defaultvalue = objDoc.CreateElement("DefaultValue");
                            defaultvalue.SetAttribute("Value", "0");
                            control.AppendChild(defaultvalue);
                            format = objDoc.CreateElement("Format");
                            formatvalue = "0";
                            format.SetAttribute("Value", formatvalue);
                            control.AppendChild(format);
                            break;
                        case "数字":
                            control.SetAttribute("ControlType", "8");
                            defaultvalue = objDoc.CreateElement("DefaultValue");
                            defaultvalue.SetAttribute("Value", "0");
                            control.AppendChild(defaultvalue);
                            format = objDoc.CreateElement("Format");
                            decimaldigits = Tools.GetStringColumnValue(dttwo.Rows[i]["ftindecimaldigits"]).ToString();
                            if (decimaldigits == "")
                            {
                                decimaldigits = "0";
                            }
                            // Same digit rule as the head: for example, 3 digits gives "#0.000".
                            formatvalue = string.Format("#0.{0}", new string('0', Convert.ToInt32(decimaldigits)));
                            format.SetAttribute("Value", formatvalue);
                            control.AppendChild(format);
                            break;
                        default:
                            break;
                    }

                    value = objDoc.CreateElement("Name");
                    value.SetAttribute("Value", fchrDicDbName);
                    control.AppendChild(value);
                    value = objDoc.CreateElement("Width");
                    value.SetAttribute("Value", "1");
                    control.AppendChild(value);
                    value = objDoc.CreateElement("Height");
                    value.SetAttribute("Value", "1");
                    control.AppendChild(value);
                    value = objDoc.CreateElement("Caption");
                    value.SetAttribute("Value", Tools.GetStringColumnValue(dttwo.Rows[i]["fchritem"]) + ":");

                    control.AppendChild(value);
                    value = objDoc.CreateElement("Position");
                    value.SetAttribute("Value", "1");
                    control.AppendChild(value);
                    value = objDoc.CreateElement("Crow");
                    value.SetAttribute("Value", Convert.ToString(3 + i));
                    control.AppendChild(value);
                    value = objDoc.CreateElement("TextMaxLen");
                    value.SetAttribute("Value", Tools.GetStringColumnValue(dttwo.Rows[i]["fintLength"]));
                    control.AppendChild(value);
                    value = objDoc.CreateElement("Mustinput");
                    value.SetAttribute("Value", Tools.GetIntColumnValue(dttwo.Rows[i]["fbitInput"]).ToString());
                    control.AppendChild(value);
                    // Body controls get Mustinput but never EnableControl.
                    detailControls.AppendChild(control);
                }
            }

            // The same document instance that was passed in is returned, now changed in place.
            return objDoc;
        }
        #endregion

        //物流 费用分配模板
        #region 费用分配风格设置

        private DataRow GetItemCDefData(string strItemID)
        {
            // Stays null when the item is not found or the query fails, and callers treat null as
            // "nothing to fill".
            DataRow drItem = null;
            try
            {
                System.Text.StringBuilder strSQL = new System.Text.StringBuilder();
                // Selects the ten fbitFree flags, the sixteen fchrItemCDef values and
                // fintSaleType. FullItemCDefData copies each of these column names into a form
                // control with the same name.
                strSQL.Append(" select fbitFree1,fbitFree2,fbitFree3,fbitFree4,fbitFree5,fbitFree6,fbitFree7,fbitFree8,fbitFree9,fbitFree10,");
                strSQL.Append("fchrItemCDef1,fchrItemCDef2,fchrItemCDef3,fchrItemCDef4,fchrItemCDef5,");
                strSQL.Append(" fchrItemCDef6,fchrItemCDef7,fchrItemCDef8,fchrItemCDef9,fchrItemCDef10,");
                strSQL.Append(" fchrItemCDef11,fchrItemCDef12,fchrItemCDef13,fchrItemCDef14,fchrItemCDef15,");
                // The item id is escaped because it is placed inside a quoted literal.
                strSQL.AppendFormat(" fchrItemCDef16,fintSaleType from item where fchrItemID='{0}'", EscapeSqlLiteral(strItemID));
                DataSet dsItem = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSQL.ToString());
                DataTable dtItem = dsItem.Tables[0];
                // Only the first matching row is used.
                if (dtItem.Rows.Count > 0)
                {
                    drItem = dtItem.Rows[0];
                }
            }
            catch
            {
                // Any exception from building or running the query is swallowed and reported as no
                // row.
                drItem = null;
            }
            return drItem;

        }

        private static string EscapeSqlLiteral(string text)
        {
            // Doubles each single quote so the text stays inside a quoted SQL literal. For
            // example, a'b becomes a''b. Null is returned unchanged.
            return text == null ? text : text.Replace("'", "''");
        }

        /// <summary>
        /// Event handler for form templates; the sender must be a control hosted on a form.
        /// </summary>
        public void FullItemCDefData(object sender,ExternalMethodCallArgs args)
        {
            Control control = sender as Control;
            // The form is located from the sender so controls can be looked up by name on the same
            // form.
            Form form = control.FindForm();

            IValueControl idValue = null;
            // The item id control is found by the fixed name "存货id". If it is missing, nothing is
            // filled.
            control = HandleEventHelper.FindControl("存货id", form);
            if (control == null)
            {
                return;
            }
            idValue = control as IValueControl;
            // An empty id means no item is chosen yet, so the form is left as it is.
            if (idValue.ControlValue.Equals(""))
            {
                return;
            }
            DataRow drNewItem = this.GetItemCDefData(idValue.ControlValue);
            if (drNewItem == null)
            {
                return;
            }


            // Walks every selected column of the item row in order.
            for (int j = 0; j < drNewItem.Table.Columns.Count; j++)
            {
                // DBNull converts to an empty string, so null and empty columns never overwrite a
                // control's value.
                if (!drNewItem[j].ToString().Equals(""))
                {
                    string fieldName = drNewItem.Table.Columns[j].ColumnName;

                    // A column only reaches the form if a control with exactly that column name
                    // exists and implements IValueControl; the rest are skipped.
                    control = HandleEventHelper.FindControl(fieldName, form);
                    if (control != null)
                    {
                        idValue = control as IValueControl;
                        if (idValue != null)
                        {
                            idValue.ControlValue = drNewItem[j].ToString();
                        }

                    }

                }
            }
        }

        #endregion

        #region 模板用户定义项

        /// <summary>
        /// Applies user-defined field configuration to an already loaded template. If the
        /// ConfigDocument node or its DefineName attribute is missing, the exception is caught and
        /// the document is returned unchanged.
        /// </summary>
        public XmlDocument DocumentTemplate(XmlDocument dom)
        {
            //用户定义项模板配置
            XmlNode uNameNode = dom.SelectSingleNode("//Data/ConfigDocument");
            string fchrClass = "";
            try
            {
                fchrClass = uNameNode.Attributes["DefineName"].Value;
            }
            catch
            {
                fchrClass = "";
            }
            if (fchrClass == "")
            {
                return dom;
            }
            // Uses the two-argument overload, which passes false as the third argument.
            dom = this.UserDefBase(dom, fchrClass);

            return dom;
        }

        /// <summary>
        /// Adds 商品 user-defined fields marked fbitInputWhere = 1 to DetailControl, then applies the
        /// DefineName configuration with the third argument set to true.
        /// </summary>
        public XmlDocument DocumentTemplateStore(XmlDocument objDoc)
        {
            #region 商品资料

            DataSet ds = new DataSet();
            // The DataSet created on the line above is replaced by the query result; the first
            // table holds the definitions ordered by fchruid.
            ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString
                , CommandType.Text, string.Format("select * from RMUserDefBase where fbitUsed='1' AND  fchrClass='商品' AND fbitInputWhere = 1 order by fchruid"));
            DataTable dt = ds.Tables[0];
            // Without a DetailControl node no item controls are added, but the DefineName step
            // further down still runs.
            XmlNode detailControls = objDoc.SelectSingleNode("//Data/DetailControl");
            if (detailControls != null)
            {
                XmlElement control = null;
                XmlElement value = null;
                XmlElement format = null;
                XmlElement valueList = null;
                XmlElement valueRange = null;
                XmlElement defaultvalue = null;
                string decimaldigits = null;
                string formatvalue = null;
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    string fchrDicDbName = Tools.GetStringColumnValue(dt.Rows[i]["fchrDicDbName"]);
                    control = objDoc.CreateElement("Control");
                    control.SetAttribute("Assembly", "1");

                    switch (Tools.GetStringColumnValue(dt.Rows[i]["fchrtype"]))
                    {
                        case "日期":
                            control.SetAttribute("ControlType", "18");  //18表示日历控件
                            format = objDoc.CreateElement("Format");
                            format.SetAttribute("Value", "yyyy-MM-dd");
                            control.AppendChild(format);
                            break;
                        case "文本":
                            control.SetAttribute("ControlType", "4"); //4表示文本编辑框
                            break;
                        case "整型":
                        case "数字":
                            // Integer and number fields share ControlType 17. Its InitParams holds
                            // a BeginControl and an EndControl, each with a ControlType, a decimal
                            // ValueList range and a DefaultValue.
                            control.SetAttribute("ControlType", "17");  //17表示数字选择框  
                            format = objDoc.CreateElement("InitParams");
                            control.AppendChild(format);

                            valueList = objDoc.CreateElement("BeginControl");
                            format.AppendChild(valueList);
                            // Only BeginControl's type follows fchrtype: decimal for 数字 and int
                            // for 整型.
                            if (Tools.GetStringColumnValue(dt.Rows[i]["fchrtype"]) == "数字")
                            {
                                defaultvalue = objDoc.CreateElement("ControlType");
                                defaultvalue.SetAttribute("Type", "decimal");
                                valueList.AppendChild(defaultvalue);
                            }
                            if (Tools.GetStringColumnValue(dt.Rows[i]["fchrtype"]) == "整型")
                            {
                                defaultvalue = objDoc.CreateElement("ControlType");
                                defaultvalue.SetAttribute("Type", "int");
                                valueList.AppendChild(defaultvalue);
                            }
                            valueRange = objDoc.CreateElement("ValueList");
                            valueRange.SetAttribute("Type", "decimal");
                            // Both ends accept -999999999 to 999999999, and each end has a
                            // DefaultValue of type "else" with DValue 1.
                            valueRange.SetAttribute("StartValue", "-999999999");
                            valueRange.SetAttribute("EndValue", "999999999");
                            valueList.AppendChild(valueRange);
                            defaultvalue = objDoc.CreateElement("DefaultValue");
                            defaultvalue.SetAttribute("Type", "else");
                            defaultvalue.SetAttribute("DValue", "1");
                            valueList.AppendChild(defaultvalue);

                            valueList = objDoc.CreateElement("EndControl");
                            format.AppendChild(valueList);
                            // EndControl is always typed decimal, even for integer fields.
                            defaultvalue = objDoc.CreateElement("ControlType");
                            defaultvalue.SetAttribute("Type", "decimal");
                            valueList.AppendChild(defaultvalue);
                            valueRange = objDoc.CreateElement("ValueList");
                            valueRange.SetAttribute("Type", "decimal");
                            valueRange.SetAttribute("StartValue", "-999999999");
                            valueRange.SetAttribute("EndValue", "999999999");
                            valueList.AppendChild(valueRange);
                            defaultvalue = objDoc.CreateElement("DefaultValue");
                            defaultvalue.SetAttribute("Type", "else");
                            defaultvalue.SetAttribute("DValue", "1");
                            valueList.AppendChild(defaultvalue);

                            format = objDoc.CreateElement("Format");
                            decimaldigits = Tools.GetStringColumnValue(dt.Rows[i]["ftindecimaldigits"]).ToString();
                            if (decimaldigits == "")
                            {
                                decimaldigits = "0";
                            }

                            // The format comes from SysPara.FormatQuantity(), so every integer or
                            // number field here shares one quantity format.
                            formatvalue = UFIDA.Retail.Common.SysPara.FormatQuantity();
                            format.SetAttribute("Value", formatvalue);
                            control.AppendChild(format);
                            break;
                        default:
                            break;
                    }
                    value = objDoc.CreateElement("Name");
                    value.SetAttribute("Value", fchrDicDbName);
                    control.AppendChild(value);
                    value = objDoc.CreateElement("Width");
                    value.SetAttribute("Value", "1");
                    control.AppendChild(value);
                    value = objDoc.CreateElement("Height");
                    value.SetAttribute("Value", "1");
                    control.AppendChild(value);
                    value = objDoc.CreateElement("Caption");
                    value.SetAttribute("Value", Tools.GetStringColumnValue(dt.Rows[i]["fchritem"]) + ":");

                    control.AppendChild(value);
                    value = objDoc.CreateElement("Position");
                    value.SetAttribute("Value", "1");
                    control.AppendChild(value);
                    value = objDoc.CreateElement("Crow");
                    value.SetAttribute("Value", Convert.ToString(3 + i));
                    control.AppendChild(value);
                    value = objDoc.CreateElement("TextMaxLen");
                    // Unlike the requisition template, the length is read from fintmaxlen and no
                    // Mustinput element is added.
                    value.SetAttribute("Value", Tools.GetStringColumnValue(dt.Rows[i]["fintmaxlen"]));
                    control.AppendChild(value);
                    detailControls.AppendChild(control);
                }
            }
            #endregion


            //用户定义项模板配置
            XmlNode uNameNode = objDoc.SelectSingleNode("//Data/ConfigDocument");
            string fchrClass = "";
            try
            {
                // A missing node or attribute throws here; the catch turns that into an empty
                // class name.
                fchrClass = uNameNode.Attributes["DefineName"].Value;
            }
            catch
            {
                fchrClass = "";
            }
            if (fchrClass == "")
            {
                return objDoc;
            }
            // Passes true to the three-argument UserDefBase, where DocumentTemplate and
            // DocumentTemplateByPath pass false.
            objDoc = this.UserDefBase(objDoc, fchrClass, true);

            return objDoc;
        }

        /// <summary>
        /// Loads a template from a file path and applies its DefineName configuration. A missing or
        /// unreadable file throws from Load to the caller.
        /// </summary>
        public  XmlDocument DocumentTemplateByPath(string path)
        {
            XmlDocument objDoc = new XmlDocument();
            // With no resolver, the loader does not fetch external resources such as DTDs or
            // entities referenced by the file.
            objDoc.XmlResolver = null;
            objDoc.Load(path);
            XmlNode uNameNode = objDoc.SelectSingleNode("//Data/ConfigDocument");
            string fchrClass = "";
            try
            {
                fchrClass = uNameNode.Attributes["DefineName"].Value;
            }
            catch
            {
                fchrClass = "";
            }
            // An empty class name returns the loaded document without the user-defined
            // configuration.
            if (fchrClass == "")
            {
                return objDoc;
            }
            objDoc = this.UserDefBase(objDoc, fchrClass);

            return objDoc;
        }

       
        #endregion

        /// <summary>
        /// Convenience overload that always passes false as the third argument to the
        /// three-argument UserDefBase.
        /// </summary>
        private XmlDocument UserDefBase(XmlDocument objDoc,string fchrClass)
        {
            return this.UserDefBase(objDoc, fchrClass, false);
        }
    }
}
