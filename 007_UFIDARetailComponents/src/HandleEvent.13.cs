/*
 * Runs XML-configured actions for retail voucher forms. Each public handler receives its
 * configuring XmlElement and the control that raised it. Most handlers reach form state by name
 * through reflection: the PrimaryKey, HasChanged, HasMoved and IsEdit properties and the
 * ExecuteQuery and BindDetail methods. Any form that exposes those members can therefore use them.
 * Other parts of the file bind a template's settings into controls, collect selected grid keys
 * into parameter nodes, step the current grid row and refill detail controls, build and save a
 * two-table gathering voucher DataSet, and export the detail grid to Excel or CSV text.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Resources;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using Infragistics.Win;
using Infragistics.Win.UltraWinGrid;
using System.Drawing.Imaging;
using System.Xml.Xsl;
using System.Xml.XPath;
using System.IO;
using System.Globalization;
using Infragistics.Win.UltraWinGrid.ExcelExport;
using UFIDA.Retail.Common;
using AppContext = UFIDA.Retail.Common.AppContext;
using UFIDA.Retail.Utility;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Interfaces;
namespace UFIDA.Retail.Components
{
    public partial class HandleEvent
    {
        #region "生成默认表单"
        /// <summary>
        /// Reads the template at DataPath\xml\Receipt\&lt;name&gt;.xml and returns its root's
        /// MainControlDataSource child, or null when the root has no such child; for example, a
        /// name of "RetailVouch" loads ...\xml\Receipt\RetailVouch.xml.
        /// </summary>
        private XmlElement GetControlSourceSettings(string sTemplateXMLName)
        {
            XmlDocument xdDoc = new XmlDocument();
            string xmlFile = SysPara.GetSysPara("DataPath") + "\\xml\\Receipt\\" + sTemplateXMLName + ".xml";
            xdDoc = Tools.LoadXml(xmlFile, true);
            XmlElement xmlMainDSSettings = (XmlElement)xdDoc.DocumentElement.SelectSingleNode("MainControlDataSource");
            return xmlMainDSSettings;
        }

        #region DataBindNode
        /// <summary>
        /// Pushes the first row of dtDataSource into form controls. Each child element of
        /// MainControlSettings pairs a control name with a source column and a target property. A
        /// null table or null settings does nothing. When a column matches, Rows[0] is read, so the
        /// table must then hold at least one row.
        /// </summary>
        private void DataBindMain(DataTable dtDataSource, System.Windows.Forms.Form FillForm, XmlElement MainControlSettings)
        {
            string fieldName = "";
            string columnName = "";
            string propertyName = "";
            string fieldValue = "";
            string reverseOperate = "";
            string supportMultiLanguage = "";
            if (MainControlSettings == null || dtDataSource == null)
                return;

            Control aControl = null;
            foreach (XmlElement propertyNode in MainControlSettings.ChildNodes)
            {
                fieldName = propertyNode.GetAttribute("Name");
                columnName = propertyNode.GetAttribute("SourceColumnName");
                // An empty Property attribute means the value goes to the control's ControlValue
                // property.
                propertyName = (propertyNode.GetAttribute("Property") == "") ? "ControlValue" : propertyNode.GetAttribute("Property");
                reverseOperate = propertyNode.GetAttribute("ReverseOperate");
                // Lowercased so "True", "TRUE" and "true" all pass the multi-language check below.
                supportMultiLanguage = propertyNode.GetAttribute("SupportMultiLanguage").ToLower();

                aControl = FindControl(fieldName, FillForm);
                // A setting whose control isn't on the form, or whose column isn't in the table,
                // is skipped and leaves that control untouched.
                if (aControl != null)
                {
                    fieldValue = "";
                    if (dtDataSource.Columns.Contains(columnName))
                    {
                        // Dates are written with the fixed pattern yyyy-MM-dd HH:mm:ss, so the
                        // text doesn't depend on the current culture. A DBNull date leaves the
                        // value as an empty string.
                        if (dtDataSource.Columns[columnName].DataType.Equals(typeof(DateTime)))
                        {
                            if (dtDataSource.Rows[0][columnName] != System.DBNull.Value)
                                fieldValue = ((DateTime)dtDataSource.Rows[0][columnName]).ToString("yyyy-MM-dd HH:mm:ss");
                        }
                        else
                        {
                            fieldValue = dtDataSource.Rows[0][columnName].ToString();
                            // Translation happens only when the UI culture isn't zh-CN and the
                            // setting has SupportMultiLanguage "1" or "true". The stored text
                            // itself is the key passed to the database resource lookup.
                            if (!string.Equals(System.Globalization.CultureInfo.CurrentUICulture.Name, "zh-CN", StringComparison.OrdinalIgnoreCase))
                            {
                                if (supportMultiLanguage == "1" || supportMultiLanguage == "true")
                                {
                                    fieldValue = DBResource.DatabaseResourceHelper.GetString(fieldValue);
                                }
                            }
                            // When ReverseOperate reads as true, the value is parsed as a boolean,
                            // negated and turned back into text. This runs after any translation,
                            // and it never runs for DateTime columns.
                            if (Tools.GetBoolColumnValue(reverseOperate))
                            {
                                fieldValue = Tools.GetStringColumnValue(!Tools.GetBoolColumnValue(fieldValue));
                            }
                        }

                        // The property is set by name with a string argument, so the named
                        // property must accept a string. If the control type has no such property,
                        // InvokeMember throws.
                        aControl.GetType().InvokeMember(propertyName, System.Reflection.BindingFlags.SetProperty, null, aControl, new object[] { fieldValue });
                    }
                }
            }
        }

        /// <summary>
        /// The detail table is bound only when the DataSet contains a table named
        /// ApplicationConstraints.DetailTableName. The whole DataSet, not just that table, is
        /// passed to the form's BindDetail method.
        /// </summary>
        private void DataBindDetail(DataSet dsDataSource, System.Windows.Forms.Form FillForm)
        {
            //绑定从表--明细表
            if (dsDataSource.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                FillForm.GetType().InvokeMember("BindDetail", System.Reflection.BindingFlags.InvokeMethod, null, FillForm, new object[] { dsDataSource });
            }
        }
        #endregion

        #endregion

        #region "业务方法"
        /// <summary>
        /// 单据审核
        /// </summary>
        public void AuditReceipt(XmlElement el, Control src)
        {
            string sPrimaryKey = "";//主表的主键
            string slstKeys = "";//要审核单据的主表主子

            // The list grid is reached through its Grid property by reflection. Its DataSource
            // must be a DataSet that holds a table named by the grid's DataMember.
            ExUltraGrid DBGrid = ((ExUltraGrid)(InitFormClass.ListGrid.GetType().InvokeMember("Grid",
            System.Reflection.BindingFlags.GetProperty, null, InitFormClass.ListGrid, null)));

            DataSet ds = (DataSet)DBGrid.DataSource;

            //获取表的字段===IsSelected是选中标识字段
            //选中标志字段的类型为布尔型boolean
            int icol = -1;
            // The selection flag is taken to be the first Boolean column in band 0. Its index k is
            // later used to index the DataTable row, so band column order must match the table's
            // column order.
            for (int k = 0; k < DBGrid.DisplayLayout.Bands[0].Columns.Count; k++)
            {
                if (DBGrid.DisplayLayout.Bands[0].Columns[k].DataType.Equals(typeof(System.Boolean)))
                {
                    icol = k;
                    break;
                }
            }
            #region "获取要审核的单据的标志字段,，如果没有则不知道将要审核哪个字段"
            // Without a boolean column no row can be marked as chosen, so the user is warned and
            // nothing is audited.
            if (icol == -1)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0127);
                return;
            }
            #endregion

            #region "获取主键字段"
            // The source form's PrimaryKey property gives the column whose values identify the
            // vouchers to audit.
            sPrimaryKey = srcForm.GetType().InvokeMember("PrimaryKey",
            System.Reflection.BindingFlags.GetProperty, null, srcForm, null).ToString();
            #endregion
            if (sPrimaryKey == "" || sPrimaryKey == null)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0128);
                return;
            }

            #region "获取要处理单据的主键"
            // A row is included when the grid reports it selected or when its flag column's text
            // equals "1". Keys are appended with a leading comma; for example, keys A and B give
            // ",A,B".
            for (int i = 0; i < ds.Tables[DBGrid.DataMember].Rows.Count; i++)
            {
                if (DBGrid.IsSelected(i) || ds.Tables[DBGrid.DataMember].Rows[i][icol].ToString() == "1")
                    slstKeys = slstKeys + "," + ds.Tables[DBGrid.DataMember].Rows[i][sPrimaryKey].ToString();
            }

            #endregion
            // With no qualifying row the method stops here, and the window is not refreshed.
            if (slstKeys == "")
                return;
            // The key list is written into the parameter elements under el's first child.
            // RefreshWindow then re-runs the form's query.
            XmlNode CurNode = el.FirstChild;
            CheckNodeValue(ref CurNode, slstKeys);
            RefreshWindow(el, src);
        }

        /// <summary>
        /// 保存并审核
        /// </summary>
        /// <param name="el"></param>
        /// <param name="src"></param>
        public void SaveAndAudit(XmlElement el, Control src)
        {
            // The string returned by SaveMain becomes the value of every grid-column parameter.
            // Unlike AuditReceipt, no refresh follows.
            string returnValue = SaveMain(el, src);
            XmlNode CurNode = el.FirstChild;
            CheckNodeValue(ref CurNode, returnValue);
        }

        /// <summary>
        /// Resolves each parameter element by its 参数值 attribute. "当前用户" entries are left alone,
        /// "网格列" entries get key, and "控件" entries get the named property of the named control, or
        /// an empty string when the control isn't found. Because the attribute is overwritten, a
        /// later call on the same element no longer sees the marker. Node is passed by ref but
        /// never reassigned.
        /// </summary>
        private void CheckNodeValue(ref System.Xml.XmlNode node, string key)
        {
            string CtrlType = "";
            string CtrlName = "", Property = "", PropertyValue;
            System.Windows.Forms.Control CurCtrl;

            foreach (XmlElement Element in node.ChildNodes)
            {
                CtrlType = Element.GetAttribute("参数值");
                switch (CtrlType)
                {
                    case "当前用户":
                        continue;
                    case "网格列":
                        Element.SetAttribute("参数值", key);
                        continue;
                    case "控件":
                        CtrlName = Element.GetAttribute("控件名称");
                        Property = Element.GetAttribute("属性");
                        PropertyValue = "";
                        // The control is looked up on srcForm, not on the form that hosts the
                        // parameter node.
                        CurCtrl = FindControl(CtrlName, srcForm);
                        if (CurCtrl != null)
                        {
                            PropertyValue = CurCtrl.GetType().InvokeMember(Property, System.Reflection.BindingFlags.GetProperty, null, CurCtrl, null).ToString();
                        }
                        Element.SetAttribute("参数值", PropertyValue);
                        continue;
                }
            }
        }

        /// <summary>
        /// Decides whether an action may go on for a row by evaluating the XPath expression in the
        /// node's When attribute after the row's values have been substituted into it. A missing
        /// row, node, table or When attribute returns true. So does a failed substitution or a
        /// failed evaluation, which means "allowed" is the default outcome.
        /// </summary>
        public bool CanDoNextOperation(DataRow oRow, XmlElement oNode, ref string sDescription)
        {
            bool bCheckSuccess = true;
            //不知道哪个节点，什么数据，默认成功，若能肯定的话，可在此设置默认为不可执行后续操作
            if (oRow == null || oNode == null)
            {
                return bCheckSuccess;
            }
            //不知道来源数据表结构
            if (oRow.Table == null)
            {
                return bCheckSuccess;
            }
            // An empty When means the node sets no condition, so sDescription stays unchanged.
            string sWhen = Tools.GetStringAttribute((XmlElement)oNode, "When");
            if (sWhen == null || sWhen.Length <= 0)
            {
                return bCheckSuccess;
            }
            // ErrInfo is resolved through the template's event resources for the UICultureName
            // culture before being handed back.
            sDescription = Tools.GetStringAttribute((XmlElement)oNode, "ErrInfo");
            //资源处理支持
            sDescription = Tools.GetXMLEventInfoResourceByKey(this.InitFormClass.TemplateID, sDescription, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName")));
            //如果没有，若能知道数据表结构的话，可考虑默认为不可执行后续操作
            bool bSucc = false;
            try
            {
                //xpath条件中参数直接替换
                foreach (DataColumn oCol in oRow.Table.Columns)
                {
                    // Replacement is plain text, so every occurrence is replaced, including one
                    // inside a longer name. For example, When "fnumQty > 0" with fnumQty = 5
                    // becomes "5 > 0", and a DBNull value leaves " > 0".
                    if (sWhen.IndexOf(oCol.ColumnName) >= 0)
                    {
                        // Booleans become "1" or "0" so the expression compares numbers, for
                        // example "fbitAudit = 1".
                        if (oRow[oCol].GetType().Equals(typeof(bool)))
                            sWhen = sWhen.Replace(oCol.ColumnName, Convert.ToInt32(oRow[oCol]).ToString());
                        else
                            sWhen = sWhen.Replace(oCol.ColumnName, oRow[oCol].ToString());
                    }
                }
                bSucc = true;
            }
            catch
            {
                //不成功，不知道后续如何处理，按说不可能
            }
            // bSucc is false only when the substitution loop threw.
            if (!bSucc)
            {
                return bCheckSuccess;
            }

            try
            {
                // The expression is evaluated against an empty <Root/> document, so after
                // substitution it must not rely on any nodes. A numeric result turns false only at
                // 0, a string must parse as True or False, and any other result throws into the
                // catch below.
                XPathDocument dummyDoc = new XPathDocument(new System.Xml.XmlTextReader("<Root></Root>", System.Xml.XmlNodeType.Element, null));
                XPathNavigator nav = dummyDoc.CreateNavigator();
                bCheckSuccess = Convert.ToBoolean(nav.Evaluate(sWhen));
            }
            catch (Exception ex)
            {
                // On an evaluation error the exception message is folded into the description, and
                // the check still returns true.
                sDescription = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0308, sDescription, ex.Message);
                bCheckSuccess = true;
            }

            return bCheckSuccess;
        }

        #region frmList.事件方法
        /// <summary>
        /// Re-runs the source form's ExecuteQuery, then clears the grid's dtCheckDatas when a grid
        /// is found; el and src are not used.
        /// </summary>
        public void RefreshWindow(System.Xml.XmlElement el, Control src)
        {
            //刷新窗体
            //备注--这里不知道调用前提
            srcForm.GetType().InvokeMember("ExecuteQuery", System.Reflection.BindingFlags.InvokeMethod, null, srcForm, null);

            ExUltraGrid aUltraGrid = GetDataGrid();
            if (aUltraGrid == null)
                return;
            aUltraGrid.dtCheckDatas = null;
        }
        #endregion
        /// <summary>
        /// Same re-query, but aimed at the main form found from src. Nothing happens when no main
        /// form is found.
        /// </summary>
        public void RefreshParent(System.Xml.XmlElement el, Control src)
        {
            System.Windows.Forms.Form FillForm = GetMainForm(src);
            if (FillForm == null)
                return;
            //备注--这里不知道调用前提
            FillForm.GetType().InvokeMember("ExecuteQuery", System.Reflection.BindingFlags.InvokeMethod, null, FillForm, null);
        }
        /// <summary>
        /// Parses the XML text returned by a save and copies the Value attributes of the two
        /// elements selected by the given XPath keys, relative to the document element. An empty
        /// string returns false. Malformed XML shows the parse error and returns false.
        /// </summary>
        public bool GetPrimaryKeyAndNo(string sResultXML, string fchrPrimaryKey, string fchrReceiptNoKey, ref string fchrPrimaryKeyValue, ref string fchrReceiptNoValue)
        {
            //解析XML获得保存后的主键字段和单据号
            if (sResultXML == "")
                return false;

            XmlDocument xmlDoc = new XmlDocument();
            try
            {
                xmlDoc.LoadXml(sResultXML);
            }
            catch (XmlException er)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0085 + er.Message);
                xmlDoc = null;
                return false;
            }

            XmlNode tmpNode;
            // An empty primary-key path skips that lookup and leaves fchrPrimaryKeyValue as the
            // caller passed it.
            if (!string.IsNullOrEmpty(fchrPrimaryKey))
            {
                tmpNode = xmlDoc.DocumentElement.SelectSingleNode(fchrPrimaryKey);
                fchrPrimaryKeyValue = Tools.GetStringAttribute((XmlElement)tmpNode, "Value");
            }
            tmpNode = xmlDoc.DocumentElement.SelectSingleNode(fchrReceiptNoKey);
            fchrReceiptNoValue = Tools.GetStringAttribute((XmlElement)tmpNode, "Value");

            return true;
        }

        #region frmDetail.事件方法

        /// <summary>
        /// Refills the detail controls from the detail grid's current row. The form is then marked
        /// moved, unchanged and in edit mode. Nothing happens when the grid has no current row.
        /// </summary>
        public void DelDetailClick(System.Xml.XmlElement el, Control sourceControl)
        {
            ExUltraGrid grd = (ExUltraGrid)InitFormClass.DGrid;
            DataSet ds = (DataSet)grd.DataSource;
            if (grd.CurrentRowIndex < 0)
                return;

            FillDetailControl(ds.Tables[ApplicationConstraints.DetailTableName], InitFormClass.DGrid.DisplayLayout.Bands[0].Columns, grd.CurrentRowIndex);
            srcForm.GetType().InvokeMember("HasMoved", System.Reflection.BindingFlags.SetProperty, null, srcForm, new object[] { true });
            srcForm.GetType().InvokeMember("HasChanged", System.Reflection.BindingFlags.SetProperty, null, srcForm, new object[] { false });
            srcForm.GetType().InvokeMember("IsEdit", System.Reflection.BindingFlags.SetProperty, null, srcForm, new object[] { true });
        }

        /// <summary>
        /// Asks before discarding edits only when the source control is editable and the form
        /// reports changes; answering No cancels the move. The source control must expose a bool
        /// ReadOnly property.
        /// </summary>
        public void MoveNextClick(XmlElement el, Control sourceControl)
        {
            bool bHasChanged = (bool)srcForm.GetType().InvokeMember("HasChanged", System.Reflection.BindingFlags.GetProperty, null, srcForm, null);
            bool bReadOnly = (bool)sourceControl.GetType().InvokeMember("ReadOnly", System.Reflection.BindingFlags.GetProperty, null, sourceControl, null);
            if (!bReadOnly)
            {
                if (bHasChanged)
                {
                    if (DialogResult.No == RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0129))
                    {
                        return;
                    }
                }
            }
            // The controls are cleared before the grid moves, so the refill in MoveNextGrid starts
            // from empty values.
            ClearControlValue();
            MoveNextGrid(el);
            this.srcForm.GetType().InvokeMember("HasMoved", System.Reflection.BindingFlags.SetProperty, null, this.srcForm, new object[] { true });
            this.srcForm.GetType().InvokeMember("HasChanged", System.Reflection.BindingFlags.SetProperty, null, this.srcForm, new object[] { false });
            srcForm.Refresh();
        }
        /// <summary>
        /// Picks the paged list grid's DBGrid when the main form's type is named frmList, and
        /// otherwise the detail grid. It then advances one row, syncs the detail grid to that row
        /// and refills the detail controls.
        /// </summary>
        private void MoveNextGrid(System.Xml.XmlElement el)
        {
            ExUltraGrid aUltraGrid = null;

            System.Type type = this.InitFormClass.MainForm.GetType();
            string assemblyName = type.Name;

            if (assemblyName == "frmList")
            {
                aUltraGrid = ((ExPageGrid)InitFormClass.ListGrid).DBGrid;
            }
            else
            {
                aUltraGrid = InitFormClass.DGrid;
            }

            DataSet ds = (DataSet)aUltraGrid.DataSource;
            // With no current row (index -1) nothing moves, and the detail controls stay cleared.
            if (aUltraGrid.CurrentRowIndex >= 0)
            {
                aUltraGrid.UnSelect(aUltraGrid.CurrentRowIndex);
                // The upper bound is the row count of the detail table, even when the list grid
                // was chosen. With 5 rows, current row 2 becomes 3, while current row 4 stays 4.
                aUltraGrid.CurrentRowIndex = aUltraGrid.CurrentRowIndex + 1 < GetRowCount(ds.Tables[ApplicationConstraints.DetailTableName]) ? aUltraGrid.CurrentRowIndex + 1 : aUltraGrid.CurrentRowIndex;
                aUltraGrid.Select(aUltraGrid.CurrentRowIndex);
            }
            else
                return;

            // The detail grid takes the same index and data source so the refill below reads the
            // row just selected.
            InitFormClass.DGrid.CurrentRowIndex = aUltraGrid.CurrentRowIndex;
            InitFormClass.DGrid.DataSource = aUltraGrid.DataSource;

            FillDetailControl(ds.Tables[ApplicationConstraints.DetailTableName], InitFormClass.DGrid.DisplayLayout.Bands[0].Columns, aUltraGrid.CurrentRowIndex);
        }

        /// <summary>
        /// Same flow as MoveNextClick, with one addition: the form is also put into edit mode after
        /// the move.
        /// </summary>
        public void MovePriClick(XmlElement el, Control src)
        {
            bool bHasChanged = (bool)srcForm.GetType().InvokeMember(
            "HasChanged",
            System.Reflection.BindingFlags.GetProperty,
            null, srcForm, null);

            bool bReadOnly = (bool)src.GetType().InvokeMember(
            "ReadOnly",
            System.Reflection.BindingFlags.GetProperty,
            null, src, null);
            if (!bReadOnly)
            {
                if (bHasChanged)
                {
                    if (DialogResult.No ==
                    RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.
                    RES_STR_INFO_0129)) return;
                }
            }
            ClearControlValue();
            MovePriGrid(el);
            this.srcForm.GetType().InvokeMember("HasMoved", System.Reflection.BindingFlags.SetProperty, null, this.srcForm, new object[] { true });
            this.srcForm.GetType().InvokeMember("HasChanged", System.Reflection.BindingFlags.SetProperty, null, this.srcForm, new object[] { false });
            srcForm.GetType().InvokeMember("IsEdit", System.Reflection.BindingFlags.SetProperty, null, srcForm, new object[] { true });
            srcForm.Refresh();
        }

        /// <summary>
        /// Steps back one row, clamped at 0: row 3 becomes 2, and rows 1 and 0 both become 0. It
        /// then syncs the detail grid and refills the detail controls.
        /// </summary>
        private void MovePriGrid(System.Xml.XmlElement el)
        {
            ExUltraGrid aUltraGrid = null;
            System.Type type = this.InitFormClass.MainForm.GetType();

            string assemblyName = type.Name;
            if (assemblyName == "frmList")
            {
                aUltraGrid = ((ExPageGrid)InitFormClass.ListGrid).DBGrid;
            }
            else
            {
                aUltraGrid = InitFormClass.DGrid;
            }

            if (aUltraGrid.CurrentRowIndex >= 0)  //如果当前单元的行不等于-1
            {
                aUltraGrid.UnSelect(aUltraGrid.CurrentRowIndex);
                aUltraGrid.CurrentRowIndex = aUltraGrid.CurrentRowIndex - 1 <= 0 ? 0 : aUltraGrid.CurrentRowIndex - 1;
                aUltraGrid.Select(aUltraGrid.CurrentRowIndex);
            }
            else
                return;


            // Unlike the forward move, the data source is copied only when it isn't null, and the
            // DataSet is read back from the detail grid.
            if (aUltraGrid.DataSource != null)
            {
                InitFormClass.DGrid.DataSource = aUltraGrid.DataSource;
            }

            DataSet ds = (DataSet)InitFormClass.DGrid.DataSource;

            FillDetailControl(ds.Tables[ApplicationConstraints.DetailTableName], InitFormClass.DGrid.DisplayLayout.Bands[0].Columns, aUltraGrid.CurrentRowIndex);
        }
        #endregion
        #region frmMain.事件方法
        /// <summary>
        /// Closing the source form runs QuitClick with null arguments.
        /// </summary>
        private void srcForm_Closed(object sender, EventArgs e)
        {
            QuitClick(null, null);
        }



        #endregion

        #region "方法实例--扩展--参考实现"
        /// <summary>
        /// 保存收款单
        /// </summary>
        /// <param name="OwnMoney">退单零售单的fnumTotal单据总金额</param>
        /// <param name="fchrRetailVouchID">退单零售单ID</param>
        /// <param name="OutXML">输出参数-传空值</param>
        /// <param name="ErrDesc">描述</param>
        /// <returns></returns>
        private bool SaveGatheringVouch(double OwnMoney, string fchrRetailVouchID, ref string OutXML, ref string ErrDesc)
        {
            // Builds a DataSet with a Main table holding one defaulted GatheringVouch row and a
            // Detail table holding one settlement line for OwnMoney. It saves the DataSet through
            // Data.Save, with OutXML receiving the save result.
            DataSet dsToSave = new System.Data.DataSet("Main");
            DataTable myDataTable = new DataTable("Main");
            #region "数据-主表"
            //创建主表
            //SELECT * FROM dbo.GatheringVouch WHERE 1=2
            CreateMainTable(dsToSave);
            #endregion
            #region "数据-从表或明细--用于收款操作"
            //创建保存收款单--单据总金额
            CreateGatheringDetailTable(dsToSave, OwnMoney);
            #endregion
            #region "功能参数"
            // The TemplateID extended property travels with the DataSet into Data.Save.
            dsToSave.ExtendedProperties.Add("TemplateID", "Save_GatheringVouch");
            #endregion
            #region "调用本机访问数据库方法"
            Data oData = new Data();
            oData.Save("<Data/>", dsToSave, ref OutXML, ref ErrDesc);
            #endregion
            #region "判断是否成功"
            // Success is judged only by ErrDesc. Callers must pass an empty string in, because any
            // non-empty value counts as failure, including one passed in.
            if (ErrDesc != "")
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0130 + ErrDesc);
                return false;
            }
            else
            {
                return true;
            }
            #endregion
        }
        /// <summary>
        /// 更新零售单
        /// </summary>
        /// <param name="fchrRetailVouchID"></param>
        /// <param name="fchrGatheringVouchID"></param>
        /// <returns></returns>
        private bool UpdateRetailVouch(string fchrRetailVouchID, string fchrGatheringVouchID)
        {
            // Links a retail voucher to a gathering voucher by ID. Single quotes are doubled so
            // each value stays inside its SQL literal, and a null ID becomes an empty literal.
            string strSql = "Update RetailVouch set fchrGatheringVouchID='" + (fchrGatheringVouchID ?? "").Replace("'", "''") + "' where fchrRetailVouchID='" + (fchrRetailVouchID ?? "").Replace("'", "''") + "'";

            int iRetVal = 0;
            //更新该销售零售单据表
            try
            {
                iRetVal = SqlAccess.ExecuteNonQuery(
                  SysPara.GetSysPara("SysConn").ToString(),
                  CommandType.Text,
                  strSql);
            }
            catch (SqlException sqlError)//捕获异常
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0131 + sqlError.Message);
                return false;
            }
            // No affected row means no voucher had that ID, so the user is warned and false is
            // returned.
            if (iRetVal < 1)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0132);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 生成保存退单收款单的主表
        /// </summary>
        /// <param name="dsMain"></param>
        private void CreateMainTable(DataSet dsMain)
        {
            #region "数据库取Schema--收款单"
            // "where 1=2" matches no rows, so this call only creates the Main table with
            // GatheringVouch's columns.
            SqlAccess.FillDataset(
                  SysPara.GetSysPara("SysConn").ToString(),
                  CommandType.Text, "Select * from GatheringVouch where 1=2", dsMain, "Main");
            #endregion
            #region "空白行，填写默认值"
            // The row is added first and filled afterwards, which DataRow allows. ID and code
            // start empty.
            DataTable dataTable = dsMain.Tables["Main"];
            DataRow row = dataTable.NewRow();
            dataTable.Rows.Add(row);
            row["fchrGatheringVouchID"] = "";
            row["fchrCode"] = "";
            row["fdtmDate"] = DateTime.Now;
            // Department and squad are copied only when those system parameters exist; otherwise
            // the columns keep their defaults.
            if (SysPara.GetSysPara("部门ID") != null)
                row["fchrDepartmentID"] = SysPara.GetSysPara("部门ID");
            if (SysPara.GetSysPara("班次ID") != null)
                row["fchrSquadID"] = SysPara.GetSysPara("班次ID");
            // Zero change money and fbitNegative = true mark the gathering voucher as a negative
            // one.
            row["flotChangeMoney"] = 0;
            row["fbitNegative"] = true;
            #endregion
        }


        /// <summary>
        /// 生成保存退单收款单的明细单
        /// </summary>
        /// <param name="dsMain"></param>
        private void CreateGatheringDetailTable(DataSet dsMain, double OwnMoney)
        {
            //查询
            string sqlSource = @"select fchrSettleName,fchrSettleCode,'' as fchrBankAccNo, '' as fchrBankName,'' as fchrNotesNo,0.00 as flotMoney,
                                fchrSettleID,fbitDefault from dbo.SettleStyle Order by fbitDefault desc";
            //执行
            DataSet ds = CreateDataSource(sqlSource);
            // Copy gives a table that doesn't belong to ds, so it can be renamed and added to
            // dsMain; a DataTable can belong to only one DataSet.
            DataTable dtSource = ds.Tables[0].Copy();
            // Ordering by fbitDefault descending puts the default settlement style first, and its
            // ID is the only one kept.
            string fchrSettleID = GetStringColumnValue(dtSource.Rows[0]["fchrSettleID"]);
            if (dtSource.Rows.Count > 0)//清空记录
            {
                dtSource.Rows.Clear();
            }
            //生成收款单通过结算，只有默认的结算方式
            DataRow oNewRow = dtSource.NewRow();
            // The single new row carries only the settlement ID and the amount; its other columns
            // keep their defaults.
            oNewRow["fchrSettleID"] = fchrSettleID;
            oNewRow["flotMoney"] = OwnMoney;
            dtSource.Rows.Add(oNewRow);

            // Renamed so the saved DataSet pairs Main with Detail.
            dtSource.TableName = "Detail";
            dsMain.Tables.Add(dtSource);
            ds = null;
        }

        /// <summary>
        /// 创建数据源
        /// </summary>
        /// <param name="sSqlSource"></param>
        /// <returns></returns>
        private DataSet CreateDataSource(string sSqlSource)
        {
            // Shows any exception message and returns null, so callers get null instead of an
            // exception.
            DataSet ds = null;
            try
            {
                ds = SqlAccess.ExecuteDataset(
                SysPara.GetSysPara("SysConn").ToString(), CommandType.Text,
                sSqlSource);
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
            }
            return ds;
        }

        /// <summary>
        /// Maps DBNull to an empty string and any other value to its ToString text.
        /// </summary>
        private string GetStringColumnValue(object oValue)
        {
            if (oValue == DBNull.Value)
            {
                return "";
            }
            else
            {
                return oValue.ToString();
            }
        }

        #endregion

        /// <summary>
        /// Closes whatever form contains src; a null src does nothing.
        /// </summary>
        public void CloseCurrentForm(System.Xml.XmlElement el, Control src)
        {
            if (src == null)
                return;
            System.Windows.Forms.Form myForm = src.FindForm();
            myForm.Close();
        }

        /// <summary>
        /// 发送按键
        /// </summary>
        /// <param name="el"></param>
        /// <param name="sourceControl"></param>
        public void PressKeys(System.Xml.XmlElement el, Control sourceControl)
        {
            // The Keys attribute is handed to SendKeys.Send, so it uses that syntax, such as
            // "{ENTER}" or "^s". An empty or missing attribute sends nothing.
            var keys = Tools.GetStringAttribute(el, "Keys");
            if (keys == null || keys == string.Empty)
                return;
            SendKeys.Send(keys);
        }

        /// <summary>
        /// 清空列表界面的查询条件
        /// </summary>
        /// <param name="el"></param>
        /// <param name="sourceControl"></param>
        public void ClearQueryConditionOfListForm(System.Xml.XmlElement el, Control sourceControl)
        {
            // Works only when the hosting form is an frmList; any other form is left untouched.
            var frmList = sourceControl.FindForm() as frmList;
            if (frmList == null)
                return;
            // Clearing WhereAs drops the stored filter, and emptying the lblWhere list box removes
            // the filter lines shown to the user.
            frmList.WhereAs = string.Empty;

            var controlLblWhere = HandleEventHelper.GetControlByName("lblWhere", frmList) as ListBox;
            if (controlLblWhere != null)
                controlLblWhere.Items.Clear();
        }

        /// <summary>
        /// 显示特定查询表单，目前支持班次交接查询。
        /// </summary>
        /// <param name="configNode"></param>
        /// <param name="sourceControl"></param>
        public void OpenLocateForm(System.Xml.XmlElement configNode, Control sourceControl)
        {
            // Hands the whole configuration node to the hosting frmMain; nothing happens on other
            // forms.
            var frmMain = sourceControl.FindForm() as frmMain;
            if (frmMain == null)
                return;

            frmMain.ShowLocateForm(configNode);
        }

        /// <summary>
        /// 关闭特定查询表单，目前支持班次交接查询。
        /// </summary>
        /// <param name="configNode"></param>
        /// <param name="sourceControl"></param>
        public void CloseLocateForm(System.Xml.XmlElement configNode, Control sourceControl)
        {
            // Asks the hosting frmMain to close its locate form; nothing happens on other forms.
            var frmMain = sourceControl.FindForm() as frmMain;
            if (frmMain == null)
                return;

            frmMain.CloseLocateForm();
        }

        /// <summary>
        /// 设置不改变单据状态
        /// </summary>
        /// <param name="configNode"></param>
        /// <param name="sourceControl"></param>
        public void SetUnchanged(System.Xml.XmlElement configNode, Control sourceControl)
        {
            // Clearing HasChanged on the hosting frmMain means change checks that read this flag
            // no longer see pending edits.
            var frmMain = sourceControl.FindForm() as frmMain;
            if (frmMain == null)
                return;

            frmMain.HasChanged = false;
        }

        /// <summary>
        /// 聚焦到第一个可编辑的控件
        /// </summary>
        /// <param name="configNode"></param>
        /// <param name="sourceControl"></param>
        public void FocusFirstEditControl(System.Xml.XmlElement configNode, Control sourceControl)
        {
            // The hosting form is cast to frmDetail before focusing its first editable control.
            var currentFrm = sourceControl.FindForm() as frmDetail;
            currentFrm.FocusFirstEditControl();
        }

        /// <summary>
        /// 设置Button的ContextMenu为null，用于取消右键菜单
        /// 例如表格后的其他会挂上菜单，但导致删除分录时弹出右键菜单
        /// </summary>
        /// <param name="configNode"></param>
        /// <param name="sourceControl"></param>
        public void ResetButtonContextMenu(System.Xml.XmlElement configNode, Control sourceControl)
        {
            // Only a control named by ButtonName that is an ExButton loses its context menu; any
            // other match, or no match, is ignored.
            string buttonName = XmlNodeHelper.GetAttribute(configNode, "ButtonName");
            var btn = HandleEventHelper.GetControlByName(buttonName, sourceControl.FindForm()) as ExButton;
            if (btn != null)
            {
                btn.ContextMenu = null;
            }
        }

        /// <summary>
        /// 刷新家常信息界面
        /// </summary>
        /// <param name="configNode"></param>
        /// <param name="sourceControl"></param>
        public void RefreshInformation(System.Xml.XmlElement configNode, Control sourceControl)
        {
            //刷新信息界面用
            AppContext.MainWindow.RefreshInformation();
        }

        /// <summary>
        /// 导出零售单至Excel
        /// </summary>
        /// <param name="configNode"></param>
        /// <param name="sourceControl"></param>
        public void ExportReceipt(System.Xml.XmlElement configNode, Control sourceControl)
        {
            // No detail grid means no dialog and no export.
            if (this.InitFormClass.DGrid == null)
                return;

            // One timestamp serves both the file name and the sheet name passed to ExportNew.
            string dateStr = DateTime.Now.ToString("yyyyMMddHHmmss");

            SaveFileDialog saveFileDialog = new SaveFileDialog();
            saveFileDialog.InitialDirectory = "c:\\"; //设置初始目录的字符串，用于指定打开或保存文件的初始目录。
            saveFileDialog.Filter = UFIDA_Retail_Components.RES_STR_INFO_0348;//文件类型
            saveFileDialog.RestoreDirectory = true;
            saveFileDialog.Title = UFIDA_Retail_Components.RES_STR_INFO_0349;//对话框标题
            saveFileDialog.OverwritePrompt = true;
            // The default file name is the fchrCode label's value plus the timestamp; for example,
            // code R001 gives R001-<yyyyMMddHHmmss>.xls.
            saveFileDialog.FileName = string.Format("{0}-{1}.xls", ((ExLabel)this.FindControl("fchrCode")).ControlValue, dateStr);
            if (DialogResult.OK == saveFileDialog.ShowDialog(this.InitFormClass.sourceForm))
            {
                try
                {
                    string fileName = saveFileDialog.FileName;
                    // For an existing read-only file the user is asked; No cancels, and Yes goes
                    // on to the write below.
                    if (File.Exists(fileName)) //如果文件存在
                    {
                        if ((File.GetAttributes(fileName) & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)//如果文件是只读的
                        {
                            if (DialogResult.No == RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0133)) return;
                        }
                    }
                    Infragistics.Win.UltraWinGrid.ExcelExport.UltraGridExcelExporter excelExporter
                    = new Infragistics.Win.UltraWinGrid.ExcelExport.UltraGridExcelExporter();


                    if (System.IO.File.Exists(fileName) == true)
                    {
                        //如果文件已经存在并且是只读状态，则提示不能存盘
                        if ((File.GetAttributes(fileName) & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
                        {
                            if (DialogResult.No == RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0133)) return;
                        }
                    }

                    // The detail grid is exported to a new workbook and written as a BIFF8 .xls
                    // file. Any exception is logged and shown instead of propagating.
                    Infragistics.Excel.Workbook workbook = excelExporter.ExportNew(this.InitFormClass.DGrid, dateStr);

                    Infragistics.Excel.BIFF8Writer.WriteWorkbookToFile(workbook, fileName);

                    RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0134);
                }
                catch (Exception ex)
                {
                    Logger.WriteLine(ex.Message);
                    RetailMessageBox.ShowError(ex.Message);
                }
            }
        }

        /// <summary>
        /// Returns the chosen path, or null when the user cancels; .csv is the default extension.
        /// </summary>
        private string SelectExportReceiptFile()
        {
            SaveFileDialog saveFileDialog = new SaveFileDialog();
            saveFileDialog.DefaultExt = ".csv";
            saveFileDialog.Title = UFIDA_Retail_Components.RES_STR_INFO_0350; //导出文件名和路径
            saveFileDialog.Filter = UFIDA_Retail_Components.RES_STR_INFO_0351; //"Excel files(.csv)|*.csv|All files(*.*)|*.*//Excel文件
            if (DialogResult.OK == saveFileDialog.ShowDialog())
            {
                return saveFileDialog.FileName;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// 构建导出文件的Bady部分
        /// </summary>
        /// <param name="sbExportText">导出内容</param>
        private void BuildTableBody(StringBuilder sbExportText)
        {
            // Writes one text line per detail row, with fields separated by commas and no newline
            // after the last row.
            ExUltraGrid grid = GetDataGrid();
            DataTable detailTable = GetDetailTable();

            for (int i = 0; i < detailTable.Rows.Count; i++)
            {
                if (i > 0)
                    sbExportText.AppendLine();
                bool addColFlag = false;
                for (int j = 0; j < grid.DisplayLayout.Bands[0].Columns.Count; j++)
                {
                    UltraGridColumn col = grid.DisplayLayout.Bands[0].Columns[j];

                    // Uses the same inclusion rule as BuildTableHeader, skipping zero-width
                    // columns and columns missing from the detail table, so fields line up with
                    // the header.
                    if (col.Width == 0 || detailTable.Columns[col.Key] == null)
                        continue;

                    if (addColFlag)
                        sbExportText.Append(",");
                    addColFlag = true;
                    string value = Convert.ToString(detailTable.Rows[i][col.Key]);
                    sbExportText.Append(value);
                }
            }
        }

        /// <summary>
        /// 构建导出文件的table Header部分
        /// </summary>
        /// <param name="sbExportText">导出内容</param>
        private void BuildTableHeader(StringBuilder sbExportText)
        {
            // Writes the captions of the included columns, comma-separated, and then ends the
            // line.
            ExUltraGrid grid = GetDataGrid();
            DataTable detailTable = GetDetailTable();

            bool addColFlag = false;
            for (int i = 0; i < grid.DisplayLayout.Bands[0].Columns.Count; i++)
            {
                UltraGridColumn col = grid.DisplayLayout.Bands[0].Columns[i];

                //隐藏和不存在的列不导出
                if (col.Width == 0 || detailTable.Columns[col.Key] == null)
                    continue;

                if (addColFlag)
                    sbExportText.Append(",");
                addColFlag = true;
                sbExportText.Append(col.Header.Caption);
            }
            sbExportText.AppendLine();
        }

        /// <summary>
        /// 构建导出文件的单头部分
        /// </summary>
        /// <param name="sbExportText">导出内容</param>
        private void BuildReceiptHeader(StringBuilder sbExportText, Control sourceControl)
        {
            // Lays the visible value controls of the "maincontrolcontainer" panel into text rows
            // of three slots, placed by each control's ColSpan. Each control writes "caption,
            // value", and combo boxes export their displayed MyText. Every exported control must
            // also implement IResizableControl.
            var currentForm = sourceControl.FindForm() as frmMain;
            #region  构建内容
            Control controlContainer = HandleEventHelper.GetControlByName("maincontrolcontainer", currentForm);
            int colIndex = 0;
            foreach (Control ctrl in controlContainer.Controls)
            {
                if (ctrl.Width == 0)
                    continue;
                if (!ctrl.Visible)
                    continue;
                if (!(ctrl is IValueControl))
                    continue;

                var iValueControl = ctrl as IValueControl;
                int spanColsCtrl = (iValueControl as IResizableControl).ColSpan;
                // A control that doesn't fit the slots left on the row starts a new line. For
                // example, at slot 2 a ColSpan of 2 gives 4 > 3, so a newline is written and the
                // control starts at slot 0.
                if (colIndex + spanColsCtrl > 3)
                {
                    sbExportText.AppendLine();
                    colIndex = 0;
                }

                if (colIndex > 0)
                    sbExportText.Append(",");

                if (iValueControl is ExComboBox)
                {
                    var cbo = iValueControl as ExComboBox;
                    sbExportText.AppendFormat("{0}, {1}", iValueControl.Caption, cbo.MyText);
                }
                else
                {
                    sbExportText.AppendFormat("{0}, {1}", iValueControl.Caption, iValueControl.ControlValue);
                }

                // Trace for three ColSpan-1 controls: the slot goes 0, 1, 2. At slot 2 a newline
                // is written, and 2 + 1 > 2 resets the slot to 0. A ColSpan-2 control at slot 0
                // moves the slot to 2.
                if (colIndex == 2)
                {
                    //换行
                    sbExportText.AppendLine();
                }

                //列序累加,重新设置列序
                colIndex = colIndex + spanColsCtrl > 2 ? 0 : colIndex + spanColsCtrl;
            }
            //导出最后一个换行
            sbExportText.AppendLine();
            #endregion
        }

        /// <summary>
        /// 批量修改
        /// </summary>
        /// <param name="el"></param>
        /// <param name="srcControl"></param>
        public void BatchEdit(System.Xml.XmlElement el, Control srcControl)
        {
            //源单据标志
            string chrSourceVouchID = el.GetAttribute("DetailControlName");
            // DetailControlName is passed as the source voucher ID, together with the form context
            // and template ID, to a modal batch-modify dialog.
            frmBatchModify frm = new frmBatchModify();
            frm.Init(InitFormClass, this.InitFormClass.TemplateID, chrSourceVouchID);
            frm.ShowDialog();
        }
        #endregion
    }
}
