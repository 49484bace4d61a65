/*
 * Event handlers for document-processing controls. CancelExceptionSerialNO and
 * CancelExceptionChangeNO both start from the primary key of the current row of an InoutVouch
 * document. The first releases the serial numbers of gift-token items through SNOnlineOperator
 * when online, and only resets the voucher's ftinOffLine flag when offline. The second deletes
 * change numbers through ChangeNoOnlineOperator and refuses to run offline. The focus helpers give
 * focus to the first usable control in the "maincontrolcontainer" panel. InputSerialNo validates
 * the grid before opening frmSerialNo, and the two Check methods look up RMUserDefBase for each
 * column and stop at the first required field left empty.
 */
namespace UFIDA.Retail.Components
{
    #region 引用的名字空间
    using System;
    using System.Xml;
    using System.Data;
    using System.Reflection;
    using System.Windows.Forms;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.DataAccess;
    using UFIDA.Retail.Utility;
    using UFIDA.Retail.Business.Common;

    #endregion

    /// <summary>
    /// 事件处理类。该类由XMLHelper动态调用。普通按钮的onclick函数，可以配置调用本处理类的相应函数。
    /// </summary>
    public partial class HandleEvent
    {
        #region 处理异常换提货券
        /// <summary>
        /// 工作单据处理方面的控件事件。
        /// 处理异常提货券——卡销、赠销方式
        /// </summary>
        public void CancelExceptionSerialNO(DataSet ds, int currenRow, string primaryKey)
        {
            // A null DataSet, a set with no tables or an empty first table ends the method
            // silently, with no message and no database call.
            if (ds == null)
            {
                return;
            }
            if (ds.Tables.Count <= 0)
            {
                return;
            }
            DataTable mainTable = ds.Tables[0];
            if (mainTable.Rows.Count <= 0)
            {
                return;
            }

            // The value in column primaryKey of row currenRow in the first table must be Guid
            // text, because the Guid constructor throws otherwise and nothing here catches it.
            Guid guid = new Guid(mainTable.Rows[currenRow][primaryKey].ToString());
            string error = string.Empty;
            // dt.Rows[0] is read without a count check, so this relies on the voucher row already
            // existing in InoutVouch.
            string strSql = string.Format("select fchrRSTypeID from InoutVouch where fchrInoutVouchID='{0}'", guid);
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
            Guid fchrRSTypeID = new Guid(Tools.GetStringColumnValue(dt.Rows[0]["fchrRSTypeID"]));
            // The fbitGiftTokenAsSale flag of the voucher's fchrRSTypeID gates all further work. A
            // missing type row or a false flag leaves the method with nothing changed.
            strSql = string.Format("select fbitGiftTokenAsSale from ReceiveSendType where fchrRSTypeID='{0}'", fchrRSTypeID);
            DataTable tabFchrSN = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
            if (tabFchrSN != null && tabFchrSN.Rows.Count > 0)
            {
                bool fbitGiftTokenAsSale = Tools.GetBoolColumnValue(tabFchrSN.Rows[0]["fbitGiftTokenAsSale"]);
                if (fbitGiftTokenAsSale)
                {
                    // Joins the detail lines to InOutSerialNO through fchrReceiptDetailID and to
                    // Item. Only items with both fbitSerialNo and fbitIsGiftToken set are kept, so
                    // each result row is one serial number of a gift-token item.
                    strSql = string.Format("select fchrSN,Item.fchrItemID,Item.flotQuotePrice from InoutVouchDetail inner join InOutSerialNO on InoutVouchDetail.fchrInoutVouchDetailID=InOutSerialNO.fchrReceiptDetailID inner join Item  on InoutVouchDetail.fchrItemID=Item.fchrItemID where fbitSerialNo = 1 AND fbitIsGiftToken = 1 and fchrInoutVouchID='{0}'", guid);
                    DataTable dtFchrSN = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                    // tabSN declares every column as string, so the numbers written below (100, 0,
                    // the quote price) are stored as their text forms.
                    DataTable tabSN = new DataTable();
                    tabSN.Columns.Add("fchrItemID", typeof(string));
                    tabSN.Columns.Add("fchrSN", typeof(string));
                    tabSN.Columns.Add("flotRate", typeof(string));
                    tabSN.Columns.Add("flotDiscount", typeof(string));
                    tabSN.Columns.Add("flotRealAmount", typeof(string));
                    tabSN.Columns.Add("fbitSN", typeof(string));
                    if (dtFchrSN != null)
                    {
                        // Each serial number becomes one row with rate 100, discount equal to the
                        // item's flotQuotePrice, real amount 0 and fbitSN "True". For example, two
                        // serials of an item quoted at 50 give two rows, each with discount 50 and
                        // real amount 0.
                        for (int i = 0; i < dtFchrSN.Rows.Count; i++)
                        {
                            DataRow row = tabSN.NewRow();
                            row["fchrSN"] = dtFchrSN.Rows[i]["fchrSN"];
                            row["fchrItemID"] = dtFchrSN.Rows[i]["fchrItemID"];
                            row["flotRate"] = 100;
                            row["flotDiscount"] = dtFchrSN.Rows[i]["flotQuotePrice"];
                            row["flotRealAmount"] = 0;
                            row["fbitSN"] = "True";
                            tabSN.Rows.Add(row);
                            // AcceptChanges runs after every added row, so all rows in tabSN are
                            // in the Unchanged state when it is passed on.
                            tabSN.AcceptChanges();
                        }
                    }

                    // Online, the whole table goes to SNOnlineOperator with the delete operation,
                    // the AccountId and StoreId system parameters and the current time. The error
                    // text it returns by ref is not checked afterwards.
                    if (BusinessHelper.IsConnecttion())
                    {
                        SNOnlineOperator.SetSNStatus(SNOperationType.delete,
                            Tools.GetStringSysPara("AccountId"), Tools.GetStringSysPara("StoreId"),
                            DateTime.Now, tabSN, ref error, null);
                    }
                    else
                    {
                        //部分重销后取消操作，最后账页中存储的为本地数据，为了账页与销售单据状态一致，改变账页中本地数据的产生地点
                        string updateSql = string.Format("update InoutVouch set ftinOffLine=0  where fchrInOutVouchID='{0}' ", guid);
                        // The offline branch touches only the voucher header and sends no serial
                        // numbers anywhere.
                        SqlAccess.ExecuteCommands(SysPara.ConnectionString, new string[] { updateSql });
                    }
                }
            }
        }
        #endregion

        #region 处理异常换调价单单号
        /// <summary>
        /// 工作单据处理方面的控件事件。
        /// 处理异常调价单单号——卡销、赠销方式
        /// </summary>
        public bool CancelExceptionChangeNO(DataSet ds, int currenRow, string primaryKey)
        {
            // Returns a bool, unlike CancelExceptionSerialNO. Missing data counts as success
            // (true), so a caller that tests the result carries on.
            if (ds == null)
            {
                return true;
            }
            if (ds.Tables.Count <= 0)
            {
                return true;
            }
            DataTable mainTable = ds.Tables[0];
            if (mainTable.Rows.Count <= 0)
            {
                return true;
            }

            // As in CancelExceptionSerialNO, the key value must parse as a Guid or the constructor
            // throws.
            Guid guid = new Guid(mainTable.Rows[currenRow][primaryKey].ToString());
            string error = string.Empty;

            // Reads the voucher's id, date and code. fdtmDate passes through a string before
            // Convert.ToDateTime, and the voucher row must exist because Rows[0] is read directly.
            string strSql = string.Format("select fchrInoutVouchID,fchrRSTypeID,fdtmDate,fchrCode from InoutVouch where fchrInoutVouchID='{0}'", guid);
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
            DateTime fIndate = Convert.ToDateTime(Tools.GetStringColumnValue(dt.Rows[0]["fdtmDate"]));
            string fcode = Tools.GetStringColumnValue(dt.Rows[0]["fchrCode"]);
            string fvouchid = Tools.GetStringColumnValue(dt.Rows[0]["fchrInoutVouchID"]);

            // Only detail lines with a non-empty fchrChangeNo are copied into changeNoTable
            // together with their fchrGroupID. For example, three lines with one blank change
            // number give a two-row table. If no line has a change number, the empty table is
            // still sent online.
            strSql = string.Format("select fchrChangeNo,fchrGroupID from InoutVouchDetail where fchrInoutVouchID='{0}'", guid);
            DataTable dtInoutDetail = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
            DataTable changeNoTable = new DataTable();
            changeNoTable.Columns.Add("fchrGroupID", typeof(string));
            changeNoTable.Columns.Add("fchrChangeNo", typeof(string));
            if (dtInoutDetail != null)
            {
                for (int i = 0; i < dtInoutDetail.Rows.Count; i++)
                {
                    if (Tools.GetStringColumnValue(dtInoutDetail.Rows[i]["fchrChangeNo"]) != string.Empty)
                    {
                        DataRow row = changeNoTable.NewRow();
                        row["fchrGroupID"] = Tools.GetStringColumnValue(dtInoutDetail.Rows[i]["fchrGroupID"]);
                        row["fchrChangeNo"] = Tools.GetStringColumnValue(dtInoutDetail.Rows[i]["fchrChangeNo"]);
                        changeNoTable.Rows.Add(row);
                    }
                }
            }

            // Online, the delete call gets the voucher date, store id, voucher id and code. On
            // failure the returned error text is shown, or a generic message if it is empty, and
            // the call's result is returned either way.
            if (BusinessHelper.IsConnecttion())
            {
                bool b = ChangeNoOnlineOperator.OnlineSetChangeNo(ChangeNoOperationType.delete, fIndate, SysPara.GetString("StoreId"), fvouchid, fcode, changeNoTable, ref error);
                if (!b)
                {
                    if (!string.IsNullOrEmpty(error))
                    {
                        RetailMessageBox.ShowWarning(error);
                    }
                    else
                    {
                        RetailMessageBox.ShowWarning("在线更新提货券号出现未知错误！");
                    }
                }
                return b;
            }
            else
            {
                // Offline, the change numbers cannot be released, so a warning is shown and false
                // is returned every time.
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0397);
                return false;
            }
        }
        #endregion

        #region  公共函数
        /// <summary>
        /// 设置第一个可用编辑区域的控件获得焦点
        /// </summary>
        public static void FocusFirstEditMainControl(Form form)
        {
            // Any exception during the search is swallowed, and focus then stays where it was.
            try
            {
                // The container is looked up by the name "maincontrolcontainer". The as cast
                // yields null when the control is missing or is not a FlowLayoutPanel, and the
                // method then returns.
                FlowLayoutPanel mainControlContainer = HandleEventHelper.FindControl("maincontrolcontainer", form) as FlowLayoutPanel;
                if (mainControlContainer == null)
                {
                    return;
                }

                // Controls are tried in the container's order and the first one that qualifies
                // wins. EnableControl is read by reflection because it is not part of the Control
                // base class, so controls without that property are skipped.
                foreach (Control ctr in mainControlContainer.Controls)
                {
                    Type type = ctr.GetType();
                    PropertyInfo info = type.GetProperty("EnableControl");
                    if (info != null)
                    {
                        // Convert.ToBoolean turns a null property value into false, so such a
                        // control is skipped. A control also needs a width above zero and must be
                        // Visible.
                        bool EnableControl = Convert.ToBoolean(info.GetValue(ctr, null));
                        if (EnableControl && ctr.Width > 0 && ctr.Visible)
                        {
                            // Select is called before Focus, and the method returns at once so no
                            // later control takes focus.
                            ctr.Select();
                            ctr.Focus();
                            return;
                        }
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// 设置第一个可用编辑区域的控件获得焦点
        /// </summary>
        public void FocusFirstEditMainControlByXml(XmlElement no, Control src)
        {
            // Finds the form that hosts the clicked control and delegates to the static helper. An
            // exception here, such as one from a null src, is swallowed.
            try
            {
                Form form = src.FindForm();
                FocusFirstEditMainControl(form);
            }
            catch
            {
            }
        }
        #endregion

        #region 激活输入序列号（提货券号）的窗口

        /// <summary>
        /// 激活输入序列号（提货券号）的窗口
        /// </summary>
        /// <param name="el"></param>
        /// <param name="srcControl"></param>
        public void InputSerialNo(XmlElement el, Control srcControl)
        {
            DataSet dataSet = null;
            ExUltraGrid dataGrid = null;

            // FilterEmptyRows runs on the grid before the DataSource and row counts are read, so
            // the checks below see the grid after that filtering.
            dataGrid = GetDataGrid();
            FilterEmptyRows(dataGrid);

            // The checks run in order: the DataSource is a DataSet, the detail table exists and
            // has rows, a current row is chosen, CanDoNextOperation accepts that row, and the
            // /Data root has DetailPrimaryKey. Each failure shows its own message and returns
            // before the dialog opens.
            dataSet = dataGrid.DataSource as DataSet;
            if (dataSet == null)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0144);
                return;
            }
            DataTable detailTable = dataSet.Tables[ApplicationConstraints.DetailTableName];

            if (detailTable == null || detailTable.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0144);
                return;
            }
            // A CurrentRowIndex of -1 means no grid row is current.
            if (dataGrid.CurrentRowIndex == -1)
            {

                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0145);
                return;
            }
            string errorText = "";
            // CanDoNextOperation fills errorText by ref, and that text is appended to the warning
            // so the user sees why the row was refused.
            if (!CanDoNextOperation(GetCurrentRow(dataGrid.CurrentRowIndex, detailTable),
                                    el, ref errorText))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0146 + errorText);
                return;
            }

            string primaryKeyString = string.Empty;
            // The key column name comes from the DetailPrimaryKey attribute on the /Data root of
            // the XML document that owns el. That root node must exist, since its Attributes are
            // read directly.
            if (el.OwnerDocument.SelectSingleNode("/Data").Attributes["DetailPrimaryKey"] != null)
            {
                primaryKeyString = el.OwnerDocument.SelectSingleNode("/Data").Attributes["DetailPrimaryKey"].Value.ToString();
            }
            else
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0147);
                return;
            }


            // The dialog gets the grid itself, the detail key name, false and OperateType.All.
            // ShowDialog blocks until the user closes it.
            frmSerialNo frmSerialNo = new frmSerialNo(dataGrid, primaryKeyString, false, OperateType.All);
            frmSerialNo.ShowDialog();
        }


        #endregion

        #region 获取DataGrid的行数
        /// <summary>
        /// 获取DataGrid的行数
        /// </summary>
        /// <param name="dataGrid">DataGrid控件</param>
        /// <returns>行数</returns>
        public int GetDataGridRowCount(ExUltraGrid dataGrid)
        {
            // A grid whose DataSource is not a DataSet counts as zero rows. Otherwise the count
            // comes from Tools.GetDataTableRowCount on the detail table.
            DataSet set = dataGrid.DataSource as DataSet;
            if (set == null)
            {
                return 0;
            }
            return UFIDA.Retail.Common.Tools.GetDataTableRowCount(set.Tables[ApplicationConstraints.DetailTableName]);
        }

        #endregion

        #region 检查字段必输控制

        /// <summary>
        /// Checks the main table from CreateMainTable for the columns fchrRequireVouchCDef1 to
        /// fchrRequireVouchCDef16. For each row and each column present, RMUserDefBase is asked for
        /// fbitInput where fbitUsed=1. An empty cell in a required column shows RES_STR_INFO_0360
        /// formatted with that column's fchrItem and returns false. Any exception is logged and
        /// also returns false.
        /// </summary>
        public bool CheckRequireDef()
        {
            string columnName = "";
            try
            {
                DataTable dt = CreateMainTable();
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    // The lookup runs once per row and per present column, so a main table with
                    // two rows and all sixteen columns makes up to 32 queries.
                    for (int j = 1; j <= 16; j++)
                    {
                        columnName = "fchrRequireVouchCDef" + j.ToString();
                        if (dt.Columns.Contains(columnName))
                        {
                            string sql = "select fbitInput from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                            object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                            // The scalar is compared with "True" as text. A missing row (null) or
                            // a DBNull value, whose ToString is empty, means the column is not
                            // required.
                            if (o != null && o.ToString() == "True")
                            {
                                // DBNull.ToString gives an empty string, so a null cell counts as
                                // empty.
                                string input = dt.Rows[i][columnName].ToString();
                                if (input == null || input.Equals(""))
                                {
                                    sql = "select fchrItem from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                                    o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                                    // If the fchrItem lookup returns null, o.ToString throws and
                                    // the catch below logs it and returns false.
                                    RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0360, o.ToString()));
                                    return false;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception error)
            {
                Logger.WriteLine(error.Message);
                return false;
            }
            return true;
        }

        #endregion

        #region 检查自定义字段
        /// <summary>
        /// 检查自定义字段
        /// </summary>
        public bool CheckUserDef()
        {
            string columnName = "";
            try
            {
                // First pass over the detail grid, using a copy of the detail table from the grid
                // DataSource in InitFormClass.DGrid. The cast throws if that DataSource is not a
                // DataSet, which the catch turns into false.
                DataSet dataSet = (DataSet)this.InitFormClass.DGrid.DataSource;
                DataTable dt = dataSet.Tables[ApplicationConstraints.DetailTableName].Copy();
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    // For detail columns, j 15 and 16 map to fdtmUB, 13 and 14 to fintUB, and 5
                    // and 6 to flotUB. Every typed branch ends in continue or return, so the
                    // fchrUB check runs only for the other j. For example, j=14 checks only
                    // fintUB14 and j=3 checks only fchrUB3.
                    for (int j = 1; j <= 16; j++)
                    {
                        if (j == 15 || j == 16)
                        {
                            columnName = "fdtmUB" + j.ToString();
                            if (!dt.Columns.Contains(columnName))
                            {
                                continue;
                            }

                            string sql = "select fbitInput from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                            object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                            // Skips the column unless RMUserDefBase marks it as used and required
                            // (fbitInput returned as "True").
                            if (o == null || !(o.ToString() == "True"))
                            {
                                continue;
                            }

                            string input = dt.Rows[i][columnName].ToString();
                            // A non-empty value satisfies the requirement. Only an empty cell,
                            // including DBNull, falls through to the message.
                            if (input != null && !input.Equals(""))
                            {
                                continue;
                            }

                            sql = "select fchrItem from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                            o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                            RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0360, o.ToString()));
                            return false;
                        }

                        // Same pattern as the date branch, applied to the integer columns fintUB13
                        // and fintUB14.
                        if (j == 13 || j == 14)
                        {
                            columnName = "fintUB" + j.ToString();
                            if (!dt.Columns.Contains(columnName))
                            {
                                continue;
                            }

                            string sql = "select fbitInput from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                            object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                            if (o == null || !(o.ToString() == "True"))
                            {
                                continue;
                            }

                            string input = dt.Rows[i][columnName].ToString();
                            if (input != null && !input.Equals(""))
                            {
                                continue;
                            }

                            sql = "select fchrItem from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                            o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                            RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0360, o.ToString()));
                            return false;
                        }

                        // Same pattern applied to the float columns flotUB5 and flotUB6.
                        if (j == 5 || j == 6)
                        {
                            columnName = "flotUB" + j.ToString();
                            if (!dt.Columns.Contains(columnName))
                            {
                                continue;
                            }

                            string sql = "select fbitInput from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                            object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                            if (o == null || !(o.ToString() == "True"))
                            {
                                continue;
                            }

                            string input = dt.Rows[i][columnName].ToString();
                            if (input != null && !input.Equals(""))
                            {
                                continue;
                            }

                            sql = "select fchrItem from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                            o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                            RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0360, o.ToString()));
                            return false;
                        }

                        // Reached only for j values with no typed mapping, meaning j 1–4 and 7–12.
                        columnName = "fchrUB" + j.ToString();
                        if (dt.Columns.Contains(columnName))
                        {
                            string sql = "select fbitInput from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                            object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                            if (o != null && o.ToString() == "True")
                            {
                                string input = dt.Rows[i][columnName].ToString();
                                if (input == null || input.Equals(""))
                                {
                                    sql = "select fchrItem from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                                    o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                                    RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0360, o.ToString()));
                                    return false;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception error)
            {
                // An error in the detail pass is logged and returns false, so the header pass does
                // not run.
                Logger.WriteLine(error.Message);
                return false;
            }

            try
            {
                // Second pass over the header table from CreateMainTable with a different mapping:
                // j 4 and 6 map to fdtmUH, 5 and 15 to fintUH, 7 and 16 to flotUH, and the rest to
                // fchrUH. For example, j=16 checks flotUH16 and j=1 checks fchrUH1.
                DataTable dt = CreateMainTable();
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    for (int j = 1; j <= 16; j++)
                    {
                        if (j == 4 || j == 6)
                        {
                            columnName = "fdtmUH" + j.ToString();
                            if (!dt.Columns.Contains(columnName))
                            {
                                continue;
                            }

                            string sql = "select fbitInput from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                            object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                            if (o == null || !(o.ToString() == "True"))
                            {
                                continue;
                            }

                            string input = dt.Rows[i][columnName].ToString();
                            if (input != null && !input.Equals(""))
                            {
                                continue;
                            }

                            sql = "select fchrItem from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                            o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                            RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0360, o.ToString()));
                            return false;
                        }

                        // Integer header columns fintUH5 and fintUH15 follow the same
                        // required-and-empty test.
                        if (j == 5 || j == 15)
                        {
                            columnName = "fintUH" + j.ToString();
                            if (!dt.Columns.Contains(columnName))
                            {
                                continue;
                            }

                            string sql = "select fbitInput from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                            object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                            if (o == null || !(o.ToString() == "True"))
                            {
                                continue;
                            }

                            string input = dt.Rows[i][columnName].ToString();
                            if (input != null && !input.Equals(""))
                            {
                                continue;
                            }

                            sql = "select fchrItem from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                            o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                            RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0360, o.ToString()));
                            return false;
                        }

                        // Float header columns flotUH7 and flotUH16 follow the same test.
                        if (j == 7 || j == 16)
                        {
                            columnName = "flotUH" + j.ToString();
                            if (!dt.Columns.Contains(columnName))
                            {
                                continue;
                            }

                            string sql = "select fbitInput from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                            object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                            if (o == null || !(o.ToString() == "True"))
                            {
                                continue;
                            }

                            string input = dt.Rows[i][columnName].ToString();
                            if (input != null && !input.Equals(""))
                            {
                                continue;
                            }

                            sql = "select fchrItem from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                            o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                            RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0360, o.ToString()));
                            return false;
                        }

                        // Reached only for j 1–3 and 8–14, which are checked as text columns.
                        columnName = "fchrUH" + j.ToString();
                        if (dt.Columns.Contains(columnName))
                        {
                            string sql = "select fbitInput from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                            object o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                            if (o != null && o.ToString() == "True")
                            {
                                string input = dt.Rows[i][columnName].ToString();
                                if (input == null || input.Equals(""))
                                {
                                    sql = "select fchrItem from RMUserDefBase where fchrDicDbName='" + columnName + "' and fbitUsed=1";
                                    o = SqlAccess.ExecuteScalar(SysPara.ConnectionString, System.Data.CommandType.Text, sql);
                                    RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Components.RES_STR_INFO_0360, o.ToString()));
                                    return false;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception error)
            {
                // A header-pass error is logged and treated as a failed check.
                Logger.WriteLine(error.Message);
                return false;
            }
            // True only when neither pass found a required user-defined field left empty.
            return true;
        }
        #endregion
    }
}
