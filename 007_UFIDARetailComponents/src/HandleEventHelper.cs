/*
 * Static helpers for the retail forms: they read and write values on the custom controls, find
 * controls by name inside forms, run externally configured methods through reflection, and build a
 * receipt form filled from a stored voucher. GetReceiptForm loads voucher data into a DataSet and
 * creates a frmMain from a template. DataBindAll then renames the main and detail tables and binds
 * the main fields through the template's MainControlDataSource settings, FindControl and
 * late-bound property sets. It passes the detail table to the form's BindDetail method and sums
 * the controls tagged "Cal:" through CalGridTotal. Control lookup depends on the form type.
 * Several methods catch exceptions and return an empty string or null instead of throwing.
 */
using System;
using System.Text;
using System.Data;
using System.Reflection;
using System.Xml;
using System.Windows.Forms;

using UFIDA.Retail.DataAccess;
using UFIDA.Retail.DBResource;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components
{
    /// <summary>
    ///	功能模型. 
    /// </summary>
    public class HandleEventHelper
    {
        #region 公共静态方法
        /// <summary>
        /// 得到控件文本值
        /// </summary>
        /// <param name="controlSource"></param>
        /// <returns></returns>
        public static string GetControlText(Control controlSource)
        {
            // A null control gives an empty string instead of throwing.
            if (controlSource == null)
            {
                return string.Empty;
            }
            // Matches on the runtime type's short name rather than on type tests, so a subclass
            // with its own name falls through to the default case and returns empty.
            string controlType = controlSource.GetType().Name;
            string value = string.Empty;
            try
            {
                switch (controlType)
                {
                    case "ExComboBox":
                        // ExComboBox gives MyText here, while GetControlValues reads ControlValue.
                        // The two methods also differ for ExNoBorderLabel and ExCheckedListBox, so
                        // pick the one whose mapping the caller needs.
                        value = ((ExComboBox)controlSource).MyText;
                        break;
                    case "ExTextBox":
                        value = ((ExTextBox)controlSource).ControlValue;
                        break;
                    case "RefControl":
                        value = ((RefControl)controlSource).ControlValue;
                        break;
                    case "MyText":
                        value = ((RefControl)controlSource).MyText;
                        break;
                    case "BackText":
                        value = ((RefControl)controlSource).BackText;
                        break;
                    case "ExNumbericText":
                    // Both spellings of the type name map to the same ExNumbericText cast.
                    case "ExNumericText":
                        value = ((ExNumbericText)controlSource).ControlValue;
                        break;
                    case "ExLabel": 
                        value = ((ExLabel)controlSource).ControlValue;
                        break;
                    case "ExDatePicker":
                         value = ((ExDatePicker)controlSource).ControlValue;
                         break;
                    case "ExNoBorderLabel":
                        value = ((ExNoBorderLabel)controlSource).ControlValue;
                        break;
                    case "ExCheckedListBox":
                        value = ((ExCheckedListBox)controlSource).Text;
                        break;
                    default:
                        value = string.Empty;
                        break;
                }
            }
            catch (Exception exc)
            {
                // If a cast or a property getter throws, value is still the empty string it
                // started with, so the caller gets "" after the message is logged.
                Logger.WriteLine(exc.Message);
            }
            return value;
        }

        /// <summary>
        /// 根据控件标题取情况
        /// </summary>
        /// <param name="cControl"></param>
        /// <returns></returns>
        public static string GetControlCaption(Control cControl)
        {
            string ControlCaption = "";

            try
            {
                // Reads a public Caption property through late binding. A control without one, a
                // non-string result or a null control throws inside the try, and the result stays
                // "".
                ControlCaption = (string)cControl.GetType().InvokeMember("Caption", BindingFlags.GetProperty, null, cControl, null);
            }
            catch
            {

            }

            return ControlCaption;
        }

        /// <summary>
        /// 根据不同类型空间设置控件字符串值
        /// </summary>
        /// <param name="control">控件</param>
        public static string GetControlValue(Control control)
        {
            // There is no null check here, so a null control throws at GetType before
            // GetControlValues' try block is reached.
            string controlType = control.GetType().Name;
            return GetControlValues(control, controlType);
        }

        /// <summary>
        /// 根据不同类型空间按控件类型取控件字符串值
        /// </summary>
        /// <param name="controlSource">控件</param>
        /// <param name="strControlType">控件类型</param>
        public static string GetControlValues(Control controlSource, string strControlType)
        {
            string values;
            try
            {
                // The caller passes the type key, so passing "MyText" or "BackText" for a
                // RefControl reads those properties instead of ControlValue.
                switch (strControlType)
                {
                    case "ExComboBox":
                        values = ((ExComboBox)controlSource).ControlValue;
                        break;
                    case "ExTextBox":
                        values = ((ExTextBox)controlSource).ControlValue;
                        break;
                    case "RefControl":
                        values = ((RefControl)controlSource).ControlValue;
                        break;
                    case "MyText":
                        values = ((RefControl)controlSource).MyText;
                        break;
                    case "BackText":
                        values = ((RefControl)controlSource).BackText;
                        break;
                    case "ExNumbericText":
                    case "ExNumericText":
                        values = ((ExNumbericText)controlSource).ControlValue;
                        break;
                    case "ExLabel":
                        values = ((ExLabel)controlSource).ControlValue;
                        break;
                    case "ExNoBorderLabel":
                        values = ((ExNoBorderLabel)controlSource).MyText;
                        break;
                    case "ExCheckedListBox":
                        values = ((ExCheckedListBox)controlSource).ControlValue;
                        break;
                    case "ExDatePicker":
                        values = ((ExDatePicker)controlSource).ControlValue;
                        break;
                    default:
                        values = string.Empty;
                        break;
                }
            }
            catch
            {
                // Any failure, including a key that names the wrong control type for the cast,
                // returns an empty string without logging.
                values = string.Empty;
            }
            return values;
        }


        /// <summary>
        /// 从给定的窗体中按名称取控件【支持MainForm窗体，含TAB标签后的界面窗体】
        /// </summary>
        /// <param name="ControlName"></param>
        /// <param name="FindForm"></param>
        /// <returns></returns>
        public static Control FindControl(string ControlName, Form FindForm)
        {
            // The first matching type test wins. frmMain uses the shallow, case-insensitive
            // search. FrmBase, frmModify, frmDetail and frmList use the recursive, case-sensitive
            // GetControlByName.
            if (FindForm is frmMain)
            {
                return FindControlFromMainForm(ControlName, FindForm);
            }
            else if (FindForm is FrmBase)
            {
                return GetControlByName(ControlName, FindForm);
            }
            else if (FindForm is frmModify)
            {
                return GetControlByName(ControlName, FindForm);
            }
            else if (FindForm is frmDetail)
            {
                return GetControlByName(ControlName, FindForm);
            }
            else if (FindForm is frmList)
            {
                return GetControlByName(ControlName, FindForm);
            }

            //找属性是OwnValueControls的属性
            ValueControls ctrls = GetValueControls(FindForm);
            if (ctrls == null) return null;

            // GetValueControls has already rewound the collection. The name comparison here is
            // case-sensitive.
            while (ctrls.MoveNext())
            {
                Control c = ctrls.CurrentControl;
                if (c.Name == ControlName)
                {
                    return c;
                }
            }
            return null;
        }


        /// <summary>
        /// 按属性类名取控件集是OwnValueControls的属性
        /// </summary>
        /// <param name="src"></param>
        /// <returns></returns>
        public static ValueControls GetValueControls(Control src)
        {
            
            // The property is found by name, so any control with a public OwnValueControls
            // property works. The property must hold a ValueControls, or the cast below throws.
            PropertyInfo pi = src.GetType().GetProperty("OwnValueControls");
            if (pi == null) return null;

            ValueControls ctrls = (ValueControls)pi.GetValue(src, null);
            if (ctrls == null) return null;

            // Rewinds the cursor so that callers can walk the collection with a MoveNext loop from
            // the start.
            ctrls.MoveFirst();
            return ctrls;
        }

        /// <summary>
        /// 支持MainForm窗体【查找控件】
        /// </summary>
        /// <param name="ControlName">控件名字</param>
        /// <param name="FindForm">控件所在窗体</param>
        /// <returns></returns> 
        public static Control FindControlFromMainForm(string ControlName, Form FindForm)
        {
            // Looks only at direct children and at one level inside Panel children. Controls
            // nested deeper, or inside non-Panel containers, are not found. Names are compared
            // case-insensitively through ToLower.
            foreach (Control tempControl in FindForm.Controls)
            {
                if (tempControl.Name.ToLower() == ControlName.ToLower())
                {
                    return tempControl;
                }
                if (tempControl is Panel)
                {
                    foreach (Control temp_controlPanel in tempControl.Controls)
                    {
                        if (temp_controlPanel.Name.ToLower() == ControlName.ToLower())
                        {
                            return temp_controlPanel;
                        }
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// 得到主窗体容器
        /// </summary>
        /// <returns></returns>
        public static System.Windows.Forms.Control.ControlCollection GetMainControlContainerFromMainForm(Form form)
        {
            // Only a frmMain has this container; null or any other form gives null.
            if (form == null) return null;
            if (!(form is frmMain))
            {
                return null;
            }

            frmMain frm = (frmMain)form;
            // Searched recursively by the exact, case-sensitive name "maincontrolcontainer".
            Control mainContainerPanel = GetControlByName("maincontrolcontainer", frm);
            return mainContainerPanel.Controls;
        }

        /// <summary>
        /// 得到总计panel容器
        /// </summary>
        /// <param name="form"></param>
        /// <returns></returns>
        public static System.Windows.Forms.Control.ControlCollection GetTotalControlContainerFromMainForm(Form form)
        {
            if (form == null) return null;
            if (!(form is frmMain))
            {
                return null;
            }

            frmMain frm = (frmMain)form;
            Control tailerPanel = GetControlByName("tailerPanel", frm);
            // A frmMain without a tailerPanel gives null rather than an empty collection.
            if (tailerPanel == null)
            {
                return null;
            }
            return tailerPanel.Controls;
        }

        #region 按控件父容器得到控件 
        
        /// <summary>
        /// 按控件父容器得到控件
        /// </summary>
        /// <param name="controlName"></param>
        /// <param name="containerControl"></param>
        /// <returns></returns>
        public static Control GetControlByName(string controlName, Control containerControl)
        {
            // Depth-first search where each child is tested before its own children, in Controls
            // order. Example: with Controls = [panel1 containing txtA, txtA], the txtA inside
            // panel1 is returned, because panel1 is searched before the loop reaches the top-level
            // txtA.
            if (containerControl == null) return null;
            Control c;
            foreach (Control ctr in containerControl.Controls)
            {
                if (ctr.Name == controlName)
                {
                    return ctr;
                }
                // Recurses only into controls that have children, which keeps the walk to
                // containers.
                if (ctr.Controls.Count != 0)
                {
                    c = GetControlByName(controlName, ctr);
                    if (c != null)
                        return c;
                }
            }
            return null;
        }

        #endregion

        #region 调用方法
 
        /// <summary>
        /// 调用指定方法
        /// </summary>
        /// <param name="configNode">指定节点</param>
        /// <param name="parameters">参数列表</param>
        /// <returns>方法的返回值</returns>
        public static object CallMethod(XmlNode configNode, params object[] parameters)
        {
            try
            {
                // The node must carry assemblyName, typeName and methodName attributes. A missing
                // one throws NullReferenceException, which is logged, and the method returns null.
                string assemblyName = configNode.Attributes["assemblyName"].Value;
                string typeName = configNode.Attributes["typeName"].Value;
                string methodName = configNode.Attributes["methodName"].Value;
                // Assembly.Load takes an assembly name, not a file path.
                Assembly assembly = Assembly.Load(assemblyName);
                Type t = assembly.GetType(typeName);
                // The lookup is by name only. An overloaded method name throws
                // AmbiguousMatchException, and a missing type or method leaves t or mi null. Both
                // cases end in the catch.
                MethodInfo mi = t.GetMethod(methodName);
                // A new instance is created on every call, so the type needs a public
                // parameterless constructor and keeps no state between calls. For a static method
                // the instance is created anyway and ignored by Invoke.
                object instance = Activator.CreateInstance(t);
                return mi.Invoke(instance, parameters);
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
                // A failed call and a method that returns null look the same to the caller.
                return null;
            }
        }

        #endregion 调用方法

        #region 调用外部的方法

        /// <summary>
        /// 表单初始化时激活外部方法
        /// </summary>
        /// <param name="form">表单</param>
        /// <param name="configNode">外部方法集节点</param>
        public static void InitFormEvents(Form form, XmlNode configNode)
        {
            string name = form.GetType().Name;
            // Event settings are keyed by the form's class short name: a form of type frmMain is
            // looked up at /Data/Events/frmMain from the document root.
            string xPath = string.Format("/Data/Events/{0}", name);

            XmlNode node = configNode.SelectSingleNode(xPath);
            if (node != null)
            {
                // The FormInitialized child carries the assembly, type and method attributes that
                // CallMethod reads.
                XmlNode subnode = node.SelectSingleNode("FormInitialized");
                if (subnode != null)
                {
                    // The target method is called with (form, callargs), and callargs gives it the
                    // whole configuration node.
                    ExternalMethodCallArgs callargs = new ExternalMethodCallArgs();
                    callargs.ConfigNode = configNode;
                    CallMethod(subnode, form, callargs);
                }
            }
        }

        /// <summary>
        ///外部方法集激活
        /// </summary>
        /// <param name="form">表单</param>
        /// <param name="configNode">外部方法集节点</param>
        /// <param name="eventName">外部方法名</param>
        public static void FireFormEvent(Form form, XmlNode configNode, string eventName)
        {
            string name = form.GetType().Name;

            // Example: eventName "Saved" on a frmMain selects /Data/Events/frmMain/Saved. A
            // missing node means no handler is configured, and nothing happens.
            string xPath = string.Format("/Data/Events/{0}/{1}", name, eventName);
            XmlNode node = configNode.SelectSingleNode(xPath);
            if (node != null)
            {
                ExternalMethodCallArgs callargs = new ExternalMethodCallArgs();
                callargs.ConfigNode = configNode;

                // The return value of the external method is ignored.
                CallMethod(node, form, callargs);

            }
        }
        #endregion 调用外部的方法

        #region 得到小票窗体
        /// <summary>
        /// 得到小票窗体
        /// </summary>
        /// <param name="parimaryKey"></param>
        /// <param name="dataSourceName"></param>
        /// <param name="receiptTemplateName"></param>
        /// <returns></returns>
        public static Form GetReceiptForm(string parimaryKey, string dataSourceName, string receiptTemplateName, string title)
        {
            DataSet dataSource = new DataSet();

            // The connection string comes from the "SysConn" system parameter.
            SQLSource dataService = new SQLSource(SysPara.GetSysPara("SysConn").ToString());

            string strError = string.Empty;

            // The request is an XML element built by string concatenation, holding the data
            // template name and the key value as attributes. The result tables are filled into
            // dataSource.
            dataService.GetOneVoucherData("<Root TemplateName='"
                + dataSourceName
                + "' KeyValue='"
                + parimaryKey
                + "'/>", dataSource, out strError);

            // Any error text shows a warning, and no form is created.
            if (strError != "")
            {
                RetailMessageBox.ShowWarning(strError);
                return null;
            }


            try
            {

                // receiptTemplateName chooses the layout that frmMain builds.
                frmMain frmRec = new frmMain(null, receiptTemplateName);
                if (!string.IsNullOrEmpty(title))
                {
                    // "@Text" in title is replaced by the form's default caption. Example: title
                    // "Reprint - @Text" with frmRec.Text "Receipt" gives "Reprint - Receipt".
                    title = title.Replace("@Text", frmRec.Text);
                    frmRec.Text = title;
                }

                DataBindAll(dataSource, frmRec, receiptTemplateName);
                // Cleared after binding, because binding sets control properties. The freshly
                // loaded form then starts unchanged.
                frmRec.HasChanged = false;
                return frmRec;
            }
            catch (Exception e1)
            {
                // Any binding failure is logged and shown as a resource message, and no form is
                // returned.
                Logger.WriteLine(e1.Message);
                RetailMessageBox.Show(UFIDA_Retail_Components.RES_STR_INFO_0116);
                return null;
            }

        }
        #endregion 得到小票窗体

        #region 绑定数据
        /// <summary>
        /// 打开单据时显示数据到界面
        /// </summary>
        ///<param name="dsDataSource">当前小票数据集(XML)</param>
        ///<param name="FillForm">小票窗体</param>
        ///<param name="sTemplateXMLName">界面配置文件名</param>
        public static void DataBindAll(DataSet dsDataSource, Form FillForm, string sTemplateXMLName)
        {
            // Both ExtendedProperties keys must be present; this line is not inside a try here.
            string MainTableName = dsDataSource.ExtendedProperties["MainTableName"].ToString();
            string DetailTableName = dsDataSource.ExtendedProperties["DetailTableName"].ToString();
            DataTable dtMain = null;
            if (dsDataSource.Tables.Contains(MainTableName))
            {
                dtMain = dsDataSource.Tables[MainTableName];
                // Renames the caller's tables in place. The main table becomes "DTMain" and the
                // detail table takes ApplicationConstraints.DetailTableName, the name that
                // DataBindDetail and CalGridTotal look up.
                dtMain.TableName = "DTMain";
            }
            if(dsDataSource.Tables.Contains(DetailTableName))
            {
                dsDataSource.Tables[DetailTableName].TableName = ApplicationConstraints.DetailTableName;
            }

            #region 得到主窗体控件配置
            XmlElement MainControlSettings = GetControlSourceSettings(sTemplateXMLName);
            #endregion

            #region 主数据控件绑定
            // dtMain stays null when the main table is absent, and DataBindMain then binds
            // nothing.
            HandleEventHelper.DataBindMain(dtMain, FillForm, MainControlSettings);
            #endregion

            #region 明细数据控件绑定
            HandleEventHelper.DataBindDetail(dsDataSource, FillForm);
            #endregion

            #region 计算合计字段

            // Totals are computed after the detail binding, from the detail table under its new
            // name.
            System.Data.DataTable dt = dsDataSource.Tables[ApplicationConstraints.DetailTableName];
            CalGridTotal(dt, FillForm);

            #endregion
        }

        /// <summary>
        /// 计算合计字段
        /// </summary>
        /// <param name="dt"></param>
        /// <param name="src"></param>
        public static void CalGridTotal(System.Data.DataTable dt, Form src)
        {
            // Only forms that expose OwnValueControls get totals; other forms are left as they
            // are.
            ValueControls ctrls = GetValueControls(src);
            if (ctrls == null)
            {
                return;
            }


            while (ctrls.MoveNext())
            {
                Control c = ctrls.CurrentControl;
                if (c.Tag != null)
                {
                    if (c.Name != "")
                    {
                        // The Tag must be a string of the form "Cal:ColumnName". Example: Tag
                        // "Cal:fdblAmount" over rows 10, "", 2.5 and a deleted row 5 sums to 12.5.
                        string sTag = (string)c.Tag;
                        string[] ss = sTag.Split(':');

                        if ((string)ss.GetValue(0) == "Cal")
                        {
                            double d = 0;

                            foreach (DataRow dr in dt.Rows)
                            {
                                // Deleted rows are skipped; reading a field of a deleted row would
                                // throw.
                                if (dr.RowState != DataRowState.Deleted)
                                {
                                    string sTemp = dr[(string)ss.GetValue(1)].ToString();

                                    // Empty values and values that Tools.IsNumeric rejects add
                                    // nothing to the sum.
                                    if (sTemp != "" && Tools.IsNumeric(sTemp))
                                    {
                                        d = d + Convert.ToDouble(dr[(string)ss.GetValue(1)]);
                                    }
                                }
                            }
                            // The sum is written as text to ControlValue, and SetControlProperty
                            // converts it to that property's type.
                            HandleEventHelper.SetControlProperty(c, "ControlValue", d.ToString());
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 在表单或窗体中给指定属性赋值
        /// </summary>
        /// <param name="src">表单或窗体</param>
        /// <param name="propertyName">属性名</param>
        /// <param name="propertyValue">属性值</param>
        public static void SetControlProperty(Control src, string PropertyName, object PropertyValue)
        {
            // A control without the property is silently left unchanged.
            PropertyInfo pi = GetPropertyInfo(src, PropertyName);
            if (pi == null) return;
            pi.SetValue(src, GetObjectValue(pi.PropertyType, PropertyValue), null);
        }

        /// <summary>
        /// 按属性类型取属性值
        /// </summary>
        /// <param name="t">属性类型</param>
        /// <param name="PropertyValue">窗体中属性当前值</param>
        /// <returns></returns>
        public static object GetObjectValue(Type t, object PropertyValue)
        {
            // Switches on the full type name. A null PropertyValue throws at ToString. The Parse
            // calls throw on text they cannot read: int.Parse("12.5") throws FormatException for
            // an Int32 property. Types not listed get the value as a string.
            switch (t.ToString())
            {
                case "System.Boolean":
                    return Tools.GetBoolColumnValue(PropertyValue.ToString());
                case "System.DateTime":
                    return DateTime.Parse(PropertyValue.ToString());
                case "System.Int32":
                    return int.Parse(PropertyValue.ToString());
                case "System.Double":
                    return double.Parse(PropertyValue.ToString());
                // A DataSet is passed through as it is, without string conversion.
                case "System.Data.DataSet":
                    return PropertyValue;
                default:
                    return PropertyValue.ToString();
            }
        }


        /// <summary>
        /// 在表单或窗体中根据属性名取属性信息
        /// </summary>
        /// <param name="src">表单或窗体</param>
        /// <param name="propertyName">属性名</param>
        /// <returns></returns>
        public static PropertyInfo GetPropertyInfo(Control src, string propertyName)
        {
            if (src == null)
            {
                return null;
            }
            // GetProperty with no binding flags finds only public properties.
            return src.GetType().GetProperty(propertyName);
        }

        /// <summary>
        /// 取主数据控件配置
        /// </summary>
        /// <param name="sTemplateXMLName"></param>
        /// <returns></returns>
        public static XmlElement GetControlSourceSettings(string sTemplateXMLName)
        {
            XmlDocument xDoc = new XmlDocument();
            // Example: template "Sale" loads "<DataPath>\xml\Receipt\Sale.xml".
            string sFile = SysPara.GetSysPara("DataPath") + @"\xml\Receipt\" + sTemplateXMLName + ".xml";
            xDoc = Tools.LoadXml(sFile, true);

            // Gives null when the template has no MainControlDataSource element, and DataBindMain
            // then does nothing.
            XmlElement mainControlsSourceConfig = (XmlElement)xDoc.DocumentElement.SelectSingleNode("MainControlDataSource");
            return mainControlsSourceConfig;
        }

        /// <summary>
        /// 给主数据控件赋值
        /// </summary>
        /// <param name="dtDataSource">Datatable数据源</param>
        /// <param name="FillForm">表单</param>
        /// <param name="MainControlSettings">控件配置</param>
        public static void DataBindMain(DataTable dtDataSource, Form FillForm, XmlElement MainControlSettings)
        {
            string sControlName = "";
            string sSourceColumn = "";
            string sProperty = "";
            string objValue = "";
            string ReverseOperate = "";
            // Binding needs both the settings and a main table; otherwise nothing is set.
            if (MainControlSettings != null && dtDataSource != null)
            {

                Control ctrFOUND = null;
                foreach (XmlElement element in MainControlSettings.ChildNodes)
                {
                    sControlName = element.GetAttribute("Name");
                    sSourceColumn = element.GetAttribute("SourceColumnName");
                    // GetAttribute returns "" for a missing attribute, so entries without Property
                    // set ControlValue.
                    sProperty = element.GetAttribute("Property") == "" ? "ControlValue" : element.GetAttribute("Property");
                    ReverseOperate = element.GetAttribute("ReverseOperate");

                    ctrFOUND = HandleEventHelper.FindControl(sControlName, FillForm);

                    // Settings entries that name a control not found on the form are skipped.
                    if (ctrFOUND != null)
                    {
                        objValue = "";
                        // Only the first row is bound. The table must have at least one row, and
                        // SourceColumnName must name one of its columns.
                        if (dtDataSource.Columns[sSourceColumn].DataType.Equals(typeof(DateTime)))
                        {
                            // A DBNull date leaves an empty string. Other dates are formatted
                            // "yyyy-MM-dd HH:mm:ss", so 2:05 PM becomes "14:05:00" in the time
                            // part.
                            if (dtDataSource.Rows[0][sSourceColumn] != System.DBNull.Value)
                                objValue = ((DateTime)dtDataSource.Rows[0][sSourceColumn]).ToString("yyyy-MM-dd HH:mm:ss");

                        }
                        else
                        {
                            objValue = dtDataSource.Rows[0][sSourceColumn].ToString();
                            // When ReverseOperate reads as true, the column value is read as a
                            // boolean, negated, and turned back into text through Tools.
                            if (Tools.GetBoolColumnValue(ReverseOperate))
                            {
                                objValue = Tools.GetStringColumnValue(!Tools.GetBoolColumnValue(objValue));
                            }

                        }

                        // The property is set late-bound with a string and no type conversion,
                        // unlike SetControlProperty, so the target property must accept a string.
                        ctrFOUND.GetType().InvokeMember(sProperty, BindingFlags.SetProperty, null, ctrFOUND, new object[] { objValue });

                    }
                }
            }
        }

        /// <summary>
        /// 给明细数据控件赋值
        /// </summary>
        /// <param name="dsDataSource"></param>
        /// <param name="FillForm"></param>
        public static void DataBindDetail(DataSet dsDataSource, Form FillForm)
        {
            if (dsDataSource.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                // The form must have a public BindDetail method that takes the DataSet. It is
                // called only when the renamed detail table exists.
                FillForm.GetType().InvokeMember("BindDetail", BindingFlags.InvokeMethod, null, FillForm, new object[] { dsDataSource });
            }
        }
        #endregion 绑定数据

        #region 前台接受后台返回数据

        /// <summary>
        /// Builds a one-line item description from whichever columns exist, in this order: code,
        /// name, fchrFree1 to fchrFree10, batch, production date and counter name. Parts are joined
        /// by a full-width comma. Example: code "A1", name "Cup" and fchrFree2 "Red" give
        /// "A1，Cup，Red". Without a code column the text begins with the separator.
        /// </summary>
        public static string GetItemInfo(DataRow dr)
        {
            StringBuilder strItem = new StringBuilder();
            if (dr.Table.Columns.Contains("fchrItemCode"))
            {
                strItem.AppendFormat("{0}", Tools.GetStringColumnValue(dr["fchrItemCode"]));
            }
            if (dr.Table.Columns.Contains("fchrItemName"))
            {
                strItem.AppendFormat("，{0}", Tools.GetStringColumnValue(dr["fchrItemName"]));
            }

            //增加自由项
            string strTemp = "";
            // Free items 1 to 10 are checked. Empty values are skipped, and single quotes are
            // removed from the rest.
            for (int i = 1; i <= 10; i++)
            {
                if (dr.Table.Columns.Contains("fchrFree" + i))
                {
                    strTemp = Tools.GetStringColumnValue(dr["fchrFree" + i]);
                    if (!strTemp.Equals(""))
                    {
                        strItem.AppendFormat("，{0}", strTemp.Replace("'", ""));
                    }
                }
            }

            if (dr.Table.Columns.Contains("fchrBatchCode"))
            {
                if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(dr["fchrBatchCode"])))
                {
                    strItem.AppendFormat("，{0}", Tools.GetStringColumnValue(dr["fchrBatchCode"]));
                }
            }
            if (dr.Table.Columns.Contains("fdtmProduceDate") && !string.IsNullOrEmpty(Tools.GetStringColumnValue(dr["fdtmProduceDate"])))
            {
                // The production date is passed through Tools.FormatText with the "D" format
                // before it is appended.
                strItem.AppendFormat("，{0}", Tools.FormatText(Tools.GetStringColumnValue(dr["fdtmProduceDate"]), "D"));
            }
            //专柜
            if (dr.Table.Columns.Contains("fchrPosName") && !string.IsNullOrEmpty(Tools.GetStringColumnValue(dr["fchrPosName"])))
            {
                strItem.AppendFormat("，{0}", Tools.GetStringColumnValue(dr["fchrPosName"]));
            }
            return strItem.ToString();
        }

        /// <summary>
        /// 创建串号表（从RetailSale中发送的串号表结构需保持一致）
        /// </summary>
        /// <returns></returns>
        public static DataTable CreateSerialNoTable()
        {
            // Returns an empty table with no rows and no key: three Guid identifier columns and a
            // string serial-number column, with names from ApplicationConstraints.
            DataTable dt = new DataTable(ApplicationConstraints.SerialNoTableName);
            DataColumn fguid = new DataColumn(ApplicationConstraints.SNIDNAME, typeof(System.Guid));
            DataColumn fguidReceipt = new DataColumn(ApplicationConstraints.SNRECEIPTIDNAME, typeof(System.Guid));
            DataColumn fguidReceiptDetail = new DataColumn(ApplicationConstraints.SNRECEIPTDETAILIDNAME, typeof(System.Guid));
            DataColumn fchrSerialNo = new DataColumn(ApplicationConstraints.SETIALNONAME, typeof(System.String));

            dt.Columns.Add(fguid);
            dt.Columns.Add(fguidReceipt);
            dt.Columns.Add(fguidReceiptDetail);
            dt.Columns.Add(fchrSerialNo);

            return dt;
        }
        #endregion
        #endregion
    }
}
