/*
 * Handlers that the receipt input forms call through their event configuration. Each takes the
 * sending control and an ExternalMethodCallArgs whose ConfigNode attributes name the controls,
 * columns and message keys to use. The bool handlers act as gates. They read a form control or the
 * current grid row, sometimes query InOutVouch or InOutVouchDetail through SqlAccess with quotes
 * doubled, and return false to refuse, often after a message built from a configured ErrorInfo
 * resource key. The void handlers change the form instead: they set a control property, recompute
 * values on the current detail row, or wire the fchrCorVouchID reference control to the TBAR604
 * button. The saving card part prepares the card number tables of a DataSet, adds removed cards,
 * refreshes amounts from an online query and then sets each card's sale status.
 */
using System;
using System.Text;
using UFIDA.Retail.Components;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using System.Xml;
using UFIDA.Retail.Utility;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.VipDoWith;
using UFIDA.Retail.Busniness.LogicLayer;
using UFIDA.Retail.Business.Common;


namespace UFIDA.Retail.InputData
{
    public partial class ExteriorFunctionForReceipt
    {
        /// <summary>
        /// 外部方法:日期比较
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool ReferDateCompare(object sender, ExternalMethodCallArgs args)
        {            
            // Both attributes are required on the config node; a missing one throws here, before
            // any control lookup.
            string DateControlName = args.ConfigNode.Attributes["DateControlName"].Value;
            string ReferVouchControlName = args.ConfigNode.Attributes["ReferVouchControlName"].Value;

            // The sender must be a control on the form that holds both named controls, because
            // both lookups are scoped to the form found from it.
            Control dc = sender as Control;
            Form FormParent = dc.FindForm();
            IValueControl date = HandleEventHelper.FindControl(DateControlName, FormParent) as IValueControl;
            IValueControl referVouch = HandleEventHelper.FindControl(ReferVouchControlName, FormParent) as IValueControl;

            // With no referenced voucher there is nothing to compare against, so the check passes.
            if (string.IsNullOrEmpty(referVouch.ControlValue))
            {
                return true;
            }
            // Quotes in the voucher ID are doubled so the value stays inside the SQL string
            // literal.
            string strSql = " Select fdtmDate From InOutVouch Where fchrInOutVouchID = '" + referVouch.ControlValue.Replace("'", "''") + "'";
            DataTable vouch = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSql).Tables[0];
            // An ID that matches no InOutVouch row also passes; only an existing referenced
            // voucher can block the date.
            if (vouch.Rows.Count < 1)
            {
                return true;
            }
            // This point is reached only when a referenced voucher exists, so an empty date counts
            // as an error only in that case.
            if (string.IsNullOrEmpty(date.ControlValue))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0041);
                return false;
            }
            DateTime dtNow, dtRef;
            // Parsing, formatting with SysPara.FormatDate() and parsing again keeps only the parts
            // that format writes out, so the comparison ignores whatever the format drops.
            DateTime dtNewNow = Tools.GetDateTime(date.ControlValue);
            dtNow = Tools.GetDateTime(dtNewNow.ToString(SysPara.FormatDate()));
            // A null fdtmDate becomes an empty string here and is reported instead of being
            // parsed.
            if (string.IsNullOrEmpty(Tools.GetStringColumnValue(vouch.Rows[0][0].ToString())))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0042);
                return false;
            }
            dtRef = Tools.GetDateTime(Tools.GetDateTime(vouch.Rows[0][0].ToString()).ToString(SysPara.FormatDate()));
            // Equal dates pass, and only a date strictly earlier than the referenced voucher's
            // date fails; the message receives year, month and day as three separate format
            // arguments.
            if (dtNow.CompareTo(dtRef) < 0)
            {
                RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0043,dtRef.Year, dtRef.Month, dtRef.Day));              
                return false;
            }
            return true;
        }

        /// <summary>
        /// 外部方法:检查相同明细组商品的出货地点
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckSameTrunkPosition(object sender, ExternalMethodCallArgs args)
        {
            // The Select drops rows without fchrTrunkID; rows whose value is an empty string still
            // pass it and are skipped by the check below.
            DataTable dtDetail = args.HandleEvent.GetDetailTable();
            DataRow[] rows = dtDetail.Select("fchrTrunkID is not null");
            foreach (DataRow row in rows)
            {
                if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(row["fchrTrunkID"])))
                {
                    // A group is the set of detail rows that share both fchrTrunkID and ftinOrder,
                    // and every member of a group must carry the same fchrPosID.
                    string strFilter = "fchrTrunkID = '" + row["fchrTrunkID"] + "' AND ftinOrder = '" + row["ftinOrder"] + "'";
                    DataRow[] rowTs = dtDetail.Select(strFilter);
                    string strPosID = string.Empty;
                    foreach (DataRow rowT in rowTs)
                    {
                        // strPosID takes the first non-empty position in the group. Trace:
                        // positions "", "A", "A" pass, because the empty one is met while strPosID
                        // is still empty. Positions "A", "" fail on the second row, because "A"
                        // differs from "".
                        if (strPosID == string.Empty)
                            strPosID = Tools.GetStringColumnValue(rowT["fchrPosID"]);
                        if (strPosID != Tools.GetStringColumnValue(rowT["fchrPosID"]))
                        {
                            // The message names the first differing row by its item code and name,
                            // and the whole check stops there.
                            RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0044,rowT["fchritemcode"],rowT["fchritemname"]));
                            return false;
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// 外部方法:检查是否拥有权限
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckMenuAuthority(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                // The operator ID comes from the system parameters and the menu is found by its
                // title; the subquery's TOP 1 picks a single menu name even when several menus
                // share that title.
                string menuTitle = args.ConfigNode.Attributes["MenuTitle"].Value;
                string clerkCode = Tools.GetStringSysPara("操作员ID");
                string cmdText = string.Format("SELECT 1 FROM Authority WHERE fchrId='{0}' AND fchrmenuname = " +
                    "(SELECT TOP 1 fchrmenuname FROM menu WHERE fchrTitle='{1}')", clerkCode.Replace("'", "''"), menuTitle.Replace("'", "''"));
                // The query yields 1 only when an Authority row links this operator to that menu
                // name; no row gives null, which counts as a denial.
                object rowCount = SqlAccess.ExecuteScalar(SysPara.ConnectionString,CommandType.Text, cmdText);
                if (rowCount != null && rowCount.ToString() == "1")
                    return true;

                // ErrorInfo holds a resource key that is resolved against the form template and
                // the UI culture from SysPara before it is shown.
                String ErrorInfo = args.ConfigNode.Attributes["ErrorInfo"].Value;
                ErrorInfo = Tools.GetXMLEventInfoResourceByKey(args.HandleEvent.InitFormClass.TemplateID,
                            ErrorInfo, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName")));            
                RetailMessageBox.ShowExclamation(ErrorInfo);
                return false;
            }
            catch (Exception e)
            {
                // Any exception, including a missing MenuTitle or ErrorInfo attribute, is logged
                // and treated as no permission, with no message shown.
                Logger.WriteLine("[InputData.ExteriorFunctionForReceipt][CheckMenuAuthority]" + e.ToString());
                return false;
            }
        }

        /// <summary>
        /// 检查是否只能选择没有被引用过的小票
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckIsReferencedReceipt(object sender, ExternalMethodCallArgs args)
        {
            // The grid's DataSource must be a DataSet and DataMember names the bound table; an
            // empty table lets the check pass.
            ExUltraGrid grid = args.HandleEvent.GetDataGrid();
            DataTable dt = (grid.DataSource as DataSet).Tables[grid.DataMember];
            if (dt.Rows.Count < 1)
            {
                return true;
            }
            int CurrowIndex = grid.CurrentRowIndex;
            // InOutVouchID names the grid column that holds the voucher ID; if the table lacks
            // that column, the check passes at the end.
            string InOutVouchID = args.ConfigNode.Attributes["InOutVouchID"].Value;
            if (dt.Columns.Contains(InOutVouchID))
            {
                // The grid's current index is used directly as an index into the table's Rows, so
                // it must line up with the bound table's row order.
                string OutVouchID = Tools.GetStringColumnValue(dt.Rows[CurrowIndex][InOutVouchID]);
                // Only vouchers with fbitTempSave=0 whose fchrOutVouchID equals the selected ID
                // are matched.
                string strsql = " Select fchrCode From InOutVouch Where fbitTempSave=0 and fchrOutVouchID = '" + OutVouchID.Replace("'", "''") + "'";
                DataTable dtResult = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strsql).Tables[0];
                if (dtResult.Rows.Count < 1)
                {
                    return true;
                }
                // The message reports the fchrCode of the first match; any further matches are
                // ignored.
                string receiptCode = Tools.GetStringColumnValue(dtResult.Rows[0]["fchrCode"]);
                XmlElement xe = args.ConfigNode as XmlElement;
                if (xe.HasAttribute("ErrorInfo"))
                {
                    string strMsg = "";
                    string Info = xe.Attributes["ErrorInfo"].Value;
                    Info = Tools.GetXMLEventInfoResourceByKey(args.HandleEvent.InitFormClass.TemplateID,
                                    Info, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName")));                    
                    // Each '#'-separated segment becomes one line, and only segments that contain
                    // {0} are formatted with the receipt code. Trace: "Used#By {0}" with code R01
                    // gives "Used\nBy R01\n".
                    string[] strResult = Info.Split('#');
                    foreach (string v in strResult)
                    {
                        string value=v;
                        if (v.Contains("{0}"))
                        {
                           value=string.Format(v,receiptCode);
                        }
                        
                        strMsg += value + "\n";
                    }
                    RetailMessageBox.ShowWarning(strMsg);
                }
                // The selection is refused whether or not ErrorInfo is configured; without it, no
                // message is shown.
                return false;
            }
            return true;
        }

        /// <summary>
        /// 设置控件属性
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void SetControlProperty(object sender, ExternalMethodCallArgs args)
        {
            // The target name, property name and value all come from the ControlName, Property and
            // Value attributes. The lookup is scoped to the sender's form, and
            // HandleEvent.SetControlProperty applies the value.
            Control control = sender as Control;
            Form form = control.FindForm();
            string controlName = args.ConfigNode.Attributes["ControlName"].Value.ToString();
            string prorperty = args.ConfigNode.Attributes["Property"].Value.ToString();
            string value = args.ConfigNode.Attributes["Value"].Value.ToString();
            Control targetControl = HandleEvent.FindControl(controlName, form);
            args.HandleEvent.SetControlProperty(targetControl, prorperty, value);
        }

        /// <summary>
        /// 检查小票是否已作废，已作废不能选择
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckReceiptIsNotUsed(object sender, ExternalMethodCallArgs args)
        {
            // The grid and column rules are the same as in CheckIsReferencedReceipt, but here the
            // ID is matched against fchrInOutVouchID itself instead of other vouchers'
            // fchrOutVouchID.
            ExUltraGrid grid = args.HandleEvent.GetDataGrid();
            DataTable dt = (grid.DataSource as DataSet).Tables[grid.DataMember];
            if (dt.Rows.Count < 1)
            {
                return true;
            }
            int CurrowIndex = grid.CurrentRowIndex;
            string InOutVouchID = args.ConfigNode.Attributes["InOutVouchID"].Value;
            if (dt.Columns.Contains(InOutVouchID))
            {
                string OutVouchID = Tools.GetStringColumnValue(dt.Rows[CurrowIndex][InOutVouchID]);
                string strsql = " Select fbitNotUsed From InOutVouch Where fchrInOutVouchID = '" + OutVouchID.Replace("'", "''") + "'";
                DataTable dtResult = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strsql).Tables[0];
                // An ID with no InOutVouch row passes; only a row whose fbitNotUsed reads true
                // blocks the selection.
                if (dtResult.Rows.Count < 1)
                {
                    return true;
                }
                bool bNotUsed = Tools.GetBoolColumnValue(dtResult.Rows[0]["fbitNotUsed"]);
                if (bNotUsed)
                {
                    XmlElement xe = args.ConfigNode as XmlElement;
                    if (xe.HasAttribute("ErrorInfo"))
                    {
                        string strMsg = "";
                        string Info = xe.Attributes["ErrorInfo"].Value;
                        Info = Tools.GetXMLEventInfoResourceByKey(args.HandleEvent.InitFormClass.TemplateID,
                                        Info, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName")));

                        // Segments are joined with line breaks and, unlike
                        // CheckIsReferencedReceipt, no {0} substitution takes place.
                        string[] strResult = Info.Split('#');

                        foreach (string v in strResult)
                        {
                            strMsg += v + "\n";
                        }
                        RetailMessageBox.ShowWarning(strMsg);
                    }
                    // The selection is blocked even without an ErrorInfo attribute, in which case
                    // the refusal is silent.
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// 检查日结、利润日结日期
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckVerifyDate(object sender, ExternalMethodCallArgs args)
        {
            // The date checked is the LoginDate system parameter unless the branch below replaces
            // it.
            string LoginDate = Tools.GetStringSysPara("LoginDate");
            int Date = Tools.GetIntSysPara("ProfitAndLossDate");
            // When ProfitAndLossDate equals 1, the date comes from fdtmDate of the list grid's
            // current detail row; any other value keeps the login date.
            if (Date == 1)
            {
                HandleEvent evt = args.HandleEvent;
                int curRow = 0;
                DataRow row = null;
                // ListGrid is cast through object to ExPageGrid to reach its inner DBGrid, whose
                // DataSource must be a DataSet holding a DTDetail table.
                ExUltraGrid listGrid = ((ExPageGrid)(object)evt.InitFormClass.ListGrid).DBGrid;
                DataSet ds = listGrid.DataSource as DataSet;
                // A missing DataSet, an empty DTDetail or an empty current row all fail the check,
                // and only the empty table shows a message.
                if (ds == null)
                {
                    return false;
                }
                DataTable dtDetail = ds.Tables["DTDetail"];
                if (dtDetail.Rows.Count == 0)
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0045); 
                    return false;
                }
                curRow = listGrid.CurrentRowIndex;
                // DetailRowsindex maps the grid's current index to a row of dtDetail.
                row = evt.DetailRowsindex(dtDetail, curRow);
                if (HandleEvent.IsEmptyRow(row))
                {
                    return false;
                }
                LoginDate = Tools.GetStringColumnValue(row["fdtmDate"]);
            }
            bool result;
            DateTime _old = Tools.GetDateTime(LoginDate);
            // Year, month and day are kept from the chosen date, the time of day is replaced with
            // the current clock time, and the result is formatted with SysPara.FormatDateTime().
            // Trace: a stored value of the 5th at 00:00:00 checked at 14:30:10 becomes the 5th at
            // 14:30:10.
            LoginDate = new DateTime(_old.Year, Tools.GetDateTime(LoginDate).Month, Tools.GetDateTime(LoginDate).Day, DateTime.Now.Hour, DateTime.Now.Minute, DateTime.Now.Second).ToString(SysPara.FormatDateTime());
            // UtilityOperate.BillDateOrCloseOffDateCompare alone decides whether that date is
            // allowed.
            result = UtilityOperate.BillDateOrCloseOffDateCompare(LoginDate);
            return result;
        }

        /// <summary>
        /// 检查被参照的小票是否已保存
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckReferencedReceiptIsSaved(object sender, ExternalMethodCallArgs args)
        {
            
            try
            {
                // The Control attribute names the value control on the sender's form that holds
                // the referenced voucher ID.
                Control control = sender as Control;
                Form formParent = control.FindForm();
                string prorperty = args.ConfigNode.Attributes["Control"].Value.ToString();
                Control pControl = HandleEventHelper.FindControl(prorperty, formParent);
                IValueControl pValueControl = null;
                pValueControl = pControl as IValueControl;
                string fchrInOutvouchID = pValueControl.ControlValue;
                // An empty ID passes without any query.
                if (!string.IsNullOrEmpty(fchrInOutvouchID))
                {
                    // Any InOutVouch with fbitTempSave=0 whose fchrOutVouchID equals this ID makes
                    // the check fail.
                    string strSql = string.Format("select fchrCode from dbo.InOutVouch where fbitTempSave=0 and fchrOutVouchID='{0}'",fchrInOutvouchID.Replace("'", "''") );

                    DataTable dtTEmp = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                    if (dtTEmp.Rows.Count > 0)
                    {
                        XmlElement xe = args.ConfigNode as XmlElement;
                        if (xe.HasAttribute("ErrorInfo"))
                        {
                            string strMsg = "";
                            string Info = xe.Attributes["ErrorInfo"].Value;
                            Info = Tools.GetXMLEventInfoResourceByKey(args.HandleEvent.InitFormClass.TemplateID,
                                            Info, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName")));

                            string[] strResult = Info.Split('#');

                            foreach (string v in strResult)
                            {
                                strMsg += v + "\n";
                            }
                            RetailMessageBox.ShowWarning(strMsg);
                        }
                        return false;
                    }
                    
                }

            }
            catch (Exception e)
            {
                // Any exception, such as a missing attribute or a control that is not an
                // IValueControl, is logged under the name CheckReceiptIsSaved. The method still
                // returns true, so a failure here lets the action go on.
                Logger.WriteLine("[InputData.ExteriorFunctionForReceipt][CheckReceiptIsSaved]" + e.ToString());
            }
            return true;
        }

        /// <summary>
        /// 外部方法:检查相同明细组商品不能选择同一条订单
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckSameOrderItem(object sender, ExternalMethodCallArgs args)
        {

            try
            {
                // The sender's form supplies the fchrOutVouchID control, while the current row
                // comes from the form class's DGrid and the detail table.
                Control control = sender as Control;
                Form formParent = control.FindForm();

                ExUltraGrid grid = args.HandleEvent.InitFormClass.DGrid;
                DataTable mainTable = args.HandleEvent.GetDetailTable();
                int currentRow = grid.CurrentRowIndex;
                DataRow dr = args.HandleEvent.GetCurrentRow(currentRow, mainTable);
                // Only the current detail row's ftinOrder is used to filter the referenced
                // voucher's detail lines.
                string strFilter = "ftinOrder = '" + dr["ftinOrder"] + "'";

                
                string prorperty = "fchrOutVouchID";
                Control pControl = HandleEvent.FindControl(prorperty, formParent);
                IValueControl pValueControl = null;
                pValueControl = pControl as IValueControl;
                // The control name is fixed as fchrOutVouchID instead of being read from the
                // config node.
                string fchrInOutvouchID = pValueControl.ControlValue;

                if (!string.IsNullOrEmpty(fchrInOutvouchID))
                {
                    // All detail lines of the referenced voucher are loaded and then filtered in
                    // memory by ftinOrder.
                    string strSql = string.Format("select * from dbo.InOutVouchDetail where fchrInOutVouchID='{0}'",fchrInOutvouchID.Replace("'", "''"));

                    DataTable dtTEmp = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                    DataRow[] rows = dtTEmp.Select(strFilter);
                    // One matching line is allowed, but two or more lines with the same ftinOrder
                    // fail the check. Trace: lines with ftinOrder 1, 2, 2 and a current row of 2
                    // give two matches and block; a current row of 1 gives one match and passes.
                    if (rows.Length > 1)
                    {
                        XmlElement xe = args.ConfigNode as XmlElement;
                        if (xe.HasAttribute("ErrorInfo"))
                        {
                            string strMsg = "";
                            string Info = xe.Attributes["ErrorInfo"].Value;
                            Info = Tools.GetXMLEventInfoResourceByKey(args.HandleEvent.InitFormClass.TemplateID,
                                            Info, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName")));

                            string[] strResult = Info.Split('#');

                            foreach (string v in strResult)
                            {
                                strMsg += v + "\n";
                            }
                            RetailMessageBox.ShowWarning(strMsg);
                        }
                        return false;
                    }

                }

            }
            catch (Exception e)
            {
                // Exceptions are logged and the check then passes.
                Logger.WriteLine("[InputData.ExteriorFunctionForReceipt][CheckSameOrderItem]" + e.ToString());
            }
            return true;
        }

        /// <summary>
        /// 检查是否选择了组合商品
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckDataIsNotTrunk(object sender, ExternalMethodCallArgs args)
        {
            // The grid's DataSource must be a DataSet with a DTDetail table; an empty table
            // passes.
            ExUltraGrid grid = args.HandleEvent.GetDataGrid();
            DataSet ds = grid.DataSource as DataSet;
            DataTable dtDetail = ds.Tables["DTDetail"];
            int curRowIndex = grid.CurrentRowIndex;
            DataRow thisRow = null;
            string strGroupID = "";
            if (dtDetail.Rows.Count > 0)
            {
                try
                {
                    thisRow = args.HandleEvent.GetCurrentRow(curRowIndex, dtDetail);
                    // A deleted current row is skipped; otherwise any non-empty fchrTrunkID
                    // refuses the selection.
                    if (thisRow.RowState != DataRowState.Deleted)
                    {
                        strGroupID = Tools.GetStringColumnValue(thisRow["fchrTrunkID"]);
                        if (strGroupID != "")
                        {
                            XmlElement xe = args.ConfigNode as XmlElement;
                            if (xe.HasAttribute("ErrorInfo"))
                            {
                                string strMsg = "";
                                string Info = xe.Attributes["ErrorInfo"].Value;
                                Info = Tools.GetXMLEventInfoResourceByKey(args.HandleEvent.InitFormClass.TemplateID,
                                                Info, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName")));

                                string[] strResult = Info.Split('#');

                                foreach (string v in strResult)
                                {
                                    strMsg += v + "\n";
                                }
                                RetailMessageBox.ShowWarning(strMsg);
                            }
                            return false;
                        }
                    }
                }
                catch (System.Data.SqlClient.SqlException e)
                {
                    // Only SqlException is caught and logged, after which the check passes; other
                    // exceptions propagate to the caller.
                    Logger.WriteLine("[InputData.ExteriorFunctionForReceipt][CheckDataIsNotTrunk]" + e.ToString());
                }
            }
            return true;
        }

        /// <summary>
        /// 单独计算本币数量
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void SingleModifyLunarQuantity(object sender, ExternalMethodCallArgs args)
        {
            // The detail grid is found by the fixed name NAME382 on the main form, and its
            // DataSource must be a DataSet with a DTDetail table.
            frmMain frmMain = args.HandleEvent.InitFormClass.MainForm as frmMain;
            ExUltraGrid grid = HandleEventHelper.FindControl("NAME382", frmMain) as ExUltraGrid;
            DataSet ds = grid.DataSource as DataSet;
            DataTable dtDetail = ds.Tables["DTDetail"];
            // Rows is indexed with the grid's current index, and if that row has no fchrItemID the
            // row above it is used instead. Trace: index 3 on a row without an item uses row 2; at
            // index 0, nothing is processed.
            DataRow dr = dtDetail.Rows[grid.CurrentRowIndex];
            if (dr == null || dr["fchrItemID"] == DBNull.Value || dr["fchrItemID"].ToString().Length == 0)
            {
                if (grid.CurrentRowIndex >= 1)
                {
                    dr = dtDetail.Rows[grid.CurrentRowIndex - 1];
                }
                else
                {
                    dr = null;
                }
            }
            if (dr != null)
            {
                // Only the chosen row is handed to ModifyLunarQuantity.
                ModifyLunarQuantity(dr);
            }
        }

        /// <summary>
        /// 单独计算可用库存数量
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void SingleModifyStockQuantity(object sender, ExternalMethodCallArgs args)
        {
            frmMain frmMain = args.HandleEvent.InitFormClass.MainForm as frmMain;
            ExUltraGrid grid = HandleEventHelper.FindControl("NAME382", frmMain) as ExUltraGrid;
            DataSet ds = grid.DataSource as DataSet;
            DataTable dtDetail = ds.Tables["DTDetail"];
            // The row is chosen the same way as in SingleModifyLunarQuantity, including the
            // fallback to the row above.
            DataRow dr = dtDetail.Rows[grid.CurrentRowIndex];
            if (dr == null || dr["fchrItemID"] == DBNull.Value || dr["fchrItemID"].ToString().Length == 0)
            {
                if (grid.CurrentRowIndex >= 1)
                {
                    dr = dtDetail.Rows[grid.CurrentRowIndex - 1];
                }
                else
                {
                    dr = null;
                }
            }
            if (dr != null)
            {
                // The value RowsStocks returns for this row is stored in its flotStockQuantity
                // column.
                dr["flotStockQuantity"] = RowsStocks(dr);
            }
        }

        /// <summary>
        /// 用于控制控件设置的外部方法
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckControlEnable(object sender, ExternalMethodCallArgs args)
        {
            // Only an ExButton sender is handled; any other sender returns false.
            ExButton button = sender as ExButton;
            if (button == null)
            {
                return false;
            }
            Form frmParent = button.FindForm();
            // The check applies only on forms whose caption contains the resource text
            // RES_STR_INFO_0155. On any other form, or when no fchrCorVouchID RefControl is found,
            // the method returns false.
            if (frmParent.Text.IndexOf(UFIDA_Retail_InputData.RES_STR_INFO_0155) != -1)
            {
                RefControl refControl = HandleEventHelper.FindControl("fchrCorVouchID", frmParent) as RefControl;
                if (refControl != null)
                {
                    // The result is true exactly when the reference control holds a value.
                    if (String.IsNullOrEmpty(refControl.ControlValue))
                    {
                        return false;
                    }
                    else
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// 用于控制控件的设置的外部方法
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void SetControlEnable(object sender, ExternalMethodCallArgs args)
        {
            // The sender must be the form itself, and the handler is attached only on forms that
            // match the same caption test as CheckControlEnable.
            Form frmParent = sender as Form;
            if (frmParent.Text.IndexOf(UFIDA_Retail_InputData.RES_STR_INFO_0155) != -1)
            {
                RefControl refControl = HandleEventHelper.FindControl("fchrCorVouchID", frmParent) as RefControl;
                if (refControl != null)
                {
                    // Each call adds another subscription, so the handler runs once for every call
                    // made for that control.
                    refControl.ControlValueChanged += new CustomEventHandler(rControl_ControlValueChanged);
                }
            }
        }

        /// <summary>
        /// Keeps the TBAR604 button in step with the reference control: EnableControl is set to the
        /// string "true" while the control holds a value and to "false" once it is cleared.
        /// </summary>
        private void rControl_ControlValueChanged(object sender, gerenalEventAgrs e)
        {
            RefControl rControl = sender as RefControl;
            if (rControl == null)
            {
                return;
            }
            Form frmParent = rControl.FindForm();
            // When the form has no TBAR604 ExButton, the handler does nothing.
            ExButton btnOK = HandleEventHelper.FindControl("TBAR604", frmParent) as ExButton;
            if (btnOK == null)
            {
                return;
            }

            if (rControl != null && !string.IsNullOrEmpty(rControl.ControlValue))
            {
                btnOK.EnableControl = "true";
            }
            else
            {
                btnOK.EnableControl = "false";
            }
        }

        /// <summary>
        /// 检查审核日期
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckAuditedDate(object sender, ExternalMethodCallArgs args)
        {
            // Unlike CheckVerifyDate, the date here always comes from the list grid's current
            // detail row, read from the column named in the code.
            HandleEvent evt = args.HandleEvent;
            int curRow = 0;
            DataRow row = null;
            ExUltraGrid listGrid = ((ExPageGrid)(object)evt.InitFormClass.ListGrid).DBGrid;
            DataSet ds = listGrid.DataSource as DataSet;
            if (ds == null)
            {
                return false;
            }
            DataTable dtDetail = ds.Tables["DTDetail"];
            // An empty DTDetail shows a fixed message and fails, while a missing DataSet or an
            // empty current row fails silently.
            if (dtDetail.Rows.Count == 0)
            {
                RetailMessageBox.ShowExclamation("没有明细数据记录！");
                return false;
            }
            curRow = listGrid.CurrentRowIndex;
            row = evt.DetailRowsindex(dtDetail, curRow);
            if (HandleEvent.IsEmptyRow(row))
            {
                return false;
            }
            string getStringBillDate = Tools.GetStringColumnValue(row["日期"]);
            // The stored text is passed on unchanged, with whatever time it holds, to
            // BillDateOrCloseOffDateCompare.
            bool result = UtilityOperate.BillDateOrCloseOffDateCompare(getStringBillDate);
            return result;
        }

        /// <summary>
        /// 同一单据只能添加一张卡
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckBeforeSave(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                bool isSuccess = false;
                bool isSaveCard = false;
                string error = "";
                HandleEvent evt = args.HandleEvent;
                // The detail grid is found by the fixed name NAME382 on the event's SourceForm,
                // and its DataSource is cast straight to DataSet.
                ExUltraGrid grid = HandleEventHelper.FindControl("NAME382", evt.SourceForm) as ExUltraGrid;
                DataSet ds = (DataSet)(object)grid.DataSource;

                DataTable dtDetail = ds.Tables["DTDetail"];
                // Without a DTDetail table, the save is refused with a fixed warning.
                if (dtDetail == null)
                {
                    RetailMessageBox.ShowWarning("不能执行保存操作！");
                    return false;
                }
                bool bNeedCancelCard = false;
                // CheckAndSaveSavingCardInfo is called with isSaveCard false; a false result shows
                // the error text it filled in and stops the save.
                isSuccess = CheckAndSaveSavingCardInfo(ds, isSaveCard, ref bNeedCancelCard, ref error);
                if (!isSuccess)
                {
                    RetailMessageBox.ShowWarning(error);
                    return false;
                }
            }
            catch (Exception ex)
            {
                // Any exception shows its full text in an error box and refuses the save.
                RetailMessageBox.ShowError(ex.ToString());
                return false;
            }
            return true;
        }

        /// <summary>
        /// Works only when the DataSet holds both DelReceiptSavingCardNO and the table named by
        /// ApplicationConstraints.SavingCardNOTableName; otherwise it returns true with an empty
        /// error. Current card rows get fbitSaled "1" and removed ones "0", and both start with
        /// zero amounts. The two sets are then combined, refreshed online and passed to
        /// CardOnLineHelper.SetCardSaleStatus, whose result is returned.
        /// </summary>
        public bool EditSavingCardInfo(DataSet ds, bool bSave, ref bool bNeedCancelSCNO, ref string errorString)
        {
            errorString = "";
            bool result = true;
            DataTable dtCommon = new DataTable();
            if (ds.Tables.Contains("DelReceiptSavingCardNO")
              && ds.Tables.Contains(ApplicationConstraints.SavingCardNOTableName))
            {
                DataTable dt = ds.Tables[ApplicationConstraints.SavingCardNOTableName];
                if (dt != null && dt.Rows.Count > 0)
                {
                    // Missing columns are added before the loop writes to them, so a table that
                    // arrives with only card numbers can still be filled.
                    if (!dt.Columns.Contains("fbitSaled"))
                    {
                        dt.Columns.Add("fbitSaled", typeof(string));
                    }
                    if (!dt.Columns.Contains("fbitIsGift"))
                    {
                        dt.Columns.Add("fbitIsGift", typeof(string));
                    }
                    if (!dt.Columns.Contains("flotAmount"))
                    {
                        dt.Columns.Add("flotAmount", typeof(double));
                    }
                    if (!dt.Columns.Contains("flotDisAmount"))
                    {
                        dt.Columns.Add("flotDisAmount", typeof(double));
                    }
                    if (!dt.Columns.Contains("fchrItemID"))
                    {
                        dt.Columns.Add("fchrItemID", typeof(Guid));
                    }
                    if (!dt.Columns.Contains("flotRealAmount"))
                    {
                        dt.Columns.Add("flotRealAmount", typeof(double));
                    }
                    foreach (DataRow row in dt.Rows)
                    {
                        row["fbitSaled"] = "1";
                        row["fbitIsGift"] = "0";
                        // All three amounts start at zero; OnLineUpdateCardAmount later refills
                        // flotAmount and flotDisAmount, while flotRealAmount stays zero.
                        row["flotAmount"] = Convert.ToString(0);
                        row["flotRealAmount"] = Convert.ToString(0);
                        row["flotDisAmount"] = Convert.ToString(0);
                    }
                }
                DataTable dt1 = ds.Tables["DelReceiptSavingCardNO"];
                if (dt1 != null && dt1.Rows.Count > 0)
                {
                    if (!dt1.Columns.Contains("fbitSaled"))
                    {
                        dt1.Columns.Add("fbitSaled", typeof(string));
                    }
                    if (!dt1.Columns.Contains("fbitIsGift"))
                    {
                        dt1.Columns.Add("fbitIsGift", typeof(string));
                    }
                    if (!dt1.Columns.Contains("flotAmount"))
                    {
                        dt1.Columns.Add("flotAmount", typeof(double));
                    }
                    if (!dt1.Columns.Contains("flotDisAmount"))
                    {
                        dt1.Columns.Add("flotDisAmount", typeof(double));
                    }
                    if (!dt1.Columns.Contains("fchrItemID"))
                    {
                        dt1.Columns.Add("fchrItemID", typeof(Guid));
                    }
                    if (!dt1.Columns.Contains("flotRealAmount"))
                    {
                        dt1.Columns.Add("flotRealAmount", typeof(double));
                    }
                    foreach (DataRow row in dt1.Rows)
                    {
                        // Removed cards get fbitSaled "0", the opposite flag from the cards still
                        // on the receipt.
                        row["fbitSaled"] = "0";
                        row["fbitIsGift"] = "0";
                        row["flotAmount"] = Convert.ToString(0);
                        row["flotRealAmount"] = Convert.ToString(0);
                        row["flotDisAmount"] = Convert.ToString(0);
                    }
                    // MergeDataTable receives fchrReceiptDetailID and fchrSCNO as the key columns
                    // for combining current and removed card rows.
                    dtCommon = MergeDataTable(ds.Tables[ApplicationConstraints.SavingCardNOTableName],
                        ds.Tables["DelReceiptSavingCardNO"], "fchrReceiptDetailID", "fchrSCNO");
                }
                else
                {
                    // With no removed cards, a copy of the current card table is used, so the
                    // amount updates below change the copy and not the table in ds.
                    dtCommon = ds.Tables[ApplicationConstraints.SavingCardNOTableName].Copy();
                }

                if (dtCommon != null && dtCommon.Rows.Count > 0)
                {
                    bool bRet = true;
                    bRet = OnLineUpdateCardAmount(ref dtCommon, ref errorString);
                    // A false result or any error text shows a warning and returns false before
                    // the sale status is set.
                    if (!bRet || errorString != "")
                    {
                        RetailMessageBox.ShowWarning(errorString);
                        return false;
                    }
                    // The sale status update runs only when the combined table has rows; an empty
                    // table leaves result true.
                    result = CardOnLineHelper.SetCardSaleStatus(dtCommon, ref errorString);
                }
            }
            return result;
        }

        /// <summary>
        /// 在线更新卡金额
        /// </summary>
        /// <param name="dtSavingCard"></param>
        /// <returns></returns>
        private bool OnLineUpdateCardAmount(ref DataTable dtSavingCard, ref string errorString)
        {
            // All card numbers in the fchrSCNO column are queried in one call, and any error text
            // from the query fails the method.
            DataTable dtCard = null;
            errorString = "";
            if (dtSavingCard != null && dtSavingCard.Rows.Count > 0)
            {
                dtCard = CardOnLineHelper.MulCardQuery(dtSavingCard, "fchrSCNO", ref errorString);
                if (errorString != "")
                {
                    return false;
                }
                // A null or empty answer for a non-empty input is treated as an error with a fixed
                // message.
                if (dtCard != null && dtCard.Rows.Count > 0)
                {
                    DataRow[] savingCardNORows;
                    foreach (DataRow rowCard in dtCard.Rows)
                    {
                        // Each returned card is matched back to input rows by its
                        // fchrStoredCardCode; rows whose numbers the query did not return keep
                        // their zero amounts.
                        savingCardNORows = dtSavingCard.Select("fchrSCNO='" + rowCard["fchrStoredCardCode"] + "'");
                        foreach (DataRow rowSC in savingCardNORows)
                        {
                            rowSC["flotAmount"] = Tools.GetStringColumnValue(rowCard["flotAmount"]);
                            rowSC["flotDisAmount"] = Tools.GetStringColumnValue(rowCard["flotAmount"]);
                        }
                    }
                    // AcceptChanges marks the edited rows as Unchanged in the table that was
                    // passed in.
                    dtSavingCard.AcceptChanges();
                }
                else
                {
                    errorString = "在线取卡信息出错！";
                    return false;
                }
            }
            // A null or empty input table passes without any query.
            return true;
        }
    }
}
