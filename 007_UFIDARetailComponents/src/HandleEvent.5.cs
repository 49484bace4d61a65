/*
 * Implements configuration-driven actions on the detail table behind the form's grid
 * (InitFormClass.DGrid): deleting detail lines, opening the modal detail dialog to add or edit a
 * line, and checking or reporting how many detail rows exist. Each public handler takes the
 * XmlElement that configured the action and reads its settings from that element's attributes. All
 * of them share the state held in InitFormClass (DGrid, MainForm, ListGrid, ExTree) and the
 * srcForm field. On a list window, the list grid's data is first copied onto DGrid so that the
 * same code paths apply. After rows are removed, the main form is told through reflection, by
 * setting its HasChanged property. The static helpers at the end decide what counts as a blank
 * row, and the handlers call them to remove such rows before counting or showing data.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Globalization;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;

namespace UFIDA.Retail.Components
{
    public partial class HandleEvent
    {
        /// <summary>
        /// Deletes every detail row matching a filter built from the chosen grid rows. The guards
        /// run in order: empty table, no current row, blank current row, missing Filter attribute.
        /// Each early return leaves the table untouched.
        /// </summary>
        public void DelDetailByFilter(XmlElement el, Control src)
        {
            ExUltraGrid dataGrid = InitFormClass.DGrid;
            DataSet ds = dataGrid.DataSource as DataSet;
            DataTable dtOrg = ds.Tables[ApplicationConstraints.DetailTableName];
            if (dtOrg.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0039);
                return;
            }
            if (dataGrid.CurrentRowIndex == -1)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0040);
                return;
            }
            DataRow dr = null;
            // The row found for the grid's current position goes to IsEmptyRow for this grid; when
            // that reports blank, the action ends without a message.
            dr = DetailRowsindex(dtOrg, dataGrid.CurrentRowIndex);
            if (IsEmptyRow(dataGrid, dr))
            {
                return;
            }
            // Filter is a DataTable.Select expression template in which column names appear
            // wrapped in tildes; without it, the handler does nothing.
            string strFilter = Tools.GetStringAttribute(el, "Filter");
            if (strFilter == null || strFilter.Length <= 0)
            {
                return;
            }
            // An empty result means either that no ~column~ placeholder matched a detail column or
            // that no chosen row had values for all of them; both fall back to single-row deletion
            // through DelDetail.
            strFilter = GetFilterString(dataGrid, strFilter);
            if (strFilter.Equals(""))
            {
                DelDetail(el, src);
                return;
            }
            // This confirmation uses OK, whereas DelDetail asks a Yes/No question.
            if (DialogResult.OK != RetailMessageBox.ShowConfirm(UFIDA_Retail_Components.RES_STR_INFO_0041))
            {
                return;
            }
            // Select runs over the whole table, so unselected rows with the same key values are
            // deleted too; e.g. template "fchrItemID='~fchrItemID~'" with one selected A1 line
            // removes every A1 line.
            DataRow[] drs = dtOrg.Select(strFilter);
            int DeletedNum = 0;
            foreach (DataRow drOne in drs)
            {
                if (drOne.RowState != DataRowState.Deleted)
                {
                    drOne.Delete();
                    DeletedNum++;
                }
            }
            // HasChanged is set by reflection on whatever type the main form is, and only when at
            // least one row was deleted, so a filter that matches nothing leaves the form's
            // changed flag alone.
            if (DeletedNum > 0)
            {
                InitFormClass.MainForm.GetType().InvokeMember("HasChanged", BindingFlags.SetProperty, null, InitFormClass.MainForm, new object[] { true });
            }
        }
        /// <summary>
        /// 筛选出要删除的语句
        /// </summary>
        /// <param name="grid"></param>
        /// <param name="filter"></param>
        /// <returns></returns>
        private string GetFilterString(ExUltraGrid grid, string filter)
        {
            // Builds the Select expression in two passes. First it collects the detail columns
            // named as ~Name~ in the template. Then, for each grid row that is selected or
            // current, it substitutes that row's values and joins the distinct results with OR.
            DataSet ds = grid.DataSource as DataSet;
            DataTable dtOrg = ds.Tables[ApplicationConstraints.DetailTableName];
            // These three states keep every row not marked deleted, so the loop index below is
            // treated as the grid position that IsSelected and CurrentRowIndex use.
            DataTable dt = dtOrg.GetChanges(DataRowState.Unchanged | DataRowState.Added | DataRowState.Modified);
            ArrayList aryColumn = new ArrayList();
            //检查条件中含有的列
            foreach (DataColumn dc in dt.Columns)
            {
                // Matching is a case-sensitive substring search for the tilde-wrapped column name.
                if (filter.IndexOf("~" + dc.ColumnName + "~") >= 0)
                {
                    aryColumn.Add(dc.ColumnName);
                }
            }
            // If no placeholder is found, the result is an empty string, which DelDetailByFilter
            // treats as "delete just the current row".
            if (aryColumn.Count == 0)
            {
                return "";
            }
            string colname = "";
            ArrayList aryValue = new ArrayList();
            bool allFilled = true;
            string strValue = "";
            for (int rowIndex = 0; rowIndex < dt.Rows.Count; rowIndex++)
            {
                DataRow drOne = dt.Rows[rowIndex];
                if (grid.IsSelected(rowIndex) || grid.CurrentRowIndex == rowIndex)
                {
                    // Each row starts from the untouched template, so replacements made for an
                    // earlier row never carry over.
                    strValue = filter;
                    allFilled = true;
                    for (int j = 0; j < aryColumn.Count; j++)
                    {
                        colname = aryColumn[j].ToString();
                        // A blank value in any placeholder column drops this row entirely, so a
                        // row missing any key value contributes no condition.
                        if (drOne[colname].ToString().Trim().Equals(""))
                        {
                            allFilled = false;
                            break;
                        }
                        // Values are inserted as they are, so the template must supply whatever
                        // quotes the column type needs; e.g. "fchrItemID='~fchrItemID~'" with
                        // value A1 becomes "fchrItemID='A1'".
                        strValue = strValue.Replace("~" + colname + "~", drOne[colname].ToString());
                    }
                    // Identical conditions produced by several rows are kept only once.
                    if (allFilled && !aryValue.Contains(strValue))
                    {
                        aryValue.Add(strValue);
                    }
                }
            }
            // Two rows with A1 and B2 give "(fchrItemID='A1') OR (fchrItemID='B2')"; with no
            // qualifying row, the result is empty.
            StringBuilder strBuilder = new StringBuilder();
            for (int i = 0; i < aryValue.Count; i++)
            {
                strBuilder.AppendFormat("({0})", aryValue[i].ToString());
                if (i != aryValue.Count - 1)
                {
                    strBuilder.Append(" OR ");
                }
            }
            return strBuilder.ToString();
        }
        //<Message 返回信息="还未输入明细数据，不能录入付款信息!" IsMsgBox="True" Control="Current" 
        //Operate="=" Value="0" 窗体="False"/> 
        public bool DataGridBackMessage(XmlElement el, Control src)
        {
            // Acts as a guard that compares the detail row count with the Value attribute using
            // the Operate attribute. When the comparison holds, it shows the 返回信息 text and returns
            // false; otherwise it returns true. For the sample element, Operate "=" and Value "0"
            // with no detail lines produce a warning and block the action.
            string warning = "";
            string strOpliction = "";
            String strReturnValues = "";
            ExUltraGrid dataGrid = InitFormClass.DGrid;
            DataSet ds = dataGrid.DataSource as DataSet;
            DataTable dt = ds.Tables[ApplicationConstraints.DetailTableName];
            warning = el.GetAttribute("返回信息");
            // The 返回信息 attribute holds a key, which is resolved against the template's resources
            // for the culture named by UICultureName.
            warning = Tools.GetXMLEventInfoResourceByKey(InitFormClass.TemplateID, warning, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName")));
            strOpliction = el.GetAttribute("Operate");
            strReturnValues = el.GetAttribute("Value");
            bool isFormDetail;
            // Blank placeholder rows are removed before counting, so an untouched new line is not
            // counted as a detail entry.
            FilterEmptyRows(dataGrid);
            isFormDetail = Tools.GetBoolColumnValue(el.GetAttribute("窗体"));
            bool isFormControl = Tools.GetBoolColumnValue(el.GetAttribute("控件窗体"));
            // The count is compared as a double against Value. Any Operate value other than the
            // four listed falls through and returns true.
            switch (strOpliction)
            {
                case "=":
                    if (GetDataGridRowCount(dataGrid) == Tools.GetDblColumnValue(strReturnValues))
                    {
                        RetailMessageBox.ShowWarning(warning);
                        return false;
                    }
                    break;
                case "!=":
                    if (GetDataGridRowCount(dataGrid) != Tools.GetDblColumnValue(strReturnValues))
                    {
                        RetailMessageBox.ShowWarning(warning);
                        return false;
                    }
                    break;
                case ">":
                    if (GetDataGridRowCount(dataGrid) > Tools.GetDblColumnValue(strReturnValues))
                    {
                        RetailMessageBox.ShowWarning(warning);
                        return false;
                    }
                    break;
                case "<":
                    if (GetDataGridRowCount(dataGrid) < Tools.GetDblColumnValue(strReturnValues))
                    {
                        RetailMessageBox.ShowWarning(warning);
                        return false;
                    }
                    break;
            }
            return true;
        }        
        /// <summary>
        /// Sets the target named by 对象 to one of two configured values, depending on whether the
        /// detail table holds data. It uses 结果 when there are several rows, or one row with any
        /// non-null field. It uses 状态 when there are no rows, or the only row is entirely null.
        /// </summary>
        public void DataGridControl(XmlElement el, Control src)
        {
            string strFieldValue = "";
            string strTrueValue = "";
            string strFalseValue = "";
            string strLinkType = "";
            DataRow dr = null;
            bool blExist = false;
            bool isFormDetail = false;
            bool isFormControl = false;
            DataTable dtTemp = null;
            ExUltraGrid DG = InitFormClass.DGrid;
            DataSet ds = DG.DataSource as DataSet;
            DataTable dt = ds.Tables[ApplicationConstraints.DetailTableName];
            strFieldValue = el.GetAttribute("对象");
            strTrueValue = el.GetAttribute("结果");
            strFalseValue = el.GetAttribute("状态");
            strLinkType = el.GetAttribute("类型");
            // Counting a copy after AcceptChanges leaves rows marked deleted out of the count,
            // while the real table's pending changes stay intact.
            dtTemp = dt.Copy();
            dtTemp.AcceptChanges();
            isFormDetail = Tools.GetBoolColumnValue(el.GetAttribute("窗体"));
            isFormControl = Tools.GetBoolColumnValue(el.GetAttribute("控件窗体"));
            // The three count tests are mutually exclusive, so exactly one assignment happens per
            // call.
            if (dtTemp.Rows.Count == 0)
            {
                AssignValueToDest(strFieldValue, strFalseValue, strLinkType, isFormDetail, isFormControl);
            }
            if (dtTemp.Rows.Count > 1)
            {
                AssignValueToDest(strFieldValue, strTrueValue, strLinkType, isFormDetail, isFormControl);
            }
            if (dtTemp.Rows.Count == 1)
            {
                dr = dtTemp.Rows[0];
                // A single row counts as data if at least one column is non-null; a freshly added
                // row whose columns all hold DBNull counts as empty.
                for (int j = 0; j < dtTemp.Columns.Count; j++)
                {
                    if (!dr.IsNull(j))
                    {
                        blExist = true;
                        break;
                    }
                }
                if (blExist)
                {
                    AssignValueToDest(strFieldValue, strTrueValue, strLinkType, isFormDetail, isFormControl);
                    return;
                }
                else
                {
                    AssignValueToDest(strFieldValue, strFalseValue, strLinkType, isFormDetail, isFormControl);
                    return;
                }
            }
        }
        //<Control 模式="DelDtl" Lable="删除明细" Linkage="False" Name="btnNoPayDel" Ctype="" LinkageValue="False" x="312" y="46"
        //height="-1" width="-1">
        public void DelDetail(XmlElement el, Control src)
        {
            // Deletes the detail row at the grid's current position in one of four ways, chosen by
            // the 删除方式 attribute. The guards run in order: empty table, list position, current
            // row, promotion lines, confirmation, blank row. Afterwards it clears input controls,
            // runs the detail-form follow-up, flags the main form as changed and, on a list
            // window, restores the list position.
            string strValues = "";
            string strNavigationPath = "";
            string strValue = src.Text;
            ExUltraGrid selectdatagrid = null;
            Type obj = InitFormClass.MainForm.GetType();
            String strclassname = obj.Name;
            // On a list window, the list grid's inner grid becomes the data source of DGrid, so
            // the code below works on the list's data through DGrid.
            if (strclassname == "frmList")
            {
                selectdatagrid = (ExUltraGrid)((ExPageGrid)InitFormClass.ListGrid).DataGrid;
                if (selectdatagrid.DataSource != null)
                {
                    InitFormClass.DGrid.DataSource = selectdatagrid.DataSource;
                }
            }
            DataSet ds = null;
            ExUltraGrid dataGrid = InitFormClass.DGrid;
            DataSet ds1 = dataGrid.DataSource as DataSet;
            DataTable dtTemp = ds1.Tables[ApplicationConstraints.DetailTableName];
            if (dtTemp.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0039);
                return;
            }
            //按列表位置取行
            if (strclassname == "frmList")
            {
                // The list grid's CurrentRowIndex is read by reflection and comes back as an
                // object array; its first element is copied to DGrid as the position, and an empty
                // array means no row is chosen.
                Type typegrid = InitFormClass.ListGrid.GetType();
                Object[] objgrid = (Object[])typegrid.InvokeMember("CurrentRowIndex", System.Reflection.BindingFlags.GetProperty, null,
                                                InitFormClass.ListGrid, null);
                if (objgrid.Length == 0)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0042);
                    return;
                }
                int ListRowIndex = int.Parse(objgrid[0].ToString());
                dataGrid.CurrentRowIndex = ListRowIndex;
            }
            if (dataGrid.CurrentRowIndex == -1)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0040);
                return;
            }
            DataRow dr = null;
            {
                // k counts only non-deleted rows, which turns the grid position into the matching
                // DataRow; e.g. with rows [A, deleted B, C], position 1 resolves to C.
                int k = 0;
                foreach (DataRow drAll in dtTemp.Rows)
                {
                    if (drAll.RowState != DataRowState.Deleted)
                    {
                        if (k == dataGrid.CurrentRowIndex)
                        {
                            dr = drAll;
                            break;
                        }
                        k++;
                    }
                }
            }
            // Lines that carry a promotion ID are refused. A ftinPromotionType of "1" shows one
            // warning and any other value shows the other; without that column, no message
            // appears, but the line is still not deleted.
            if (dr.Table.Columns.IndexOf("fchrPromotionID") != -1
                && Tools.GetStringColumnValue(dr["fchrPromotionID"]) != string.Empty)
            {
                if (dr.Table.Columns.IndexOf("ftinPromotionType") != -1)
                {
                    if (Tools.GetStringColumnValue(dr["ftinPromotionType"]) == "1")
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0043);
                    }
                    else
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0044);
                    }
                }
                return;
            }
            // Confirmation is on unless NeedConfirm is false. The question's default button is the
            // second one, and any answer but Yes cancels.
            bool isNeedConfirm = Tools.GetBoolAttribute(el, "NeedConfirm", true);
            if (isNeedConfirm && DialogResult.Yes != RetailMessageBox.ShowQuestion(UFIDA_Retail_Components.RES_STR_INFO_0045, MessageBoxDefaultButton.Button2))
            {
                return;
            }
            //auto filter
            if (el.Attributes.GetNamedItem("PrimaryKey") == null)
            {
                if (IsEmptyRow(dataGrid, dr)) return;
            }
            else
            {
                string strFilter = Tools.GetStringAttribute(el, "PrimaryKey");
                if (IsEmptyRow(dataGrid, dr, strFilter)) { return; }
            }
            string strDelType = Tools.GetStringAttribute(el, "删除方式");
            // 直接删除 deletes the record through the data layer at once. SimpleDelete puts any error
            // text in strNavigationPath; when that text is not empty, it is shown and the row
            // stays in the table.
            if (strDelType == "直接删除")
            {
                SimpleDelete(el, dtTemp, dr, ref strValues, ref strNavigationPath);
                if (strNavigationPath != "")
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0046 + strNavigationPath);
                }
                else
                {
                    // Remove, unlike Delete, detaches the row outright, so no pending deletion for
                    // it remains in the table.
                    dtTemp.Rows.Remove(dr);
                    RetailMessageBox.ShowInformation(UFIDA_Retail_Components.RES_STR_INFO_0047);
                    // On a voucher window the record deleted is the voucher shown (its key is on every line):
                    // the window closes, as it does after the save of a saved voucher.
                    if (srcForm is frmMain)
                    {
                        QuitClick(null, null);
                        return;
                    }
                }
            }
            else if (strDelType == "从树中删除")
            {
                ds.Tables[0].TableName = "Main";
                if (strNavigationPath.ToString() != "")
                {
                    dtTemp.RejectChanges();
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0046 + strNavigationPath.ToString());
                    return;
                }
                else
                {
                    dtTemp.AcceptChanges();
                }
                XmlDocument xmldoc = new XmlDocument();
                xmldoc.LoadXml(strValues.ToString());
                string strKeyField = xmldoc.DocumentElement.GetAttribute("PrimaryKey");
                string strKeyValue = xmldoc.DocumentElement.GetAttribute("Value");
                TreeNode srcNode;
                if (InitFormClass.ExTree.SelectedNode == null)
                {
                    srcNode = InitFormClass.ExTree.Nodes[0];
                }
                else
                {
                    srcNode = InitFormClass.ExTree.SelectedNode;
                }
                // Only the direct children of the selected node (or of the first root node when
                // none is selected) are searched, and the first one whose Tag text equals the key
                // value is removed.
                foreach (TreeNode tNode in srcNode.Nodes)
                {
                    if (tNode.Tag.ToString() == strKeyValue)
                    {
                        tNode.Remove();
                        break;
                    }
                }
                srcNode.Expand();
                ClearAllValue();
            }
            else if (strDelType == "从网格中删除")
            {
                // Delete marks the row as deleted (or drops it if it was only added), so the
                // deletion stays pending in the DataSet.
                dr.Delete();
                ds.Dispose();
                if (srcForm is frmDetail)
                {
                    ClearAllValue();
                }
            }
            else
            {
                // For any other 删除方式, all selected rows, or the current row when none is selected,
                // are deleted together with their linked rows.
                RemoveSelectedRows(dataGrid, dtTemp);
            }
            // Input controls are cleared on every window except the main voucher window.
            if (!(srcForm is frmMain))
            {
                ClearControlValue();
            }
            if (srcForm is frmDetail)
            {
                DelDetailClick(
                    el,
                    src);
            }
            // The position is read before HasChanged is set, and it is restored on the list grid
            // only when it is above 0.
            int index = dataGrid.CurrentRowIndex;
            InitFormClass.MainForm.GetType().InvokeMember("HasChanged", BindingFlags.SetProperty, null, InitFormClass.MainForm, new object[] { true });
            if (strclassname == "frmList")
            {

                selectdatagrid = (ExUltraGrid)((ExPageGrid)InitFormClass.ListGrid).DataGrid;
                if (index > 0)
                {
                    selectdatagrid.CurrentRowIndex = index;
                }

            }
        }
        /// <summary>
        /// Deletes the selected rows, or the current row when nothing is selected. For each such
        /// row it also deletes the rows in the SerialNoTableName, SavingCardNOTableName and
        /// UnSerialGiftToKenNoTableName tables whose SNRECEIPTDETAILIDNAME column equals that row's
        /// key. The key column comes from the main form's DetailPrimaryKey property; without that
        /// property, no linked rows are touched.
        /// </summary>
        private void RemoveSelectedRows(ExUltraGrid grid, DataTable dtSource)
        {
            DataSet dsSource = grid.DataSource as DataSet;
            List<int> indexs = new System.Collections.Generic.List<int>();
            DataTable dt = dtSource.GetChanges(DataRowState.Unchanged | DataRowState.Added | DataRowState.Modified);
            // Indices are gathered from last to first, so deleting a higher visible row never
            // shifts a lower one still waiting; e.g. with selections 1 and 3, row 3 goes first and
            // position 1 still maps to the same row.
            for (int i = dt.Rows.Count - 1; i >= 0; i--)
            {
                DataRow drOne = dt.Rows[i];
                if (grid.IsSelected(i))
                {
                    indexs.Add(i);
                }
            }
            // The current row stands in only when no row is selected.
            if (indexs.Count == 0 && grid.CurrentRowIndex >= 0)
            {
                indexs.Add(grid.CurrentRowIndex);
            }
            string keyColumnName = string.Empty;
            if (InitFormClass.MainForm.GetType().GetProperty("DetailPrimaryKey") != null)
            {
                keyColumnName = (string)InitFormClass.MainForm.GetType().InvokeMember("DetailPrimaryKey", BindingFlags.GetProperty, null, InitFormClass.MainForm, null);
            }
            foreach (int index in indexs)
            {
                // Grid positions count only live rows, so each position is converted to the
                // matching index in dtSource.Rows before it is used.
                int sourceIndex = GetSourceRowIndex(index, dtSource);
                //同步删除串号
                if (dsSource.Tables.Contains(ApplicationConstraints.SerialNoTableName) && !string.IsNullOrEmpty(keyColumnName) && dtSource.Columns.Contains(keyColumnName))
                {
                    string keyColumnValue = Tools.GetStringColumnValue(dtSource.Rows[sourceIndex][keyColumnName]);
                    if (!string.IsNullOrEmpty(keyColumnValue))
                    {
                        // The detail ID is matched as a quoted string literal. Serial rows are
                        // only marked deleted; the two tables below are also given AcceptChanges,
                        // which removes their deleted rows for good and commits any other pending
                        // edits in those tables.
                        DataRow[] drs = dsSource.Tables[ApplicationConstraints.SerialNoTableName].Select(string.Format("{0}='{1}'", ApplicationConstraints.SNRECEIPTDETAILIDNAME, keyColumnValue));
                        foreach (DataRow dr in drs)
                        {
                            dr.Delete();
                        }
                    }
                }
                //同步删除无串号VIP卡
                if (dsSource.Tables.Contains(ApplicationConstraints.SavingCardNOTableName) && !string.IsNullOrEmpty(keyColumnName) && dtSource.Columns.Contains(keyColumnName))
                {
                    string keyColumnValue = Tools.GetStringColumnValue(dtSource.Rows[sourceIndex][keyColumnName]);
                    if (!string.IsNullOrEmpty(keyColumnValue))
                    {
                        DataRow[] drs = dsSource.Tables[ApplicationConstraints.SavingCardNOTableName].Select(string.Format("{0}='{1}'", ApplicationConstraints.SNRECEIPTDETAILIDNAME, keyColumnValue));
                        foreach (DataRow dr in drs)
                        {
                            dr.Delete();
                        }
                        dsSource.Tables[ApplicationConstraints.SavingCardNOTableName].AcceptChanges();
                    }
                }
                //移赠到券号
                if (dsSource.Tables.Contains(ApplicationConstraints.UnSerialGiftToKenNoTableName) && !string.IsNullOrEmpty(keyColumnName) && dtSource.Columns.Contains(keyColumnName))
                {
                    string keyColumnValue = Tools.GetStringColumnValue(dtSource.Rows[sourceIndex][keyColumnName]);
                    if (!string.IsNullOrEmpty(keyColumnValue))
                    {
                        DataRow[] drs = dsSource.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].Select(string.Format("{0}='{1}'", ApplicationConstraints.SNRECEIPTDETAILIDNAME, keyColumnValue));
                        foreach (DataRow dr in drs)
                        {
                            dr.Delete();
                        }
                        dsSource.Tables[ApplicationConstraints.UnSerialGiftToKenNoTableName].AcceptChanges();
                    }
                }
                // The current row and selection are reset inside the loop; since the indices were
                // collected beforehand, later iterations are unaffected.
                dtSource.Rows[sourceIndex].Delete();
                grid.CurrentRowIndex = -1;
                grid.UnSelectAll();
            }
        }

        /// <summary>
        /// Maps a grid position to a DataTable row index by counting non-deleted rows in order;
        /// e.g. with states [Unchanged, Deleted, Added], position 1 gives index 2. A position with
        /// no matching live row throws with a resource message.
        /// </summary>
        private int GetSourceRowIndex(int rowIndex, DataTable dtSource)
        {
            int dataGridIndex = 0;
            for (int i = 0; i < dtSource.Rows.Count; i++)
            {
                if (dtSource.Rows[i].RowState != DataRowState.Deleted)
                {
                    if (dataGridIndex == rowIndex)
                    {
                        return i;
                    }
                    dataGridIndex++;
                }
            }
            throw new Exception(UFIDA_Retail_Components.RES_STR_INFO_0048);
        }
        /// <summary>
        /// 根据NaviationPath删除表头
        /// </summary>
        /// <param name="srcElement">源</param>
        /// <param name="dt">当前表</param>
        /// <param name="dr">当前行</param>
        /// <param name="OutXML">如果删除的主表，那么 返回PrimaryKey 值的列表，格式如下：
        /// <Data path="Data" PrimaryKey="fchrPlanCode">
        ///  <Record Value="P00000000047" ValueID="15" />
        ///  </Data>
        /// </param>
        /// <param name="ErrDesc"></param>
        private void SimpleDelete(XmlElement srcElement, DataTable dt, DataRow dr, ref string OutXML, ref string ErrDesc)
        {
            // Puts a copy of the one row into a new DataSet, in a table named Main, and tags the
            // DataSet with the DataSourceLink attribute as its TemplateID. It then hands the
            // DataSet to Data.Delete, which reports back through OutXML and ErrDesc. Calling Copy
            // followed by Rows.Clear keeps the column schema without the other rows, and assigning
            // ItemArray carries over the row's current values.
            string strConfigFileName = Tools.GetStringAttribute(srcElement, "DataSourceLink");
            DataSet ds = new DataSet();
            ds.ExtendedProperties.Add("TemplateID", strConfigFileName);
            DataTable dtMain = dt.Copy();
            dtMain.TableName = "Main";
            dtMain.Rows.Clear();
            DataRow newdr = dtMain.NewRow();
            newdr.ItemArray = dr.ItemArray;
            dtMain.Rows.Add(newdr);
            ds.Tables.Add(dtMain);
            Data d = new Data();
            d.Delete("<Data/>", ds, ref OutXML, ref ErrDesc);
            dtMain = null;
            ds = null;
            d = null;
        }
        /// <summary>
        /// Opens the detail entry dialog in add mode.
        /// </summary>
        public void AddDetail(XmlElement el, Control src)
        {

            this.AddNewDetail(el, src, false);
        }
        /// <summary>
        /// 新增明细和编辑明细时调用，都是打开一个新的明细窗口就行输入
        /// </summary>
        /// <param name="el"></param>
        /// <param name="sourceControl"></param>
        /// <param name="IsEdit"></param>
        private void AddNewDetail(XmlElement el, Control sourceControl, bool IsEdit)
        {
            // Builds and shows the modal frmDetail that is used both to add and to edit a detail
            // line. In edit mode, it loads the current row into the dialog's controls; in add
            // mode, it makes sure a trailing empty row exists and moves the grid to it. After an
            // OK, it calls AddDetail again, so the user keeps entering new lines until the dialog
            // closes some other way.
            ExUltraGrid DG = null;
            ExUltraGrid DataGrid = null;
            DataSet ds = null;
            DataTable dtOld = null;
            DataTable Detail = null;
            string strDetailControlName = el.GetAttribute("DetailControlName");
            frmDetail frmDetailAdvance = new frmDetail();
            frmDetailAdvance.Width = 550;
            frmDetailAdvance.Height = 450;
            frmDetailAdvance.ConfigNode = el;
            frmDetailAdvance.SourceControl = sourceControl;
            frmDetailAdvance.IsEdit = IsEdit;
            frmDetailAdvance.DetailControlName = strDetailControlName;
            // InitForm is called by reflection with InitFormClass before the Initialized handlers
            // run, so those handlers receive a form that is already built.
            frmDetailAdvance.GetType().InvokeMember("InitForm", System.Reflection.BindingFlags.InvokeMethod, null,
            frmDetailAdvance, new object[] { InitFormClass});

            OnDetailFormInitialized(sourceControl.FindForm(), frmDetailAdvance, el);

            Type obj = InitFormClass.MainForm.GetType();
            String strclassname = obj.Name;
            // In edit mode, a list window does nothing; otherwise, srcForm becomes the new dialog,
            // which DelDetail later tests with "is frmDetail".
            if (IsEdit)
            {
                if (InitFormClass.Ops == "List")
                {
                    return;
                }
                srcForm = frmDetailAdvance;
            }

            if (IsEdit)
            {
                DG = InitFormClass.DGrid;
                ds = (DataSet)DG.DataSource;
                if (strclassname == "frmList")
                {
                    Type listgrid = InitFormClass.ListGrid.GetType();
                    Object[] objgrid = (Object[])listgrid.InvokeMember("CurrentRowIndex", System.Reflection.BindingFlags.GetProperty, null,
                                                    InitFormClass.ListGrid, null);
                    if (objgrid.Length == 0)
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0042);
                        return;
                    }
                    int ListRowIndex = int.Parse(objgrid[0].ToString());
                    DG.CurrentRowIndex = ListRowIndex;
                    DataGrid = ((ExPageGrid)InitFormClass.ListGrid).DBGrid;
                    if (DataGrid.DataSource != null)
                    {
                        InitFormClass.DGrid.DataSource = DataGrid.DataSource;
                    }
                }


                // In edit mode, an empty first table, no current row, or a current position past
                // the detail table's last row each stop the method before the dialog opens.
                if (ds.Tables[0].Rows.Count == 0)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0049);
                    return;
                }
                if (DG.CurrentRowIndex == -1)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0050);
                    return;
                }
                dtOld = ds.Tables[ApplicationConstraints.DetailTableName];
                if (DG.CurrentRowIndex > dtOld.Rows.Count - 1)
                {
                    return;
                }
                // The current row's values are copied into the detail controls using the grid's
                // first-band columns.
                FillDetailControl(dtOld, DG.DisplayLayout.Bands[0].Columns, DG.CurrentRowIndex);
            }
            else
            {
                DataGrid = GetDataGrid();
                ds = (DataSet)DataGrid.DataSource;
                // Falls back to DGrid's DataSet when the grid from GetDataGrid has no DataSet or
                // no detail rows.
                if (ds == null || ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count == 0)
                {
                    ds = (DataSet)(InitFormClass.DGrid.DataSource);
                }

                Detail = ds.Tables[ApplicationConstraints.DetailTableName];
                // A new row is added only when the last row isn't already blank in the grid's
                // visible columns, so repeated opens don't stack up empty rows.
                if (!HasEmptyRow(DataGrid, Detail))
                {
                    DataRow drDefault = Detail.NewRow();
                    Detail.Rows.Add(drDefault);
                }
                //将当前行定位到最后一行
                if (Detail.Rows.Count > 1 && DataGrid.CurrentRowIndex >= 0 && DataGrid.CurrentRowIndex != Detail.Rows.Count - 1)
                {
                    DataGrid.UnSelect(DataGrid.CurrentRowIndex);
                    // A copy with AcceptChanges drops deleted rows, so its count minus one is the
                    // grid position of the last live row; e.g. 5 rows with 1 deleted give position
                    // 3.
                    DataTable dt1 = Detail.Copy();
                    dt1.AcceptChanges();
                    DataGrid.CurrentRowIndex = dt1.Rows.Count - 1;
                    DataGrid.Select(DataGrid.CurrentRowIndex);
                }
            }
            // The AfterAdd rules are applied to the dialog before it is shown; when nextXmlValue
            // is set, that element then fills controls.
            ControlsState(el, frmDetailAdvance);
            //根据配置文件读取数据字典
            if (nextXmlValue != null)
            {
                FillControlBack((XmlElement)nextXmlValue, null);
            }
            Form parentForm = sourceControl.FindForm();

            frmDetailAdvance.MyParent = parentForm;
            // ShowDialog blocks until the dialog closes; its owner is the window holding the
            // clicked control.
            DialogResult dr = frmDetailAdvance.ShowDialog(parentForm);
            ExUltraGrid dgrid = InitFormClass.DGrid;
            // OK loops back through AddDetail for another new line; the final FilterEmptyRows
            // removes the placeholder row that is left when the user cancels.
            if (dr == DialogResult.OK)
            {
                frmDetailAdvance.Close();
                FilterEmptyRows(dgrid);
                AddDetail(el, sourceControl);
            }
            FilterEmptyRows(dgrid);
        }
        /// <summary>
        /// 触发明细窗体初始化事件
        /// </summary>
        /// <param name="parentForm">调用明细窗体的对象窗体,即母体窗体</param>
        /// <param name="detailForm">明细窗体实例</param>
        /// <param name="configNode">明细窗体的配置节点</param>
        private void OnDetailFormInitialized(Form parentForm, frmDetail detailForm, XmlNode configNode)
        {
            // Searches the whole configuration document, not just configNode, for EventHandler
            // elements whose eventName is Initialized. For each one, it loads the named assembly
            // and type, creates an instance with the parameterless constructor, and calls the
            // named public method with (this, DetailEventArgs). That method must take exactly
            // those two arguments. An exception in one handler is caught and ignored, so the
            // remaining handlers still run.
            XmlNodeList elList = configNode.OwnerDocument.GetElementsByTagName("EventHandler");
            foreach (XmlNode node in elList)
            {
                if (node.Attributes["eventName"] != null && node.Attributes["eventName"].Value == "Initialized")
                {
                    try
                    {
                        string strAssemblyName = node.Attributes["assemblyName"].Value;
                        string strTypeName = node.Attributes["typeName"].Value;
                        string strMethodName = node.Attributes["methodName"].Value;
                        Assembly mLoadAssembly = Assembly.Load(strAssemblyName);
                        Type mLoadType = mLoadAssembly.GetType(strTypeName);
                        MethodInfo mLoadMethod = mLoadType.GetMethod(strMethodName);
                        object objDetailUnitCls = Activator.CreateInstance(mLoadType);
                        DetailEventArgs args = new DetailEventArgs();
                        args.ParentForm = parentForm;
                        args.DetailForm = detailForm;
                        args.ConfigNode = configNode;
                        args.HandleEvent = this;
                        mLoadMethod.Invoke(objDetailUnitCls, new object[] { this, args });
                    }
                    catch (Exception)
                    {
                    }
                }
            }
        }
        /// <summary>
        /// Applies the AfterAdd rules under the config element to the given form. A child that has
        /// children of its own is a condition: CheckControlValue tests it and, if it holds, only
        /// its first child is assigned. A child without children is assigned unconditionally, and
        /// without an AfterAdd node nothing happens.
        /// </summary>
        private void ControlsState(XmlElement el, Form srcForm)
        {
            XmlNode AfterAddNode = el.SelectSingleNode("AfterAdd");
            if (AfterAddNode == null)
            {
                return;
            }
            foreach (XmlNode nodeConditions in AfterAddNode.ChildNodes)
            {
                if (nodeConditions.ChildNodes.Count > 0)
                {
                    bool bl;
                    bl = CheckControlValue(nodeConditions, srcForm);
                    if (bl)
                    {
                        AssignValue(nodeConditions.ChildNodes[0], srcForm);
                    }
                }
                else
                {
                    AssignValue(nodeConditions, srcForm);
                }
            }
        }
        /// <summary>
        /// 删除空白行
        /// </summary>
        /// <param name="grid"></param>
        /// <param name="boolAddEmptyRows"></param>
        private void DeleteEmptyRows(ExUltraGrid grid, bool boolAddEmptyRows)
        {
            // Removes at most one empty row, the first live row whose values all equal their
            // column defaults, and appends a fresh row afterwards when boolAddEmptyRows is true.
            // The exact type check means that a DataSource of a DataSet subclass is ignored.
            DataRow drEmptyTemp = null;
            if (grid.DataSource == null)
            {
                return;
            }
            if (grid.DataSource.GetType().Equals(typeof(DataSet)) == false)
            {
                return;
            }
            DataSet DS = grid.DataSource as DataSet;
            if (DS == null || DS.Tables.Count <= 0 || !DS.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                return;
            }
            DataTable Detail = DS.Tables[ApplicationConstraints.DetailTableName];
            foreach (DataRow drOne in Detail.Rows)
            {
                // RowState is compared through its string form; deleted rows are skipped because
                // reading a deleted row's values throws.
                if (Tools.GetStringColumnValue(drOne.RowState) != "Deleted")
                {
                    if (IsEmptyRow(drOne))
                    {
                        drEmptyTemp = drOne;
                        break;
                    }
                }
            }
            if (drEmptyTemp != null)
            {
                // Remove detaches the row instead of marking it deleted.
                Detail.Rows.Remove(drEmptyTemp);
            }
            if (boolAddEmptyRows)
            {
                drEmptyTemp = Detail.NewRow();
                Detail.Rows.Add(drEmptyTemp);
            }
        }
        /// <summary>
        /// 删除空白行（行中的每一列数据为1.0数据表中的初始值）
        /// </summary>
        /// <param name="grid"></param>
        public static void FilterEmptyRows(ExUltraGrid grid)
        {
            // Being static, this can be called with any grid. It returns quietly for a missing
            // grid, a source that is not exactly a DataSet, or a DataSet without the detail table.
            if (grid == null || grid.DataSource == null)
            {
                return;
            }
            if (grid.DataSource.GetType().Equals(typeof(DataSet)) == false)
            {
                return;
            }
            DataSet ds = grid.DataSource as DataSet;
            if (ds == null || ds.Tables.Count <= 0 || !ds.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                return;
            }
            DataTable detail = ds.Tables[ApplicationConstraints.DetailTableName];
            //遍历整个表，检查每行数据是否为DataTable的初始化数据,是则删除
            for (int i = detail.Rows.Count - 1; i >= 0; i--)
            {
                if (HandleEvent.IsBlankRow(detail.Rows[i]))
                {
                    detail.Rows.RemoveAt(i);
                }
            }

        }
        /// <summary>
        /// 行中的每一列数据为数据库表中的默认数据)
        /// </summary>
        /// <param name="dr">要判断的行</param>
        /// <returns></returns>
        static bool IsBlankRow(DataRow dr)
        {
            // Uses the same value test as IsEmptyRow, except that a deleted row counts as not
            // blank, so FilterEmptyRows leaves rows already marked deleted alone. Columns without
            // a default hold DBNull in a new row, and DBNull equals DBNull, so an untouched NewRow
            // is blank.
            if (dr == null)
            {
                return false;
            }
            if (dr.RowState == DataRowState.Deleted)
            {
                return false;
            }
            foreach (DataColumn dc in dr.Table.Columns)
            {
                if (!dr[dc].Equals(dc.DefaultValue))
                {
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// 判断数据表中是否有行中数据为新初始化的行数据
        /// </summary>
        /// <param name="dt"></param>
        /// <returns></returns>
        public static bool HasEmptyRow(DataTable dt)
        {
            // Relies on IsEmptyRow, which treats deleted rows as empty, so a table holding any
            // deleted row also returns true.
            foreach (DataRow dr in dt.Rows)
            {
                if (IsEmptyRow(dr))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// 获得正常行数
        /// </summary>
        /// <param name="dt"></param>
        /// <returns></returns>
        public static int GetRowCount(DataTable dt)
        {
            // Counts live rows as all rows minus the rows marked deleted; GetChanges returns null
            // when no row is deleted. E.g. 6 rows with 2 deleted give 4.
            if (dt == null)
            {
                return 0;
            }
            if (dt.Rows.Count <= 0)
            {
                return 0;
            }
            DataTable dtDelete = dt.GetChanges(DataRowState.Deleted);
            if (dtDelete != null)
            {
                return dt.Rows.Count - dtDelete.Rows.Count;
            }
            return dt.Rows.Count;
        }

        /// <summary>
        /// 判断最后一行是否为空，即最后一行中网格显示的各列均为空值
        /// </summary>
        /// <param name="grid"></param>
        /// <param name="dt"></param>
        /// <returns></returns>
        public static bool HasEmptyRow(ExUltraGrid grid, DataTable dt)
        {
            // Looks only at the table's last row. It returns true when that row isn't deleted and
            // each of its first N columns is DBNull, where N is the smaller of the grid band's and
            // the table's column counts. Columns are paired by position, not by name, so a last
            // row holding non-DBNull defaults is not empty here.
            if (dt.Rows.Count <= 0)
            {
                return false;
            }
            //如果最新的行是删除状态，直接返回false
            if (dt.Rows[dt.Rows.Count - 1].RowState == DataRowState.Deleted)
            {
                return false;
            }
            //如果所有的行都被删除了，返回false
            DataTable dtDelete = dt.GetChanges(DataRowState.Deleted);
            if (dtDelete != null && dtDelete.Rows.Count == dt.Rows.Count)
            {
                return false;
            }

            //一定要检查所有的列数据。
            for (int i = 0; i < grid.DisplayLayout.Bands[0].Columns.Count; i++)
            {
                //出现的column比dg要多，如果不break就会出现异常
                if (i >= dt.Columns.Count)
                {
                    break;
                }

                if (dt.Rows[dt.Rows.Count - 1][i] != DBNull.Value)
                {
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// 判断此行是否是一个空行，当此行没有信息时返回true，有数据时返回false（数据行和数据表中的默认值做对比，只要有一个值被修改就认为不是空行）。
        /// </summary>
        /// <param name="oRow">要判断的行</param>
        /// <returns>空行返回true否则返回false</returns>
        /// <remarks>
        /// 判断策略是采用List判断法，如果DataTable中列的内容发生了变化，那么此方法依然有效。
        /// </remarks>
        public static bool IsEmptyRow(DataRow oRow)
        {
            if (oRow == null)   //如果行是null 则认为行不是空行
            {
                return false;
            }
            if (oRow.RowState == DataRowState.Deleted)  //如果行是删除状态的就返回true
            {
                return true;
            }

            foreach (DataColumn mCol in oRow.Table.Columns)  //遍历每列
            {
                // E.g. a row whose decimal column with default 0 still holds 0, and whose other
                // columns are DBNull, is empty; typing 1 in that column makes it not empty.
                if (oRow[mCol].Equals(mCol.DefaultValue) == false) //如果行中的此列同表中的此列不同则返回false
                {
                    return false;
                }
            }
            return true;    //如果每列都同表中的相应列相同则返回true
        }

        //针对负数下限的列，无法通过属性修改的问题（UltraTextEditor的输入限制混乱），统一修改为内部代码
        public void SetNumericColumnReadonlyProperty(ExUltraGrid dg, string columnName, bool isReadonly)
        {
            // Switches editing for every first-band column whose key matches columnName (ignoring
            // case), but only when that column's data type is decimal; other types are left
            // unchanged. Read-only is expressed as Activation.Disabled, and editable as
            // Activation.AllowEdit.
            if (dg == null)
            {
                return;
            }
            if (dg.DisplayLayout.Bands[0].Columns.Count == 0)
            {
                return;
            }
            foreach (UltraGridColumn column in dg.DisplayLayout.Bands[0].Columns)
            {
                if (column.Key.ToUpper() == columnName.ToUpper())
                {
                    if (column.DataType.Equals(typeof(decimal)))
                    {
                        if (isReadonly)
                        {
                            column.CellActivation = Activation.Disabled;
                        }
                        else
                        {
                            column.CellActivation = Activation.AllowEdit;
                        }
                    }
                }
            }
        }
    }
}
