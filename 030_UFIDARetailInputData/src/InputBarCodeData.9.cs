/*
 * Supplies event-handler methods for the barcode input bill forms and their XML templates.
 * UserDefBase reads enabled user-defined fields from RMUserDefBase. For each field it clones an
 * existing grid column and appends a detail control to the template XML. GetColumnType,
 * GetItemCDefFormat and GetAlign turn the field's type name into grid attributes. The
 * CheckCanDeleteModify methods decide whether the selected grid row may be changed or deleted;
 * they always let staged rows through and show the template's optional ErrorInfo message when
 * refusing. The Initialized methods defer their work to the form's Shown event, where voucher-type
 * options, business type and toolbar buttons are set from system parameters such as StoreType and
 * BackSystem.
 */
using System;
using System.Data;
using System.Globalization;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.Xml.XPath;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Report;
using UFIDA.Retail.Utility;
using Infragistics.Win.UltraWinGrid;
using Infragistics.Win.UltraWinEditors;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// 条码录入单据处理
    /// </summary>
    public partial class InputBarCodeData
    {

        /// <summary>
        /// 录入单据的主表、明细表加载完数据后加载单据用户自定义档案
        /// </summary>
        /// <param name="objDoc"></param>
        /// <param name="fchrClass">分类码</param>
        /// <param name="isExpand">是否显示到扩展区</param>
        /// <returns></returns>
        private XmlDocument UserDefBase(XmlDocument objDoc, string fchrClass, bool isExpand)
        {
            // Returns objDoc itself, modified in place, and every early exit returns it unchanged.
            // Rows come from RMUserDefBase, limited to used fields of the given class that are
            // flagged for the input list.
            DataSet TheSet = new DataSet();
            // Single quotes are doubled because the class code is placed into the SQL text. A null
            // class becomes an empty string and then matches only rows whose fchrClass is empty.
            string safeClass = (fchrClass ?? "").Replace("'", "''");

            // In the expanded area every matching field is taken. Otherwise the name in
            // fchrDicDbName, with 'fchrItemCDef' stripped, is cast to an integer and must fall
            // between 1 and 16: fchrItemCDef12 passes and fchrItemCDef17 does not.
            if (isExpand) //扩展区,不限字段个数
            {
                TheSet = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, string.Format("select * from RMUserDefBase where fbitUsed='1' AND  fchrClass='{0}' AND fbitInputList='1'    order by fchruid DESC", safeClass));
            }
            else
            {
                TheSet = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, string.Format("select * from RMUserDefBase where fbitUsed='1' AND  fchrClass='{0}' AND fbitInputList='1'  and ( cast(REPLACE(fchrDicDbName,'fchrItemCDef','') as int) between 1 and 16)   order by fchruid DESC", safeClass));
            }
            

            DataTable dt = TheSet.Tables[0];
            // With no matching fields there is nothing to add to the template.
            if (dt.Rows.Count == 0)
            {
                return objDoc;
            }

            // The grid section may be named DataGrid or ListGrid. If neither exists there is
            // nowhere to add columns.
            XmlNode xmlGridField = objDoc.SelectSingleNode("//Data/DataGrid");
            if (xmlGridField == null)
            {
                xmlGridField = objDoc.SelectSingleNode("//Data/ListGrid");
            }
            if (xmlGridField == null)
            {
                return objDoc;
            }

            string fchrDicDbName = "";
            string fchrItemNo = "";
            string fchrType = "";

            // The anchor column is the first one found in this order: the spec field in two
            // spellings, then its Chinese caption, then the item name by Chinese caption and two
            // spellings. The anchor is both the template whose attributes are cloned and the point
            // after which new columns are inserted.
            XmlNode xmlColumn = xmlGridField.SelectSingleNode("Field[@MappingName=\"fchrspec\"]");
            if (xmlColumn == null)
            {
                xmlColumn = xmlGridField.SelectSingleNode("Field[@MappingName=\"fchrSpec\"]");
            }
            if (xmlColumn == null)
            {
                xmlColumn = xmlGridField.SelectSingleNode("Field[@MappingName=\"规格型号\"]");
            }
            if (xmlColumn == null)
            {
                xmlColumn = xmlGridField.SelectSingleNode("Field[@MappingName=\"存货名称\"]");
            }
            if (xmlColumn == null)
            {
                xmlColumn = xmlGridField.SelectSingleNode("Field[@MappingName=\"fchrItemName\"]");
            }
            if (xmlColumn == null)
            {
                xmlColumn = xmlGridField.SelectSingleNode("Field[@MappingName=\"fchritemname\"]");
            }
            if (xmlColumn == null)
            {
                return objDoc;
            }
            // Rows arrive in descending fchruid order and each clone goes directly after the
            // anchor, so the columns after the anchor end up ascending. For uids 3, 2, 1 the grid
            // becomes anchor, 1, 2, 3.
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                // Cloning keeps the anchor's attributes, so the assignments below only overwrite
                // them. The anchor must already carry every attribute set here, because the
                // Attributes indexer returns null for a missing one.
                XmlNode newNode = xmlColumn.Clone();
                // Hidden child elements copied from the anchor are removed so none of them carry
                // over to the new column. The Hidden attribute is then forced to 0 further down.
                XmlNodeList xNodeList = newNode.SelectNodes("Hidden");
                if (xNodeList != null && xNodeList.Count > 0)
                {
                    for (int j = 0; j < xNodeList.Count; j++)
                    {
                        newNode.RemoveChild(xNodeList[j]);
                    }
                }
                fchrDicDbName = Tools.GetStringColumnValue(dt.Rows[i]["fchrDicDbName"]);
                // The ftinDecimalDigits value is held in fchrItemNo and used only as the
                // decimal-digit count passed to GetItemCDefFormat.
                fchrItemNo = Tools.GetStringColumnValue(dt.Rows[i]["ftinDecimalDigits"]);
                fchrType = Tools.GetStringColumnValue(dt.Rows[i]["fchrType"]);
                newNode.Attributes["Caption"].Value = Tools.GetStringColumnValue(dt.Rows[i]["fchrItem"]);
                newNode.Attributes["MappingName"].Value = fchrDicDbName;
                newNode.Attributes["DataType"].Value = GetColumnType(fchrType);
                newNode.Attributes["Style"].Value = "";
                newNode.Attributes["Format"].Value = GetItemCDefFormat(fchrItemNo, fchrType);
                newNode.Attributes["Width"].Value = "100";
                newNode.Attributes["Align"].Value = GetAlign(fchrType);
                newNode.Attributes["Hidden"].Value = "0";
                // Controls holds the same fchrDicDbName that becomes the Name of the Control
                // element appended below, and Properties names ControlValue.
                newNode.Attributes["Controls"].Value = fchrDicDbName;
                newNode.Attributes["Properties"].Value = "ControlValue";

                xmlGridField.InsertAfter(newNode, xmlColumn);
            }
            // When the template has a DetailControl section, one Control element per field is
            // appended at its end, in the rows' descending fchruid order. Templates without that
            // section get grid columns only.
            XmlNode DetailControl = objDoc.SelectSingleNode("//Data/DetailControl");
            if (DetailControl != null)
            {
                XmlNode itemCDef = null;
                XmlNode node = null;
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    fchrDicDbName = Tools.GetStringColumnValue(dt.Rows[i]["fchrDicDbName"]);
                    // Each Control is built from fixed child elements whose Value attributes hold
                    // the field name as both Name and Caption, plus constant width, height,
                    // position and row values.
                    itemCDef = objDoc.CreateNode(XmlNodeType.Element, "Control", "");
                    ((XmlElement)itemCDef).SetAttribute("Assembly", "1");
                    ((XmlElement)itemCDef).SetAttribute("ControlType", "4");

                    node = objDoc.CreateNode(XmlNodeType.Element, "Name", "");
                    ((XmlElement)node).SetAttribute("Value", fchrDicDbName);
                    itemCDef.AppendChild(node);

                    node = objDoc.CreateNode(XmlNodeType.Element, "Width", "");
                    ((XmlElement)node).SetAttribute("Value", "0");
                    itemCDef.AppendChild(node);

                    node = objDoc.CreateNode(XmlNodeType.Element, "Height", "");
                    ((XmlElement)node).SetAttribute("Value", "1");
                    itemCDef.AppendChild(node);

                    node = objDoc.CreateNode(XmlNodeType.Element, "Caption", "");
                    ((XmlElement)node).SetAttribute("Value", fchrDicDbName);
                    itemCDef.AppendChild(node);

                    node = objDoc.CreateNode(XmlNodeType.Element, "Position", "");
                    ((XmlElement)node).SetAttribute("Value", "1");
                    itemCDef.AppendChild(node);

                    node = objDoc.CreateNode(XmlNodeType.Element, "Crow", "");
                    ((XmlElement)node).SetAttribute("Value", "1");
                    itemCDef.AppendChild(node);

                    DetailControl.AppendChild(itemCDef);
                }
            }
            return objDoc;
        }

        /// <summary>
        /// 获取对齐方式
        /// </summary>
        private string GetAlign(string typeName)
        {
            // Maps the field type name to the grid Align value: 日期 and 文本 give 0, 整型 and 数字 give
            // 2, and any other name falls through to L.
            if (typeName.Equals("日期"))
            {
                return "0";
            }
            else if (typeName.Equals("整型"))
            {
                return "2";
            }
            else if (typeName.Equals("文本"))
            {
                return "0";
            }
            else if (typeName.Equals("数字"))
            {
                return "2";
            }
            return "L";
        }

        /// <summary>
        /// 获取列格式化字符串，用于显示
        /// </summary>
        private string GetItemCDefFormat(string digitFormat, string typeName)
        {
            // Only 日期 and 数字 can yield a format. 日期 returns D, while 整型, 文本 and unknown names
            // return an empty string.
            if (typeName.Equals("日期"))
            {
                return "D";
            }
            else if (typeName.Equals("整型"))
            {
                return "";
            }
            else if (typeName.Equals("文本"))
            {
                return "";
            }
            else if (typeName.Equals("数字"))
            {
                // An empty digit count means the number gets no fixed format.
                if (digitFormat.Equals(""))
                {
                    return "";
                }
                string strDight = "";
                // The digit count becomes that many zeros after '0.', so 2 gives 0.00. A count of
                // zero or below never enters the loop and returns an empty format.
                int Count = Tools.GetIntColumnValue(digitFormat);

                for (int i = 0; i < Count; i++)
                {
                    strDight += "0";
                }
                if (!strDight.Equals(""))
                {
                    strDight = "0." + strDight;
                }
                return strDight;
            }
            return "";
        }

        /// <summary>
        /// 获取列类型
        /// </summary>
        private string GetColumnType(string typeName)
        {
            // Defaults to T, so any unrecognised type name is treated like 文本. 整型 and 数字 both map
            // to Q, and 日期 maps to D.
            string columnType = "T";
            switch (typeName)
            {
                case "日期":
                    columnType = "D";
                    break;
                case "整型":
                    columnType = "Q";
                    break;
                case "数字":
                    columnType = "Q";
                    break;
                case "文本":
                    columnType = "T";
                    break;
                default:
                    break;
            }
            return columnType;
        }

        /// <summary>
        /// 判断正常入库、出库单能否修改、删除
        /// </summary>
        public bool CheckCanDeleteModify_StockIn(object sender, ExternalMethodCallArgs args)
        {
            // The CanDeleteModify_StockIn system parameter decides whether normal stock-in bills
            // may be changed; the shared check handles the refusal path.
            bool canDeleteModify = SysPara.GetBoolean("CanDeleteModify_StockIn");
            return CheckCanDeleteModify(canDeleteModify, args);
        }

        public bool CheckCanDeleteModify_StockOut(object sender, ExternalMethodCallArgs args)
        {
            // Same as the stock-in variant, but driven by the CanDeleteModify_StockOut parameter.
            bool canDeleteModify = SysPara.GetBoolean("CanDeleteModify_StockOut");
            return CheckCanDeleteModify(canDeleteModify, args);
        }

        /// <summary>
        /// 判断入库、出库单能否修改、删除
        /// </summary>
        private bool CheckCanDeleteModify(bool canDeleteModify, ExternalMethodCallArgs args)
        {
            // When the parameter allows changes the result is true at once. Otherwise the change
            // is still allowed when no row is selected or when the selected row is a staged (是否暂存)
            // row.
            if (!canDeleteModify)
            {
                ExUltraGrid dataGrid;
                DataTable dtData;
                bool bitStay;

                // Any failure while reading the grid or the staged flag is shown and logged.
                // Control then falls through to the refusal below instead of allowing the change.
                try
                {
                    dataGrid = args.HandleEvent.GetDataGrid();
                    if (dataGrid.CurrentRowIndex < 0)
                    {
                        return true;
                    }

                    // The row table is the one named by the grid's DataMember inside its DataSet
                    // source, and CurrentRowIndex is used directly as the row index into that
                    // table.
                    dtData = (dataGrid.DataSource as DataSet).Tables[dataGrid.DataMember];

                    if (dtData != null)
                    {
                        bitStay = Convert.ToBoolean(dtData.Rows[dataGrid.CurrentRowIndex]["是否暂存"]);
                        if (bitStay)
                        {
                            return true;
                        }
                    }
                }
                catch (Exception ee)
                {
                    RetailMessageBox.ShowWarning(ee.Message);
                    Logger.WriteLine(ee.Message);
                }

                // The refusal message is optional: without an ErrorInfo attribute on the config
                // node the method refuses without showing anything.
                XmlElement eventNode = args.ConfigNode as XmlElement;
                if (eventNode.HasAttribute("ErrorInfo"))
                {
                    string sMessage = "";
                    string strErrorText = eventNode.Attributes["ErrorInfo"].Value;
                    // ErrorInfo is a resource key, resolved against the form's template ID and the
                    // UICultureName culture.
                    strErrorText = Tools.GetXMLEventInfoResourceByKey(args.HandleEvent.InitFormClass.TemplateID, strErrorText, new CultureInfo(SysPara.GetString("UICultureName")));

                    // Each '#' in the resolved text marks a line break, so 'A#B' becomes 'A\nB\n',
                    // with a trailing newline.
                    string[] split = strErrorText.Split(new char[] { '#' });

                    foreach (string s in split)
                    {
                        sMessage += s + "\n";
                    }

                    RetailMessageBox.ShowWarning(sMessage);
                }
                return false;
            }
            return true;
        }

        public bool IsNewForm(object sender, ExternalMethodCallArgs args)
        {
            // The form counts as new only when its caption equals the resource string
            // RES_STR_INFO_0170; any other caption gives false.
            Form form = (sender as Control).FindForm();

            if (form.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
            {
                return true;
            }
            return false;
        }

        public void AddDetailData(object sender, ExternalMethodCallArgs args)
        {

            // Runs only for a detail form in add mode that carries the new-form caption. IsAdd is
            // cleared first so the focus logic runs once per add.
            frmDetail frmDetail = (sender as Control).FindForm() as frmDetail;
            if (frmDetail.IsAdd && frmDetail.Text.Equals(UFIDA_Retail_InputData.RES_STR_INFO_0170))
            {
                frmDetail.IsAdd = false;

                RefControl txtBarCode = HandleEventHelper.FindControl("条码", frmDetail) as RefControl;

                //修改设置焦点核心代码
                //如果单据该条码不可编辑，且数量为0，那么跳转到录入数量处
                if (txtBarCode.TextBox.ReadOnly == true)
                {
                    // When the barcode cannot be edited, the user is moved to the quantity field,
                    // but only while the quantity is still 0. A form without flotQuantity is left
                    // as it is.
                    ExNumbericText numbericText = HandleEventHelper.FindControl("flotQuantity", frmDetail) as ExNumbericText;

                    if (numbericText == null)
                    {
                        return;
                    }

                    double dblNum = Tools.GetDblColumnValue(numbericText.ControlValue);

                    if (dblNum == 0)
                    {
                        // Focus goes to the barcode box first and then to the quantity box, so the
                        // quantity box ends up focused.
                        txtBarCode.TextBox.Focus();
                        numbericText.TextBox.Focus();
                    }
                }
            }
        }

        public void SetBatchName(object sender, ExternalMethodCallArgs args)
        {
            // fbitConsult is read from the parent form, not the detail form, and a value of 1
            // locks the batch name field.
            frmDetail frmDetail = (sender as Control).FindForm() as frmDetail;
            ExTextBox batch = HandleEventHelper.FindControl("fbitConsult", frmDetail.MyParent) as ExTextBox;
            Console.WriteLine(batch.ControlValue);
            RefControl txtbatchName = HandleEventHelper.FindControl("fchrbatchname", frmDetail) as RefControl;
            if (batch.ControlValue == "1")
            {
                txtbatchName.EnableControl = "false";
            }

            // The production date reference is locked when its own value is 1. This check does not
            // depend on fbitConsult.
            RefControl txtProduceDate = HandleEventHelper.FindControl("fdtmproducedateref", frmDetail) as RefControl; //生成日期
            if (txtProduceDate.ControlValue == "1")
            {
                txtProduceDate.EnableControl = "false";
            }
        }

        #region NC优化 门店现场反馈问题汇总_V1.0
        /// <summary>
        /// 检查能否修改关闭的回执单（NC）
        /// </summary>
        public bool CheckCanDeleteModifyClosedReceiptForNC(object sender, ExternalMethodCallArgs args)
        {
            // Returns true to allow the change and false to block it. No selected row allows it,
            // while any failure to reach the grid or read the staged flag blocks it.
            DataTable dtData = null;
            ExUltraGrid dataGrid = null;
            try
            {
                dataGrid = args.HandleEvent.GetDataGrid();
                if (dataGrid.CurrentRowIndex < 0)
                {
                    return true;
                }

                dtData = (dataGrid.DataSource as DataSet).Tables[dataGrid.DataMember];
            }
            catch (Exception ee)
            {
                Logger.WriteLine(ee.Message);
                return false;
            }
            if (dtData != null)
            {
                bool bitStay = false;
                try
                {
                    bitStay = Convert.ToBoolean(dtData.Rows[dataGrid.CurrentRowIndex]["是否暂存"]);
                }
                catch (Exception ee)
                {
                    Logger.WriteLine(ee.Message);
                    return false;
                }
                // A staged bill is always allowed, before any condition is checked.
                if (bitStay)
                {
                    return true;
                }
                try
                {
                    // The When attribute holds a bill column name followed by a comparison.
                    // Splitting on '!' and '=' leaves the column name in the first element: for
                    // 'C=1' or 'C!=1' that element is 'C'.
                    bool blRes = true;
                    XmlElement eventNode = args.ConfigNode as XmlElement;
                    string strPkName = Tools.GetStringAttribute(eventNode, "PrimaryKey");
                    string strInOutVouchID = dtData.Rows[dataGrid.CurrentRowIndex][strPkName].ToString();
                    string strWhen = Tools.GetStringAttribute(eventNode, "When");
                    string[] sWhen = strWhen.Split(new char[] { '!', '=' });

                    // The column's current value is read from InOutVouch for the selected bill.
                    // The key comes from the grid column named by the PrimaryKey attribute, NULL
                    // is read as 0, and the value is cast to int.
                    string sql = string.Format("select cast(IsNull({0},0) as int) as {0} from dbo.InOutVouch where fchrInOutVouchID='{1}'",
                        sWhen[0], strInOutVouchID.Replace("'", "''"));
                    DataTable dtDB = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                    // A bill that is not found shows RES_STR_INFO_0093 and blocks the change.
                    if (dtDB == null || dtDB.Rows.Count == 0)
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0093);
                        return false;
                    }

                    // The column name is replaced by the stored value, and the text is evaluated
                    // as an XPath expression over an empty Root document, so it can hold only
                    // literals and operators. For example, When 'C=1' with a stored 1 becomes
                    // '1=1', which is true.
                    strWhen = strWhen.Replace(sWhen[0], dtDB.Rows[0][sWhen[0]].ToString());
                    XPathDocument doc = new XPathDocument(new XmlTextReader("<Root></Root>", XmlNodeType.Element, null));
                    XPathNavigator nav = doc.CreateNavigator();
                    blRes = Convert.ToBoolean(nav.Evaluate(strWhen));
                    // Here a true condition blocks the change, after showing the optional
                    // ErrorInfo message, which is built the same way as in CheckCanDeleteModify. A
                    // false condition allows the change.
                    if (blRes)
                    {
                        if (eventNode.HasAttribute("ErrorInfo"))
                        {
                            string sMessage = "";
                            string strErrorText = eventNode.Attributes["ErrorInfo"].Value;
                            strErrorText = Tools.GetXMLEventInfoResourceByKey(args.HandleEvent.InitFormClass.TemplateID, strErrorText, new CultureInfo(SysPara.GetString("UICultureName")));

                            string[] split = strErrorText.Split(new char[] { '#' });

                            foreach (string s in split)
                            {
                                sMessage += s + "\n";
                            }

                            RetailMessageBox.ShowWarning(sMessage);
                        }
                        return false;
                    }
                    return true;
                }
                catch (Exception ee)
                {
                    // Any failure during the lookup or the evaluation blocks the change.
                    Logger.WriteLine(ee.Message);
                    return false;
                }
            }
            else
            {
                return false;
            }
        }
        #endregion
        public bool CheckCanDeleteModifyClosedReceipt(object sender, ExternalMethodCallArgs args)
        {
            // Same allow and block contract as the NC variant, but the condition is checked
            // against the selected grid row rather than the database, and its meaning is inverted:
            // here a false condition blocks the change.
            DataTable dtData = null;
            ExUltraGrid dataGrid = null;
            try
            {
                dataGrid = args.HandleEvent.GetDataGrid();
                if (dataGrid.CurrentRowIndex < 0)
                {
                    return true;
                }

                dtData = (dataGrid.DataSource as DataSet).Tables[dataGrid.DataMember];
            }
            catch (Exception ee)
            {
                Logger.WriteLine(ee.Message);
                return false;
            }
            if (dtData != null)
            {
                bool bitStay = false;
                try
                {
                    bitStay = Convert.ToBoolean(dtData.Rows[dataGrid.CurrentRowIndex]["是否暂存"]);
                }
                catch (Exception ee)
                {
                    Logger.WriteLine(ee.Message);
                    return false;
                }
                if (bitStay)
                {
                    return true;
                }

                XmlElement eventNode = args.ConfigNode as XmlElement;
                string sWhen = Tools.GetStringAttribute(eventNode, "When");
                bool blRes = false;

                try
                {
                    // Every grid column whose name occurs in When is replaced, at every
                    // occurrence, by the row's value, with booleans written as 0 or 1 so XPath can
                    // compare them numerically. For example, When 'C=0' with C true becomes '1=0'.
                    DataRow drRow = dtData.Rows[dataGrid.CurrentRowIndex];
                    foreach (DataColumn dc in drRow.Table.Columns)
                    {
                        if (sWhen.IndexOf(dc.ColumnName) >= 0)
                        {
                            if (drRow[dc].GetType().Equals(typeof(Boolean)))
                            {
                                sWhen = sWhen.Replace(dc.ColumnName, Convert.ToInt32(drRow[dc]).ToString());
                            }
                            else
                            {
                                sWhen = sWhen.Replace(dc.ColumnName, drRow[dc].ToString());
                            }
                        }
                    }
                    XPathDocument doc = new XPathDocument(new XmlTextReader("<Root></Root>", XmlNodeType.Element, null));
                    XPathNavigator nav = doc.CreateNavigator();
                    // '1=0' evaluates to false, which shows the ErrorInfo message if one is
                    // configured and returns false.
                    blRes = Convert.ToBoolean(nav.Evaluate(sWhen));
                    if (!blRes)
                    {
                        if (eventNode.HasAttribute("ErrorInfo"))
                        {
                            string sMessage = "";
                            string strErrorText = eventNode.Attributes["ErrorInfo"].Value;
                            strErrorText = Tools.GetXMLEventInfoResourceByKey(args.HandleEvent.InitFormClass.TemplateID, strErrorText, new CultureInfo(SysPara.GetString("UICultureName")));

                            string[] split = strErrorText.Split(new char[] { '#' });

                            foreach (string s in split)
                            {
                                sMessage += s + "\n";
                            }

                            RetailMessageBox.ShowWarning(sMessage);
                        }

                        return false;
                    }
                    return true;
                }
                catch (Exception ee)
                {
                    Logger.WriteLine(ee.Message);
                    return false;
                }
            }
            else
            {
                return false;
            }
        }

        #region 根据条件，自动设置单据类型

        public void MainInoutVouchInitialized(object sender, ExternalMethodCallArgs args)
        {
            // Filling the voucher type is deferred to the Shown event, which fires after the form
            // and its controls are initialised.
            Form frm = sender as Form;
            frm.Shown += new EventHandler(MainInoutVouchInitialized_Shown);
        }

        void MainInoutVouchInitialized_Shown(object sender, EventArgs e)
        {
            Form frm = (sender as Control).FindForm();
            ExComboBox vouchtype = null;
            // Only store stock-out bills are handled, matched on either the simplified or the
            // traditional Chinese caption.
            if ((frm as frmMain).Text.Contains("店存出库单") || (frm as frmMain).Text.Contains("店存出庫單"))
            {
                Control control = HandleEventHelper.FindControl("fchrRequireWarehouseID", frm);
                IValueControl Warehouse = control as IValueControl;
                ExComboBox Vouchtype = HandleEventHelper.FindControl("fchrVouchTypeName", frm) as ExComboBox;
                // Once a required warehouse is set, the voucher type is locked and its options are
                // not reloaded.
                if (!string.IsNullOrEmpty(Warehouse.ControlValue))
                {
                    Vouchtype.EnableControl = "False";
                    return;
                }
                vouchtype = HandleEventHelper.FindControl("fchrVouchTypeName", frm) as ExComboBox;
                if (vouchtype == null)
                {
                    return;
                }
                XmlDocument xmlSource = new XmlDocument();
                // The options are caption,value pairs separated by '#': return to parent (1) and
                // store transfer (2), plus purchase return (4) when PurchaseDirectDeliver is on.
                if (SysPara.GetBoolean("PurchaseDirectDeliver"))
                {
                    xmlSource.LoadXml(string.Format("<InitParams Type='ARRAY' Value='{0},1#{1},2#{2},4' />", "退回上级", "店间调货", "采购退货"));
                }
                else
                {
                    xmlSource.LoadXml(string.Format("<InitParams Type='ARRAY' Value='{0},1#{1},2' />", "退回上级", "店间调货"));
                }
                XmlElement xmlElementSource = xmlSource.DocumentElement;
                vouchtype.InitControl(xmlElementSource);
            }

        }

        public void MainDetailInitialized(object sender, ExternalMethodCallArgs args)
        {
            Form frm = sender as Form;
            frm.Shown += new EventHandler(MainDetailInitialized_Shown);
        }

        void MainDetailInitialized_Shown(object sender, EventArgs e)
        {
            // Three checks run in order: the stock-in business type, the franchise voucher-type
            // options, and then the stock-out locking.
            bool joinStore = SysPara.GetBoolean("LeagueShopTransfer");
            string storeType = SysPara.GetString("StoreType");
            Form frm = (sender as Control).FindForm();
            ExComboBox vouchtype = null;
            if ((frm as frmMain).Text.Contains("店存入库单") || (frm as frmMain).Text.Contains("店存入庫單"))
            {
                //兼容4.3
                if (SysPara.GetString("BackSystem") == "DRP280" || SysPara.GetString("BackSystem") == "DRP860")
                {
                    if (SysPara.GetString("StoreType") == "加盟店")
                    {
                        DataTable curTable = (frm as frmMain).GetDetailTable();
                        RefControl txtBussinessType = HandleEventHelper.FindControl("fchrBusinessTypeID", frm) as RefControl;
                        SetSaleType(curTable, txtBussinessType);
                    }
                }
            }

            // With LeagueShopTransfer on for a franchise store, the outbound voucher type gets two
            // options, with values 6 and 12. If that combo box is missing the handler returns, and
            // the stock-out part below is skipped.
            if (joinStore && storeType == "加盟店")//加盟店为允许加盟店之间转货。
            {

                vouchtype = HandleEventHelper.FindControl("ftinOutVouchType", frm) as ExComboBox;
                if (vouchtype == null)
                {
                    return;
                }
                XmlDocument xmlSource = new XmlDocument();
                xmlSource.LoadXml(string.Format("<InitParams Type='ARRAY' Value='{0},6#{1},12' />", UFIDA_Retail_InputData.RES_STR_INFO_0156, UFIDA_Retail_InputData.RES_STR_INFO_0157));
                XmlElement xmlElementSource = xmlSource.DocumentElement;
                vouchtype.InitControl(xmlElementSource);
            }

            if ((frm as frmMain).Text.Contains("店存出库单") || (frm as frmMain).Text.Contains("店存出庫單"))
            {
                //兼容4.3
                if (SysPara.GetString("BackSystem") == "DRP280" || SysPara.GetString("BackSystem") == "DRP860")
                {
                    if (storeType == "加盟店")
                    {
                        DataTable curTable = (frm as frmMain).GetDetailTable();
                        ExComboBox Vouchtype = HandleEventHelper.FindControl("ftinOutVouchType", frm) as ExComboBox;
                        // A first detail row with a non-empty fchrInOutVouchID marks an existing
                        // bill. Its voucher type is locked to the RES_STR_INFO_0156 caption, and
                        // the TBAR301, TBAR333, TBAR309, TBAR316 and TBAR310 buttons are disabled.
                        if (curTable.Columns.Contains("fchrInOutVouchID") && curTable.Rows.Count > 0 &&
                                    Tools.GetStringColumnValue(curTable.Rows[0]["fchrInOutVouchID"]) != string.Empty)
                        {
                            Vouchtype.EnableControl = "false";
                            Vouchtype.ControlValue = UFIDA_Retail_InputData.RES_STR_INFO_0156;

                            ExButton cmdGenSaleByType = HandleEventHelper.FindControl("TBAR301", frm) as ExButton;
                            cmdGenSaleByType.EnableControl = "false";

                            ExButton cmdSupplierPay = HandleEventHelper.FindControl("TBAR333", frm) as ExButton;
                            cmdSupplierPay.EnableControl = "false";

                            ExButton cmdSumSale = HandleEventHelper.FindControl("TBAR309", frm) as ExButton;
                            cmdSumSale.EnableControl = "false";

                            ExButton cmdClosed = HandleEventHelper.FindControl("TBAR316", frm) as ExButton;
                            cmdClosed.EnableControl = "false";

                            ExButton cmdSave = HandleEventHelper.FindControl("TBAR303", frm) as ExButton;
                            // On an existing bill, TBAR303 stays enabled only when
                            // CanModify_StockOut is set.
                            if (SysPara.GetBoolean("CanModify_StockOut"))
                            {
                                cmdSave.EnableControl = "true";
                            }
                            else
                            {
                                cmdSave.EnableControl = "false";
                            }
                            ExButton cmdPrint = HandleEventHelper.FindControl("TBAR310", frm) as ExButton;
                            cmdPrint.EnableControl = "false";
                        }
                        // For franchise stores the business type is locked and set from the detail
                        // table whether or not the bill already exists. Any exception from this
                        // step is swallowed.
                        RefControl txtBussinessType = HandleEventHelper.FindControl("fchrBusinessTypeID", frm) as RefControl;
                        try
                        {
                            txtBussinessType.EnableControl = "false";
                            SetSaleType(curTable, txtBussinessType);
                        }
                        catch
                        {
                        }

                    }
                }
            }
        }
        /// <summary>
        /// 根据出库类型设置业务类型值
        /// </summary>
        public void SetBussinessType(object sender, ExternalMethodCallArgs args)
        {
            // Repeats the stock-out business-type step of the Shown handler as a callable event.
            // It applies only to store stock-out bills, the DRP280 or DRP860 back systems and
            // franchise stores, and it ignores exceptions.
            Form Mainfrm = (sender as Control).FindForm();
            string storeType = SysPara.GetString("StoreType");

            if ((Mainfrm as frmMain).Text.Contains("店存出库单") || (Mainfrm as frmMain).Text.Contains("店存出庫單"))
            {
                //兼容4.3
                if (SysPara.GetString("BackSystem") == "DRP280" || SysPara.GetString("BackSystem") == "DRP860")
                {
                    if (storeType == "加盟店")
                    {
                        DataTable curTable = (Mainfrm as frmMain).GetDetailTable();
                        RefControl txtBussinessType = HandleEventHelper.FindControl("fchrBusinessTypeID", Mainfrm) as RefControl;
                        try
                        {
                            txtBussinessType.EnableControl = "false";
                            SetSaleType(curTable, txtBussinessType);
                        }
                        catch
                        {
                        }

                    }
                }
            }
        }

        public void MainDetailEditInitialized(object sender, ExternalMethodCallArgs args)
        {
            // The edit form's work is deferred to its Shown event through
            // MainDetailEditInitialized_Shown.
            Form frm = sender as Form;
            frm.Shown += new EventHandler(MainDetailEditInitialized_Shown);
        }
        #endregion

    }
}
