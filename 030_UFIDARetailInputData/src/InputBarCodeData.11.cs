/*
 * Provides event handlers for an inventory voucher entry screen, each finding its controls by name
 * on the sending form and working on the detail table held in the grid's DataSet. Before a detail
 * row is deleted, a stored procedure reports whether its quantity is still in use, and a negative
 * usage blocks the delete. TakeGoods copies the items of a chosen pickup group into new detail
 * rows stamped with a change number, locks several input buttons and the quantity column, and
 * notes the group in the memo. BeforeDelChangeNo records the current row's change number in a
 * hidden label, and DelChangeNo later deletes every row carrying it, so the two must run in that
 * order. The remaining handlers toggle a processing-mode combo, require a selected list row, and
 * open modal dialogs for serial numbers, stored-value card numbers and gift tokens.
 */
using System;
using System.Xml;
using UFIDA.Retail.Utility;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using System.Data.SqlClient;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.BarcodeInput;
using OperateType = UFIDA.Retail.Components.OperateType;

namespace UFIDA.Retail.InputData
{
    public partial class InputBarCodeData
    {
        /// <summary>
        /// 删除前判断是否还有使用数量
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckStockInputBeforeDelete(Object sender, ExternalMethodCallArgs args)
        {
            // The usage check runs only when the IsCheckItemStocks system parameter reads false;
            // when it is true the method returns true at once. A false result reports that the
            // current detail row should not be deleted, and each false path shows a warning first
            // except the one for a missing or empty DataSet.
            if (!Tools.GetBoolSysPara("IsCheckItemStocks"))
            {
                double qty = 0;
                string key = null;
                string msg = null;
                string Position = null;
                string item = null;
                string itemcode = null;

                // The grid comes from the event's handler, but the current row is resolved through
                // a fresh HandleEvent instance further down.
                HandleEvent handle = args.HandleEvent;
                ExUltraGrid grid = handle.GetDataGrid();

                DataSet ds = grid.DataSource as DataSet;
                if (ds == null || ds.Tables.Count <= 0)
                {
                    return false;
                }

                // An empty detail table is refused with a warning, so the delete never proceeds on
                // an empty body.
                DataTable dtMaster = ds.Tables["DTDetail"];
                if (dtMaster.Rows.Count < 1)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0060);   //表体没有记录
                    return false;
                }
                int CurrentRowNo = grid.CurrentRowIndex;
                HandleEvent trueHandle = new HandleEvent();
                DataRow curRow = trueHandle.GetCurrentRow(CurrentRowNo, dtMaster);
                // A row still in the Added state has no saved detail ID to look up, so it is
                // allowed without querying the database.
                if (curRow.RowState == DataRowState.Added)
                {
                    return true;
                }

                // The fchrInOutVouchDetailID value must be a GUID string; the Guid constructor
                // throws otherwise, and since this runs before the try block that exception is not
                // caught here.
                Guid InoutID = new Guid(trueHandle.GetCurrentRow(CurrentRowNo, dtMaster)["fchrInOutVouchDetailID"].ToString());
                string ConnectionString = SysPara.GetSysPara("SysConn").ToString();
                SqlConnection DBConnection = new SqlConnection(ConnectionString);
                SqlParameter[] sqlParams = new SqlParameter[1];
                sqlParams[0] = new SqlParameter("@InOutVouchDetailID", SqlDbType.UniqueIdentifier);
                sqlParams[0].Value = InoutID;
                // The reader must supply fbitTempSave, flotUseQuantity, fchrPosName, fchrItemName,
                // fchrItemCode and fchrFree1 to fchrFree10 for each row, because every one is read
                // by name below.
                IDataReader reader = SqlAccess.ExecuteReader(DBConnection, "dbo.proGetUseQuantyInputBeforeD", sqlParams);
                try
                {
                    // Each result row is judged in turn: a temp-saved voucher ends the check with
                    // true, a negative usage quantity ends it with false, and any other row moves
                    // on to the next; running out of rows falls through to true.
                    while (reader.Read())
                    {

                        //--proGetUseQuantyInputBeforeD:入库单删除条件检查及使用数量的求出----

                        short fbitTempSave = System.Convert.ToInt16(reader["fbitTempSave"]);
                        if (fbitTempSave == 1)//暂存单不需要判断
                        {
                            return true;
                        }

                        // Only the sign of this quantity matters; zero or positive lets the loop
                        // continue.
                        qty = System.Convert.ToDouble(reader["flotUseQuantity"]);

                        Position = reader["fchrPosName"].ToString();
                        item = reader["fchrItemName"].ToString();
                        itemcode = reader["fchrItemCode"].ToString();

                        string FreeItem = null;

                        // Collects the non-empty values of fchrFree1 through fchrFree10 in order.
                        // With fchrFree1 "Red" and fchrFree3 "L", FreeItem becomes "Red", then
                        // RES_STR_INFO_0007 formatted with "Red" and "L"; with all ten empty it
                        // stays null.
                        for (int i = 1; i < 11; i++)
                        {
                            key = string.Format("{0}{1}", "fchrFree", i);
                            if (reader[key].ToString() != "")
                            {
                                if (FreeItem == null)
                                {
                                    FreeItem = string.Format("{0}", reader[key].ToString());
                                }
                                else
                                {
                                    FreeItem = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0007, FreeItem, reader[key].ToString());
                                }
                            }
                        }
                        // Picks one of four message formats: with position and free items,
                        // position only, free items only, or neither, so the text leaves out
                        // whatever is blank.
                        if (Position != "")
                        {
                            if (FreeItem != null)
                            {
                                msg = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0062, Position, itemcode, item, FreeItem);
                            }
                            else
                            {
                                msg = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0063, Position, itemcode, item);
                            }
                        }
                        else
                        {
                            if (FreeItem != null)
                            {
                                msg = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0064, itemcode, item, FreeItem);
                            }
                            else
                            {
                                msg = string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0065, itemcode, item);
                            }
                        }
                        // The message is built for every row but shown only here, with
                        // RES_STR_INFO_0097 appended, when usage is negative.
                        if (qty < 0)
                        {
                            RetailMessageBox.ShowWarning(msg + UFIDA_Retail_InputData.RES_STR_INFO_0097);
                            return false;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Read or conversion errors are only logged; after the finally block the
                    // method returns true, so a failed check does not refuse the delete.
                    Logger.WriteLine("数据读取失败：" + ex.Message);
                }
                finally
                {
                    // The reader and connection are closed on every exit from the try, including
                    // the early returns inside the loop.
                    if (reader != null)
                    {
                        reader.Close();
                    }

                    if (DBConnection.State.Equals(ConnectionState.Open))
                    {
                        DBConnection.Close();
                    }
                }
            }
            return true;
        }


        /// <summary>
        /// 取得Control的属性值
        /// </summary>
        /// <param name="src"></param>
        /// <param name="prop"></param>
        /// <returns></returns>
        private string GetPropertyValue(Control src, System.Reflection.PropertyInfo prop)
        {
            // Reads the property through reflection with no index arguments and returns its string
            // form; a property that yields null makes ToString throw.
            return prop.GetValue(src, null).ToString();
        }

        public bool DataTableSelectRow(Object sender, ExternalMethodCallArgs args)
        {
            // Starts true so that, after the scan, false can only come from rows that were
            // actually examined and found unselected.
            bool bSelected = true;
            try
            {
                // The sender must sit on an frmList whose ListGrid is an ExPageGrid; otherwise a
                // null reference is thrown and the catch below returns true.
                Control objControl = sender as Control;
                frmList parentFrm = objControl.FindForm() as frmList;
                ExPageGrid objgrid = parentFrm.Init.ListGrid as ExPageGrid;
                ExUltraGrid caseGrid = objgrid.DataGrid;
                DataSet ds = caseGrid.DataSource as DataSet;
                if (ds == null || ds.Tables.Count <= 0 || ds.Tables[0].Rows.Count == 0)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0073);
                    return false;
                }

                DataTable dtbl = ds.Tables[0];
                if (dtbl.Rows.Count == 0)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0073);
                    return false;
                }

                string column = ApplicationConstraints.SelectColumnName;
                // Stops at the first row whose select column is true. After the loop bSelected
                // holds the last examined row's value, so it is false only when every row is
                // unselected; for rows false, true, false the scan stops at the second row with
                // true.
                for (int i = 0; i < dtbl.Rows.Count; i++)
                {
                    bSelected = Tools.GetBoolColumnValue(dtbl.Rows[i][column]);
                    if (bSelected)
                    {
                        break;
                    }
                }

                if (bSelected == false)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0098);
                }
            }
            catch
            {
                // Any exception yields true, so a failure to reach the grid lets the action go
                // ahead instead of blocking it.
                bSelected = true;
            }

            return bSelected;
        }


        /// <summary>
        /// 进入库存表头编辑界面需根据当前登录权限进行"进销存处理标志"设置
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void RVDetailInit(Object sender, ExternalMethodCallArgs args)
        {
            // Defers the combo setup until the form's Shown event, when its controls and parent
            // form can be looked up.
            Form frm = sender as Form;
            frm.Shown += new EventHandler(RVDetailInit_Shown);
        }

        public void RVDetailInit_Shown(object sender, EventArgs e)
        {
            frmDetail frm = sender as frmDetail;
            // Nothing happens when the form has no fchrProMode control.
            IValueControl cmb = HandleEventHelper.FindControl("fchrProMode", frm) as IValueControl;

            if (cmb != null)
            {
                // The grid is looked up on the parent form under the name NAME382, and
                // objGrid_CurrentCellChanged is attached to its current-cell change event.
                ExUltraGrid DataGrid = HandleEventHelper.FindControl("NAME382", frm.MyParent) as ExUltraGrid;
                DataGrid.CurrentCellChanged += new CustomEventHandler(objGrid_CurrentCellChanged);
                DataSet ds = (DataSet)DataGrid.DataSource;
                DataTable dt = ds.Tables["DTDetail"];
                if (dt.Columns.Contains("fchrProMode"))
                {
                    // The combo is hidden when the current detail row's fchrProMode is null or
                    // empty; this handler never makes it visible again.
                    string pro = Tools.GetStringColumnValue(dt.Rows[DataGrid.CurrentRowIndex]["fchrProMode"]);
                    if (pro == null || pro.Equals(""))
                    {
                        (cmb as ExComboBox).Visible = false;
                    }
                }
            }
        }

        /// <summary>
        /// 进入库存表头编辑界面需根据当前登录权限进行"进销存处理标志"设置
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void RVUpdateData(Object sender, ExternalMethodCallArgs args)
        {
            // Repeats the Shown check for the current row of the form's DGrid, but also sets the
            // combo visible again when fchrProMode has a value, so moving between rows keeps it in
            // step.
            Control objControl = sender as Control;
            Form frm = objControl.FindForm();
            IValueControl cmb = null;
            cmb = HandleEventHelper.FindControl("fchrProMode", frm) as IValueControl;
            DataSet ds = (DataSet)args.HandleEvent.InitFormClass.DGrid.DataSource;
            DataTable dt = ds.Tables["DTDetail"];
            int curindex = args.HandleEvent.InitFormClass.DGrid.CurrentRowIndex;
            if (dt.Columns.Contains("fchrProMode"))
            {
                string pro = Tools.GetStringColumnValue(dt.Rows[curindex]["fchrProMode"]);
                if (pro == null || pro.Equals(""))
                {
                    (cmb as ExComboBox).Visible = false;
                    return;
                }
                (cmb as ExComboBox).Visible = true;
            }
        }

        /// <summary>
        /// 提货   2007-1-18
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void TakeGoods(Object sender, ExternalMethodCallArgs args)
        {
            try
            {
                // Any failure in this handler, including a control that is not found, ends up in
                // the catch at the bottom and is only logged.
                Control objControl = sender as Control;
                Form frm = objControl.FindForm();
                XmlDocument xmlDoc = args.ConfigNode.OwnerDocument;
                // This DataGrid node of the configuration is used below to decide which query
                // columns are copied into detail rows.
                XmlNode dataGrid = xmlDoc.SelectSingleNode("//DataGrid");


                string szGroupID = string.Empty;
                string szChangeNo = string.Empty;

                ExDatePicker txtDatePick = HandleEventHelper.FindControl("fdtmDate", frm) as ExDatePicker;
                // The voucher date from fdtmDate is handed to the pickup dialog together with the
                // current detail table.
                DateTime VouchDate = Convert.ToDateTime(txtDatePick.ControlValue);

                ExUltraGrid DataGrid = args.HandleEvent.InitFormClass.DGrid;
                DataSet oldds = DataGrid.DataSource as DataSet;
                DataTable dtMaster = oldds.Tables[ApplicationConstraints.DetailTableName];
                // Group ID and change number are filled only when the dialog returns OK; otherwise
                // both stay empty.
                FrmChangeNoInput ChangeNoInput = new FrmChangeNoInput(VouchDate, dtMaster);
                if (DialogResult.OK == ChangeNoInput.ShowDialog())
                {
                    szGroupID = ChangeNoInput.fchrGroupID;
                    szChangeNo = ChangeNoInput.fchrChangeNo;
                }

                // A cancelled or incomplete dialog ends here with no change to the voucher.
                if (szGroupID == string.Empty || szChangeNo == string.Empty)
                {
                    return;
                }

                // Returns one row per item of the group whose fbitNoUsed is 0 and whose
                // ftinItemModel is 1, ordered by item code, each carrying the change number as
                // fchrChangeNo. The barcode comes from BarCodeDefine when one exists, else from
                // the item; an item with several BarCodeDefine rows yields one row per barcode.
                // fbitfree sums the ten free-item flags and casts to bit, so flags 1, 0, 1 give 2
                // and then 1, meaning any enabled free item.
                string szSQL = @"select ChangeGroupSub.fchrGroupID,ChangeGroupSub.fchrItemID,ChangeGroupSub.flotQuantity ,@ChangeNo AS fchrChangeNo,
                                                item.fchritemid AS 存货id,case when barcodedefine.fchrbarcode is null then item.fchrbarcode else barcodedefine.fchrbarcode end AS 条码,fchrfree1,fchrfree2 ,fchrfree3 ,fchrfree4 ,fchrfree5 ,fchrfree6 ,fchrfree7 ,fchrfree8 ,fchrfree9 ,fchrfree10 ,fbitfree1 AS 启用自由项1,fbitfree2 AS 启用自由项2,fbitfree3 AS 启用自由项3,fbitfree4 AS 启用自由项4,fbitfree5 AS 启用自由项5,fbitfree6 AS 启用自由项6,fbitfree7 AS 启用自由项7,fbitfree8 AS 启用自由项8,fbitfree9 AS 启用自由项9,fbitfree10 AS 启用自由项10,fchritemcode ,fchritemname,fchrunitname ,fchrlevel ,fchrproducingarea ,fbitotc ,fintSerialNoLen ,fbitbatch,fbitbatch AS 是否批次管理,fbitvalidday ,flotquoteprice ,fbitserialno ,fbitdiscount ,fintvaliddays ,dbo.f_SetSpecialLevels(IsNULL(fbitspecial,0)) AS 是否特殊商品,fchritemcode AS '商品编码',fchraddcode ,isnull(fbitVIP,0) AS 是否适用VIP,ftinItemModel ,Cast((select (Cast(item.fbitFree1 as tinyint)+ 
                                                Cast(item.fbitFree2 as tinyint) + Cast(item.fbitFree3 as tinyint)+ 
                                                Cast(item.fbitFree4 as tinyint)+ Cast(item.fbitFree5 as tinyint)+ 
                                                Cast(item.fbitFree6 as tinyint)+ Cast(item.fbitFree7 as tinyint)+ 
                                                Cast(item.fbitFree8 as tinyint)+ Cast(item.fbitFree9 as tinyint)+ 
                                                Cast(item.fbitFree10 as tinyint))) AS bit) AS fbitfree,0 AS fbitConsult,fchrSpec ,fchrYear ,fchrQuarter ,dbo.f_GetOutPosID(Item.fchrItemID) AS fchrPosID,dbo.f_GetOutPosName(Item.fchrItemID) AS fchrPosName,fchrItemCDef1 AS fchrItemCDef1,fchrItemCDef2 AS fchrItemCDef2,fchrItemCDef3 AS fchrItemCDef3,fchrItemCDef4 AS fchrItemCDef4,fchrItemCDef5 AS fchrItemCDef5,fchrItemCDef6 AS fchrItemCDef6,fchrItemCDef7 AS fchrItemCDef7,fchrItemCDef8 AS fchrItemCDef8,fchrItemCDef9 AS fchrItemCDef9,fchrItemCDef10 AS fchrItemCDef10,fchrItemCDef11 AS fchrItemCDef11,fchrItemCDef12 AS fchrItemCDef12,fchrItemCDef13 AS fchrItemCDef13,fchrItemCDef14 AS fchrItemCDef14,fchrItemCDef15 AS fchrItemCDef15,fchrItemCDef16 AS fchrItemCDef16 
                                                FROM  ChangeGroupSub 
                                                inner join ChangeGroup ON ChangeGroupSub.fchrGroupID = ChangeGroup.fchrGroupID
                                                left outer join BarCodeDefine  ON BarCodeDefine.fchrItemID = ChangeGroupSub.fchrItemID 
                                                left OUTER JOIN Item 
                                                ON ChangeGroupSub.fchrItemID = item.fchrItemID 
                                                WHERE (fbitNoUsed=0) AND ( item.ftinItemModel=1 ) and ChangeGroupSub.fchrGroupID=@GroupID ORDER BY fchritemcode ";

                // Change number and group ID go in as parameters rather than being spliced into
                // the text.
                DataTable dataTable = ExecuteQuery(szSQL,
                    new SqlParameter("@ChangeNo", szChangeNo),
                    new SqlParameter("@GroupID", szGroupID));

                if (dataTable == null || dataTable.Rows.Count == 0)
                {
                    //未检索到数据
                    RetailMessageBox.ShowWarning("门店系统中查询不到对应的提货方案！");
                    return;
                }
                // The group header supplies the code and name later appended to the memo; a group
                // without a header row is rejected even though its items were found.
                string szSQLGroup = "select fchrGroupCode,fchrGroupName from ChangeGroup where fchrGroupID=@GroupID";
                DataTable dataTableGroup = ExecuteQuery(szSQLGroup, new SqlParameter("@GroupID", szGroupID));
                if (dataTableGroup == null || dataTableGroup.Rows.Count == 0)
                {
                    RetailMessageBox.ShowWarning("门店系统中查询不到对应的提货方案！");
                    return;
                }


                DataTable dt = oldds.Tables[ApplicationConstraints.DetailTableName];
                //检查是否有相同的提货单
                foreach (DataRow drFind in dt.Rows)
                {
                    if (Tools.GetStringColumnValue(drFind["fchrChangeNo"]) == szChangeNo)
                    {
                        RetailMessageBox.ShowWarning("提货号[" + szChangeNo + "]在当前表体行已经存在,不得再使用!");
                        return;
                    }
                }
                if (dataTable != null && dataTable.Rows.Count > 0)
                {
                    // The XPath //Field searches the whole configuration document, not only the
                    // DataGrid node.
                    XmlNodeList xnlField = dataGrid.SelectNodes("//Field");
                    // Holds the detail-table index of each added row, in the same order as the
                    // query result; -1 marks a row not yet placed.
                    int[] indexRow = new int[dataTable.Rows.Count];//记录方案中每个存货对应的 表体行 [标示是否为同一行]
                    for (int index = 0; index < indexRow.Length; index++)
                    {
                        indexRow[index] = -1;//置初始值
                    }
                    for (int i = 0; i < dataTable.Rows.Count; i++)
                    {
                        DataRow drSource = dataTable.Rows[i];
                        DataRow drNew = dt.NewRow();
                        // A query column is copied only if some Field node has a MappingName equal
                        // to it, ignoring case; a column named fchrItemCode matches MappingName
                        // "FCHRITEMCODE". Unmatched columns leave the new row's default values.
                        foreach (DataColumn dctemp in dataTable.Columns)
                        {
                            foreach (XmlNode xNode in xnlField)
                            {
                                if (xNode.Attributes["MappingName"] != null
                                    && string.Compare(xNode.Attributes["MappingName"].Value,
                                    dctemp.ColumnName, true) == 0)
                                {
                                    drNew[dctemp.ColumnName] = drSource[dctemp.ColumnName];
                                }
                            }
                        }
                        //将算出的 存货,提货数量 保存到表体
                        dt.Rows.Add(drNew);
                        // Records the position the new row took in the detail table, looked up
                        // after Add.
                        indexRow[i] = dt.Rows.IndexOf(drNew);//表体中 行索引
                    }

                    // Runs only after all pickup rows have been added, so it sees the complete
                    // set.
                    this.SingleModifyUseQuantity(sender, args);
                    // Always true at this point, since an empty result returned earlier.
                    if (dataTable.Rows.Count > 0)
                    {
                        //@2
                        ExButton btnBatch = HandleEventHelper.FindControl("TBAR333", frm) as ExButton;
                        // Five toolbar buttons are disabled by control name; each lookup must
                        // return an ExButton, or the assignment throws and the outer catch logs it
                        // with the rest of this block skipped.
                        btnBatch.EnableControl = "False";
                        //@3
                        ExButton btnPrepare = HandleEventHelper.FindControl("TBAR309", frm) as ExButton;
                        btnPrepare.EnableControl = "False";
                        //@4
                        ExButton btnRead = HandleEventHelper.FindControl("TBAR310", frm) as ExButton;
                        btnRead.EnableControl = "False";
                        //@5
                        ExButton btnInport = HandleEventHelper.FindControl("TBAR301", frm) as ExButton;
                        btnInport.EnableControl = "False";
                        //@6
                        ExButton btnSearch = HandleEventHelper.FindControl("CLIB156", frm) as ExButton;
                        btnSearch.EnableControl = "False";

                        //@1
                        ExTextBox txtRemark = HandleEventHelper.FindControl("fchrMemo", frm) as ExTextBox;
                        // Existing memo text gets a comma before the group code and name: memo
                        // "abc", code "G01" and name "Set" give "abc,G01Set".
                        if (txtRemark.ControlValue.Length > 0)
                        {
                            txtRemark.ControlValue = txtRemark.ControlValue + ",";
                        }
                        txtRemark.ControlValue = txtRemark.ControlValue + Tools.GetStringColumnValue(dataTableGroup.Rows[0]["fchrGroupCode"]) +
                                                                            Tools.GetStringColumnValue(dataTableGroup.Rows[0]["fchrGroupName"]);
                        //@7
                        ExCheckBox chkGroup = HandleEventHelper.FindControl("fbitChangeGroup", frm) as ExCheckBox;
                        // Marks the voucher as filled from a pickup group.
                        chkGroup.Checked = true;

                        // The quantity column becomes read-only so the pickup quantities copied
                        // into the rows cannot be edited in the grid.
                        args.HandleEvent.SetNumericColumnReadonlyProperty(args.HandleEvent.InitFormClass.DGrid, "flotQuantity", true);
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors anywhere in the pickup are only logged; rows already added before the
                // failure stay in the table.
                Logger.WriteLine(ex.ToString());
            }
        }

        /// <summary>
        /// 执行带参数的查询
        /// </summary>
        /// <param name="sql"></param>
        /// <param name="parameters"></param>
        /// <returns></returns>
        private static DataTable ExecuteQuery(string sql, params SqlParameter[] parameters)
        {
            // Opens a new connection from SysPara.ConnectionString for each call and returns an
            // empty table, not null, when nothing matches.
            DataTable table = new DataTable();
            using (SqlConnection connection = new SqlConnection(SysPara.ConnectionString))
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                command.Parameters.AddRange(parameters);
                using (SqlDataAdapter adapter = new SqlDataAdapter(command))
                {
                    // Fill opens the closed connection and closes it again, and the using blocks
                    // dispose the command and connection afterwards.
                    adapter.Fill(table);
                }
            }
            return table;
        }

        private void detailForm_Shown(object sender, EventArgs e) {
            // Finds the flotQuantity numeric box and invokes a member named TextDoubleClick
            // through reflection on its type, with no target instance and no arguments.
            ExNumbericText control = HandleEventHelper.FindControl("flotQuantity", sender as Form) as ExNumbericText;
            control.GetType().InvokeMember("TextDoubleClick", System.Reflection.BindingFlags.Public, null, null, null);
        }


        /// <summary>
        /// 删除单据前记录要删除的行和提货方案ID
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void BeforeDelChangeNo(Object sender, ExternalMethodCallArgs args)
        {
            try
            {
                // Stores the current row's grid index and change number in two labels so that
                // DelChangeNo, run later, knows which pickup rows to remove.
                Control objControl = sender as Control;
                Form frmDetail = objControl.FindForm();
                ExLabel txtdelIndex = HandleEventHelper.FindControl("fintIndexToDelete", frmDetail) as ExLabel;
                ExLabel txtdelGroupID = HandleEventHelper.FindControl("fintGroupIDToDelete", frmDetail) as ExLabel;

                ExUltraGrid DataGrid = args.HandleEvent.InitFormClass.DGrid;
                DataSet oldds = DataGrid.DataSource as DataSet;
                DataTable dtMaster = oldds.Tables[ApplicationConstraints.DetailTableName];

                // With no rows or no current row nothing is recorded, and the labels keep whatever
                // they held before.
                if (dtMaster.Rows.Count == 0)
                {
                    return;
                }
                if (DataGrid.CurrentRowIndex == -1)
                {
                    return;
                }

                DataRow drCurrent = null;
                // Maps the grid index to a table row while skipping rows already marked deleted.
                drCurrent = this.DetailRowsindex(dtMaster, DataGrid.CurrentRowIndex);
                // Empty rows, and rows already marked deleted, record nothing; a null row is not
                // treated as empty and goes on to the assignments below.
                if (this.IsEmptyRow(DataGrid, drCurrent))
                {
                    return;
                }
                // The label named fintGroupIDToDelete holds the change number, not the group ID.
                txtdelIndex.ControlValue = DataGrid.CurrentRowIndex.ToString();
                txtdelGroupID.ControlValue = Tools.GetStringColumnValue(drCurrent["fchrChangeNo"]);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.ToString());
            }
        }

        /// <summary>
        /// 根据记录的行删除提货单
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void DelChangeNo(Object sender, ExternalMethodCallArgs args)
        {
            try
            {
                // Deletes every detail row sharing the change number saved by BeforeDelChangeNo;
                // it must run after that handler has filled the label.
                ExUltraGrid DataGrid = args.HandleEvent.InitFormClass.DGrid;
                DataSet oldds = DataGrid.DataSource as DataSet;
                DataTable dtMaster = oldds.Tables[ApplicationConstraints.DetailTableName];
                if (dtMaster.Rows.Count == 0)
                {
                    return;
                }
                Control objControl = sender as Control;

                Form frmDetail = objControl.FindForm();

                ExLabel txtdelIndex = HandleEventHelper.FindControl("fintIndexToDelete", frmDetail) as ExLabel;
                ExLabel txtdelGroupID = HandleEventHelper.FindControl("fintGroupIDToDelete", frmDetail) as ExLabel;
                // An empty label, for example a row not created by a pickup, leaves the table
                // untouched.
                if (!string.IsNullOrEmpty(txtdelGroupID.ControlValue))
                {
                    // Select returns every row with that change number, so all rows added by one
                    // pickup are removed together.
                    DataRow[] rows = dtMaster.Select("fchrChangeNo='" + txtdelGroupID.ControlValue + "'");
                    if (rows != null && rows.Length > 0)
                    {
                        for (int i = 0; i < rows.Length; i++)
                        {
                            // Delete marks saved rows as deleted and removes rows still in the
                            // Added state from the table outright.
                            rows[i].Delete();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.ToString());
            }

        }

        /// <summary>
        /// 重新计算行索引
        /// </summary>
        /// <param name="dt"></param>
        /// <param name="index">实际行索引</param>
        /// <returns></returns>
        public DataRow DetailRowsindex(DataTable dt, int index)
        {
            // Counts only non-deleted rows and returns the first non-deleted row once the count
            // reaches index. For rows A, B (deleted), C and index 1, A gives count 1, B is
            // skipped, and C is returned.
            int i = 0;
            foreach (DataRow dr in dt.Rows)
            {
                //找到匹配的行
                if (i >= index &&
                    dr.RowState != DataRowState.Deleted)
                {
                    return dr;
                }
                if (dr.RowState != DataRowState.Deleted)
                {
                    i = i + 1;
                }
            }
            // Null when index is not less than the number of non-deleted rows; a negative index
            // returns the first non-deleted row.
            return null;
        }


        /// <summary>
        /// 判断表体记录是否为空行
        /// </summary>
        /// <param name="grid"></param>
        /// <param name="oRow"></param>
        /// <returns></returns>
        private bool IsEmptyRow(ExUltraGrid grid, DataRow oRow)
        {
            //为null返回false，被标示为删除的行返回true
            if (oRow == null)
            {
                // A null row is reported as not empty.
                return false;
            }
            // Deleted rows count as empty, and this check also comes before any column read
            // because reading a deleted row's values throws.
            if (oRow.RowState == DataRowState.Deleted)
            {
                return true;
            }

            // Checks only as many columns as both the grid's first band and the row have. If the
            // band shows 5 columns and the row holds 8 values, columns 0 to 4 are checked, and any
            // non-DBNull value among them makes the row non-empty.
            for (int i = 0; i < grid.DisplayLayout.Bands[0].Columns.Count; i++)
            {
                //在oRow的列范围内
                if (i >= oRow.ItemArray.Length)
                {
                    break;
                }
                //遇到oRow的任何列中有不为空的值，则返回false表示非空行
                if (oRow[i] != DBNull.Value)
                {
                    return false;
                }
            }
            //循环结束仍未返回，表示已经判断完所有列，得出为空行的结论
            return true;
        }

        /// <summary>
        /// 输入序列号
        /// </summary>
        /// <param name="el"></param>
        /// <param name="srcControl"></param>
        public void InputSerialNo(System.Xml.XmlElement el, Control srcControl)
        {
            // Empty rows are filtered out of the grid first, then the table, current row, allowed
            // operation and configured detail key are checked in turn, each failure ending with a
            // warning.
            Form frm = srcControl.FindForm();
            ExUltraGrid objGrid = HandleEventHelper.FindControl("NAME382", frm) as ExUltraGrid;

            HandleEvent.FilterEmptyRows(objGrid);

            DataSet ds = (DataSet)objGrid.DataSource;
            HandleEvent handle = new HandleEvent();
            if (ds == null)
            {
                RetailMessageBox.ShowWarning("没有录入的序列号记录！");
                return;
            }
            DataTable dtDetail = ds.Tables[ApplicationConstraints.DetailTableName];
            if (dtDetail == null || dtDetail.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning("没有录入的序列号记录！");
                return;
            }
            // A current index of -1 means no detail row is selected.
            if (objGrid.CurrentRowIndex == -1)
            {
                RetailMessageBox.ShowWarning("请选择要录入的序列号记录！");
                return;
            }

            string szTipInfo = "";
            // CanDoNextOperation judges the current row against the configuration element and
            // fills szTipInfo with the reason appended to the warning.
            if (!handle.CanDoNextOperation(handle.GetCurrentRow(objGrid.CurrentRowIndex, dtDetail), el, ref szTipInfo))
            {
                RetailMessageBox.ShowWarning("不能进行录入序列号操作" + szTipInfo);
                return;
            }

            string PK = string.Empty;
            // The detail primary key is read from the DetailPrimaryKey attribute of the
            // configuration root node /Data, and the dialog needs it.
            if (el.OwnerDocument.SelectSingleNode("/Data").Attributes["DetailPrimaryKey"] != null)
            {
                PK = el.OwnerDocument.SelectSingleNode("/Data").Attributes["DetailPrimaryKey"].Value;
            }
            else
            {
                RetailMessageBox.ShowWarning("配置文件中没有配置子表主键！");
                return;
            }
            // The dialog receives the grid and key and is opened modally in data-input mode.
            frmSerialNo frmSerial = new frmSerialNo(objGrid, PK, false,OperateType.DataInput);

            frmSerial.ShowDialog();

            // After OK the entered numbers are checked with CheckInputSerialNos; the method ends
            // whether or not the check passes.
            if (frmSerial.DialogResult == DialogResult.OK)
            {
                if (!frmSerial.CheckInputSerialNos())
                {
                    return;
                }
            }
        }


        /// <summary>
        /// 输入储值卡卡号
        /// </summary>
        /// <param name="el"></param>
        /// <param name="srcControl"></param>
        public void InputSavingCardNO(System.Xml.XmlElement el, Control srcControl)
        {
            // Follows the same sequence of checks as InputSerialNo, but with card-number messages
            // and the stored-value card dialog.
            Form frm = srcControl.FindForm();
            ExUltraGrid objGrid = HandleEventHelper.FindControl("NAME382", frm) as ExUltraGrid;

            HandleEvent.FilterEmptyRows(objGrid);

            DataSet ds = (DataSet)objGrid.DataSource;
            HandleEvent handle = new HandleEvent();
            if (ds == null)
            {
                RetailMessageBox.ShowWarning("没有录入的卡号记录！");
                return;
            }
            DataTable dtDetail = ds.Tables[ApplicationConstraints.DetailTableName];
            if (dtDetail == null || dtDetail.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning("没有录入的卡号记录！");
                return;
            }
            if (objGrid.CurrentRowIndex == -1)
            {
                RetailMessageBox.ShowWarning("请选择要录入的卡号记录！");
                return;
            }

            string szTipInfo = "";
            if (!handle.CanDoNextOperation(handle.GetCurrentRow(objGrid.CurrentRowIndex, dtDetail), el, ref szTipInfo))
            {
                RetailMessageBox.ShowWarning("不能进行录入储值卡卡号操作" + szTipInfo);
                return;
            }

            string PK = string.Empty;
            if (el.OwnerDocument.SelectSingleNode("/Data").Attributes["DetailPrimaryKey"] != null)
            {
                PK = el.OwnerDocument.SelectSingleNode("/Data").Attributes["DetailPrimaryKey"].Value;
            }
            else
            {
                RetailMessageBox.ShowWarning("配置文件中没有配置子表主键！");
                return;
            }
            frmSavingCardNO frmSavingCardNO = new frmSavingCardNO(objGrid, PK, false,  OperateType.DataInput);
            //核身份卡信息
            frmSavingCardNO.OnLineGetMultiCardInfoHandler = new frmSavingCardNO.OnLineGetMultiCardInfoDelegate(CardOnLineHelper.MulCardQuery);
            // Both online lookup delegates are bound to CardOnLineHelper.MulCardQuery overloads,
            // and SaleBack is false, so the dialog runs for input rather than a sales return.
            frmSavingCardNO.OnlineGetMultiCardInfoExHandler = new frmSavingCardNO.OnLineGetMultiCardInfoDelegateEx(CardOnLineHelper.MulCardQuery);
            frmSavingCardNO.SaleBack = false;
            frmSavingCardNO.ShowDialog();

            if (frmSavingCardNO.DialogResult == DialogResult.OK)
            {
                if (!frmSavingCardNO.CheckInputSerialNos())
                {
                    return;
                }
            }
        }

        /// <summary>
        /// 输入礼券号
        /// </summary>
        /// <param name="el"></param>
        /// <param name="srcControl"></param>
        public void InputUnSerialGiftToKen(System.Xml.XmlElement el, Control srcControl)
        {
            // Follows the same sequence of checks as InputSerialNo, with gift token messages and
            // the gift token dialog.
            Form frm = srcControl.FindForm();
            ExUltraGrid objGrid = HandleEventHelper.FindControl("NAME382", frm) as ExUltraGrid;

            HandleEvent.FilterEmptyRows(objGrid);

            DataSet ds = (DataSet)objGrid.DataSource;
            HandleEvent handle = new HandleEvent();
            if (ds == null)
            {
                RetailMessageBox.ShowWarning("没有录入的礼券号记录！");
                return;
            }
            DataTable dtDetail = ds.Tables[ApplicationConstraints.DetailTableName];
            if (dtDetail == null || dtDetail.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning("没有录入的礼券号记录！");
                return;
            }
            if (objGrid.CurrentRowIndex == -1)
            {
                RetailMessageBox.ShowWarning("请选择要录入的礼券号记录！");
                return;
            }

            string szTipInfo = "";
            if (!handle.CanDoNextOperation(handle.GetCurrentRow(objGrid.CurrentRowIndex, dtDetail), el, ref szTipInfo))
            {
                RetailMessageBox.ShowWarning("不能进行录入礼券号操作" + szTipInfo);
                return;
            }

            string PK = string.Empty;
            if (el.OwnerDocument.SelectSingleNode("/Data").Attributes["DetailPrimaryKey"] != null)
            {
                PK = el.OwnerDocument.SelectSingleNode("/Data").Attributes["DetailPrimaryKey"].Value;
            }
            else
            {
                RetailMessageBox.ShowWarning("配置文件中没有配置子表主键！");
                return;
            }
            frmUnSerialGiftToKenNo frmUnSerialGiftToKenNo = new frmUnSerialGiftToKenNo(objGrid, PK, false,OperateType.DataInput);
            //核礼券卡信息
            frmUnSerialGiftToKenNo.OnlineGetMultiGiftToKenExHandler = new frmUnSerialGiftToKenNo.OnLineGetMultiGiftToKenDelegateEx(SNOnlineOperator.GetGiftTokenInfo);
            // Token details are looked up online through SNOnlineOperator.GetGiftTokenInfo, with
            // SaleBack false as in the card dialog.
            frmUnSerialGiftToKenNo.SaleBack = false;
            frmUnSerialGiftToKenNo.ShowDialog();

            // As with the other dialogs, the entered numbers are checked only after OK, and the
            // method ends either way.
            if (frmUnSerialGiftToKenNo.DialogResult == DialogResult.OK)
            {
                if (!frmUnSerialGiftToKenNo.CheckInputSerialNos())
                {
                    return;
                }
            }
        }
    }
}
