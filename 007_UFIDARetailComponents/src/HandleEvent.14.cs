/*
 * Implements grid and voucher commands for the retail event handler. They copy the selected detail
 * row with configured column overrides, export a list grid's rows into a newly opened voucher
 * form, and open a query dialog. They also save the current voucher through a backend call, and
 * view, edit or delete the voucher selected in a list grid. The methods share state held by
 * InitFormClass (main form, detail grid, list grid) and read their settings from the attributes
 * and child nodes of the XML element that describes each command. GetCurrentTableRowIndex maps a
 * grid index, which skips deleted rows, to the DataTable index, and CopyLineData uses it to place
 * the copy right after its source row. SaveVoucher copies the detail and serial-number tables into
 * a new DataSet with a Main table, hands it to the backend, and writes per-row error text back
 * into the source serial-number table.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Data;
using System.Runtime.InteropServices;
using System.Xml;
using System.Xml.XPath;
using System.Reflection;
using Infragistics.Win.UltraWinGrid;
using Infragistics.Win;
using UFIDA.Retail.Commerce;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using AppContext = UFIDA.Retail.Common.AppContext;
using UFIDA.Retail.RetailPrint;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.BankPosInterface;
using UFIDA.U8.Portal.Controls;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.NPos.DigitalScale;

namespace UFIDA.Retail.Components
{
    #region HandleEvent
    public partial class HandleEvent
    {
        #region  CopyLineData 复制行脚本事件
        /// <summary>
        /// 复制行脚本事件
        /// </summary>
        /// <param name="el">元素列表</param>
        /// <param name="srcControl">调用该方法的控件（单据分录DataGrid）收</param>
        public void CopyLineData(System.Xml.XmlElement el, System.Windows.Forms.Control srcControl)
        {

            // Picks the grid to copy from. On a list form this is the list's inner grid, and its
            // data source is also pushed into the detail grid so the DataSet fallback below sees
            // the same data. Otherwise it is the form's detail grid.
            DataSet ds = null;
            ExUltraGrid dgTemp = null;
            Type fromType = InitFormClass.MainForm.GetType();
            string strFormName = fromType.Name;
            if (strFormName == "frmList")
            {
                dgTemp = ((ExPageGrid)InitFormClass.ListGrid).DBGrid;
                if (dgTemp.DataSource != null)
                {
                    InitFormClass.DGrid.DataSource = dgTemp.DataSource;
                }
            }
            else
            {
                dgTemp = InitFormClass.DGrid;
            }

            // Empty rows are filtered first, so the row count and current row index below refer
            // only to real entries.
            FilterEmptyRows(dgTemp);
            ds = dgTemp.DataSource as DataSet;
            // When the chosen grid is not bound to a DataSet, the detail grid's DataSet is used
            // instead. The detail table is always looked up by
            // ApplicationConstraints.DetailTableName.
            if (ds == null)
            {
                ds = (DataSet)InitFormClass.DGrid.DataSource;
            }
            DataTable dt = ds.Tables[ApplicationConstraints.DetailTableName];
            if (dt.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0135);
                return;
            }

            // A current row index of -1 means no row is selected, so there is nothing to copy.
            if (dgTemp.CurrentRowIndex == -1)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0136);
                return;
            }
            string msg = "";
            // The source row must pass CanDoNextOperation against the command element. msg
            // receives the reason, which is appended to the warning.
            if (!CanDoNextOperation(GetCurrentRow(dgTemp.CurrentRowIndex, dt), el, ref msg))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0137 + msg);
                return;
            }
            string[] strColumns = new string[0];
            string[] strValues = new string[0];
            // ColumnName and ColumnValue are comma-separated lists paired by position. For
            // example, ColumnName "A,B" with ColumnValue "1," sets A to "1" and B to an empty
            // string.
            string strColumn = Tools.GetStringAttribute(el, "ColumnName");
            if (strColumn.Length > 0)
            {
                strColumns = strColumn.Split(',');
            }
            string strValue = Tools.GetStringAttribute(el, "ColumnValue");
            // An empty ColumnValue with a one-character ColumnName yields a single empty value.
            // Otherwise a non-empty ColumnName splits ColumnValue, and an empty ColumnValue also
            // splits into one empty string.
            if (strValue == "" && strColumn.Length == 1)
            {
                strValues = new string[1];
                strValues[0] = "";
            }
            else if (strColumn.Length > 0)
            {
                strValues = strValue.Split(',');
            }
            // The two lists must have equal counts. With no ColumnName both arrays stay empty, and
            // the row is copied without overrides.
            if (strColumns.Length != strValues.Length)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0138);
                return;
            }
            DataRow row = null;
            //先复制当前行
            row = dt.NewRow();
            // The new row takes every value of the selected row, which GetCurrentRow finds from
            // the grid index.
            row.ItemArray = (GetCurrentRow(dgTemp.CurrentRowIndex, dt)).ItemArray;
            // If the main form exposes a DetailPrimaryKey property (read by reflection) that names
            // an existing column, that column is set to DBNull so the copy does not carry the
            // source row's key.
            if (InitFormClass.MainForm.GetType().GetProperty("DetailPrimaryKey") != null)
            {
                string strKey = (string)InitFormClass.MainForm.GetType().InvokeMember("DetailPrimaryKey", BindingFlags.GetProperty, null, InitFormClass.MainForm, null);
                if (!string.IsNullOrEmpty(strKey) && dt.Columns.Contains(strKey))
                {
                    row[strKey] = DBNull.Value;
                }
            }
            // Each override is converted according to its column's DataType. A listed column that
            // the table lacks stops the command with a warning, and because the row is only
            // inserted at the end, nothing is added.
            for (int i = 0; i < strColumns.Length; i++)
            {
                if (dt.Columns.Contains(strColumns[i]))
                {
                    switch (dt.Columns[strColumns[i]].DataType.ToString())
                    {
                        case "System.String":
                            {
                                row[strColumns[i]] = strValues[i];

                                break;
                            }
                        case "System.Boolean":
                            {
                                // Boolean columns become false only when the whole ColumnValue
                                // attribute is empty. Otherwise Convert.ToBoolean parses the
                                // value, which accepts "true" or "false" in any case and throws on
                                // other text.
                                if (strValue == "")
                                    row[strColumns[i]] = false;
                                else
                                    row[strColumns[i]] = Convert.ToBoolean(strValues[i]);
                                break;
                            }
                        case "System.DateTime":
                            {
                                // An empty or null date value stores DBNull. Any other text is
                                // parsed by Convert.ToDateTime using the current culture.
                                if ((strValues[i] != null) && strValues[i].Length > 0)
                                    row[strColumns[i]] = Convert.ToDateTime(strValues[i]);
                                else
                                    row[strColumns[i]] = System.DBNull.Value;
                                break;
                            }
                        case "System.Guid":
                            {
                                // Guid columns get DBNull only when the whole ColumnValue
                                // attribute is empty. Otherwise the raw string is assigned to the
                                // column as is.
                                if (strValue == "")
                                    row[strColumns[i]] = System.DBNull.Value;
                                else
                                    row[strColumns[i]] = strValues[i];
                                break;
                            }

                        case "System.Decimal":
                            {
                                // Decimal and Double columns treat an empty value as zero, so ""
                                // becomes 0. An empty Int32 value stores DBNull instead.
                                if (strValues[i] == "")
                                    strValues[i] = "0";
                                row[strColumns[i]] = Convert.ToDecimal(strValues[i]);
                                break;
                            }
                        case "System.Double":
                            {
                                if (strValues[i] == "")
                                    strValues[i] = "0";
                                row[strColumns[i]] = Convert.ToDouble(strValues[i]);
                                break;
                            }
                        case "System.Int32":
                            {
                                if (strValues[i] == "")
                                    row[strColumns[i]] = System.DBNull.Value;
                                else
                                    row[strColumns[i]] = Convert.ToInt32(strValues[i]);
                                break;
                            }
                        default:
                            {
                                // Any other column type receives the raw string.
                                row[strColumns[i]] = strValues[i];
                                break;
                            }
                    }

                }
                else
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0139);
                    return;
                }

            }
            // InsertAt uses the table index, not the grid index. If grid row 1 sits at table index
            // 2 because a deleted row comes before it, the copy goes in at index 3, right after
            // its source.
            dt.Rows.InsertAt(row, GetCurrentTableRowIndex(dt, dgTemp.CurrentRowIndex) + 1);
        }
        #endregion
        #region 导出到表单
        public void ExportDetailsInForm(XmlElement no, Control src)
        {
            // Runs only when the handler's srcForm is exactly a frmList whose FormEngine has a
            // source form. In any other case it returns without a message.
            if (srcForm == null)
            {
                return;
            }
            if (!srcForm.GetType().Equals(typeof(frmList)))
            {
                return;
            }
            frmList frm = srcForm as frmList;
            if (frm == null || frm.FormEngine == null || frm.FormEngine.sourceForm == null)
            {
                return;
            }

            #region 节点取值
            string menuName = string.Empty;
            string receiptTemplateName = string.Empty;
            // MenuName names the tab to close, and ReceiptTemplateName names the template for the
            // new voucher. Both are trimmed Value attributes of child nodes, and if a node name
            // repeats, the last one wins.
            foreach (XmlNode nd in no.ChildNodes)
            {
                //菜单名称
                if (nd.Name.Equals("MenuName"))
                {
                    menuName = Tools.GetStringAttribute((XmlElement)nd, "Value").Trim();
                }
                //目标模板
                if (nd.Name.Equals("ReceiptTemplateName"))
                {
                    receiptTemplateName = Tools.GetStringAttribute((XmlElement)nd, "Value").Trim();
                }
            }
            #endregion

            #region 判断合法性
            // Both names are required. A missing one is reported before any form is created.
            if (menuName == null || menuName == string.Empty)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0140);
                return;
            }
            if (receiptTemplateName == null || receiptTemplateName == string.Empty)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0141);
                return;
            }
            #endregion

            //建立一张新的单据
            frmMain frmNewVouch = new frmMain((Form)null, receiptTemplateName);
            // The new voucher is built from the target template with no owner form. It must have
            // an engine and a detail grid to receive rows.
            if (frmNewVouch == null)
            {
                return;
            }
            if (frmNewVouch.FormEngine == null || frmNewVouch.FormEngine.DGrid == null)
            {
                return;
            }

            #region 取源和目的单据分录表
            // The tab named by MenuName must close before the new voucher is opened as a tab. If
            // closing is refused, the new form is never shown.
            if (!AppContext.MainWindow.CloseTheTabPage(menuName))
            {
                return;
            }
            AppContext.MainWindow.OpenTabPage(frmNewVouch);

            //得到格式列表的列表
            ExUltraGrid ListView = new ExUltraGrid();

            ExUltraGrid objTDetail = new ExUltraGrid();
            // Rows come from the list's inner grid and go into the new voucher's detail grid.
            ListView = ((ExPageGrid)frm.FormEngine.ListGrid).DBGrid;
            objTDetail = frmNewVouch.FormEngine.DGrid;
            if (ListView == null)
            {
                return;
            }
            DataSet ds = null;
            DataTable objTable = null;
            if (ListView.DataSource == null)
            {
                return;
            }
            // The list may be bound to a DataSet, whose first table is used, or directly to a
            // DataTable. Any other binding leaves objTable null and raises the no-data warning.
            if (ListView.DataSource.GetType().Equals(typeof(System.Data.DataSet)))
            {
                ds = ListView.DataSource as DataSet;
                if (ds.Tables.Count > 0)
                {
                    objTable = ds.Tables[0];
                }
            }
            else if (ListView.DataSource.GetType().Equals(typeof(System.Data.DataTable)))
            {
                objTable = ListView.DataSource as DataTable;
            }

            if (objTable == null || objTable.Rows.Count <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0062);
                return;
            }

            // ValidateRetailForPromotion must accept the whole source table before anything is
            // written to the new voucher.
            if (!ValidateRetailForPromotion(objTable))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0063);
                return;
            }

            // Empty rows in the target grid are removed before header and detail rows are filled.
            FilterEmptyRows(objTDetail);
            #endregion

            #region 赋值
            if (no != null)
            {
                // FillMainFromList fills the new voucher from the list table, using the command
                // element and the calling control. A false result ends the export.
                if (!FillMainFromList(no, objTable, frmNewVouch, objTDetail, src))
                {
                    return;
                }
            }
            #endregion

            #region 导出控件大节点部分
            //得到单据控件的XML
            string strControlName = Tools.GetStringAttribute(no, "ControlName");
            // The element's ControlName, ControlProperty and ControlValue attributes name one
            // control on the new voucher and the value to give it before the rows are imported.
            string strControlProperty = Tools.GetStringAttribute(no, "ControlProperty");
            string strControlValue = Tools.GetStringAttribute(no, "ControlValue");

            //给控件赋值
            System.Windows.Forms.Control controlObj = FindControlFromMainForm(strControlName, frmNewVouch);
            if (controlObj != null)
            {
                SetControlProperty(controlObj, strControlProperty, strControlValue);
            }
            #endregion

            #region 导出选中状态
            //得到选中状态
            int curRow = ((ExUltraGrid)ListView).CurrentRowIndex;
            #endregion

            #region 填充表头信息和表身信息
            // indicator becomes true when a DataType child's Value equals VOUCH in any letter
            // case. DataSourceLink supplies the link to the source voucher data, and the element's
            // Filter attribute is passed along as a row filter.
            bool indicator = false;

            string strDataSourceLink = null;

            string strRowFilter = Tools.GetStringAttribute(no, "Filter");
            foreach (XmlNode nd in no.ChildNodes)
            {
                //单据控件目标数据源类型
                if (nd.Name.Equals("DataType") && Tools.GetStringAttribute((XmlElement)nd, "Value").ToUpper().Equals("VOUCH"))
                {
                    indicator = true;
                }

                if (nd.Name.ToUpper().Equals("DATASOURCELINK"))
                {
                    strDataSourceLink = Tools.GetStringAttribute((XmlElement)nd, "Value").Trim();
                }
            }
            //数据源来自源单据
            if (indicator)
            {
                #region 来自源单据

                // On this path ImportDataRow also receives the data-source link, the list's
                // selected row index, the filter and the new form. The other path passes only the
                // target grid and the list table.
                ImportDataRow(objTDetail, objTable, strDataSourceLink, curRow, strRowFilter, frmNewVouch);
                #endregion
            }
            else
            {
                #region 来自源界面源单据
                ImportDataRow(objTDetail, objTable);
                #endregion
            }
            //先解锁
            if (controlObj != null)
            {
                // The property is set to -1 and then back to the configured value, so it changes
                // after the import even though the same value was assigned before it.
                SetControlProperty(controlObj, strControlProperty, "-1");
                SetControlProperty(controlObj, strControlProperty, strControlValue);
            }
            #endregion

            #region  关闭当前单据
            // When IsCloseCurrentForm is true, the originating form is closed through
            // CloseCurrentForm once the export has finished.
            bool bCloseCurrentForm = Tools.GetBoolAttribute(no, "IsCloseCurrentForm");
            if (bCloseCurrentForm)
            {
                CloseCurrentForm(no, src);
            }
            #endregion
        }
        #endregion
        #region  单据或方格查询
        /// <summary>
        /// 单据或方格查询
        /// </summary>
        /// <param name="no">元素列表</param>
        /// <param name="src">调用该方法的控件</param>
        public void QueryReceiptForMain(XmlElement no, Control src)
        {
            // Works only when the calling control is hosted on a frmMain.
            frmMain frm = src.FindForm() as frmMain;
            if (frm == null)
            {
                return;
            }
            frmQuery ff;
            // The first query builds a frmQuery from the handler's template. Later queries show a
            // clone of the stored form, and only a dialog closed with OK replaces the stored one,
            // so cancelling keeps the previous criteria.
            if (frm.QueryForm == null)
            {
                ff = new frmQuery();
                ff.Init(this.InitFormClass, this.InitFormClass.TemplateID);
            }
            else
            {
                ff = frm.QueryForm.Clone();
            }
            if (DialogResult.OK == ff.ShowDialog(frm))
            {
                frm.QueryForm = ff;
            }

        }

        #endregion
        #region 公共方法替换
        /// <summary>
        /// Converts a grid index, which counts only rows that are neither Deleted nor Detached,
        /// into a DataTable row index. currentRowIndex counts the visible rows seen so far, and
        /// when it reaches selectIndex, i is the table position.
        /// </summary>
        public int GetCurrentTableRowIndex(DataTable objTDetail, int selectIndex)
        {
            int currentSelectIndex = selectIndex;
            int currentRowIndex = -1;
            for (int i = 0; i < objTDetail.Rows.Count; i++)
            {
                if (objTDetail.Rows[i].RowState != DataRowState.Deleted && objTDetail.Rows[i].RowState != DataRowState.Detached)
                {
                    currentRowIndex++;
                }
                // For example, with states Unchanged, Deleted, Added and selectIndex 1, the count
                // is 0 at i=0, still 0 at i=1, and 1 at i=2, so 2 is returned. If the selection is
                // never reached, selectIndex itself is returned.
                if (currentRowIndex.Equals(currentSelectIndex))
                {
                    currentSelectIndex = i;
                    break;
                }
                //如果全部是deleted的行，则表格永远不显示
                if (i == objTDetail.Rows.Count - 1 && currentRowIndex == -1)
                {
                    currentSelectIndex = i - 1;
                }
            }

            return currentSelectIndex;
        }
        #endregion
        #region  SaveVoucher 保存
        /// <summary>
        /// 调用后台接口保存
        /// </summary>
        /// <param name="frmSrcForm"></param>
        /// <param name="strSaveTemplate"></param>
        /// <param name="blnClearData"></param>
        /// <returns></returns>
        public string SaveVoucher(System.Windows.Forms.Form frmSrcForm, string strSaveTemplate, bool blnClearData)
        {
            // Same as the four-argument overload with blnHasCopyData false.
            return SaveVoucher(frmSrcForm, strSaveTemplate, false, blnClearData);
        }

        /// <summary>
        /// Returns the voucher id reported by the backend. Validation failures and backend errors
        /// return an empty string. After a caught exception it returns whatever id had been
        /// obtained so far.
        /// </summary>
        public string SaveVoucher(System.Windows.Forms.Form frmSrcForm, string strSaveTemplate, bool blnHasCopyData, bool blnClearData)
        {
            string strVouchID = "";
            string strErrorText = "";

            DataSet newDs = new DataSet();
            DataSet srcDs = null;
            DataTable objTDetail = null;

            try
            {
                //主表     
                DataTable objTMain = CreateMainTable();
                // The header from CreateMainTable travels as Main and the detail copy as Detail.
                // Because both are copies, the grid's own tables are never sent.
                objTMain.TableName = "Main";

                if (InitFormClass.DGrid != null)
                {
                    FilterEmptyRows(InitFormClass.DGrid);
                    srcDs = (DataSet)InitFormClass.DGrid.DataSource;

                    objTDetail = srcDs.Tables[ApplicationConstraints.DetailTableName].Copy();
                    objTDetail.TableName = "Detail";
                    newDs.Tables.Add(objTDetail);

                    // When a serial-number table exists, it is copied as well. Then fchrErrorInfo
                    // is cleared on the source rows, skipping Deleted ones because writing to a
                    // deleted DataRow throws. Finally the column is added if it is missing, so
                    // error text from the save has a place to go.
                    if (srcDs.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                    {
                        DataTable objTSerialNo = srcDs.Tables[ApplicationConstraints.SerialNoTableName].Copy();
                        objTSerialNo.TableName = ApplicationConstraints.SerialNoTableName;
                        newDs.Tables.Add(objTSerialNo);

                        for (int i = 0; i < srcDs.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count; i++)
                        {
                            if (srcDs.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                            {
                                if (srcDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Added || srcDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Modified || srcDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Unchanged)
                                {
                                    srcDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i]["fchrErrorInfo"] = string.Empty;
                                }
                            }
                        }
                        if (!srcDs.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                        {
                            srcDs.Tables[ApplicationConstraints.SerialNoTableName].Columns.Add("fchrErrorInfo");
                        }
                    }
                }

                //如果修改了具备copy功能，需要将dt的修改状态清除，目的是为了保存单据不raise ArrayList超界异常
                if (blnHasCopyData)
                {
                    // AcceptChanges marks every copied row Unchanged and drops rows marked Deleted
                    // before the DataSet is sent.
                    newDs.AcceptChanges();
                }

                //检查单据分录数据集是否存在
                if (objTDetail == null)
                {
                    // No detail grid means no detail table, so there is nothing to save.
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0078);
                    return "";
                }

                //检查单据分录数据集记录数为0
                if (objTDetail.Rows.Count < 1)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0078);
                    return "";
                }
                else if (objTDetail.Rows.Count == 1 && HasEmptyRow(InitFormClass.DGrid, objTDetail))
                //检查单据分录数据集为只有一列为空行
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0078);
                    return "";
                }

                //检查保存模板存在
                if (strSaveTemplate == "")
                {
                    // Without a save template the backend cannot be called. The function error
                    // text is set alongside the message.
                    RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0079);
                    EexeFunctionError = UFIDA_Retail_Components.RES_STR_INFO_0080;
                    return "";
                }
                // 检查表单是否已改变
                if (!GetChangedInfo(srcForm) && srcForm == null)
                {
                    return "";
                }
                // The TemplateID extended property names the save template for the backend. Main
                // is added after the detail and serial tables.
                newDs.ExtendedProperties.Add("TemplateID", strSaveTemplate);
                newDs.Tables.Add(objTMain);

                Data objData = null;
                // When the template is Save_OtherIn and the BackSystem and StoreType parameters
                // hold the values tested here, the DataSet is sent as XML through
                // Commerce.SaveVouch. Every other save goes through Data.Save.
                if ((strSaveTemplate == "Save_OtherIn") && (Tools.GetStringSysPara("BackSystem") == "NC5X") && (SysPara.GetString("StoreType") == "直营店"))
                {
                    UFIDA.Retail.Commerce.Commerce objCommerce = new UFIDA.Retail.Commerce.Commerce();
                    XmlHelper xmlHelper = XmlHelper.Instance;
                    objCommerce.SaveVouch(xmlHelper.GetXmlFromDataSet(newDs, GetTemplateID(strSaveTemplate)), ref strVouchID, ref strErrorText);
                    try
                    {
                        // On this path, when error text comes back, strVouchID is parsed as
                        // DataSet XML. Its fchrErrorInfo values are copied by row position into
                        // the source serial table, and it replaces newDs. Exceptions raised
                        // meanwhile are swallowed, and the error text still ends the save below.
                        if (strErrorText != string.Empty)
                        {
                            string strInfo = strVouchID;
                            if (strInfo != string.Empty)
                            {
                                DataSet tempDs = XmlHelper.Instance.GetDataSetFromXml(strInfo);
                                if (srcDs != null && srcDs.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                                {
                                    for (int i = 0; i < srcDs.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count; i++)
                                    {
                                        if (srcDs.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo") && tempDs.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                                        {
                                            if (srcDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Added || srcDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Modified || srcDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Unchanged)
                                            {
                                                if (tempDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Added || tempDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Modified || tempDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Unchanged)
                                                {
                                                    srcDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i]["fchrErrorInfo"] = tempDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i]["fchrErrorInfo"];
                                                }
                                            }
                                        }
                                    }
                                }
                                newDs = tempDs;
                            }
                        }
                    }
                    catch { }
                }
                else
                {
                    //保存
                    objData = new Data();

                    // After Data.Save, an error leads to fchrErrorInfo values being read from
                    // newDs's serial table and copied by row position into the source serial
                    // table. Rows are skipped where either side is Deleted, so the grid can show
                    // per-row errors.
                    objData.Save("<u/>", newDs, ref strVouchID, ref strErrorText);
                    if (strErrorText != string.Empty)
                    {
                        if (srcDs != null && srcDs.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                        {
                            for (int i = 0; i < srcDs.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count; i++)
                            {
                                if (srcDs.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo") && newDs.Tables[ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                                {
                                    if (srcDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Added || srcDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Modified || srcDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Unchanged)
                                    {
                                        if (newDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Added || newDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Modified || newDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i].RowState == DataRowState.Unchanged)
                                        {
                                            srcDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i]["fchrErrorInfo"] = newDs.Tables[ApplicationConstraints.SerialNoTableName].Rows[i]["fchrErrorInfo"];
                                        }
                                    }
                                }
                            }
                        }
                    }

                }


                objData = null;

                // Error text from either path shows a warning, sets the function error and returns
                // an empty id.
                if (strErrorText != "")
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0081 + strErrorText);
                    EexeFunctionError = UFIDA_Retail_Components.RES_STR_INFO_0080;
                    objData = null;
                    return "";
                }

                // HasChanged is reset so the form no longer reports unsaved edits after a
                // successful save.
                if (frmSrcForm is IEditForm)
                {
                    ((IEditForm)frmSrcForm).HasChanged = false;
                }

                //复制行不需要手动点清空按钮
                if (blnHasCopyData)
                {
                    // After a save that involved copied rows, QuitClick runs just as the clear
                    // button would.
                    QuitClick(null, null);
                }
                // 添加保存之后数据清空，不带复制按钮
                if (blnClearData)
                {
                    //清除数据  
                    srcDs.Tables[ApplicationConstraints.DetailTableName].Clear();
                    // Besides the detail table, the serial, saving-card and gift token tables are
                    // emptied when present. ClearControlValue then resets the form's controls.
                    if (srcDs.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                    {
                        srcDs.Tables[ApplicationConstraints.SerialNoTableName].Clear();
                    }
                    if (srcDs.Tables.Contains(ApplicationConstraints.SavingCardNOTableName))
                    {
                        srcDs.Tables[ApplicationConstraints.SavingCardNOTableName].Clear();
                    }
                    if (srcDs.Tables.Contains(ApplicationConstraints.UnSerialGiftToKenNoTableName))
                    {
                        srcDs.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Clear();
                    }
                    ClearControlValue();
                    newDs.Dispose();
                }

                if (frmSrcForm is IEditForm)
                {
                    ((IEditForm)frmSrcForm).HasChanged = false;
                }
            }
            catch (Exception err)
            {
                // Exceptions are shown as an error message and not rethrown. The id obtained so
                // far is still returned.
                EexeFunctionError = UFIDA_Retail_Components.RES_STR_INFO_0080;
                RetailMessageBox.ShowError(err.Message);
            }
            return strVouchID;
        }
        #endregion
        #region 编辑操作后的删除
        #region 通用查看单据
        /// <summary>
        /// Opens the voucher on the list grid's selected row in a new frmMain built from
        /// strReceiptTemplateName, loading its data through strDataSourceLink by that row's primary
        /// key. The list grid is accessed only through reflection.
        /// </summary>
        private void ShowData(string ops, string strReceiptTemplateName, string strDataSourceLink, bool blnIsShowInTabControl)
        {
            string strErrorText = "";

            Type fromType = InitFormClass.ListGrid.GetType();

            // The list grid's DataSource must be a DataSet whose detail table has at least one
            // row.
            DataSet objDs = (DataSet)fromType.InvokeMember("DataSource", BindingFlags.GetProperty, null, InitFormClass.ListGrid, null);

            if (objDs == null || objDs.Tables.Count <= 0 || objDs.Tables[ApplicationConstraints.DetailTableName].Rows.Count <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0112);
                return;
            }

            // CurrentRowIndex on the list grid is read as an object array. Its first element is
            // the selected row, and an empty array means nothing is selected.
            object[] objValue = (object[])fromType.InvokeMember("CurrentRowIndex", BindingFlags.GetProperty, null, InitFormClass.ListGrid, null);
            if (objValue.Length == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0042);
                return;
            }
            int iIndex = int.Parse(objValue[0].ToString());
            // The main form's PrimaryKey property names the column that identifies the voucher in
            // the list row.
            string strFieldName = InitFormClass.MainForm.GetType().InvokeMember("PrimaryKey", BindingFlags.GetProperty, null, InitFormClass.MainForm, null).ToString();
            if (strFieldName == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0099);
                return;
            }
            if (strReceiptTemplateName == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0142);
                return;
            }
            if (strDataSourceLink == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0143);
                return;
            }

            //取得要查看的单据主键  
            string objKeyValue = objDs.Tables[ApplicationConstraints.DetailTableName].Rows[iIndex][strFieldName].ToString();

            //建立一张新的单据 
            frmMain frmMainForm = new frmMain(InitFormClass.MainForm, strReceiptTemplateName);
            // Edit mode opens the form as a normal 1000 by 480 window centred on its parent.
            if (ops.ToUpper().Equals("EDIT"))
            {
                frmMainForm.StartPosition = FormStartPosition.CenterParent;
                frmMainForm.Width = 1000;
                frmMainForm.Height = 480;
                frmMainForm.WindowState = FormWindowState.Normal;
            }

            // The voucher is loaded over the SysConn connection by passing a Root element with
            // TemplateName and KeyValue attributes to GetOneVoucherData. Any error comes back in
            // strErrorText and ends the command.
            SQLSource objDc = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
            DataSet objDsData = new DataSet();

            objDc.GetOneVoucherData("<Root TemplateName='" + strDataSourceLink + "' KeyValue='" + objKeyValue + "'/>", objDsData, out strErrorText);
            if (strErrorText != "")
            {
                RetailMessageBox.ShowWarning(strErrorText);
                return;
            }

            try
            {
                //数据绑定
                DataBindAll(objDsData, frmMainForm, strReceiptTemplateName);
            }
            catch (Exception objErr)
            {
                // A binding failure is logged and reported, and the form is then not shown.
                Logger.WriteLine(objErr.Message);
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0116);
                return;
            }

            // HasChanged is cleared after binding, so loading the data does not mark the voucher
            // as edited.
            frmMainForm.HasChanged = false;

            frmMainForm.init.ErrorDesc = GetExecptionDesc(frmMainForm);
            // The form either opens as a tab or is shown modally over the main form.
            if (blnIsShowInTabControl)
            {
                ShowFormInTabControl(frmMainForm);
            }
            else
            {
                frmMainForm.ShowDialog(InitFormClass.MainForm);
            }
        }
        #endregion
        #region 编辑单据
        /// <summary>
        /// 通过单据全局编号编辑单据
        /// </summary>
        /// <param name="strReceiptTemplateName">显示来源表单</param>
        /// <param name="strDataSourceLink">明细数据源</param>
        /// <param name="blnIsShowInTabControl">是否在标签上显示</param>
        public void EditVoucher(string strReceiptTemplateName, string strDataSourceLink, bool blnIsShowInTabControl)
        {
            // Editing always goes through ShowData with the Edit option, which sizes the form as a
            // centred window.
            ShowData("Edit", strReceiptTemplateName, strDataSourceLink, blnIsShowInTabControl);
        }
        #endregion
        #region 通过单据全局编号删除
        /// <summary>
        /// Deletes the voucher on the list grid's selected row through the backend, using
        /// strDeleteTemplateName. On success it removes that row from the list table and rebinds
        /// the grid.
        /// </summary>
        public void DeleteVoucher(string strDeleteTemplateName)
        {
            string strErrorText = "";
            string strvouchid = "";
            Type fromType = null;

            if (strDeleteTemplateName == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0105);
                return;
            }

            fromType = InitFormClass.ListGrid.GetType();

            // DataSource is read through reflection. The list must hold a DataSet containing a
            // detail table with at least one row.
            PropertyInfo fromProperty = GetPropertyInfo(InitFormClass.ListGrid, "DataSource");
            DataSet objDs = (DataSet)fromProperty.GetValue(InitFormClass.ListGrid, null);

            if (objDs == null || objDs.Tables.Count <= 0 || !objDs.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0106);
                return;
            }
            DataTable objTable = objDs.Tables[ApplicationConstraints.DetailTableName];
            if (objDs.Tables[ApplicationConstraints.DetailTableName].Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0098);
                return;
            }

            // As in ShowData, the first element of the CurrentRowIndex array is the selected row,
            // and an empty array means no selection.
            object[] objValue = (object[])fromType.InvokeMember("CurrentRowIndex", BindingFlags.GetProperty, null, InitFormClass.ListGrid, null);
            if (objValue.Length == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0042);
                return;
            }
            int iIndex = int.Parse(objValue[0].ToString());

            fromProperty = GetPropertyInfo(InitFormClass.MainForm,"PrimaryKey");
            string strFieldName = GetPropertyValue(InitFormClass.MainForm,fromProperty);
            if (strFieldName == "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0099);
                return;
            }
            // The selected row's value in the PrimaryKey column identifies the voucher to delete.
            string objKeyValue = objTable.Rows[iIndex][strFieldName].ToString();

            // The question defaults to its second button, and only an explicit No cancels the
            // delete.
            if (RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0108, MessageBoxDefaultButton.Button2) == DialogResult.No)
            {
                return;
            }
            #region 销售出库删除---释放序列号
            // For Delete_OtherOut, serial numbers are released before deleting. A false result
            // from CancelExceptionChangeNO abandons the delete, while the result of
            // CancelExceptionSerialNO is not checked.
            if (strDeleteTemplateName == "Delete_OtherOut")
            {
                //释放账套外例外的序列号
                this.CancelExceptionSerialNO(objDs, iIndex, strFieldName);
                //释放账套外串换的序列号
                bool blnResult = this.CancelExceptionChangeNO(objDs, iIndex, strFieldName);
                if (!blnResult)
                {
                    return;
                }
            }
            #endregion
            //克隆行
            DataRow cloneRow = objTable.Rows[iIndex];
            // The backend receives a one-row copy of the selected row, in a DataSet and a table
            // both named Main, with the delete template as TemplateID.
            DataSet cloneDs = new DataSet("Main");
            DataTable cloneTable = objTable.Clone();
            cloneDs.Tables.Add(cloneTable);
            DataRow newRow = cloneTable.NewRow();
            newRow.ItemArray = cloneRow.ItemArray;
            cloneTable.Rows.Add(newRow);
            cloneTable.TableName = "Main";

            //保存      
            cloneDs.ExtendedProperties.Add("TemplateID", strDeleteTemplateName);

            Data objData = new Data();

            // Error text from Delete is shown and leaves the list unchanged.
            objData.Delete("<Data/>", cloneDs, ref strvouchid, ref strErrorText);
            if (strErrorText != "")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0110 + strErrorText);
                return;

            }
            else
            {
                RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0111);
                // On success the original row is removed from the list table, and the DataSet is
                // reassigned and rebound through reflection.
                objTable.Rows.Remove(cloneRow);

                //导致grid刷新,高亮不正确.
                fromType.InvokeMember("DataSource", BindingFlags.SetProperty, null, InitFormClass.ListGrid, new object[] { objDs });
                fromType.InvokeMember("DataBind", BindingFlags.InvokeMethod, null, InitFormClass.ListGrid, null);
                objTable.Dispose();
                objData = null;
                cloneDs.Dispose();
                cloneDs.Dispose();
            }
        }
        #endregion
        #endregion
    }
    #endregion
}
