/*
 * Handles configured UI actions for retail receipt screens: opening a linked receipt in a
 * main-window tab or a modal dialog, opening list, query, detail and print-type dialogs, returning
 * selected row keys to a calling form, and importing receipt data into the current grid. Most
 * handlers take an XmlElement of configuration plus the control that raised the action, and read
 * their template names and column names from that XML. Receipt data is loaded through
 * SQLSource.GetOneVoucherData with a small XML request, then DataBindAll renames its tables and
 * fills a new frmMain. The handlers share the srcForm and InitFormClass state of this partial
 * class, which must be set before they run.
 */
using System;
using System.Windows.Forms;
using System.Xml;

using System.Data;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Interfaces;
using System.Data.SqlClient;
using UFIDA.Retail.DataAccess;
using System.Collections.Specialized;


using System.Reflection;
using System.Security;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// Summary description for HandleEvent.
    /// </summary>
    public partial class HandleEvent
    {
        /// <summary>
        /// Menu click handler; the menu item's Tag must hold
        /// "primaryKey|dataSourceName|receiptTemplateName". For example, the Tag
        /// "A001|SalesSrc|SalesTpl" opens key A001 from SalesSrc with template SalesTpl. Parts
        /// after the third are ignored, and a Tag with fewer than three parts throws
        /// IndexOutOfRangeException when the array is indexed.
        /// </summary>
        private void mi_Click(object sender, System.EventArgs e)
        {
            MenuItem mi = sender as MenuItem;
            string tempStr = mi.Tag.ToString();
            string[] Strings = tempStr.Split('|');

            string primaryKey = Strings[0];
            string dataSourceName = Strings[1];
            string receiptTemplateName = Strings[2];

            OpenReceiptInTabControl(primaryKey, dataSourceName, receiptTemplateName, null);
        }

        public void OpenReceiptInTabControl(string parimaryKey, string dataSourceName, string receiptTemplateName, string title)
        {
            DataSet dsData = new DataSet();

            //读取外部链接单据的数据
            SQLSource sqlSource = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
            string errorMsg = string.Empty;
            // SecurityElement.Escape turns quotes, ampersands and angle brackets into XML
            // entities, so a key or source name containing them stays inside its attribute value.
            sqlSource.GetOneVoucherData("<Root TemplateName='" + SecurityElement.Escape(dataSourceName) + "' KeyValue='" + SecurityElement.Escape(parimaryKey) + "'/>",
                dsData, out errorMsg);
            // Any non-empty message counts as a failure; the warning is shown and no form is
            // opened.
            if (errorMsg != "")
            {
                RetailMessageBox.ShowWarning(errorMsg);
                return;
            }

            //无模式打开窗口
            try
            {
                frmMain mainForm = new frmMain(this.InitFormClass.MainForm, receiptTemplateName);

                if (!string.IsNullOrEmpty(title))
                {
                    title = title.Replace("@Text", mainForm.Text);
                    mainForm.Text = title;
                }

                DataBindAll(dsData, mainForm, receiptTemplateName);

                // Cleared after binding, so whatever DataBindAll did to the flag, the receipt
                // opens marked as unchanged.
                mainForm.HasChanged = false;
                ShowFormInTabControl(mainForm);
            }
            catch (Exception ex)
            {
                UFIDA.Retail.Utility.Logger.WriteLine(ex.Message);
                RetailMessageBox.Show(UFIDA_Retail_Components.RES_STR_INFO_0117 + ex.Message);

            }

        }

        /// <summary>
        /// Runs the configured QueryText for the current primary key and returns related receipts
        /// as key-to-code pairs. The key is read from the control named by PrimaryKeyControlName on
        /// the source control's form, which must implement IValueControl. Returns null when the
        /// query yields no rows, but an empty collection when rows exist and none of them qualify.
        /// </summary>
        private NameValueCollection GetRelativeReceipts(XmlElement configNode, Control sourceControl)
        {
            string primaryKeyControlName = configNode.Attributes["PrimaryKeyControlName"].Value;
            IValueControl pkControl = HandleEventHelper.FindControl(primaryKeyControlName, sourceControl.FindForm()) as IValueControl;

            string primaryKey = pkControl.ControlValue;
            // Single quotes are doubled before substitution, so a key of O'Brien enters the query
            // text as O''Brien. A null key passes through as null.
            string safePrimaryKey = primaryKey == null ? null : primaryKey.Replace("'", "''");
            // Every "@PrimaryKey" placeholder in QueryText is replaced with the quoted-doubled
            // key.
            string query = configNode.Attributes["QueryText"].Value.Replace("@PrimaryKey", safePrimaryKey);
            DataTable table = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(SysPara.ConnectionString, query);

            if (table.Rows.Count == 0)
            {
                return null;
            }

            string relativePrimaryKeyName = configNode.Attributes["RelativePrimaryKeyName"].Value;
            string relativeReceiptCodeColumnName = configNode.Attributes["RelativeReceiptCodeColumnName"].Value;

            NameValueCollection nameValues = new NameValueCollection();

            string rPrimarykey;
            string rCodeValue;
            foreach (DataRow row in table.Rows)
            {
                // Rows where either the key column or the code column is DBNull are skipped, and
                // so are rows whose key is an empty string.
                if (row[relativePrimaryKeyName] != DBNull.Value && row[relativeReceiptCodeColumnName] != DBNull.Value)
                {
                    rPrimarykey = row[relativePrimaryKeyName].ToString();
                    rCodeValue = row[relativeReceiptCodeColumnName].ToString();

                    if (!string.IsNullOrEmpty(rPrimarykey))
                    {
                        // NameValueCollection keeps duplicate keys: adding the same key twice
                        // stores both codes under that one key rather than replacing the first.
                        nameValues.Add(rPrimarykey, rCodeValue);
                    }
                }

            }
            return nameValues;

        }


        /// <summary>
        /// Opens the form as a tab page of the window that hosts srcForm. If srcForm or its parent
        /// is null, or the parent's form does not implement IMainWindow, the method returns quietly
        /// and the new form is never shown.
        /// </summary>
        private void ShowFormInTabControl(frmMain mainForm)
        {
            if (srcForm == null || srcForm.Parent == null)
            {
                return;
            }
            IMainWindow mainWindow = srcForm.Parent.FindForm() as IMainWindow;
            if (mainWindow == null)
            {
                return;
            }

            mainWindow.OpenTabPage(mainForm);
        }

            
        #region 显示关联单据

        /// <summary>
        /// Shows the receipt behind the current row of a RefControl's selection grid; sourceControl
        /// must be a RefControl. The grid's current row index is used directly as the row index
        /// into its detail table. The method returns without a message when no row is current, the
        /// data source is not a DataSet, the detail table is missing, or the configured
        /// PrimaryKeyColumnName column does not exist.
        /// </summary>
        public void ShowRefReceipt(XmlElement configNode, Control sourceControl)
        {
            RefControl associatedControl = sourceControl as RefControl;
            ExUltraGrid dataGrid = associatedControl.SelectForm.DataGrid;
            string primaryKey = "";

            if (dataGrid.CurrentRowIndex < 0)
            {
                return;
            }

            DataSet dataSet = dataGrid.DataSource as DataSet;
            if (dataSet == null)
            {
                return;
            }
            DataTable dataTable = dataSet.Tables[ApplicationConstraints.DetailTableName];
            if (dataTable == null)
            {
                return;
            }
            DataRow currentRow = dataTable.Rows[dataGrid.CurrentRowIndex];
            string primaryKeyColumnName = configNode.Attributes["PrimaryKeyColumnName"].Value;
            if (!dataTable.Columns.Contains(primaryKeyColumnName))
            {
                return;
            }
            // A DBNull key converts to an empty string here and is still passed on to ShowReceipt.
            primaryKey = currentRow[primaryKeyColumnName].ToString();
            string dataSourceLink = configNode.Attributes["DataSourceLink"].Value;
            string receiptTemplateName = configNode.Attributes["ReceiptTemplateName"].Value; 
            ShowReceipt(receiptTemplateName, dataSourceLink, primaryKey);
        }

        /// <summary>
        /// 模式URefHandle获取参照方法
        /// </summary>
        /// <param name="configNode"></param>
        /// <param name="sourceControl"></param>
        public void ShowURefReceipt(XmlElement configNode, Control sourceControl)
        {
            URefControl associatedControl = sourceControl as URefControl;

            string primaryKey = "";

            if (associatedControl.IsTouchPanelStyle && SysPara.GetBoolean("IsTouchPanel"))
            {
                // In touch-panel mode the select form must be a UFormSelect, and only the first
                // entry of SelectRowIndexs is used, even if several rows are selected.
                UFormSelect uSelectForm = associatedControl.SelectForm as UFormSelect;
                if (uSelectForm.SelectRowIndexs.Count == 0)
                {
                    return;
                }
               
                DataTable dataTable = uSelectForm.DataSource.Tables[ApplicationConstraints.DetailTableName];
                DataRow currentRow = dataTable.Rows[uSelectForm.SelectRowIndexs[0]];
                string primaryKeyColumnName = configNode.Attributes["PrimaryKeyColumnName"].Value;
                if (!dataTable.Columns.Contains(primaryKeyColumnName))
                {
                    return;
                }
                primaryKey = currentRow[primaryKeyColumnName].ToString();
            }
            else
            {
                frmSelect selectForm = associatedControl.SelectForm as frmSelect;
                ExUltraGrid dataGrid = selectForm.DataGrid;
                if (dataGrid.CurrentRowIndex < 0)
                {
                    return;
                }

                DataSet dataSet = dataGrid.DataSource as DataSet;
                if (dataSet == null)
                {
                    return;
                }
                DataTable dataTable = dataSet.Tables[ApplicationConstraints.DetailTableName];
                if (dataTable == null)
                {
                    return;
                }
                DataRow currentRow = dataTable.Rows[dataGrid.CurrentRowIndex];
                string primaryKeyColumnName = configNode.Attributes["PrimaryKeyColumnName"].Value;
                if (!dataTable.Columns.Contains(primaryKeyColumnName))
                {
                    return;
                }
                primaryKey = currentRow[primaryKeyColumnName].ToString();
            }
            // Both branches end here with a key, which is an empty string only when the key column
            // holds an empty or DBNull value.
            string dataSourceLink = configNode.Attributes["DataSourceLink"].Value;
            string receiptTemplateName = configNode.Attributes["ReceiptTemplateName"].Value; 
            ShowReceipt(receiptTemplateName, dataSourceLink, primaryKey);
        }
        
        /// <summary>
        /// Builds a 740 by 360 receipt form centered on its parent, loads one receipt's data by
        /// key, binds it and shows it modally, owned by the main form. The form is created before
        /// the data load, but it is shown only after both the load and the binding succeed.
        /// </summary>
        private void ShowReceipt(string receiptTemplateName, string dataSourceLink, string primaryKey)
        {
            frmMain refForm = new frmMain(this.InitFormClass.MainForm, receiptTemplateName);

            #region 设置窗体属性
            refForm.StartPosition = FormStartPosition.CenterParent;
            refForm.Width = 740;
            refForm.Height = 360;
            refForm.WindowState = System.Windows.Forms.FormWindowState.Normal;
            #endregion

            string errorMsg;
            SQLSource dataAccess = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
            DataSet dsData = new DataSet();
            dataAccess.GetOneVoucherData("<Root TemplateName='" + SecurityElement.Escape(dataSourceLink) + "' KeyValue='" + SecurityElement.Escape(primaryKey) + "'/>",
                dsData, out errorMsg);
            // A non-empty error message from the data layer aborts the method before binding, and
            // the form is never shown.
            if (errorMsg != "")
            {
                RetailMessageBox.ShowWarning(errorMsg);
                return;
            }
            try
            {
                DataBindAll(dsData, refForm, receiptTemplateName);
            }
            catch (Exception exch)
            {
                UFIDA.Retail.Utility.Logger.WriteLine(exch.Message);
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0116);
                return;
            }

            // Reset after binding so the dialog opens marked as unchanged.
            refForm.HasChanged = false;
            refForm.ShowDialog(this.InitFormClass.MainForm);
        }
        #endregion

        #region 打开查询窗口
        /// <summary>
        /// Opens the query dialog for the current template, owned by the form that holds src. The
        /// no argument is not read.
        /// </summary>
        public void QueryClick(XmlElement no, Control src)
        {
            UserAssemblys.GetAssembly("1");

            frmQuery query = new frmQuery();

            // Init receives the shared InitFormClass and its TemplateID before the dialog is
            // shown.
            query.Init(InitFormClass, InitFormClass.TemplateID);
            query.ShowDialog(src.FindForm());


        }
        #endregion
        #region  处理打印分类设置，主要是将主单据和细单的数据传到打印设置界面
        /// <summary>
        /// Opens the print-type settings dialog for the row selected in InitFormClass.ListGrid.
        /// ListGrid is accessed by reflection: DataSource must return a DataSet, and
        /// CurrentRowIndex must return an object array of selected row indexes, of which only the
        /// first is used. The key column name comes from the main form's PrimaryKey property.
        /// Warnings are shown for an empty grid, no selection or an empty key name.
        /// </summary>
        public void PrintTypeSet(XmlElement no, Control src)
        {

            if (no == null)
            {
                return;
            }

            Type type = InitFormClass.ListGrid.GetType();
            DataSet ds = new DataSet();
            ds = (DataSet)type.InvokeMember("DataSource", BindingFlags.GetProperty, null, InitFormClass.ListGrid, null);
            // The detail table is looked up by name after only checking that some table exists, so
            // a DataSet without that table fails here.
            if (ds == null || ds.Tables.Count <= 0 || ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0112);
                return;
            }

            object[] selectRowID = (object[])type.InvokeMember("CurrentRowIndex", BindingFlags.GetProperty, null, InitFormClass.ListGrid, null);

            if (selectRowID.Length == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0042);
                return;
            }
            // Indexes arrive as objects and are parsed through their string form, so the value 3
            // and the string "3" both give row 3.
            int intRowID = int.Parse(selectRowID[0].ToString());
            string keyName = InitFormClass.MainForm.GetType().InvokeMember("PrimaryKey", BindingFlags.GetProperty, null, InitFormClass.MainForm, null).ToString();

            if (keyName == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0099);
                return;
            }

            string keyVal = ds.Tables[ApplicationConstraints.DetailTableName].Rows[intRowID][keyName].ToString();
            // Besides the key, the selected row must contain the two print-type code and name
            // columns named here, or a column lookup throws ArgumentException.
            string printTypeCode = ds.Tables[ApplicationConstraints.DetailTableName].Rows[intRowID]["打印分类编码"].ToString();
            string printTypeName = ds.Tables[ApplicationConstraints.DetailTableName].Rows[intRowID]["打印分类名称"].ToString();

            try
            {
                this.FrmPrintTypeSetForm = new FrmPrintTypeSet(printTypeCode, printTypeName, keyVal);
            }
            catch (Exception exch)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0118 + exch.Message);
            }
            // The dialog is shown only if the field holds a form, and it is owned by the main
            // form.
            if (this.FrmPrintTypeSetForm != null)
            {
                this.FrmPrintTypeSetForm.ShowDialog(this.InitFormClass.MainForm);
            }
        }

        #endregion
        #region 处理手工设置商品类型
        /// <summary>
        /// Opens a modal list for the selected grid row, filtered by that row's key in the
        /// fchrPrintTypeID column. The row lookup follows the same reflection steps as
        /// PrintTypeSet. The list template comes from the Value attribute of the configuration's
        /// Template child element, and a missing or empty value ends the method without a message.
        /// </summary>
        public void Showitemtype(XmlElement no, Control src)
        {

            if (no == null)
            {
                return;
            }

            Type type = InitFormClass.ListGrid.GetType();
            DataSet ds = new DataSet();
            ds = (DataSet)type.InvokeMember("DataSource", BindingFlags.GetProperty, null, InitFormClass.ListGrid, null);
            if (ds == null || ds.Tables.Count <= 0 || ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0112);
                return;
            }

            object[] selectRowID = (object[])type.InvokeMember("CurrentRowIndex", BindingFlags.GetProperty, null, InitFormClass.ListGrid, null);

            if (selectRowID.Length == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0042);
                return;
            }
            int intRowID = int.Parse(selectRowID[0].ToString());
            string keyName = InitFormClass.MainForm.GetType().InvokeMember("PrimaryKey", BindingFlags.GetProperty, null, InitFormClass.MainForm, null).ToString();

            if (keyName == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0099);
                return;
            }
            string fchrPrintTypeID = ds.Tables[ApplicationConstraints.DetailTableName].Rows[intRowID][keyName].ToString();
            XmlNode node = no.SelectSingleNode("Template");
            string templateName = null;
            if (node != null)
            {
                templateName = ((XmlElement)node).GetAttribute("Value");
            }
            if (templateName == null || templateName.Length <= 0)
            {
                return;
            }

            #region 打开窗体
            frmList form = null;
            try
            {
                form = new frmList(this.InitFormClass.MainForm, templateName);
                // The key goes through EscapeSqlLiteral and is placed between single quotes. For a
                // key of K01 the condition reads fchrPrintTypeID='K01' with surrounding spaces.
                form.ParentCondition = " fchrPrintTypeID='" + EscapeSqlLiteral(fchrPrintTypeID) + "'  ";
                form.ListRefInitXML = no;

                #region 设置窗体属性
                form.StartPosition = FormStartPosition.CenterParent;
                form.Width = 740;
                form.Height = 360;
                form.WindowState = System.Windows.Forms.FormWindowState.Normal;
                #endregion
            }
            catch (Exception exch)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0118 + exch.Message);
            }
            #endregion

            if (form != null)
            {

                form.ShowDialog();
            }//end if

        }
        #endregion

        #region 打开显示免费品单据children窗口的方法
        /// <summary>
        /// Opens a modal list whose template name is built from the configured Template value plus
        /// part of the selected row's key. The row lookup matches PrintTypeSet, and no filter
        /// condition is set on the list.
        /// </summary>
        public void ShowFreeDatas(XmlElement no, Control src)
        {

            if (no == null)
            {
                return;
            }

            Type type = InitFormClass.ListGrid.GetType();
            DataSet ds = new DataSet();
            ds = (DataSet)type.InvokeMember("DataSource", BindingFlags.GetProperty, null, InitFormClass.ListGrid, null);
            if (ds == null || ds.Tables.Count <= 0 || ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0112);
                return;
            }

            object[] selectRowID = (object[])type.InvokeMember("CurrentRowIndex", BindingFlags.GetProperty, null, InitFormClass.ListGrid, null);

            if (selectRowID.Length == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0042);
                return;
            }
            int intRowID = int.Parse(selectRowID[0].ToString());
            string keyName = InitFormClass.MainForm.GetType().InvokeMember("PrimaryKey", BindingFlags.GetProperty, null, InitFormClass.MainForm, null).ToString();

            if (keyName == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0099);
                return;
            }
            string fchrPrintTypeKeyID = ds.Tables[ApplicationConstraints.DetailTableName].Rows[intRowID][keyName].ToString();
            // Drops the first eight characters of the key. A key of ABCDEFGH42 leaves "42", and
            // with template FreeList the list opens template FreeList42. A key of exactly eight
            // characters adds nothing to the name, and a shorter key throws
            // ArgumentOutOfRangeException.
            string FreeDataskeyName = fchrPrintTypeKeyID.Substring(8);
            XmlNode node = no.SelectSingleNode("Template");
            string templateName = null;
            if (node != null)
            {
                templateName = ((XmlElement)node).GetAttribute("Value");
            }
            if (templateName == null || templateName.Length <= 0)
            {
                return;
            }

            // The suffix is appended only after checking that the configured template name is
            // non-empty.
            templateName = templateName + FreeDataskeyName;

            #region 打开窗体
            frmList form = null;
            try
            {
                form = new frmList(this.InitFormClass.MainForm, templateName);
                form.ListRefInitXML = no;

                #region 设置窗体属性
                form.StartPosition = FormStartPosition.CenterParent;
                form.Width = 740;
                form.Height = 360;
                form.WindowState = System.Windows.Forms.FormWindowState.Normal;
                #endregion
            }
            catch (Exception exch)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0118 + exch.Message);
            }
            #endregion

            if (form != null)
            {

                form.ShowDialog();
            }//end if
        }
        #endregion
        #region  add columns to dataset for selecting
        /// <summary>
        /// Adds a Boolean selection column, defaulting to false, to the first table of the DataSet
        /// so rows can be checked. Nothing happens when boolShowCheckBox is false, when grid or
        /// inDataSet is null, or when the DataSet has no tables. grid is only null-checked and not
        /// otherwise used. Calling this twice on the same table throws DuplicateNameException,
        /// because a column with that name already exists.
        /// </summary>
        public static void AddSelectableColumn(bool boolShowCheckBox, Control grid, DataSet inDataSet)
        {

            string strCaption = "选择";
            string strColumnName = ApplicationConstraints.SelectColumnName;



            if (!boolShowCheckBox)
            {
                return;
            }

            if (grid == null || inDataSet == null)
            {
                return;
            }


            if (inDataSet.Tables.Count > 0)
            {

                DataColumn selectColumn = new DataColumn(strColumnName, typeof(System.Boolean));

                selectColumn.Caption = strCaption;
                // New rows receive false instead of DBNull, so code that casts this column to bool
                // finds a value in them.
                selectColumn.DefaultValue = false;
                inDataSet.Tables[0].Columns.Add(selectColumn);

            }
        }
        #endregion
        /// <summary>
        /// 打开xml模板
        /// </summary>
        /// <param name="no"></param>
        public void ShowDetailFrm(XmlElement no, Control src)
        {

            if (no == null)
            {
                return;
            }

            XmlNode node = no.SelectSingleNode("Template");
            string templateName = null;
            if (node != null)
            {
                templateName = ((XmlElement)node).GetAttribute("Value");
            }
            if (templateName == null || templateName.Length <= 0)
            {
                return;
            }

            XmlDocument doc = new XmlDocument();
            try
            {
                doc = Tools.LoadXml(SysPara.DataPath + string.Format("\\xml\\Receipt\\{0}.xml", templateName), true);
            }
            catch (XmlException e)
            {
                RetailMessageBox.ShowError(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0119, templateName, e.Message));
                
                return;
            }
            frmDetail form = null;
            try
            {
                form = new frmDetail();
                form.XmlDoc = doc;
                // XmlDoc must be assigned before InitForm runs, because InitForm is called on the
                // form after the document is set.
                form.InitForm(this.InitFormClass);

            }
            catch (Exception exch)
            {
                RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0120 + exch.Message);
            }
            // When construction or InitForm throws, form can still be non-null if the constructor
            // succeeded, so the dialog is shown anyway.
            if (form != null)
            {
                Form par = src.FindForm();

                form.ShowDialog(par);


            }

        }

        #region 显示关联单据
        /// <summary>
        /// Opens a modal list for the configured Template, owned by the source control's form. A
        /// ParentCondition attribute sets the list filter directly, but a ParserParentCondition
        /// child element, when present, replaces it with the expression built by
        /// GetConditionExpress, so the child wins when both exist.
        /// </summary>
        public void ShowListRef(XmlElement no, Control src)
        {
            if (no == null)
            {
                return;
            }

            XmlNode node = no.SelectSingleNode("Template");
            string templateName = null;
            if (node != null)
            {
                templateName = ((XmlElement)node).GetAttribute("Value");
            }
            if (templateName == null || templateName.Length <= 0)
            {
                return;
            }

            #region 打开窗体
            frmList form = null;
            try
            {
                form = new frmList(this.InitFormClass.MainForm, templateName);
                form.ListRefInitXML = no;

                #region 设置窗体属性
                form.StartPosition = FormStartPosition.CenterParent;
                form.Width = 740;
                form.Height = 360;
                form.WindowState = System.Windows.Forms.FormWindowState.Normal;
                #endregion

                if (no.Attributes["ParentCondition"] != null)
                {
                    form.ParentCondition = no.Attributes["ParentCondition"].Value;
                }
                
                if(no.SelectSingleNode("ParserParentCondition")!=null)
                {
                    form.ParentCondition = GetConditionExpress(no, "ParserParentCondition");
                }
            }
            catch (Exception exch)
            {
                UFIDA.Retail.Utility.Logger.WriteLine(exch.Message);
                RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0118 + exch.Message);
            }
            #endregion

            if (form != null)
            {
                form.ShowDialog(src.FindForm());
            }
        }
        #endregion
        #region 处理树形，节点改变时的事件
        /// <summary>
        /// Handles a tree node change. It reads the selected node's Tag and the tree's ParentColumn
        /// property, which is read through reflection, then rebinds InitFormClass.DGrid. ExTree
        /// must have a selected node with a non-null Tag, or the first line throws.
        /// </summary>
        public void QueryTreeData(XmlElement el, Control src)
        {
            DataSet inDataSet = new DataSet();
            object errorMsg = "";

            string UserNodeID = this.InitFormClass.ExTree.SelectedNode.Tag.ToString();
            string parentColumn = this.InitFormClass.ExTree.GetType().InvokeMember("ParentColumn", BindingFlags.GetProperty, null, this.InitFormClass.ExTree, null).ToString();
            string templateID = this.InitFormClass.TemplateID;

            string parameter = "<Data NodeID='" + SecurityElement.Escape(UserNodeID) + "' " + "ParentColumn='" + SecurityElement.Escape(parentColumn) + "' " + "TemplateID='" + SecurityElement.Escape(templateID) + "' />";

            if (errorMsg.ToString() != "")
            {
                RetailMessageBox.ShowWarning(errorMsg.ToString());
                return;
            }

            // The DataSet is assigned first and DataMember is set last, after the detail table has
            // been checked for rows.
            this.InitFormClass.DGrid.DataSource = inDataSet;
            // An empty detail table gets one blank row before DataMember is set, so the grid binds
            // to at least one row.
            if (inDataSet.Tables[ApplicationConstraints.DetailTableName].Rows.Count == 0)
            {
                inDataSet.Tables[ApplicationConstraints.DetailTableName].Rows.Add(inDataSet.Tables[ApplicationConstraints.DetailTableName].NewRow());
            }

            this.InitFormClass.DGrid.DataMember = ApplicationConstraints.DetailTableName;
        }
        #endregion

        #region 处理导入工作
        /// <summary>
        /// Imports a chosen source receipt into the current form. A selection dialog supplies the
        /// import-definition IDs, key names and returned IDs. Two definition queries are prepared
        /// and then rewritten into data queries. Configured header fields are copied into controls,
        /// and each imported detail row becomes a new row of the DGrid table. Only the first
        /// returned ID is used.
        /// </summary>
        public void ImportData(XmlElement el, Control src)
        {
            string ImportDSMain = "";
            string ImportDSDetail = "";
            string ReturnID = "";
            string ListMainID = el.GetAttribute("ListMainID");
            string StateID = el.GetAttribute("StateID");
            string MainTableOfImport = "";
            string ForeignKey = "";
            string PrimaryKey = "";
            string MainNodeName = "";
            string MainSourceProp = "";
            string MainValue = "";
            string NodeName = "";
            string SourceProp = "";
            string FieldOfImport = "";
            string[] values;

            DataSet DS = new DataSet();
            DataSet TempDS = new DataSet();
            XmlDocument TempDoc = new XmlDocument();
            FrmReceiptSelect selectForm = null;

            object errorMsg = "";

            if (errorMsg.ToString() != "")
            {
                RetailMessageBox.ShowWarning(errorMsg.ToString());
                return;
            }

            selectForm.ShowDialog();
            if (selectForm.DialogResult == DialogResult.Cancel)
            {
                return;
            }
            PrimaryKey = selectForm.PrimaryKey;
            ImportDSMain = selectForm.ImportDSMain;
            ImportDSDetail = selectForm.ImportDSDetail;
            ReturnID = selectForm.ReturnID;
            ForeignKey = selectForm.ForeignKey;

            // Both a main and a detail import definition are required; if either is missing a
            // warning is shown and nothing is imported.
            if (ImportDSMain == "" || ImportDSDetail == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0121);
                return;
            }

            values = ReturnID.Split(',');
            if (values.Length == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0122);
                return;
            }
            TempDoc.LoadXml("<root></root>");
            XmlElement elTmp = null;

            // The ImportMain element is appended before ImportDetail, so later code relies on
            // ChildNodes[0] being the main query and ChildNodes[1] the detail query.
            if (ImportDSMain != "")
            {
                elTmp = TempDoc.CreateElement("ImportMain");
                elTmp.InnerText = "select a.TableOfImport,a.SqlOfImport,b.* from ImportDsMain a left join ImportDsDetail b "
                   + " on a.ImportDSMainID = b.ImportDSMainID where a.ImportDSMainID = '" + EscapeSqlLiteral(ImportDSMain) + "'";
                TempDoc.DocumentElement.AppendChild(elTmp);
            }
            elTmp = TempDoc.CreateElement("ImportDetail");
            elTmp.InnerText = "select a.TableOfImport,a.SqlOfImport,b.* from ImportDsMain a left join ImportDsDetail b "
                + " on a.ImportDSMainID = b.ImportDSMainID where a.ImportDSMainID = '" + EscapeSqlLiteral(ImportDSDetail) + "'";
            TempDoc.DocumentElement.AppendChild(elTmp);

            MainSourceProp = DS.Tables["ImportDetail"].Rows[0]["SqlOfImport"].ToString();

            MainTableOfImport = DS.Tables["ImportDetail"].Rows[0]["TableOfImport"].ToString();

            if (ImportDSMain != "")
            {
                MainValue = DS.Tables["ImportMain"].Rows[0]["SqlOfImport"].ToString();
                MainNodeName = DS.Tables["ImportMain"].Rows[0]["TableOfImport"].ToString();
                // Each query is assembled as select list + " From " + table + " where " + key =
                // 'first ID'. The main query filters on PrimaryKey and the detail query on
                // ForeignKey, so both fetch the same receipt.
                TempDoc.DocumentElement.ChildNodes[0].InnerText = MainValue + " From " + MainNodeName + " where  "
                    + PrimaryKey + " ='" + EscapeSqlLiteral(values[0]) + "'";
                TempDoc.DocumentElement.ChildNodes[1].InnerText = MainSourceProp + " From " + MainTableOfImport + " where "
                    + ForeignKey + " ='" + EscapeSqlLiteral(values[0]) + "'";
            }
            else
            {
                TempDoc.DocumentElement.ChildNodes[0].InnerText = MainValue + " From " + MainNodeName + " where  "
                    + PrimaryKey + " ='" + EscapeSqlLiteral(values[0]) + "'";
                TempDoc.DocumentElement.ChildNodes[1].InnerText = MainSourceProp + " From " + MainTableOfImport + " where "
                    + ForeignKey + " ='" + EscapeSqlLiteral(values[0]) + "'";
            }

            if (TempDS.Tables["ImportMain"].Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0123);
                return;
            }
            if (ImportDSMain != "")
            {
                // Form values are cleared before header fields are copied, so controls not named
                // in the definition end up empty.
                ClearAllValue();
                foreach (DataRow row in DS.Tables["ImportMain"].Rows)
                {
                    NodeName = row["NodeName"].ToString();
                    SourceProp = row["Property"].ToString();
                    FieldOfImport = row["FieldOfImport"].ToString();

                    Control control = FindControl(NodeName, this.srcForm);
                    if (control != null && TempDS.Tables["ImportMain"].Columns.Contains(FieldOfImport))
                    {
                        MainValue = TempDS.Tables["ImportMain"].Rows[0][FieldOfImport].ToString();
                        // Each definition row names a control (NodeName), a property on it
                        // (Property) and a source column (FieldOfImport). The property is set by
                        // reflection to that column's value from the first imported main row,
                        // always as a string.
                        control.GetType().InvokeMember(SourceProp,
                            BindingFlags.SetProperty, null, control, new object[] { MainValue });
                    }

                }
            }
            DataSet ds = (DataSet)InitFormClass.DGrid.DataSource;
            DataTable main = ds.Tables[InitFormClass.DGrid.DataMember];
            // The outer loop makes one new grid row per imported detail row. The inner loop copies
            // each mapped field only when both the grid column and the source column exist; fields
            // that are not mapped keep the new row's defaults.
            foreach (DataRow TempRow in TempDS.Tables["ImportDetail"].Rows)
            {

                DataRow row = main.NewRow();
                foreach (DataRow TempRow1 in DS.Tables["ImportDetail"].Rows)
                {
                    NodeName = TempRow1["NodeName"].ToString();
                    FieldOfImport = TempRow1["FieldOfImport"].ToString();
                    if (main.Columns.Contains(NodeName) && TempDS.Tables["ImportDetail"].Columns.Contains(FieldOfImport))
                    {
                        row[NodeName] = TempRow[FieldOfImport];
                    }
                }
                main.Rows.Add(row);
            }

        }
        #endregion
        /// <summary>
        /// Returns the keys of all rows selected in ListGrid to srcForm as a comma-separated
        /// string, then closes srcForm with DialogResult.OK. Keys selected at rows 0 and 2 with
        /// values A and C build ",A,C", and the leading comma is removed to give "A,C". With no
        /// selection the empty string is returned.
        /// </summary>
        public void ReturnID(XmlElement el, Control src)
        {
            string ReturnID = "";
            Type type = InitFormClass.ListGrid.GetType();
            DataSet ds = (DataSet)type.InvokeMember("DataSource", BindingFlags.GetProperty, null, InitFormClass.ListGrid, null);
            if (ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0124);
                return;
            }

            string KeyName = InitFormClass.MainForm.GetType().InvokeMember("PrimaryKey", BindingFlags.GetProperty, null, InitFormClass.MainForm, null).ToString();
            object[] selectRowID = (object[])type.InvokeMember("CurrentRowIndex", BindingFlags.GetProperty, null, InitFormClass.ListGrid, null);

            for (int i = 0; i < selectRowID.Length; i++)
            {
                int rowIndex = int.Parse(selectRowID[i].ToString());
                ReturnID += "," + ds.Tables[ApplicationConstraints.DetailTableName].Rows[rowIndex][KeyName].ToString();
            }
            if (ReturnID != "")
            {
                ReturnID = ReturnID.Substring(1);
            }
            // ReturnID is written as a field, not a property, so srcForm's type must declare a
            // field of that name.
            srcForm.GetType().InvokeMember("ReturnID", BindingFlags.SetField, null, srcForm, new object[] { ReturnID });
            srcForm.DialogResult = DialogResult.OK;
            srcForm.Close();
        }

        /// <summary>
        /// 将指定ID的数据赋给调用的主窗体中
        /// </summary>
        /// <param name="el"></param>
        /// <param name="src"></param>
        public void CreateReturnID(XmlElement el, Control src)
        {
            if (this.srcForm == null)
            {
                return;
            }

            if (!this.srcForm.GetType().Equals(typeof(frmList)))
            {
                return;
            }

            frmList thisForm = this.srcForm as frmList;

            if (thisForm == null || thisForm.FormEngine == null || thisForm.FormEngine.sourceForm == null)
            {
                return;
            }

            PropertyInfo pI = GetPropertyInfo(thisForm, "PrimaryKey");
            string KeyName = GetPropertyValue(thisForm, pI);

            if (KeyName == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0125);
                return;
            }

            // ListGrid must be an ExPageGrid, or the cast throws InvalidCastException.
            ExUltraGrid extraGrid = ((ExPageGrid)thisForm.FormEngine.ListGrid).DBGrid;
            if (extraGrid == null)
            {
                return;
            }

            #region Get datasource of DBGrid
            DataSet dataSet = null;
            DataTable dataTable = null;

            if (extraGrid.DataSource == null)
            {
                return;
            }

            // Exact type tests: a DataSet uses its first table and a DataTable is used directly.
            // Derived types match neither test, so they fall through to the no-rows warning.
            if (extraGrid.DataSource.GetType().Equals(typeof(DataSet)))
            {
                dataSet = extraGrid.DataSource as DataSet;
                if (dataSet.Tables.Count > 0)
                {
                    dataTable = dataSet.Tables[0];
                }
            }
            else if (extraGrid.DataSource.GetType().Equals(typeof(DataTable)))
            {
                dataTable = extraGrid.DataSource as DataTable;
            }

            if (dataTable == null || dataTable.Rows.Count <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0062);
                return;
            }

            // Without the selection column added by AddSelectableColumn there is nothing to read,
            // so the method ends silently.
            if (!dataTable.Columns.Contains(ApplicationConstraints.SelectColumnName))
            {
                return;
            }
            #endregion


            Type type = InitFormClass.ListGrid.GetType();
            DataSet ds = (DataSet)type.InvokeMember("DataSource", BindingFlags.GetProperty, null, InitFormClass.ListGrid, null);
            if (ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0124);
                return;
            }


            string ReturnID = "";

            foreach (DataRow row in dataTable.Rows)
            {
                // The DBNull test comes before the cast, because unboxing DBNull to bool would
                // throw InvalidCastException.
                if (row[ApplicationConstraints.SelectColumnName] != DBNull.Value && (bool)row[ApplicationConstraints.SelectColumnName])
                {
                    // Each key is escaped and wrapped in single quotes. Checked keys A and C give
                    // "'A','C'" after the leading comma is removed.
                    ReturnID += ",'" + EscapeSqlLiteral(row[KeyName].ToString()) + "'";
                }
            }//end foreach

            if (ReturnID != "")
            {
                ReturnID = ReturnID.Substring(1);
            }
            else
            {
                // No checked rows produces the warning, and the form stays open.
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0126);
                return;
            }


            pI = GetPropertyInfo(thisForm, "ReturnIDs");
            pI.SetValue(thisForm, ReturnID, null);


            thisForm.DialogResult = DialogResult.OK;
            thisForm.Close();

        }

        #region 数据绑定
        /// <summary>
        /// Prepares a loaded receipt DataSet and binds it to a form. The real main and detail table
        /// names are read from the DataSet's MainTableName and DetailTableName extended properties;
        /// if either property is missing, ToString throws NullReferenceException. The tables are
        /// renamed in place, so the caller's DataSet keeps the new names afterwards.
        /// </summary>
        public void DataBindAll(DataSet dsDataSource, Form FillForm, string sTemplateXMLName)
        {
            string sMainTableName = dsDataSource.ExtendedProperties["MainTableName"].ToString();
            string sDetailTableName = dsDataSource.ExtendedProperties["DetailTableName"].ToString();

            DataTable dtMain = null;
            // Update TableMap
            if (dsDataSource.Tables.Contains(sMainTableName))
            {
                dtMain = dsDataSource.Tables[sMainTableName];
                dtMain.TableName = "DTMain";	// for TableMap
            }
            // The detail table takes the shared detail-table name before DataBindDetail runs,
            // since only the DataSet, not the table, is passed on.
            if (dsDataSource.Tables.Contains(sDetailTableName))
            {
                dsDataSource.Tables[sDetailTableName].TableName = ApplicationConstraints.DetailTableName;
            }
            // Control-to-source mappings are loaded for the named template and passed only to
            // DataBindMain.
            XmlElement templateXMLSetting = GetControlSourceSettings(sTemplateXMLName);

            // Bind All
            DataBindMain(dtMain, FillForm, templateXMLSetting);
            DataBindDetail(dsDataSource, FillForm);
        }
        #endregion





    }
}
