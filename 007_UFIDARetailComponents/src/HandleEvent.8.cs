/*
 * Copies selected source rows into a grid's detail table, and runs the confirm-and-save flows for
 * single and batch voucher check-out, plus the query dialogs. The first ImportDataRow loads each
 * chosen voucher through SQLSource.GetOneVoucherData. It then writes the voucher's header values
 * into same-named controls on the main form and appends detail rows the grid lacks, giving
 * serial-number rows fresh IDs. The second ImportDataRow and ImportDataRowForRefStocks copy source
 * rows straight into the grid's data. UpdateCheck and UpdateBatch check the data source and grid
 * DataSet before their workers ask the user, fill value controls, build a "Main" table and save it
 * through Data.Save. The query methods open frmQuery either to keep the dialog for later or only
 * to return its SQL text.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Xml;
using System.Collections;
using System.Reflection;
using System.Windows.Forms;
using System.Globalization;
using Infragistics.Win;
using Infragistics.Win.UltraWinGrid;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Components;
using UFIDA.Retail.Business.Common;
using System.Reflection.Emit;
using UFIDA.U8.Portal.Controls;
using Microsoft.Win32;
using System.Net.Sockets;
using UFIDA.U8.Portal;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.Commerce;
using Infragistics.Win.UltraWinCalcManager;
using Infragistics.Win.UltraWinGrid.ExcelExport;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 处理UCE事件的类
    /// </summary>
    public partial class HandleEvent
    {
        #region 方法
        /// <summary>
        /// 导入数据
        /// </summary>
        /// <param name="Target"></param>
        /// <param name="From"></param>
        /// <param name="VouchTemplate"></param>
        /// <param name="iCurrentRowIndex"></param>
        /// <param name="sFilter"></param>
        /// <param name="oMain"></param>
        public void ImportDataRow(ExUltraGrid Target, DataTable From, string VouchTemplate, int iCurrentRowIndex, string sFilter, frmMain oMain)
        {
            //防止From无数据
            if (From == null || From.Rows.Count <= 0)
            {
                // Every guard in this method returns silently with no message, so a caller cannot
                // tell a rejected import from an empty one.
                return;
            }

            //防止模板id未填写
            if (VouchTemplate == null || VouchTemplate.Length <= 0)
            {
                return;
            }

            //防止主表不含有ID
            if (!From.Columns.Contains(ApplicationConstraints.C_IDColumn_Name))
            {
                return;
            }

            //防止Target为空
            if (Target == null || Target.DataSource == null)
            {
                return;
            }

            //如果表格中未选择列，则取焦点行和传入的filter值对比
            bool bCurRowSelected = false;
            // Without a selection column only the focused row is imported, and that mode needs a
            // non-negative row index and a non-empty filter template; otherwise nothing is done.
            if (!From.Columns.Contains(ApplicationConstraints.SelectColumnName))
            {
                if (iCurrentRowIndex < 0 || sFilter == null || sFilter.Length <= 0)
                {
                    return;
                }
                bCurRowSelected = true;
            }

            //防止获取DataSet时异常
            DataTable dtDetailFromGrid = GetDetailTableFromGrid(Target);
            if (dtDetailFromGrid == null)
            {
                return;
            }

            if (bCurRowSelected)
            {
                //防止如果没有传oMain进来
                if (oMain == null)
                {
                    return;
                }

                //取焦点行过滤值
                bool bFilterValueIsNULL = false;
                // Collects the focused row's values for every column named in the filter, keyed by
                // column name; they are used below to recognise data from an earlier import.
                Hashtable htCurRowData = new Hashtable();
                foreach (DataColumn oColumn in From.Columns)
                {
                    // Placeholders are column names wrapped in tildes, e.g. a filter
                    // "cCode='~cCode~'" with cCode = "A01" in the focused row becomes
                    // "cCode='A01'".
                    if (sFilter.IndexOf("~" + oColumn.ColumnName + "~") >= 0)
                    {
                        if (From.Rows[iCurrentRowIndex][oColumn] != System.DBNull.Value)
                        {
                            htCurRowData.Add(oColumn.ColumnName, From.Rows[iCurrentRowIndex][oColumn]);
                            sFilter = sFilter.Replace("~" + oColumn.ColumnName + "~", From.Rows[iCurrentRowIndex][oColumn].ToString());
                        }
                        else
                        {
                            bFilterValueIsNULL = true;
                        }
                    }
                }
                //如果过滤的字段不是主表中的字段或者主表中字段值为DBNULL，则导入无效
                if (bFilterValueIsNULL || sFilter.IndexOf("~") >= 0)
                {
                    return;
                }

                //*********判断已经导入，不重复导入
                DataRow[] drOld = dtDetailFromGrid.Select(sFilter);
                if (dtDetailFromGrid.Rows.Count > 0 && drOld.Length <= 0)
                {
                    //表格中已有数据，判断此数据是否是之前导入的数据
                    if (dtDetailFromGrid.Rows[0].HasVersion(DataRowVersion.Original))
                    {
                        bool bFind = false;
                        //try到所有的列，看是否有一列匹配，如果有，则通过；如果没有，则返回，不导入数据***
                        for (int i = 0; i < dtDetailFromGrid.Columns.Count; i++)
                        {
                            if (System.DBNull.Value != dtDetailFromGrid.Rows[0][i, DataRowVersion.Original])
                            {
                                string sTemp = dtDetailFromGrid.Rows[0][i, DataRowVersion.Original].ToString();
                                if (htCurRowData.ContainsValue(sTemp))
                                {
                                    bFind = true;
                                    break;
                                }
                            }
                        }
                        if (!bFind)
                        {
                            return;
                        }
                    }
                    else
                    {
                        return;
                    }
                }
            }

            //取到DetailPrimaryKey
            string sDetailPrimaryKey = string.Empty;

            // DetailPrimaryKey is read by reflection, so any form type exposing that property
            // works; without it the key stays empty and detail keys are copied like other columns.
            if (oMain.GetType().GetProperty("DetailPrimaryKey") != null)
            {
                sDetailPrimaryKey = (string)oMain.GetType().InvokeMember("DetailPrimaryKey", BindingFlags.GetProperty, null, oMain, null);
            }

            //取到主表数据
            foreach (DataRow oRow in From.Rows)
            {
                DataRow oCurrentRow = null;
                // In focused-row mode every pass uses the same focused row, and the break at the
                // end of the loop stops after the first pass that loaded a voucher.
                if (bCurRowSelected)
                {
                    //如果表格中未选择列，则默认只导入焦点行
                    oCurrentRow = From.Rows[iCurrentRowIndex];
                }
                else
                {
                    //找到被选中的项
                    oCurrentRow = oRow;
                    // A DBNull or false selection cell skips the row; the cast assumes the column
                    // holds bool values.
                    if (oCurrentRow[ApplicationConstraints.SelectColumnName] == System.DBNull.Value || !(bool)oCurrentRow[ApplicationConstraints.SelectColumnName])
                    {
                        continue;
                    }
                }

                //主表ID
                string sId = oCurrentRow[ApplicationConstraints.C_IDColumn_Name].ToString();
                if (sId != null && sId.Length > 0)
                {
                    //如果存在Main，取到主表的值
                    string sError = "";
                    DataSet odsVouch = new DataSet();
                    // The voucher is requested by template name and key value in a small XML
                    // element; sError is not inspected, and success is judged only by getting at
                    // least a header table (0) and a detail table (1).
                    SQLSource oSQLSource = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
                    oSQLSource.GetOneVoucherData("<Root TemplateName='" + VouchTemplate + "' KeyValue='" + sId + "'/>", odsVouch, out sError);
                    if (odsVouch.Tables.Count >= 2)
                    {
                        foreach (DataColumn oColumn in odsVouch.Tables[0].Columns)
                        {
                            // Each header column is matched by name to a control on the main form
                            // and pushed into its ControlValue property as text, with DBNull
                            // becoming an empty string; controls without that property are passed
                            // over by the empty catch.
                            Control detailControl = FindControl(oColumn.ColumnName, (Form)oMain);
                            if (detailControl != null)
                            {
                                //将主表的值导入到detailControl里面
                                try
                                {
                                    if (System.DBNull.Value != odsVouch.Tables[0].Rows[0][oColumn])
                                    {
                                        detailControl.GetType().InvokeMember("ControlValue", BindingFlags.SetProperty, null, detailControl, new object[] { odsVouch.Tables[0].Rows[0][oColumn].ToString() });
                                    }
                                    else
                                    {
                                        detailControl.GetType().InvokeMember("ControlValue", BindingFlags.SetProperty, null, detailControl, new object[] { "" });
                                    }
                                }
                                catch
                                {
                                }
                            }
                        }

                        // Set once any detail column matched a grid column by case-insensitive
                        // name; a detail row sharing no column with the grid is not added, and the
                        // flag is reset after each add.
                        bool bCloumnFind = false;
                        ///取到表体数据
                        foreach (DataRow oTempRow in odsVouch.Tables[1].Rows)
                        {
                            //判断是否此记录已经导入Target.表格,如果导入就不重复导入
                            if (!IsRowAdded(oTempRow, dtDetailFromGrid))
                            {
                                DataRow oAddRow = dtDetailFromGrid.NewRow();
                                foreach (DataColumn oColumn in odsVouch.Tables[1].Columns)
                                {
                                    foreach (DataColumn col in dtDetailFromGrid.Columns)
                                    {
                                        if (col.ColumnName.ToLower().Equals(oColumn.ColumnName.ToLower()))
                                        {
                                            //如果明细主键不为空并且在模板查询返回的列集合中并且表体ID栏位有数据，则明细主键不赋值。否则会赋值
                                            //如果明细主键不为空并且在模板查询返回的列集合中并且表体ID栏位没有数据，则明细主键赋空值。
                                            if (!string.IsNullOrEmpty(sDetailPrimaryKey) && odsVouch.Tables[1].Columns.Contains(sDetailPrimaryKey) && col.ColumnName.ToLower().Equals(sDetailPrimaryKey.ToLower()))
                                            {
                                                //串号处理
                                                if (odsVouch.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                                                {
                                                    Guid gNewSerialNoDetailId = Guid.NewGuid();//新的串号及串号明细ID。
                                                    String g_NewReceiptDetailId = gNewSerialNoDetailId.ToString("D");
                                                    DataRow[] oSelectedSerials = odsVouch.Tables[ApplicationConstraints.SerialNoTableName].Select(string.Format("{0}='{1}'", ApplicationConstraints.SNRECEIPTDETAILIDNAME, Tools.GetStringColumnValue(oTempRow[sDetailPrimaryKey])));
                                                    //给串号及串号明细赋新值
                                                    foreach (DataRow drSelectedSerialNo in oSelectedSerials)
                                                    {
                                                        // SetAdded only accepts rows in the Unchanged state,
                                                        // so serial rows loaded in another state would throw
                                                        // here; marking them Added lets the later merge
                                                        // treat them as new rows with new IDs.
                                                        drSelectedSerialNo.SetAdded();
                                                        drSelectedSerialNo[ApplicationConstraints.SNIDNAME] = System.Guid.NewGuid().ToString("D");
                                                        drSelectedSerialNo[ApplicationConstraints.SNRECEIPTDETAILIDNAME] = g_NewReceiptDetailId;
                                                    }
                                                    //销售出库单的串号明细主键赋新值，其他的单据赋值DBNull，以免driver调出的时候自动生成新值。
                                                    oAddRow[sDetailPrimaryKey] = g_NewReceiptDetailId;
                                                }
                                                else
                                                {
                                                    oAddRow[sDetailPrimaryKey] = System.DBNull.Value;
                                                }
                                            }
                                            else
                                            {
                                                // Values are assigned across tables by column
                                                // object, so each grid column's type must accept the
                                                // detail value.
                                                oAddRow[col] = oTempRow[oColumn];
                                            }
                                            bCloumnFind = true;
                                            break;
                                        }
                                    }
                                }

                                if (bCloumnFind)
                                {
                                    dtDetailFromGrid.Rows.Add(oAddRow);
                                    bCloumnFind = false;
                                }
                            }
                        }
                        // Serial rows are merged into an existing serial table with
                        // preserveChanges true, ignoring columns the target lacks; if the grid's
                        // DataSet has no such table, a copy is added so the voucher's table is not
                        // moved.
                        if (odsVouch.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                        {
                            DataSet ods = Target.DataSource as DataSet;
                            if (ods.Tables.Contains(ApplicationConstraints.SerialNoTableName))
                            {
                                ((DataSet)Target.DataSource).Tables[ApplicationConstraints.SerialNoTableName].Merge(odsVouch.Tables[ApplicationConstraints.SerialNoTableName], true, MissingSchemaAction.Ignore);
                            }
                            else
                            {
                                ((DataSet)Target.DataSource).Tables.Add(odsVouch.Tables[ApplicationConstraints.SerialNoTableName].Copy());
                            }
                        }

                        //设置srcForm的DataSource,以便刷新数据后仍然保持DataSource的值不变
                        try
                        {
                            // The header is rebound from the template's control settings; a
                            // failure is logged, a warning is shown and the import ends, leaving
                            // the detail rows already added in place.
                            XmlElement xe = GetControlSourceSettings(oMain.GetTemplateID);

                            DataBindMain(odsVouch.Tables[0], oMain, xe);
                        }
                        catch (Exception ex)
                        {
                            Logger.WriteLine(ex.ToString());
                            RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0116);
                            return;
                        }

                        //20070929，在需要覆盖原数据的时候break.
                        if (bCurRowSelected)
                        {
                            // In focused-row mode one successful import is enough; in selection
                            // mode the loop goes on to the next selected voucher.
                            break;
                        }
                    }
                }
            }
        }
        /// <summary>
        /// 表体将选中明细插入数据表
        /// </summary>
        /// <param name="dgTarget"></param>
        /// <param name="dtFrom"></param>
        public void ImportDataRow(ExUltraGrid dgTarget, DataTable dtFrom)
        {
            #region 检验数据源的有效性
            dgTarget.SuspendLayout();
            if (dtFrom == null || dtFrom.Rows.Count <= 0)
            {
                return;
            }
            // This overload has no focused-row mode and requires a selection column in the source.
            if (!dtFrom.Columns.Contains(ApplicationConstraints.SelectColumnName))
            {
                return;
            }

            if (!dtFrom.Columns.Contains(ApplicationConstraints.C_IDColumn_Name))
            {
                return;
            }
            if (dgTarget == null || dgTarget.DataSource == null)
            {
                return;
            }

            //如果目标数据源无数据
            System.Data.DataTable dtTargetSource = GetDetailTableFromGrid(dgTarget);
            if (dtTargetSource == null)
            {
                return;
            }

            // The work is done on a copy, so the grid's own table is untouched until
            // SetDetailTableToGrid at the end; any early return leaves the grid as it was.
            DataTable dtTarget = dtTargetSource.Copy();
            // Column types are aligned only while the copy is empty, because a DataColumn's type
            // cannot change once it holds data.
            ChangeDataType(dtTarget, dtFrom);
            if (!dtTarget.Columns.Contains(ApplicationConstraints.C_IDColumn_Name))
            {
                return;
            }

            //删除dtFrom和dtTarget中不同的列
            for (int i = dtFrom.Columns.Count - 1; i >= 0; i--)
            {
                string sColumnName = dtFrom.Columns[i].ColumnName;
                if (!dtTarget.Columns.Contains(sColumnName) && sColumnName != ApplicationConstraints.SelectColumnName)
                {
                    dtFrom.Columns.Remove(dtFrom.Columns[i]);
                }
            }

            #endregion

            //记录dtTarget中所有的ID，判断重复数据用
            Hashtable htExistID = new Hashtable();
            string sExistID = "";
            foreach (DataRow dr in dtTarget.Rows)
            {
                //已删除数据不判断
                if (dr.RowState == DataRowState.Deleted)
                {
                    continue;
                }
                sExistID = dr[ApplicationConstraints.C_IDColumn_Name].ToString();
                if (!htExistID.ContainsKey(sExistID))
                {
                    htExistID.Add(sExistID, null);
                }
            }

            string sCurID;
            //记录解析值
            string sTemp = string.Empty;

            //传入窗体的sDetailPrimaryKey
            if (InitFormClass.MainForm.GetType().GetProperty("DetailPrimaryKey") != null)
            {
                // The detail key name comes from InitFormClass.MainForm rather than a parameter;
                // when present, that column is cleared in each new row.
                sTemp = (string)InitFormClass.MainForm.GetType().InvokeMember("DetailPrimaryKey", BindingFlags.GetProperty, null, InitFormClass.MainForm, null);
            }

            bool bCloumnFind = false;
            //选中的数据逐一添加
            foreach (DataRow drFrom in dtFrom.Rows)
            {
                if (drFrom[ApplicationConstraints.SelectColumnName] != System.DBNull.Value && (bool)drFrom[ApplicationConstraints.SelectColumnName])
                {
                    //判断是否重复
                    if (!IsRowAdded(drFrom, dtTarget, htExistID))
                    {
                        DataRow dr = dtTarget.NewRow();

                        foreach (DataColumn dc in dtFrom.Columns)
                        {
                            if (dc.ColumnName == ApplicationConstraints.SelectColumnName)
                            {
                                continue;
                            }
                            else
                            {

                                // The key column is left DBNull so the copied row does not repeat
                                // the source's detail key.
                                if (!string.IsNullOrEmpty(sTemp) && dtFrom.Columns.Contains(sTemp) && dc.ColumnName.ToLower().Equals(sTemp.ToLower()))
                                {
                                    //DetailPrimaryKey无须保存值，否则会出现PK重复问题
                                    dr[sTemp] = System.DBNull.Value;
                                }
                                else
                                {
                                    dr[dc.ColumnName] = drFrom[dc.ColumnName];
                                }
                                bCloumnFind = true;
                            }
                        }
                        // Set when at least one non-selection column remained to copy.
                        if (bCloumnFind)
                        {
                            dtTarget.Rows.Add(dr);
                            sCurID = dr[ApplicationConstraints.C_IDColumn_Name].ToString();
                            // Recording the new ID here keeps later selected rows with the same ID
                            // from being added in this same call.
                            htExistID.Add(sCurID, null);
                            bCloumnFind = false;
                        }
                    }
                }
            }
            //20070820，GridData重新赋值

            //将更改后的表格数据赋值到grid
            SetDetailTableToGrid(dgTarget, dtTarget);
            dgTarget.ResumeLayout();
        }

        public void ImportDataRowForRefStocks(ExUltraGrid dgTarget, DataTable dtFrom)
        {

            if (!dtFrom.Columns.Contains(ApplicationConstraints.SelectColumnName))
            {
                return;
            }

            DataTable dtFromClone = dtFrom.Clone();
            // Selects rows whose selection column equals 1, which for a bool column means checked.
            // AcceptChanges followed by SetAdded re-marks each source row as Added in the caller's
            // table, and ImportRow keeps that state, so the clones arrive as new rows.
            DataRow[] drs = dtFrom.Select(string.Format("{0}=1", ApplicationConstraints.SelectColumnName));
            foreach (DataRow drFrom in drs)
            {
                drFrom.AcceptChanges();
                drFrom.SetAdded();
                dtFromClone.ImportRow(drFrom);
            }
            if (dtFromClone == null || dtFromClone.Rows.Count <= 0)
            {
                return;
            }

            if (dgTarget == null || dgTarget.DataSource == null)
            {
                return;
            }

            //如果目标数据源无数据
            System.Data.DataTable dtTargetSource = GetDetailTableFromGrid(dgTarget);
            if (dtTargetSource == null)
            {
                return;
            }

            dgTarget.SuspendLayout();
            // Unlike ImportDataRow there is no ID check or key clearing: Merge with
            // preserveChanges true combines rows whose primary key already exists in the target
            // (if it has one) and appends the rest, dropping columns the target lacks.
            dtTargetSource.Merge(dtFromClone, true, MissingSchemaAction.Ignore);
            dgTarget.ResumeLayout();
        }
        //根据目标datatable的结构，讲要导入的datatable的数据类型控制为一致。
        private void ChangeDataType(DataTable dtTarget, DataTable dtFrom)
        {
            //如果Target表格没有数据
            if (dtTarget.Rows.Count <= 0)
            {
                // Only runs on an empty target because changing DataType on a column with data
                // throws. The target column takes the source's type: e.g. a Decimal target column
                // meeting a Double source column becomes Double. A failed change is ignored by the
                // empty catch.
                foreach (DataColumn oFromColumn in dtFrom.Columns)
                {
                    //如果Target和From中列名相同
                    foreach (DataColumn oTargetColumn in dtTarget.Columns)
                    {
                        if (oTargetColumn.ColumnName.ToLower().Equals(oFromColumn.ColumnName.ToLower()))
                        {
                            //如果类型不同
                            if (oTargetColumn.DataType != oFromColumn.DataType)
                            {
                                //从左向右转一次
                                try
                                {
                                    oTargetColumn.DataType = oFromColumn.DataType;
                                }
                                catch
                                {
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 判断Target中是否存在series即将加入的和表中的"ID"相同，如果找到，则返回True。
        /// </summary>
        /// <param name="drFrom"></param>
        /// <param name="dtTarget"></param>
        /// <returns></returns>
        private bool IsRowAdded(DataRow drFrom, DataTable dtTarget)
        {
            // Defaults to true, so every failed precondition reads as "already present" and the
            // caller skips the row.
            bool bAdded = true;

            if (dtTarget == null || drFrom == null || drFrom.Table == null)
            {
                return bAdded;
            }

            if (!dtTarget.Columns.Contains(ApplicationConstraints.C_IDColumn_Name))
            {
                return bAdded;
            }

            if (!drFrom.Table.Columns.Contains(ApplicationConstraints.C_IDColumn_Name))
            {
                return bAdded;
            }

            string sId = drFrom[ApplicationConstraints.C_IDColumn_Name].ToString();
            if (sId == null || sId.Length <= 0)
            {
                return bAdded;
            }

            // The ID is placed in quotes in a Select filter, e.g. ID 12 gives "<id column>='12'";
            // no matching row is the only way to return false.
            DataRow[] drTarget = dtTarget.Select(ApplicationConstraints.C_IDColumn_Name + "='" + sId + "'");
            if (drTarget.Length <= 0)
            {
                bAdded = false;
            }

            return bAdded;
        }

        private bool IsRowAdded(DataRow drFrom, DataTable dtTarget, Hashtable htExistID)
        {
            if (dtTarget == null || drFrom == null || drFrom.Table == null)
            {
                return true;
            }

            if (!dtTarget.Columns.Contains(ApplicationConstraints.C_IDColumn_Name))
            {
                return true;
            }

            if (!drFrom.Table.Columns.Contains(ApplicationConstraints.C_IDColumn_Name))
            {
                return true;
            }

            string sId = drFrom[ApplicationConstraints.C_IDColumn_Name].ToString();
            if (sId == null)
            {
                return true;
            }

            bool bAdded;
            // Membership in the prebuilt hashtable replaces a Select per row; the table argument
            // is only used for the column check.
            bAdded = htExistID.ContainsKey(sId);

            return bAdded;
        }

        /// <summary>
        /// 检出单据
        /// </summary>
        public void UpdateCheck(XmlElement no, Control src)
        {

            string strError = "";
            string sDataSourceTemplate = "";
            string sDataSourceKeyValue = "";
            ExUltraGrid dgTest = null;
            DataTable dtTest = null;
            DataRow drTest = null;

            // DealDelNode fills the template name and key value by reference; a non-zero result
            // means the data source could not be resolved.
            int iResult = DealDelNode(no, src, ref sDataSourceTemplate, ref sDataSourceKeyValue);
            //2007.07.09,防止data sourec发布两个，查询的sql没有去掉
            if (iResult != 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0067);
                return;
            }
            if (sDataSourceTemplate == null || sDataSourceTemplate.Length <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0068);
                return;
            }
            // The detail grid's DataSource is read by reflection and must be a DataSet containing
            // the detail table.
            PropertyInfo oPropertyInfo = GetPropertyInfo(InitFormClass.DGrid, "DataSource");
            DataSet oDataSet = (DataSet)oPropertyInfo.GetValue(InitFormClass.DGrid, null);
            if (oDataSet == null || oDataSet.Tables.Count <= 0 || !oDataSet.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0069);
                return;
            }
            dgTest = InitFormClass.DGrid;
            dtTest = oDataSet.Tables[ApplicationConstraints.DetailTableName];
            //增加绝对核账参数判断是否显示检出检入按钮
            bool AbsolutePara = Tools.GetBoolSysPara("CheckType");
            if ((AbsolutePara) && (dtTest.Rows.Count <= 0))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0069);
                return;
            }
            try
            {
                // Any exception from the worker, including those it throws for missing value
                // controls or a save error, is shown with a prefix and keeps the form open.
                drTest = GetCurrentRow(dgTest.CurrentRowIndex, dtTest);
                UpdateCheckData(drTest, sDataSourceTemplate, no);
            }
            catch (Exception x)
            {
                strError = x.Message;
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0070 + strError);
                return;
            }

            // Also reached when the user declines or CanDoNextOperation refuses, since the worker
            // then returns normally.
            srcForm.Close();
        }

        private void UpdateCheckData(DataRow oRow, string sDataSourceTemplate, XmlElement oN)
        {
            string strMessage1 = "";
            string strTitle1 = "";
            string strMessage2 = "";
            string strTitle2 = "";
            DataSet oDataSet = new DataSet();
            DataTable odt = new DataTable("Main");

            //get the DataSourceLink element
            XmlNodeList oNodeList = null;
            // Only the first DataSourceLink child is used; its attributes supply the messages,
            // titles and type.
            oNodeList = oN.SelectNodes("DataSourceLink");
            XmlNode oNode = oNodeList[0];

            //增加绝对核账的方式，核账 检出 和 检出检入
            string sType = Tools.GetStringAttribute((XmlElement)oNode, "Type");

            // A form without value controls is treated as an error and thrown back to UpdateCheck.
            ValueControls vc = GetValueControls(srcForm);
            if (vc == null)
            {
                throw new Exception(UFIDA_Retail_Components.RES_STR_INFO_0300);
            }

            string strError = "";
            // A refused row only shows the reason and returns; nothing is saved.
            if (!CanDoNextOperation(oRow, oN, ref strError))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0071 + strError);
                return;
            }

            strMessage1 = Tools.GetStringAttribute((XmlElement)oNode, "Message1");
            // Message keys are resolved against the template's resources in the UI culture; an
            // empty result falls back to a built-in text.
            strMessage1 = Tools.GetXMLEventInfoResourceByKey(this.InitFormClass.TemplateID, strMessage1, new CultureInfo(SysPara.GetString("UICultureName")));
            if (strMessage1 == "")
            {
                strMessage1 = UFIDA_Retail_Components.RES_STR_INFO_0301;
            }
            strTitle1 = Tools.GetStringAttribute((XmlElement)oNode, "Title1");
            strTitle1 = Tools.GetXMLEventInfoResourceByKey(this.InitFormClass.TemplateID, strTitle1, new CultureInfo(SysPara.GetString("UICultureName")));
            if (strTitle1 == "")
            {
                strTitle1 = "提示";
            }

            MessageBoxDefaultButton messageBoxDefaultButton = MessageBoxDefaultButton.Button1;
            // A MessageBoxDefaultButton attribute of "no", in any case, makes the second button
            // the default so pressing Enter does not confirm.
            if (oNode.Attributes["MessageBoxDefaultButton"] != null && oNode.Attributes["MessageBoxDefaultButton"].Value.ToUpper() == "NO")
            {
                messageBoxDefaultButton = MessageBoxDefaultButton.Button2;
            }
            DialogResult dr = RetailMessageBox.ShowQuestion(strMessage1, messageBoxDefaultButton);

            if (dr == DialogResult.No)
            {
                return;
            }

            //send data content
            odt = CreateMainTable();

            if (oDataSet.Tables.Contains("Main"))
            {
                oDataSet.Tables.Remove("Main");
            }
            oDataSet.Tables.Add(odt);

            if (!oDataSet.ExtendedProperties.ContainsKey("TemplateID"))
                oDataSet.ExtendedProperties.Add("TemplateID", sDataSourceTemplate);

            Data o = new Data();
            string xml = "";
            string xmlIn = "";
            // A non-empty fourth argument after Save is treated as the error text and thrown, so
            // the success message below is shown only after a clean save.
            o.Save("<u/>", oDataSet, ref xmlIn, ref xml);

            if (xml != "")
            {
                throw new Exception(xml);
            }

            strMessage2 = Tools.GetStringAttribute((XmlElement)oNode, "Message2");
            strMessage2 = Tools.GetXMLEventInfoResourceByKey(this.InitFormClass.TemplateID, strMessage2, new CultureInfo(SysPara.GetString("UICultureName")));
            if (strMessage2 == "")
            {
                strMessage2 = UFIDA_Retail_Components.RES_STR_INFO_0302;
            }
            strTitle2 = Tools.GetStringAttribute((XmlElement)oNode, "Title2");
            strTitle2 = Tools.GetXMLEventInfoResourceByKey(this.InitFormClass.TemplateID, strTitle2, new CultureInfo(SysPara.GetString("UICultureName")));
            if (strTitle2 == "")
            {
                strTitle2 = "更新单据";
            }
            RetailMessageBox.ShowInformation(strMessage2);
        }

        /// <summary>
        /// 批量检出
        /// </summary>
        public void UpdateBatch(XmlElement no, Control src)
        {
            string strError = "";
            string sDataSourceTemplate = "";
            string sDataSourceKeyValue = "";

            // Same data-source resolution as UpdateCheck, but the rows come from the list grid
            // rather than the detail grid.
            int iResult = DealDelNode(no, src, ref sDataSourceTemplate, ref sDataSourceKeyValue);
            if (iResult != 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0067);
                return;
            }
            if (sDataSourceTemplate == null || sDataSourceTemplate.Length <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0072);
                return;
            }
            System.Type oType = this.InitFormClass.ListGrid.GetType();
            // The list grid's DataSource must be a DataSet with a non-empty detail table before
            // the batch starts.
            PropertyInfo oPropertyInfo = GetPropertyInfo(InitFormClass.ListGrid, "DataSource");
            DataSet oDataSet = (DataSet)oPropertyInfo.GetValue(InitFormClass.ListGrid, null);
            if (oDataSet == null || oDataSet.Tables.Count <= 0 || !oDataSet.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0069);
                return;
            }
            DataTable odt = oDataSet.Tables[ApplicationConstraints.DetailTableName];
            if (odt.Rows.Count <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0069);
                return;
            }

            try
            {
                // A thrown exception stops the batch at the failing row; rows saved before it stay
                // saved, and the window is not refreshed.
                UpdateBatchData(odt, sDataSourceTemplate, no);
            }
            catch (Exception x)
            {
                strError = x.Message;
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0070 + strError);
                return;
            }

            // Refresh runs after any normal return, including when the user declined the
            // confirmation.
            RefreshWindow(no, src);
        }

        private void UpdateBatchData(DataTable odt, string sDataSourceTemplate, XmlElement oN)
        {
            string strMessage1 = "";
            string strTitle1 = "";
            string strMessage2 = "";
            string strTitle2 = "";
            string strType = "";
            bool bMsgShow = false;
            DataSet oDataSet = new DataSet();
            DataTable odt1 = new DataTable("Main");

            //get the DataSourceLink element
            XmlNodeList oNodeList = null;
            oNodeList = oN.SelectNodes("DataSourceLink");
            XmlNode oNode = oNodeList[0];
            strMessage1 = Tools.GetStringAttribute((XmlElement)oNode, "Message1");
            strTitle1 = Tools.GetStringAttribute((XmlElement)oNode, "Title1");
            strMessage2 = Tools.GetStringAttribute((XmlElement)oNode, "Message2");
            strTitle2 = Tools.GetStringAttribute((XmlElement)oNode, "Title2");
            //增加检出核账的方式
            strType = Tools.GetStringAttribute((XmlElement)oNode, "Type");

            bMsgShow = false;

            if (odt.Rows.Count <= 0)
            {
                return;
            }
            // The batch works only on selected rows, so a list without a selection column is an
            // error.
            if (!odt.Columns.Contains(ApplicationConstraints.SelectColumnName))
            {
                throw new Exception(UFIDA_Retail_Components.RES_STR_INFO_0304);
            }

            ValueControls vc = GetValueControls(srcForm);
            if (vc == null)
            {
                throw new Exception(UFIDA_Retail_Components.RES_STR_INFO_0300);
            }

            //根据选择看是把数据
            int iSuccessCount = 0;
            foreach (DataRow oRow in odt.Rows)
            {
                if (oRow[ApplicationConstraints.SelectColumnName] != System.DBNull.Value && (bool)oRow[ApplicationConstraints.SelectColumnName])
                {
                    //检查是否可以进行操作
                    string strError = "";
                    // For a row that fails CanDoNextOperation, OK on the confirm dialog skips just
                    // that row; any other answer throws and ends the batch.
                    if (!CanDoNextOperation(oRow, oN, ref strError))
                    {
                        //popup a dialog to get the user's operation
                        if (DialogResult.OK != RetailMessageBox.ShowConfirm(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0073, strError)))
                        {
                            throw new Exception(UFIDA_Retail_Components.RES_STR_INFO_0305);
                        }
                    }
                    else
                    {
                        //set the control's value
                        if (!bMsgShow)
                        {
                            if (strMessage1 == "")
                            {
                                strMessage1 = UFIDA_Retail_Components.RES_STR_INFO_0301;
                            }
                            if (strTitle1 == "")
                            {
                                strTitle1 = "提示";
                            }
                            bMsgShow = true;
                            if (DialogResult.No == RetailMessageBox.ShowQuestion(strMessage1))
                            {
                                return;
                            }
                        }

                        vc.MoveFirst();
                        bool bMainFind = false;
                        while (vc.MoveNext())
                        {
                            // Each value control whose Name matches a list column receives that
                            // row's value as text; controls that reject ControlValue are passed
                            // over by the empty catch.
                            if (odt.Columns.Contains(vc.CurrentControl.Name))
                            {
                                try
                                {
                                    //如果是盘点的核帐独立批量更新的话，只更新盘点表的数据
                                    if (strType == "盘点")
                                    {
                                        //尽检出核销
                                        if (oRow[vc.CurrentControl.Name].ToString() != "")
                                        {
                                            vc.CurrentControl.GetType().InvokeMember("ControlValue", BindingFlags.SetProperty, null, vc.CurrentControl, new object[] { oRow[vc.CurrentControl.Name].ToString() });
                                            bMainFind = true;
                                        }
                                    }
                                    else
                                    {
                                        vc.CurrentControl.GetType().InvokeMember("ControlValue", BindingFlags.SetProperty, null, vc.CurrentControl, new object[] { oRow[vc.CurrentControl.Name].ToString() });
                                        bMainFind = true;
                                    }
                                }
                                catch
                                {
                                }
                            }
                        }
                        // A row is saved only if at least one control was set from it.
                        if (bMainFind)
                        {
                            //send data content
                            odt1 = CreateMainTable();

                            // The same DataSet is reused for every row, so the previous row's
                            // "Main" table must be removed before the new one is added; TemplateID
                            // is added only once.
                            if (oDataSet.Tables.Contains("Main"))
                            {
                                oDataSet.Tables.Remove("Main");
                            }
                            oDataSet.Tables.Add(odt1);

                            if (!oDataSet.ExtendedProperties.ContainsKey("TemplateID"))
                                oDataSet.ExtendedProperties.Add("TemplateID", sDataSourceTemplate);

                            Data o = new Data();
                            string xmlIn = "";
                            string smap = "";

                            o.Save("<u/>", oDataSet, ref smap, ref xmlIn);

                            if (xmlIn != "")
                            {
                                // The fourth Save argument holds the error text; throwing here
                                // ends the batch and skips the success count for this row.
                                throw new Exception(xmlIn);
                            }

                            bMainFind = false;
                            iSuccessCount++;
                        }
                    }
                }
            }
            // No saved row counts as failure, so UpdateBatch shows the error and skips the
            // refresh.
            if (iSuccessCount <= 0)
            {
                throw new Exception(UFIDA_Retail_Components.RES_STR_INFO_0306);
            }

            if (strMessage2 == "")
            {
                strMessage2 = UFIDA_Retail_Components.RES_STR_INFO_0302;
            }
            if (strTitle2 == "")
            {
                strTitle2 = "更新单据";
            }
            RetailMessageBox.ShowInformation(strMessage2);
        }


        /// <summary>
        /// 查询单据
        /// </summary>
        /// <param name="no"></param>
        /// <param name="src"></param>
        public void QueryReceipt(XmlElement no, Control src)
        {
            //call the default query dlg
            frmList oFrm = src.FindForm() as frmList;
            if (oFrm == null)
                return;
            frmQuery oQuery;
            // An earlier query form is cloned rather than reused, so cancelling leaves the stored
            // one unchanged; a first query starts from a fresh form for the current template.
            if (oFrm.QueryForm == null)
            {
                oQuery = new frmQuery();
                oQuery.Init(this.InitFormClass, this.InitFormClass.TemplateID);
            }
            else
            {
                oQuery = oFrm.QueryForm.Clone();
            }
            if (DialogResult.OK == oQuery.ShowDialog(oFrm))
            {
                // The dialog is kept only on OK, so the next query opens with the last accepted
                // conditions.
                oFrm.QueryForm = oQuery;
            }
        }

        /// <summary>
        /// 不弹出查询条件的查询
        /// 不与业务挂钩
        /// </summary>
        /// <param name="no"></param>
        /// <param name="src"></param>
        public void SelectqueryBackReceipt(XmlElement no, Control src, ref string strBackMsg, ref string strSelectButton)
        {
            string pid = UFIDA.Retail.Common.UserAssemblys.GetAssembly("1").FullName;

            frmQuery oQuery;
            {
                oQuery = new frmQuery();
                oQuery.Init(this.InitFormClass, this.InitFormClass.TemplateID);
            }
            // In this mode the dialog only produces SQL text; its result is not checked, and the
            // SQL string and the chosen button are read whatever the user pressed.
            oQuery.OnlyBackSQL = true;
            oQuery.ShowDialog(src.FindForm());
            strBackMsg = oQuery.BackSQLString;
            strSelectButton = oQuery.SelectButton;
        }

        /// <summary>
        /// 增加了传出备注的接口
        /// 不弹出查询条件的查询
        /// 不与业务挂钩
        /// </summary>
        /// <param name="no"></param>
        /// <param name="src"></param>
        public void SelectqueryBackReceipt(XmlElement no, Control src, ref string strBackMsg, ref string strSelectButton, ref string strReadyMemo)
        {
            string pid = UFIDA.Retail.Common.UserAssemblys.GetAssembly("1").FullName;

            frmQuery oQuery;

            oQuery = new frmQuery();
            oQuery.Init(this.InitFormClass, this.InitFormClass.TemplateID);

            // Same as the four-argument overload, with the dialog's ReadyMemo also returned.
            oQuery.OnlyBackSQL = true;
            oQuery.ShowDialog(src.FindForm());

            strReadyMemo = oQuery.ReadyMemo;
            strBackMsg = oQuery.BackSQLString;
            strSelectButton = oQuery.SelectButton;
        }
        #endregion
    }
}
