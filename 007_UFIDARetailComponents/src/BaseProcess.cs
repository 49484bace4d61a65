/*
 * Gives the retail bill forms their shared detail-grid and bill-status actions: copying, adding,
 * editing, deleting and batch-editing detail rows, barcode entry, clearing the form, and switching
 * a saved bill into or out of the held state. Each action gets the form's context from an Init
 * object: its MainForm, its XML layout document (dom) and its template ID. Values the form does
 * not declare at compile time, such as DetailPrimaryKey and HasChanged, are read and written by
 * reflection. The held-bill methods read a data-source template XML to find table and column
 * names, then run text SQL against the system connection string.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.DataAccess;
using System.Xml;
using UFIDA.Retail.Components;
namespace UFIDA.Retail.Components
{
    /// <summary>
    /// Has no fields, so calls need no set order and every method works only on the Init and
    /// arguments passed to it.
    /// </summary>
    public class BaseProcess
    {
        /// <summary>
        /// Inserts a copy of the grid's current detail row directly below it, in the detail table
        /// behind the grid.
        /// </summary>
        public void CopyLineData(Init clsInit, ExUltraGrid exUltraGrid)
        {
            // A missing grid or an empty detail table shows the same warning, so the caller never
            // gets an exception for an empty grid.
            if (exUltraGrid == null || exUltraGrid.DataSource == null)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0135);
                return;
            }

            DataSet objDS = null;
            objDS = exUltraGrid.DataSource as DataSet;
            DataTable dt = objDS.Tables[ApplicationConstraints.DetailTableName];
            if (dt.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0135);
                return;
            }

            if (exUltraGrid.CurrentRowIndex == -1)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0136);
                return;
            }

            DataRow newrow = null;
            newrow = dt.NewRow();
            // ItemArray copies every column value of the source row into the new row, which is not
            // yet attached to the table.
            newrow.ItemArray = dt.Rows[Utility.GetCurrentTableRowIndex(dt, exUltraGrid.CurrentRowIndex)].ItemArray;

            string strTableName = string.Empty;
            // DetailPrimaryKey is read only if MainForm's type declares that property; its string
            // value is used as the name of the detail key column.
            if (clsInit.MainForm.GetType().GetProperty("DetailPrimaryKey") != null)
            {
                strTableName = (string)(clsInit.MainForm.GetType().InvokeMember("DetailPrimaryKey",
                       BindingFlags.GetProperty, null, clsInit.MainForm, null));
            }

            if (!string.IsNullOrEmpty(strTableName) && dt.Columns.Contains(strTableName))
            {
                // Clearing the key stops the copy from carrying the source row's key. For example,
                // if the source key is 15, the copy holds DBNull.
                newrow[strTableName] = System.DBNull.Value;
            }

            // If the current row maps to table index 3, the copy is inserted at 4 and later rows
            // move down by one.
            dt.Rows.InsertAt(newrow, Utility.GetCurrentTableRowIndex(dt, exUltraGrid.CurrentRowIndex) + 1);
        }

        /// <summary>
        /// Loads the barcode input form by assembly and type name at run time, so this file needs
        /// no compile-time reference to it.
        /// </summary>
        public void AddByBarCode(Init clsInit, bool blnIsInOutBill, string strVouchType)
        {
            Assembly objAss = Assembly.Load("UFIDA.Retail.BarcodeInput");
            Type objFrm = objAss.GetType("UFIDA.Retail.BarcodeInput.frmBarcodeInput");

            object objFrmObj = Activator.CreateInstance(objFrm);

            HandleEvent objEx = new HandleEvent(clsInit);
            ExternalMethodCallArgs objExernalMethoedCall = new ExternalMethodCallArgs();
            objExernalMethoedCall.HandleEvent = objEx;
            // The node is created through dom but not appended to it. For strVouchType "X" it is
            // <AddByBarCode vouchType="X"/>, and it is handed to the form as ConfigNode.
            XmlNode objConfig = clsInit.dom.CreateNode(System.Xml.XmlNodeType.Element, "AddByBarCode", null);
            XmlAttribute objAttrType = clsInit.dom.CreateAttribute("vouchType");
            objAttrType.Value = strVouchType;
            objConfig.Attributes.Append(objAttrType);
            objExernalMethoedCall.ConfigNode = objConfig;
            // Every property is set before ShowDialog, so the form already has its handler, size
            // and bill mode when it opens.
            objFrm.InvokeMember("ExternalMethodCall", BindingFlags.SetProperty, null, objFrmObj, new object[] { objExernalMethoedCall });
            objFrm.InvokeMember("Size", BindingFlags.SetProperty, null, objFrmObj, new object[] { new System.Drawing.Size(500, 136) });
            objFrm.InvokeMember("IsInOutBill", BindingFlags.SetProperty, null, objFrmObj, new object[] { blnIsInOutBill });
            objFrm.InvokeMember("ShowIcon", BindingFlags.SetProperty, null, objFrmObj, new object[] { false });
            objFrm.InvokeMember("ShowInTaskbar", BindingFlags.SetProperty, null, objFrmObj, new object[] { false });
            // The empty type array picks the parameterless ShowDialog overload rather than
            // ShowDialog(owner).
            MethodInfo objInfoShow = objFrm.GetMethod("ShowDialog", new Type[] { });
            objInfoShow.Invoke(objFrmObj, new object[] { });
        }

        /// <summary>
        /// 增加明细行
        /// </summary>
        /// <param name="control">明细控件</param>
        public void AddDetailData(Control control, Init clsInit)
        {
            // Hands the //Data/DetailControl element of the layout to HandleEvent. If that element
            // is absent, null is passed on.
            HandleEvent objEvent = new HandleEvent(clsInit);
            objEvent.AddDetail(clsInit.dom.SelectSingleNode("//Data/DetailControl") as XmlElement, control);
        }

        /// <summary>
        /// 修改明细行
        /// </summary>
        /// <param name="control"></param>
        public void ModifyDetailData(Control control, Init clsInit)
        {
            HandleEvent objEvent = new HandleEvent(clsInit);
            objEvent.EditDetail(clsInit.dom.SelectSingleNode("//Data/DetailControl") as XmlElement, control);
        }

        /// <summary>
        /// 删除明细行
        /// </summary>
        public void DelDetail(Init clsInit)
        {
            // Deletes the selected detail rows after the user confirms, along with their
            // serial-number rows when serial numbers are enabled.
            ExUltraGrid exDataGrids = Utility.GetDataGrid(clsInit);
            DataSet objData = exDataGrids.DataSource as DataSet;
            DataTable dt = objData.Tables[ApplicationConstraints.DetailTableName];
            if (dt.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0039);
                return;
            }

            if (exDataGrids.CurrentRowIndex == -1)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0040);
                return;
            }


            // Button2 is the default, so pressing Enter answers No. Only an explicit Yes
            // continues.
            if (DialogResult.Yes != RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0045, MessageBoxDefaultButton.Button2))
                return;

            List<int> list = new List<int>();
            // Indexes are collected from the highest down. If rows 1 and 3 are selected, the list
            // is [3, 1], so deleting row 3 cannot shift row 1.
            for (int i = dt.Rows.Count - 1; i >= 0; i--)
            {
                DataRow dr = dt.Rows[i];
                if (exDataGrids.IsSelected(i))
                {
                    list.Add(i);
                }
            }
            // If no row is selected, only the grid's current row is deleted.
            if (list.Count == 0)
            {
                list.Add(exDataGrids.CurrentRowIndex);
            }

            string strTableName = string.Empty;
            if (clsInit.MainForm.GetType().GetProperty("DetailPrimaryKey") != null)
            {
                strTableName = (string)(clsInit.MainForm.GetType().InvokeMember("DetailPrimaryKey",
                       BindingFlags.GetProperty, null, clsInit.MainForm, null));
            }

            foreach (int rowIndex in list)
            {
                // Serial rows are removed only when all four hold: the IsSerialNO parameter is on,
                // the serial table exists, and the key column is named and present in the detail
                // table.
                if (SysPara.GetBoolean("IsSerialNO") && objData.Tables.Contains(ApplicationConstraints.SerialNoTableName) && !string.IsNullOrEmpty(strTableName) && dt.Columns.Contains(strTableName))
                {
                    string strPrimaryKey = Tools.GetStringColumnValue(dt.Rows[rowIndex][strTableName]);
                    if (!string.IsNullOrEmpty(strPrimaryKey))
                    {
                        // Selects serial rows whose detail-ID column equals the quoted key of the
                        // row being deleted.
                        DataRow[] drs = objData.Tables[ApplicationConstraints.SerialNoTableName].Select(string.Format("{0}='{1}'", ApplicationConstraints.SNRECEIPTDETAILIDNAME, strPrimaryKey));
                        foreach (DataRow dr in drs)
                        {
                            dr.Delete();
                        }
                    }
                }
                dt.Rows[rowIndex].Delete();
            }

            // MainForm must expose a settable HasChanged property; it is set to true even when
            // only one row was deleted.
            clsInit.MainForm.GetType().InvokeMember("HasChanged", BindingFlags.SetProperty, null, clsInit.MainForm, new object[1] { true });
        }

        /// <summary>
        /// 批量修改
        /// </summary>
        public void BatchEdit(Init clsInit, string strDetailNodeName)
        {
            // Opens the batch-modify dialog modally for the given detail node, using the form's
            // template ID.
            frmBatchModify objBatch = new frmBatchModify();
            objBatch.Init(clsInit, clsInit.TemplateID, strDetailNodeName);
            objBatch.ShowDialog();
        }

        /// <summary>
        /// 允许弃单
        /// </summary>
        /// <param name="outXml">弃单对象</param>
        public void UpdateRecetiptToTempSave(string outXml, string strSaveTemplate)
        {
            // Puts a saved bill on hold. Table names, key column and receipt-number column come
            // from DataPath\XML\DataSource\<template>.xml, and the bill's values come from the
            // Value attributes under Data in outXml. Any exception is caught and dropped, so a
            // failure gives no message.
            try
            {
                if (string.IsNullOrEmpty(outXml) || string.IsNullOrEmpty(strSaveTemplate))
                {
                    return;
                }

                XmlDocument templateDoc = new XmlDocument();
                templateDoc = Tools.LoadXml(string.Format(@"{0}\XML\DataSource\{1}.xml", SysPara.GetSysPara("DataPath"), strSaveTemplate), true);
                string strMainTableName = ((XmlElement)templateDoc.DocumentElement).GetAttribute("MainTable");
                string strDetailTableName = ((XmlElement)templateDoc.DocumentElement).GetAttribute("DetailTable");
                string keyField = ((XmlElement)templateDoc.DocumentElement).GetAttribute("MainPrimaryKey");
                XmlElement receiptNoNode = (XmlElement)templateDoc.DocumentElement.SelectSingleNode("ReceiptNo");
                string op = receiptNoNode.GetAttribute("NodeName");

                XmlDocument baseDoc = new XmlDocument();
                baseDoc.LoadXml(outXml);

                string MainPK = baseDoc.SelectSingleNode(string.Format("Data/{0}", keyField)).Attributes["Value"].Value;

                string curRoot = baseDoc.SelectSingleNode(string.Format("Data/{0}", op)).Attributes["Value"].Value;

                // For MainTable T, key ID=5 and receipt column No=A1, this runs: update T set
                // fbitTempSave=1 where ID='5' and No='A1'.
                string strSql = string.Format("update {0} set fbitTempSave=1 where {1}='{2}' and {3}='{4}'", strMainTableName, keyField, EscapeSqlValue(MainPK), op, EscapeSqlValue(curRoot));

                int rows = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
                // Exactly one updated row counts as success, and the receipt number is appended to
                // the message.
                if (rows == 1)
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0295 + curRoot);
                }
                else
                {
                    // With any other row count, one batch deletes the matching main row and every
                    // detail row with the same key.
                    strSql = string.Format("delete {0} where {1}='{2}' and {3}='{4}'\ndelete {5} where {1}='{2}'", strMainTableName, keyField, EscapeSqlValue(MainPK), op, EscapeSqlValue(curRoot), strDetailTableName);

                    rows = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// 恢复弃单
        /// </summary>
        /// <param name="outXml">恢复的弃单对象</param>
        public void UpdateRecetiptToSave(string outXml, string strSaveTemplate)
        {
            // Takes a bill off hold: it creates a new receipt number and clears fbitTempSave on
            // the row that matches both the key and the old number. There is no try block, so load
            // and XML errors reach the caller.
            if (string.IsNullOrEmpty(outXml) || string.IsNullOrEmpty(strSaveTemplate))
            {
                return;
            }

            XmlDocument templateDoc = new XmlDocument();
            templateDoc = Tools.LoadXml(string.Format(@"{0}\XML\DataSource\{1}.xml", SysPara.GetSysPara("DataPath"), strSaveTemplate), true);
            string strMainTableName = ((XmlElement)templateDoc.DocumentElement).GetAttribute("MainTable");
            string strDetailTableName = ((XmlElement)templateDoc.DocumentElement).GetAttribute("DetailTable");
            string keyField = ((XmlElement)templateDoc.DocumentElement).GetAttribute("MainPrimaryKey");
            XmlElement receiptNoNode = (XmlElement)templateDoc.DocumentElement.SelectSingleNode("ReceiptNo");
            string op = receiptNoNode.GetAttribute("NodeName");
            string rule = receiptNoNode.GetAttribute("Rule");

            XmlDocument baseDoc = new XmlDocument();
            baseDoc.LoadXml(outXml);
            string MainPK = baseDoc.SelectSingleNode(string.Format("Data/{0}", keyField)).Attributes["Value"].Value;
            string oldReceiptNo = baseDoc.SelectSingleNode(string.Format("Data/{0}", op)).Attributes["Value"].Value;

            string strErrMsg = "";
            // The number is built from the template's Rule attribute and today's date.
            // SetNewReceiptNo reports failure by filling strErrMsg through ref.
            string strReceiptNo = ReceiptNoRule.SetNewReceiptNo(rule, System.DateTime.Today, ref strErrMsg);

            if (strErrMsg == "")
            {
                // An empty key or old receipt number skips the update with no message.
                if (MainPK != "" && oldReceiptNo != "")
                {
                    string strSql = string.Format("update {0} set {1}='{2}',fbitTempSave=0 where {3}='{4}' and {1}='{5}'", strMainTableName, op, EscapeSqlValue(strReceiptNo), keyField, EscapeSqlValue(MainPK), EscapeSqlValue(oldReceiptNo));
                    int rows = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);

                    // The new receipt number is shown only when exactly one row changed.
                    if (rows == 1)
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0296 + strReceiptNo);
                    }

                }
                return;
            }

            {
                // Reached only when strErrMsg is not empty. The rule's error text is appended to
                // the message.
                RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0297 + strErrMsg);
            }
        }

        public void Clear(Init clsInit)
        {
            HandleEvent objEvent = new HandleEvent(clsInit);
            // Passes the layout's first child element and MainForm, cast to Form, to
            // HandleEvent.ClearClick.
            objEvent.ClearClick(clsInit.dom.FirstChild as XmlElement, (Form)clsInit.MainForm);
        }

        /// <summary>
        ///是不是暂存模式
        /// </summary>
        /// <returns></returns>
        public bool IsTempSaveRecetipt(Init clsInit, string strSaveTemplate)
        {
            // Decides whether the form's current bill is on hold by the value in its
            // receipt-number control. Any exception gives false.
            try
            {
                Control _control = clsInit.MainForm;
                ValueControls _valuecontrols = HandleEvent.GetValueControls(_control);
                if (_valuecontrols == null)
                {
                    return false;
                }
                XmlDocument templateDoc = new XmlDocument();
                templateDoc = Tools.LoadXml(string.Format(@"{0}\XML\DataSource\{1}.xml", SysPara.GetSysPara("DataPath"), strSaveTemplate), true);
                XmlElement receiptNoNode = (XmlElement)templateDoc.DocumentElement.SelectSingleNode("ReceiptNo");

                string op = receiptNoNode.GetAttribute("NodeName");
                // Only the first control whose name equals the template's receipt-number node
                // decides the result. With no such control the answer is false.
                while (_valuecontrols.MoveNext())
                {
                    string cname = _valuecontrols.CurrentControl.Name;
                    if (cname == "" || cname != op)
                    {
                        continue;
                    }
                    Control crt = _valuecontrols.CurrentControl;
                    PropertyInfo method = crt.GetType().GetProperty("ControlValue");
                    if (method != null)
                    {
                        // A ControlValue of "Z001" gives true and "A001" gives false. A null value
                        // makes ToString throw, which the catch turns into false.
                        string s = method.GetValue(crt, null).ToString();

                        if (s.StartsWith("Z"))
                        {
                            return true;
                        }
                        else
                        {
                            return false;
                        }

                    }
                    else
                    {
                        return false;
                    }

                }
                return false;
            }
            catch
            {
                return false;
            }

        }

        /// <summary>
        /// Doubles each single quote so the value stays inside its quoted SQL literal, for example
        /// O'Neil becomes O''Neil. Null stays null, and string.Format writes null as an empty
        /// string.
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

    }
}
