/*
 * Handles retail form commands by reflecting over the form's controls and over the shared engine
 * state held in srcForm and InitFormClass. Form data leaves through CreateMainTable: one pass over
 * GetValueControls adds a string column for each named control that has a ControlValue property,
 * and a second pass fills the table's single row. SaveData and DelMain both build on that table.
 * Clearing runs through ClearClick or ClearSource, which empty detail tables, call
 * ClearControlValue on controls whose Isclear reads "1", and then set srcForm's HasSaved to true
 * and HasChanged to false. Other paths launch a payment plugin form by assembly and type name,
 * read stored error text from the database, report save results, build combo box item XML from the
 * tree, and read delete-voucher settings from config XML.
 */
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using System.Xml;
using System.Xml.XPath;
using System.Windows.Forms;
using System;


using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Utility;
using System.Text;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// HandleEvent 的摘要说明。
    /// </summary>
    public partial class HandleEvent
    {
        /// <summary>
        /// Stamps the config node with the amount, the voucher ID and a fixed voucher-type value,
        /// then passes the node's XML to a plugin form. The plugin reads these inputs from that
        /// XML. The method returns true only when the plugin is a Form that closes with
        /// DialogResult.OK.
        /// </summary>
        private bool PayMoney(System.Xml.XmlElement Node, double dblOwnMoney, string fchrRetailVouchID, ref string fchrGatheringVouchID,
            ref string fchrGatheringReceiptNo)
        {
            // bRes stays false on every early return and when an exception is caught, so false
            // covers both "no plugin" and "plugin failed".
            bool bRes = false;
            // The out values are reset first, so a caller that gets false also sees two empty
            // strings.
            fchrGatheringVouchID = "";
            fchrGatheringReceiptNo = "";
            // These attributes are written before the Assembly and Type checks, so the node is
            // changed even when no plugin gets loaded.
            Node.SetAttribute("OwnMoney", dblOwnMoney.ToString(SysPara.FormatMoney()));
            Node.SetAttribute("单据ID", fchrRetailVouchID);
            Node.SetAttribute("单据类型", "退货单");
            //首先取得动态加载的插件集
            string assemblyName = Node.GetAttribute("Assembly");
            // With no Assembly attribute there is nothing to load, and the method returns false
            // with empty outputs.
            if (assemblyName == null || assemblyName == "")
            {
                return bRes;
            }
            string typeName = Node.GetAttribute("Type");
            if (typeName == null || typeName == "")
            {
                return bRes;
            }
            try
            {
                Control c;
                // The plugin type needs a constructor that accepts (srcForm, string xml); the
                // nonpublic flag set to true lets that constructor be non-public. Unwrap turns the
                // returned handle into the object, and `as Control` gives null for any type that
                // is not a control, which leads to a false result.
                c = Activator.CreateInstance(assemblyName, typeName, true, System.Reflection.BindingFlags.Default, null, new object[] { srcForm, Node.OuterXml }, System.Globalization.CultureInfo.CurrentCulture, null, null).Unwrap() as Control;
                if (c != null)
                {
                    // Only a Form can be shown modally. Any other Control that gets created is
                    // ignored, and the result stays false.
                    Form frmDetail = c as Form;
                    if (frmDetail != null)
                    {
                        // ShowDialog blocks until the plugin form closes, so DialogResult below is
                        // its final answer.
                        frmDetail.ShowDialog();
                        //如果支付单处理成功，则返回支付单据ID
                        if (frmDetail.DialogResult == DialogResult.OK)
                        {
                            //动态获取属性
                            if (frmDetail.GetType().GetMember("GatheringVouchID").Length > 0)
                            {
                                // The property is read by name through reflection, so the plugin
                                // needs no shared interface. If the member is missing, the output
                                // stays "". If the property returns null, ToString throws, and the
                                // catch turns that into a false result.
                                fchrGatheringVouchID = frmDetail.GetType().InvokeMember("GatheringVouchID", System.Reflection.BindingFlags.GetProperty, null, frmDetail, new object[] { }).ToString();
                            }
                            if (frmDetail.GetType().GetMember("GatheringReceiptNo").Length > 0)
                            {
                                fchrGatheringReceiptNo = frmDetail.GetType().InvokeMember("GatheringReceiptNo", System.Reflection.BindingFlags.GetProperty, null, frmDetail, new object[] { }).ToString();
                            }
                            // Success is recorded only after both optional reads have finished
                            // without throwing.
                            bRes = true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure while loading, constructing or showing the plugin is logged by
                // message only, and the method returns false.
                Logger.WriteLine(ex.Message);
            }
            return bRes;
        }
        private int GetReceiveMethod()
        {
            // The ReceiveMethod system parameter is converted to an int. A null parameter gives 0,
            // and a non-numeric value throws FormatException to the caller.
            return Convert.ToInt32(SysPara.GetSysPara("ReceiveMethod"));
        }

        /// <summary>
        /// 获取当前主窗体的关键字
        /// </summary>
        /// <returns></returns>
        public string GetMainFormPrimaryKeyValue()
        {
            // Uses srcForm, the form this handler serves.
            return this.GetMainFormPrimaryKeyValue(srcForm);
        }

        /// <summary>
        /// 获取主窗体的关键字
        /// </summary>
        /// <param name="mainForm">主窗体</param>
        /// <returns></returns>
        public string GetMainFormPrimaryKeyValue(System.Windows.Forms.Form mainForm)
        {
            // Finding the key takes two steps: the form's PrimaryControlName property names the
            // control that holds the key, and that control's ControlValue property is the key.
            // mainForm must expose PrimaryControlName.
            PropertyInfo propertyInfo = GetPropertyInfo(mainForm, "PrimaryControlName");
            string controlName = GetPropertyValue(mainForm, propertyInfo);
            if (controlName == "")
            {
                // An empty name means no primary control is configured, so no control search is
                // made.
                return "";
            }
            Control control = FindControl(controlName, mainForm);
            // When no control with that name is found, the key is an empty string.
            if (control == null) return "";

            propertyInfo = GetPropertyInfo(control, "ControlValue");
            // controlName is reused here to hold the key value that is returned.
            controlName = GetPropertyValue(control, propertyInfo);
            return controlName;
        }

        /// <summary>
        /// Returns the fchrError text stored for the record shown in mainForm. It returns "" when
        /// the table or key metadata is empty, when the key is empty, when no row matches, or when
        /// the query throws.
        /// </summary>
        public string GetExecptionDesc(System.Windows.Forms.Form mainForm)
        {
            string msg = string.Empty;

            string primaryKeyName = InitFormClass.MainPrimaryKey;
            string mainTableName = InitFormClass.MainTableName;

            // Both names are put straight into the SQL text, so without them no statement can be
            // built.
            if (string.IsNullOrEmpty(mainTableName) || string.IsNullOrEmpty(primaryKeyName))
            {
                return msg;
            }

            string primaryValue = GetMainFormPrimaryKeyValue(mainForm);

            if (!string.IsNullOrEmpty(primaryValue))
            {
                // Any database error is swallowed here, so the caller simply gets an empty
                // description.
                try
                {
                    // Table and column names cannot be SQL parameters, so they are formatted into
                    // the text; only the key value goes in as @PrimaryValue. WITH(NOLOCK) reads
                    // without taking shared locks, and only rows whose fbitExport is 0 match.
                    string sql = string.Format("SELECT fchrError FROM {0} WITH(NOLOCK) WHERE {1}=@PrimaryValue AND fbitExport=0", mainTableName, primaryKeyName);
                    object o = SqlAccess.ExecuteScalar(SysPara.GetString("SysConn"), CommandType.Text, sql, new SqlParameter("@PrimaryValue", primaryValue));
                    // ExecuteScalar returns null when no row matches. A DBNull fchrError turns
                    // into "" through ToString.
                    if (o != null)
                    {
                        msg = o.ToString();
                    }
                }
                catch
                { }
            }
            return msg;
        }

        /// <summary>
        /// sResultXML has a root whose children carry Title and Value attributes. Each kept child
        /// adds a "Title:Value" line to strMsg, and VouchID ends up as the Value of the last kept
        /// child. A voucher ID that starts with "PD" is checked against RealStocks; any other ID
        /// gets the generic saved message.
        /// </summary>
        private void ShowSaveResult(string sResultXML, System.Xml.XmlElement configNode)
        {
            string VouchID = "";
            string sql = "";
            IDataReader rd = null;
            string info = "";
            // An empty result means there is nothing to report, and the method returns without a
            // message.
            if (sResultXML == "")
            {
                return;
            }
            System.Xml.XmlDocument dom2 = new System.Xml.XmlDocument();
            try
            {
                // If the XML is malformed, the parser's message is shown and nothing else is
                // reported.
                dom2.LoadXml(sResultXML);
            }
            catch (XmlException e)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0085 + e.Message);
                dom2 = null;
                return;
            }
            string strMsg = "";
            foreach (System.Xml.XmlNode n in dom2.DocumentElement.ChildNodes)
            {
                // Every child of the root must be an element that has both Title and Value
                // attributes. The empty-namespace indexer matches attributes that have no prefix.
                string Title = n.Attributes["Title", ""].Value;
                // Children with an empty Title, or whose Title contains the resource text or "Doc
                // ID", are left out of both the message and VouchID.
                if (Title == null || Title.Length <= 0 || Title.IndexOf(UFIDA_Retail_Components.RES_STR_INFO_0357) >= 0 || Title.IndexOf("Doc ID") >= 0)
                {
                    continue;
                }
                // For example, children (Title="No", Value="PD001") and (Title="Doc ID",
                // Value="x") give VouchID "PD001" and strMsg "No:PD001\n".
                VouchID = n.Attributes["Value", ""].Value;
                strMsg += n.Attributes["Title", ""].Value + ":" + n.Attributes["Value", ""].Value + "\n";
            }
            // The length check guards Substring(0, 2) against IDs shorter than two characters.
            if (VouchID != null && VouchID.Length >= 2 && VouchID.Substring(0, 2) == "PD")
            {
                //盘点单保存成功
                try
                {
                    // The query only tests whether a RealStocks row with this code exists; its
                    // columns are never read.
                    sql = "SELECT *  FROM RealStocks WHERE  fchrCode=@fchrCode";
                    SqlConnection conn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
                    rd = SqlAccess.ExecuteReader(conn, CommandType.Text, sql, new SqlParameter("@fchrCode", VouchID));
                    // Read returns true when at least one row matched, and that triggers the
                    // success message that includes the details.
                    if (rd.Read())
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0086 + strMsg);
                    }
                    else
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0087 + VouchID);
                    }
                }
                catch (SqlException ds)
                {
                    // Only SqlException is handled here. It is logged, and a generic error is
                    // shown instead of a result message.
                    Logger.WriteLine(ds.Message);
                    RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0088);
                }
                finally
                {
                    // rd stays null when ExecuteReader throws, which is why it is checked before
                    // Close.
                    if (rd != null && !rd.IsClosed)
                    {
                        rd.Close();
                    }
                }

            }
            else
            {
                //默认提示保存成功
                bool isShowBill;
                isShowBill = true;
                // When ShowBillNo is absent the lines are shown by default. When it is present it
                // must parse as a boolean such as "True" or "false"; any other text throws
                // FormatException.
                if (configNode.Attributes["ShowBillNo"] != null)
                    isShowBill = Convert.ToBoolean(configNode.Attributes["ShowBillNo"].Value);
                info = UFIDA_Retail_Components.RES_STR_INFO_0307;
                if (isShowBill)
                {
                    // Two line breaks separate the fixed success text from the Title:Value lines.
                    info = info + "\n" + "\n" + strMsg;
                }
                RetailMessageBox.ShowInformation(info);
            }
        }

        /// <summary>
        /// 保存并退出
        /// </summary>
        private void SaveAndQuit()
        {
            SaveData();
        }
        /// <summary>
        /// Snapshots the detail rows and the main table into one DataSet tagged with TemplateID,
        /// writes it to result.xml, and then clears the form. Any exception is logged and an error
        /// is shown; ds is disposed on both paths because the catch does not rethrow.
        /// </summary>
        private void SaveData()
        {
            DataSet ds = new DataSet();
            DataTable dtDetail = null;
            try
            {
                //获得主表架构
                DataTable dt = CreateMainTable();
                if (InitFormClass.DGrid != null)
                {
                    // The grid must be bound to a DataSet. Any other source throws
                    // InvalidCastException, which the catch below handles.
                    DataSet dsDetail = (DataSet)(InitFormClass.DGrid.DataSource);

                    // A table owned by one DataSet cannot be added to another, so a copy is added.
                    // The copy also keeps its rows after the grid's table is emptied below.
                    dtDetail = dsDetail.Tables[0].Copy();
                    ds.Tables.Add(dtDetail);

                    // This empties the detail grid only after its rows have been copied out.
                    dsDetail.Tables[0].Rows.Clear();
                }
                ds.ExtendedProperties.Add("TemplateID", InitFormClass.TemplateID);
                // The main table is added after the detail copy, so when a grid exists the detail
                // table is Tables[0] and the main table is Tables[1].
                ds.Tables.Add(dt);
                // The relative path resolves against the process's current directory, and any
                // existing file there is overwritten.
                ds.WriteXml("result.xml");

                // Controls are cleared only after the file has been written; if the write throws,
                // this step is skipped.
                ClearAllValue();
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
                RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0089);
            }
            ds.Dispose();
        }

        /// <summary>
        /// 修改设置控件的值
        /// </summary>
        /// <param name="el">XML对象</param>
        /// <param name="src">触发该操作的控件对象</param>
        public void EditMain(System.Xml.XmlElement el, Control src)
        {
            // After ImportData fills the form, AcceptChanges marks every detail row Unchanged and
            // drops rows marked Deleted, so change tracking starts from the loaded voucher. The
            // detail table must exist in the grid's DataSet.
            ImportData(el, src);
            if (InitFormClass.DGrid != null)
            {
                DataSet dsDetail = (DataSet)InitFormClass.DGrid.DataSource;
                //单据编辑后保存,本张单据明细变更不应判断为该单据本身发生变化
                dsDetail.Tables[ApplicationConstraints.DetailTableName].AcceptChanges();
            }
        }
        /// <summary>
        /// 删改设置控件的值
        /// </summary>
        /// <param name="el">XML对象</param>
        /// <param name="src">触发该操作的控件对象</param>
        public void DelMain(System.Xml.XmlElement el, Control src)
        {

            // Builds the main table from the current control values and asks for confirmation when
            // srcForm reports unsaved changes. It then marks the row deleted, clears the form
            // through ClearClick, and resets the saved/changed flags.
            DataSet ds = new DataSet();
            DataTable dt = CreateMainTable();

            PropertyInfo hasChangedProperty = this.GetPropertyInfo(srcForm, "HasChanged");
            // HasChanged is read through reflection and turned into a bool by
            // Tools.GetBoolColumnValue.
            bool HasChanged = Tools.GetBoolColumnValue(this.GetPropertyValue(srcForm, hasChangedProperty));
            if (HasChanged)
            {
                // Answering No returns before anything is cleared or flagged.
                if (RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0090) == DialogResult.No)
                {
                    return;
                }
            }

            // AcceptChanges turns the new row from Added into Unchanged. Deleting an Added row
            // would remove it outright, while an Unchanged row stays in the table with RowState
            // Deleted.
            dt.AcceptChanges();
            // Rows[0] always exists, because CreateMainTable adds exactly one row.
            dt.Rows[0].Delete();
            dt.TableName = "Main";
            ds.Tables.Add(dt);
            ds.ExtendedProperties.Add("TemplateID", InitFormClass.TemplateID);
            //删改则重填
            ClearClick(el, src);

            // ClearClick has already set these same flag values; they are written again here.
            HasChanged = false;
            Boolean HasSaved = true;
            this.SetControlProperty(srcForm, "HasChanged", HasChanged);
            this.SetControlProperty(srcForm, "HasSaved", HasSaved);
            dt.Dispose();
            ds.Dispose();
        }
        /// <summary>
        /// 建立主表结点
        /// </summary>
        /// <returns>XML结点</returns>
        private System.Xml.XmlElement CreateMainXml()
        {
            // Builds a header/row XML fragment with one element per direct child of srcForm, named
            // after the control and holding its ControlValue text. Only top-level controls are
            // visited; nested controls are not.
            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            doc.LoadXml("<?xml version='1.0' encoding='gb2312' ?><root><header TableName='mainTable'><row> </row> </header></root>");

            System.Xml.XmlElement rootNode = (System.Xml.XmlElement)doc.DocumentElement.SelectSingleNode("//row");
            foreach (Control c in srcForm.Controls)
            {
                // Types are filtered by substring of the full type name, so any type whose name
                // contains "Grid", "Tree", "ListView" or "ExButton" is skipped, as is exactly
                // System.Windows.Forms.Label.
                string sName = c.GetType().ToString();
                if (sName.IndexOf("ExButton") < 0 && sName.IndexOf("Grid") < 0
                    && sName != "System.Windows.Forms.Label" && sName.IndexOf("Tree") < 0
                    && sName.IndexOf("ListView") < 0)
                {
                    // The control name becomes an XML element name, so it must be a non-empty,
                    // valid XML name.
                    System.Xml.XmlElement node = doc.CreateElement(c.Name);
                    // Every control that passes the filter must expose ControlValue, because
                    // GetPropertyValue needs a non-null PropertyInfo.
                    PropertyInfo controlValueProperty = this.GetPropertyInfo(c, "ControlValue");
                    string controlValue = this.GetPropertyValue(c, controlValueProperty);
                    node.InnerText = controlValue;
                    rootNode.AppendChild(node);
                }
                if (c.GetType().ToString() == "System.Windows.Forms.ExUltraGrid")
                {
                    ExUltraGrid grid = (ExUltraGrid)c;
                }

            }
            // The root element is returned, not the row element that was filled.
            return doc.DocumentElement;
        }
        /// <summary>
        /// 建立主表数据源datatable
        /// </summary>
        /// <returns></returns>
        public DataTable CreateMainTable()
        {
            // Example: a text box named txtCode whose ControlValue is "A01" produces a string
            // column "txtCode" with "A01" in the single row. Two value controls with the same name
            // would make Columns.Add throw DuplicateNameException.
            DataTable dt = new DataTable("Main");
            SetControlColumnName(dt, srcForm);
            DataRow dr = dt.NewRow();
            SetControlValue(dr, srcForm);
            dt.Rows.Add(dr);
            return dt;

        }
        /// <summary>
        /// 建立主表架构
        /// </summary>
        private void SetControlColumnName(DataTable dt, Control src)
        {
            // With no value controls the table has no columns; CreateMainTable still adds one
            // empty row.
            ValueControls controls = GetValueControls(src);
            if (controls == null)
            {
                return;
            }
            while (controls.MoveNext())
            {
                string sName = controls.CurrentControl.Name;
                if (sName != "")
                {
                    Control c = controls.CurrentControl;
                    PropertyInfo controlValueProperty = this.GetPropertyInfo(c, "ControlValue");
                    // Controls without a ControlValue property get no column. SetControlValue uses
                    // the same test, so every value it writes has a matching column.
                    if (controlValueProperty != null)
                    {
                        // Every column is typed String, whatever type the control's value has.
                        DataColumn dc = new DataColumn(c.Name, typeof(System.String));
                        dt.Columns.Add(dc);
                    }
                }
            }

        }
        /// <summary>
        /// 建立主表架构
        /// </summary>
        private void SetControlValue(DataRow dr, Control src)
        {
            ValueControls controls = GetValueControls(src);
            if (controls == null)
            {
                return;
            }

            while (controls.MoveNext())
            {
                string sName = controls.CurrentControl.Name;
                if (sName != "")
                {
                    Control c = controls.CurrentControl;
                    PropertyInfo controlValueProperty = this.GetPropertyInfo(c, "ControlValue");
                    if (controlValueProperty != null)
                    {
                        string columnValue = Convert.ToString(this.GetPropertyValue(c, controlValueProperty));
                        // This indexer relies on the column created by SetControlColumnName for
                        // the same name.
                        dr[c.Name] = columnValue;
                    }
                }
            }
        }
        private void ClearAllValue()
        {
            //清部分控件内容
            if (InitFormClass.ExTree != null)
            {
                // The previous sibling is used only when both the selected node and that sibling
                // exist. Otherwise the first root node's Tag is read, so a present tree needs at
                // least one root node whose Tag is non-null.
                if (InitFormClass.ExTree.SelectedNode != null && InitFormClass.ExTree.SelectedNode.PrevNode != null)
                {
                    string s = InitFormClass.ExTree.SelectedNode.PrevNode.Tag.ToString();
                }
                else
                {
                    string s = InitFormClass.ExTree.Nodes[0].Tag.ToString();
                }
            }

            // Controls flagged with Isclear are cleared after the tree is examined.
            ClearControlValue();
        }
        /// <summary>
        /// 清空设置了属性Isclear的控件的值
        /// </summary>
        private void ClearControlValue()
        {

            // Walks ControlsList by index instead of MoveNext and, unlike the frmMain overload,
            // does not skip unnamed controls.
            ValueControls controls = GetValueControls(srcForm);
            if (controls == null)
            {
                return;
            }
            for (int i = 0; i < controls.ControlsList.Count; i++)
            {
                // Each list entry must be a Control; a null from the cast would make GetType
                // throw.
                Control c = controls.ControlsList[i] as Control;
                string cType = c.GetType().ToString();
                PropertyInfo clearControlProperty = this.GetPropertyInfo(c, "Isclear");
                if (clearControlProperty != null)
                {
                    string isClear = this.GetPropertyValue(c, clearControlProperty);
                    // Only the exact string "1" triggers clearing. An Isclear of int 1 becomes "1"
                    // and is cleared, while a bool true becomes "True" and is not.
                    if (isClear == "1")
                    {
                        // Clear is called by reflection with no arguments, so the control needs a
                        // public parameterless Clear method; otherwise MissingMethodException is
                        // thrown.
                        c.GetType().InvokeMember("Clear", System.Reflection.BindingFlags.InvokeMethod, null, c, null);
                    }
                }
            }
        }

        /// <summary>
        /// 清空设置了属性Isclear的控件的值
        /// </summary>
        /// <param name="oMain">主窗体</param>
        private void ClearControlValue(frmMain oMain)
        {
            // Same Isclear rule as the other overload, but it walks the frmMain's controls through
            // MoveNext and skips controls with an empty name.
            ValueControls controls = GetValueControls(oMain);
            if (controls == null)
            {
                return;
            }
            while (controls.MoveNext())
            {
                string sName = controls.CurrentControl.Name;
                if (sName != "")
                {
                    Control c = controls.CurrentControl;
                    string cType = c.GetType().ToString();
                    PropertyInfo clearControlProperty = this.GetPropertyInfo(c, "Isclear");
                    if (clearControlProperty != null)
                    {
                        string isClear = this.GetPropertyValue(c, clearControlProperty);
                        if (isClear == "1")
                        {
                            c.GetType().InvokeMember("Clear", System.Reflection.BindingFlags.InvokeMethod, null, c, null);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 找到一个控件的属性并返回供设置
        /// </summary>
        /// <param name="src"></param>
        /// <param name="prop"></param>
        /// <returns></returns>
        private string GetPropertyValue(Control src, PropertyInfo prop)
        {
            // prop must be non-null, and the property value must be non-null for ToString. Values
            // arrive as text, for example a bool as "True".
            return prop.GetValue(src, null).ToString();
        }
        /// <summary>
        /// 设置控件的某属性的值
        /// </summary>
        /// <param name="src"></param>
        /// <param name="PropertyName"></param>
        /// <param name="PropertyValue"></param>
        public void SetControlProperty(System.Windows.Forms.Control src, string PropertyName, object PropertyValue)
        {
            // A property the control does not have is ignored without error.
            PropertyInfo prop = this.GetPropertyInfo(src, PropertyName);
            if (prop == null) return;
            // The incoming value is converted to the property's declared type before SetValue.
            prop.SetValue(src, GetObjectValue(prop.PropertyType, PropertyValue), null);
        }

        /// <summary>
        /// 返回object
        /// </summary>
        /// <param name="t"></param>
        /// <param name="PropertyValue"></param>
        /// <returns></returns>
        private object GetObjectValue(Type t, object PropertyValue)
        {
            // Conversion is chosen by full type name; for example, "12" for an Int32 property
            // becomes 12. DateTime and Double parsing uses the current culture. Any type not
            // listed receives a string, so a property of another non-string type makes SetValue
            // throw ArgumentException.
            switch (t.ToString())
            {
                case "System.Boolean":
                    return Tools.GetBoolColumnValue(PropertyValue.ToString());
                case "System.DateTime":
                    return System.DateTime.Parse(PropertyValue.ToString());
                case "System.Int32":
                    return int.Parse(PropertyValue.ToString());
                case "System.Double":
                    return double.Parse(PropertyValue.ToString());
                case "System.Data.DataSet":
                    // A DataSet is passed through unchanged, so the property receives the same
                    // instance.
                    return PropertyValue;
                default:
                    return PropertyValue.ToString();
            }
        }

        public PropertyInfo GetPropertyInfo(Control src, string propertyName)
        {
            if (src == null)
            {
                return null;
            }

            // GetProperty matches public properties by exact name. Two public properties with that
            // name, for example a hiding property of a different type, make it throw
            // AmbiguousMatchException.
            return src.GetType().GetProperty(propertyName);
        }

        /// <summary>
        ///  清空主表和从表的内容,并把相应的HasChanged和HasSaved属性值改变
        /// </summary>
        /// <param name="el">XML对象</param>
        /// <param name="src">触发该操作的控件对象</param>
        public void ClearClick(System.Xml.XmlElement el, Control src)
        {
            // The grid's DataSet is taken from DGrid when it exists, and from the list grid's
            // inner DBGrid otherwise. The detail, serial number, saving card and gift token tables
            // are emptied only when they exist and have rows. Rows.Clear removes rows without
            // marking them Deleted, so no deletions remain to be tracked.
            DataSet ds = null;
            bool bForm = false;
            ExUltraGrid listGrid = null;

            if (InitFormClass.DGrid != null)
            {
                ds = (DataSet)InitFormClass.DGrid.DataSource;
                bForm = true;
            }
            else if (InitFormClass.ListGrid != null)
            {
                // `as DataSet` leaves ds null for any other data source, and then no table is
                // cleared.
                listGrid = ((ExPageGrid)InitFormClass.ListGrid).DBGrid;
                ds = listGrid.DataSource as DataSet;
                bForm = false;
            }
            if (ds != null && ds.Tables.Contains(ApplicationConstraints.DetailTableName) && ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count > 0)
            {
                //清除从表数据
                ds.Tables[ApplicationConstraints.DetailTableName].Rows.Clear();
                // The list grid is rebound and sent back to page 1 only when detail rows were
                // actually removed.
                if (bForm == false)
                {
                    ((ExPageGrid)InitFormClass.ListGrid).DataBind();
                    ((ExPageGrid)InitFormClass.ListGrid).PageNum = 1;
                }
            }
            if (ds != null && ds.Tables.Contains(ApplicationConstraints.SerialNoTableName) && ds.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count > 0)
            {
                //清除序列号数据
                ds.Tables[ApplicationConstraints.SerialNoTableName].Rows.Clear();
            }
            if (ds != null && ds.Tables.Contains(ApplicationConstraints.SavingCardNOTableName) && ds.Tables[ApplicationConstraints.SavingCardNOTableName].Rows.Count > 0)
            {
                //清除储蓄卡卡号数据
                ds.Tables[ApplicationConstraints.SavingCardNOTableName].Rows.Clear();
            }
            if (ds != null && ds.Tables.Contains(ApplicationConstraints.UnSerialGiftToKenNoTableName) && ds.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Rows.Count > 0)
            {
                //清除通用礼券明细表
                ds.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Rows.Clear();
            }

            //清空控件内容
            ClearControlValue();
            //赋值HasSaved和HasChanged属性
            this.SetControlProperty(srcForm, "HasSaved", true);
            // With HasSaved true and HasChanged false, the next DelMain call skips its
            // unsaved-changes prompt.
            this.SetControlProperty(srcForm, "HasChanged", false);

        }
        public void ClearSource(System.Xml.XmlElement el, Control src)
        {
            // The type must be exactly frmList, because Equals on the runtime type does not match
            // subclasses.
            if (!srcForm.GetType().Equals(typeof(frmList)))
            {
                return;
            }
            frmList frmList = srcForm as frmList;
            if (frmList == null || frmList.FormEngine == null || frmList.FormEngine.sourceForm == null)
            {
                return;
            }
            // The list's source form must be a frmMain; only that form's detail grid rows are
            // cleared.
            frmMain frmMain = frmList.SourceForm as frmMain;
            if (frmMain == null)
            {
                return;
            }
            if (frmMain.FormEngine == null || frmMain.FormEngine.DGrid == null)
            {
                return;
            }
            else if (frmMain.FormEngine.DGrid != null)
            {
                // The main form's detail grid must be bound to a DataSet, or the cast throws.
                DataSet ds = (DataSet)frmMain.FormEngine.DGrid.DataSource;
                if (ds.Tables.Contains(ApplicationConstraints.DetailTableName))
                {
                    //清除从表数据
                    ds.Tables[ApplicationConstraints.DetailTableName].Rows.Clear();
                }
            }
            //清空控件内容
            ClearControlValue();
            //赋值HasSaved和HasChanged属性
            this.SetControlProperty(srcForm, "HasSaved", true);
            // The control clearing and flags above act on srcForm, the list form; the only thing
            // touched on the source frmMain is its detail rows.
            this.SetControlProperty(srcForm, "HasChanged", false);
        }
        public void UpdateTotal(System.Xml.XmlElement el, Control srcControl)
        {

            ExUltraGrid grid = InitFormClass.DGrid;

            DataSet ds = (DataSet)(grid.DataSource);
            DataTable dt = ds.Tables[ApplicationConstraints.DetailTableName];


        }

        /// <summary>
        /// 从从表中装入一行内容到主表
        /// </summary>
        /// <param name="el">XML对象</param>
        /// <param name="srcControl">触发该操作的控件对象</param>
        public void EditDetail(System.Xml.XmlElement el, Control srcControl)
        {
            // Works out which grid row is current, counting only rows not marked Deleted. It
            // checks CanDoNextOperation on that row, then hands off to AddNewDetail with true.
            DataSet ds = null;
            //窗口包含从表(FormMain)
            ExUltraGrid grid = null;
            Type type = InitFormClass.MainForm.GetType();
            string s = type.Name;
            // Compares the exact class name of the main form, so subclasses of frmList take the
            // else branch.
            if (s == "frmList")
            {
                grid = ((ExPageGrid)InitFormClass.ListGrid).DBGrid;
                if (grid.
                    DataSource != null)
                {
                    //list窗口grid.DataSource不为空时,将该表数据赋给InitFormClass,防止出现修改数据源
                    InitFormClass.DGrid.DataSource = grid.DataSource;
                }
            }
            else
            {
                grid = InitFormClass.DGrid;
            }
            FilterEmptyRows(grid);
            ds = grid.DataSource as DataSet;
            // If the chosen grid is not bound to a DataSet, DGrid's DataSet is used instead.
            if (ds == null)
            {
                ds = (DataSet)(InitFormClass.DGrid.DataSource);
            }
            DataTable dt = ds.Tables[ApplicationConstraints.DetailTableName];

            if (dt.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0091);
                return;
            }
            // -1 means the grid has no current row.
            if (grid.CurrentRowIndex == -1)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0092);
                return;
            }
            DataRow drCur = null;
            //找到该行
            int iNo = 0;
            // Deleted rows are still in Rows but are not displayed, so they are skipped to line up
            // with the grid index. Example: rows [A, B(deleted), C] with CurrentRowIndex 1 gives
            // A=0, B skipped, C=1, so C is selected.
            foreach (DataRow dr in dt.Rows)
            {
                if (dr.RowState != DataRowState.Deleted)
                {
                    if (iNo == grid.CurrentRowIndex)
                    {
                        drCur = dr;
                        break;
                    }
                    iNo++;
                }
            }

            string strErrMsg = "";
            // drCur is null when CurrentRowIndex is beyond the count of non-deleted rows.
            if (!CanDoNextOperation(drCur, el, ref strErrMsg))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0093 + strErrMsg);
                return;
            }
            AddNewDetail(el, srcControl, true);
        }
        /// <summary>
        /// 设置控件数据源
        /// </summary>
        /// <param name="no"></param>
        private void SetControlDataSource(System.Xml.XmlNode no)
        {
            // Reads the target control name, control type and source mode from the node's
            // attributes. It then rebuilds that control's InitParams under the DetailControl
            // section of doc, using the tree in InitFormClass.ExTree.
            string sControlName = no.Attributes["控件名称"].Value;
            string sControlType = no.Attributes["控件类型"].Value;
            string sDataSource = no.Attributes["来源"].Value;
            // Selects the first Control element under any DetailControl whose NAME child has a
            // Value attribute equal to the control name.
            System.Xml.XmlNode control = doc.DocumentElement.SelectSingleNode("//DetailControl/Control[./NAME[@Value='" + sControlName + "']]");
            if (control != null)
            {
                System.Xml.XmlNode initParams = control.SelectSingleNode("InitParams");
                // A missing InitParams is created with a Value attribute. An existing one is
                // emptied by RemoveAll, which removes its attributes as well as its children.
                if (initParams == null)
                {
                    initParams = InitFormClass.dom.CreateElement("InitParams");
                    System.Xml.XmlAttribute xmlAtt = InitFormClass.dom.CreateAttribute("Value");
                    xmlAtt.Value = "列表";
                    initParams.Attributes.Append(xmlAtt);
                    control.AppendChild(initParams);
                }
                else
                {
                    initParams.RemoveAll();
                }
                // For the combo box type, each chosen tree node becomes an Items entry. The four
                // source modes are: leaves under the first root; all descendants of the first
                // root; siblings of the selected node; or, by default, leaves under the selected
                // node or else under its parent.
                if (sControlType == "组合框")
                {
                    TreeNode tnSelected = InitFormClass.ExTree.SelectedNode;

                    if (sDataSource == "最后一层节点")
                    {
                        // Only descendants are added; the first root node itself never becomes an
                        // item.
                        GetAllLastNode(InitFormClass.ExTree.Nodes[0], initParams);
                    }
                    else if (sDataSource == "所有节点")
                    {
                        GetAllNode(InitFormClass.ExTree.Nodes[0], initParams);
                    }
                    else if (sDataSource == "本层所有节点")
                    {
                        //本层所有节点：如果当前节点的父节点为空，则获得所有节点
                        if (tnSelected != null && tnSelected.Parent != null)
                        {

                            // Only the selected node and its siblings are added, not their
                            // children.
                            foreach (TreeNode node in tnSelected.Parent.Nodes)
                            {
                                GetDataSource(node, initParams);
                            }
                        }
                        else
                        {
                            GetAllLastNode(InitFormClass.ExTree.Nodes[0], initParams);
                            return;
                        }
                    }
                    else
                    {
                        if (tnSelected != null && tnSelected.Parent != null)
                        {
                            if (tnSelected.Nodes.Count > 0)
                            {
                                GetAllLastNode(tnSelected, initParams);
                            }
                            else
                            {
                                GetAllLastNode(tnSelected.Parent, initParams);
                            }
                        }
                        else
                        {
                            GetAllLastNode(InitFormClass.ExTree.Nodes[0], initParams);
                        }
                    }
                }
                else
                {
                    // For any other control type, InitParams' Value attribute is set to the
                    // selected node's Tag, falling back to the first root node's Tag when nothing
                    // is selected.
                    TreeNode tnSelected = InitFormClass.ExTree.SelectedNode;
                    if (tnSelected == null)
                        tnSelected = InitFormClass.ExTree.Nodes[0];
                    if (tnSelected != null)
                    {
                        XmlElement menuSelected = (XmlElement)initParams;
                        menuSelected.SetAttribute("Value", tnSelected.Tag.ToString());
                    }
                    else
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0094);
                    }
                }
            }
            else
            {
                // The warning names the control that could not be found in the configuration.
                RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0095, sControlName));
            }
        }
        /// <summary>
        /// 判断主表或从表某列的和是否小于某值
        /// </summary>
        /// <param name="el"></param>
        /// <param name="src"></param>
        private int JudgeGridTotal(System.Xml.XmlElement el, Control src)
        {
            //首先判断第几列  如果第一列为true 则增加 如果第一列为false 则减去
            string firstcol = el.GetAttribute("FirstCol");
            // Sums SecondCol over the non-deleted detail rows, adding the value when FirstCol is
            // true and subtracting it otherwise. It then appends OpExpress to the total and
            // evaluates the result. When the expression is true, or when the detail table is
            // missing or empty, the node goes to DealNodeEvent and its result is returned;
            // otherwise the method returns 1.
            string secondcol = el.GetAttribute("SecondCol");
            string opExpress = el.GetAttribute("OpExpress");
            double dTotal = 0;
            DataSet dsMain = (DataSet)InitFormClass.DGrid.DataSource;
            DataTable dtMain = dsMain.Tables[ApplicationConstraints.DetailTableName];
            if (dtMain == null)
            {
                return DealNodeEvent(el, src);
            }
            if (dtMain.Rows.Count < 1)
            {
                return DealNodeEvent(el, src);
            }
            bool bDC = false;
            foreach (DataRow dr in dtMain.Rows)
            {
                if (dr.RowState != DataRowState.Deleted)
                {
                    // A DBNull flag counts as false, so its amount is subtracted.
                    bDC = GetBoolColValue(dr[firstcol]);
                    if (bDC)
                    {
                        dTotal += GetDoubleColValue(dr[secondcol]);
                    }
                    else
                    {
                        dTotal -= GetDoubleColValue(dr[secondcol]);
                    }
                }
            }
            // Example: rows (true, 10) and (false, 3) give a total of 7. OpExpress "<5" forms
            // "7<5", which evaluates false, so the method returns 1.
            bDC = Convert.ToBoolean(Tools.NavigateExpress(dTotal.ToString() + opExpress));
            if (bDC)
            {
                return DealNodeEvent(el, src);
            }
            return 1;
        }

        //获取字段的string型的值,可空
        private string GetStringColValue(object oValue)
        {
            // Only DBNull maps to ""; any other value uses ToString.
            if (oValue == (object)System.DBNull.Value)
            {
                return "";
            }
            return oValue.ToString();
        }
        //获取字段的bool型的值,可空
        private bool GetBoolColValue(object oValue)
        {
            // DBNull maps to false. Otherwise Convert.ToBoolean accepts booleans, "True"/"False"
            // text, and numbers, where non-zero is true.
            if (oValue == (object)System.DBNull.Value)
            {
                return false;
            }
            return System.Convert.ToBoolean(oValue);
        }
        //获取字段的double型的值,可空
        private double GetDoubleColValue(object oValue)
        {
            if (oValue == (object)System.DBNull.Value)
            {
                return 0;
            }
            // DBNull maps to 0, so empty amounts add nothing to a total.
            return System.Convert.ToDouble(oValue);
        }

        /// <summary>
        /// 获得所有节点
        /// </summary>
        /// <param name="node"></param>
        /// <param name="xmlNode"></param>
        private void GetAllNode(TreeNode node, XmlNode xmlNode)
        {
            // Pre-order walk: every node below the start node is added, each parent before its
            // children. For a root R with children A(A1, A2) and B, the items are A, A1, A2, B.
            foreach (TreeNode nodeChild in node.Nodes)
            {
                GetDataSource(nodeChild, xmlNode);
                if (nodeChild.Nodes.Count > 0)
                    GetAllNode(nodeChild, xmlNode);
            }
        }
        /// <summary>
        /// 获得所有最后一层节点
        /// </summary>
        /// <param name="node"></param>
        /// <param name="xmlNode"></param>
        private void GetAllLastNode(TreeNode node, XmlNode xmlNode)
        {
            // Only leaves are added. For the same tree R(A(A1, A2), B), the items are A1, A2, B.
            foreach (TreeNode nodeChild in node.Nodes)
            {
                if (nodeChild.Nodes.Count > 0)
                {
                    GetAllLastNode(nodeChild, xmlNode);
                }
                else
                {
                    GetDataSource(nodeChild, xmlNode);
                }
            }
        }
        /// <summary>
        /// 将节点的Text和Tag填入组合框的数据源文档结构中
        /// </summary>
        /// <param name="node"></param>
        /// <param name="no"></param>
        void GetDataSource(TreeNode node, XmlNode no)
        {
            // Each item holds Display set to the node text and Value set to the node's Tag, which
            // must be non-null. The elements are created in InitFormClass.dom, so no must belong
            // to that document.
            XmlElement el = InitFormClass.dom.CreateElement("Items");
            XmlElement ele = InitFormClass.dom.CreateElement("Display");
            ele.InnerText = node.Text;
            el.AppendChild(ele);
            ele = InitFormClass.dom.CreateElement("Value");
            ele.InnerText = node.Tag.ToString();
            el.AppendChild(ele);
            no.AppendChild(el);
        }

        #region 列表收发货
        /// <summary>
        /// 显示单据
        /// </summary>
        /// <param name="no"></param>
        /// <param name="src"></param>
        public void ListReceipt(XmlElement no, Control src)
        {
            // Passes "List" as the mode to ShowData.
            ShowData("List", no);
        }
        /// <summary>
        /// 编辑单据
        /// </summary>
        /// <param name="no"></param>
        /// <param name="src"></param>
        public void EditReceipt(XmlElement no, Control src)
        {
            // Passes "Edit" as the mode to ShowData.
            ShowData("Edit", no);
        }

        public void DeleteReceipt(XmlElement no, Control src)
        {
            DelReceipt(no, src);
        }
        //处理OperateDelVoucher（无提示信息）
        public int DealDelNode(XmlElement no, Control src, ref string sTemplateID, ref string sOperatorField)
        {
            // DataSourceLink sets sTemplateID and 操作字段 sets sOperatorField. Every other child
            // element calls DealNodeEvent on the whole parent node, so that call runs once per
            // unrecognized child and res keeps the last result, or 0 if there was none.
            // Non-element children are skipped.
            int res = 0;
            foreach (XmlNode nChild in no.ChildNodes)
            {
                XmlElement nChildOfDelVoucher = nChild as XmlElement;
                if (nChildOfDelVoucher == null) continue;
                switch (nChild.Name)
                {
                    case "DataSourceLink":
                        sTemplateID = Tools.GetStringAttribute(nChildOfDelVoucher, "Value");
                        break;
                    case "操作字段":
                        sOperatorField = Tools.GetStringAttribute(nChildOfDelVoucher, "Value");
                        break;
                    default://其他子节点拘于各基类DealNodeEvent()方法进行相应处理 
                        res = DealNodeEvent(no, src);
                        break;
                }
            }
            return res;
        }
        //处理OperateDelVoucher（有提示信息）
        private int DealDelNode(XmlElement no, Control src, ref string sTemplateID, ref string sOperatorField, ref string strMsg, ref string strState)
        {
            // Also reads the 提示信息 message and the 提示状态 state. Because foreach casts every child to
            // XmlElement, a comment or text child throws InvalidCastException, so all children
            // must be elements.
            int res = 0;
            foreach (XmlElement nChild in no.ChildNodes)
            {
                switch (nChild.Name)
                {
                    case "DataSourceLink":
                        sTemplateID = Tools.GetStringAttribute(nChild, "Value");
                        break;
                    case "操作字段":
                        sOperatorField = Tools.GetStringAttribute(nChild, "Value");
                        break;
                    case "提示信息":
                        strMsg = Tools.GetStringAttribute(nChild, "Value");
                        break;
                    case "提示状态":
                        strState = Tools.GetStringAttribute(nChild, "Value");
                        break;
                    default://其他子节点拘于各基类DealNodeEvent()方法进行相应处理 
                        res = DealNodeEvent(no, src);
                        break;
                }
            }
            return res;
        }
        #endregion 列表收发货

    }
}
