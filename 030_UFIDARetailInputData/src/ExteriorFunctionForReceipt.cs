/*
 * Supplies the external methods that receipt and voucher forms call by name, each taking the
 * sender control and an ExternalMethodCallArgs carrying the form's HandleEvent and XML config
 * node. Most methods locate the owning form, pull its grids and DataSet, and validate or adjust
 * detail rows, returning false to stop the calling action after showing a message. Several methods
 * only attach Form.Shown handlers, so their real work runs later, once controls and bound data
 * exist. Stock-check methods merge missing detail rows and serial numbers into the form's DataSet,
 * and the scale hookup writes net weight into the current detail row. Database access goes through
 * SqlAccess with SysPara.ConnectionString.
 */
using System;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.NPos.DigitalScale;
using System.Data;
using UFIDA.Retail.Utility;
using System.Collections;
using UFIDA.Retail.Business.Common;
using System.Text;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// 各种单据共用的外部方法
    /// </summary>
    public partial class ExteriorFunctionForReceipt
    {
        /// <summary>
        /// 针对"修改提货券条码"功能，单击删除按钮后，提货券中的changeNo状态将更过为"未发货"
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool UpdateChangeNoStatus(object sender, ExternalMethodCallArgs args)
        {
            // The voucher list lives in the list page grid, not the detail grid, so the selected
            // voucher is read from ListGrid's inner DataGrid.
            ExPageGrid exPage_HandHorizontal = args.HandleEvent.InitFormClass.ListGrid as ExPageGrid;
            ExUltraGrid exGrid_List = exPage_HandHorizontal.DataGrid;

            DataSet ds_CurrentData = exGrid_List.DataSource as DataSet;

            // A negative index means no list row is selected, so the delete is refused before any
            // table is touched.
            if (exGrid_List.CurrentRowIndex < 0)
            {
                RetailMessageBox.ShowExclamation("请选择要删除的数据！");
                return false;
            }

            // When the bound DataSet has no voucher table there is nothing to release, and the
            // method falls through to return true.
            if (ds_CurrentData.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                DataTable dt = ds_CurrentData.Tables[ApplicationConstraints.DetailTableName];   //单据 
                DataTable dtDetail = ds_CurrentData.Tables["InOutVouchDetail"];                 //其他出库单的商品明细

                // An empty voucher table lets the delete proceed without any change-number work.
                if (dt.Rows.Count == 0)
                {
                    return true;
                }

                string strErrMsg = string.Empty;
                // The selected grid index is used directly as the DataTable row index, so grid
                // order and table order must match.
                DataRow dr_Curr = dt.Rows[exGrid_List.CurrentRowIndex];
                //获取单据的ID，用于自单据明细中取出提货券对应的Changeno。
                string strInOutVouchID = Tools.GetStringColumnValue(dr_Curr["其他出库ID"]);
                string strVouchCode = Tools.GetStringColumnValue(dr_Curr["单据号"]);
                // dtChangeNo gathers one (group ID, change number) pair per detail line of this
                // voucher and is the table handed to the online status update.
                DataTable dtChangeNo = new DataTable();
                dtChangeNo.Columns.Add("fchrGroupID", typeof(string));
                dtChangeNo.Columns.Add("fchrChangeNo", typeof(string));
                // Every detail line whose fchrInOutVouchid equals the selected voucher's ID is
                // picked from InOutVouchDetail; e.g. a voucher with three lines, two holding
                // change numbers, yields two rows in dtChangeNo.
                DataRow[] dataRows1 = dtDetail.Select("fchrInOutVouchid = '" + strInOutVouchID + "'");

                if (dataRows1 != null && dataRows1.Length > 0)
                {
                    foreach (DataRow dr in dataRows1)
                    {
                        // Lines without a change number are left out, so only coupon-linked lines
                        // are sent.
                        if (Tools.GetStringColumnValue(dr["fchrChangeNo"]) != string.Empty)
                        {
                            DataRow drChangeNo = dtChangeNo.NewRow();
                            drChangeNo["fchrGroupID"] = Tools.GetStringColumnValue(dr["fchrGroupID"]);
                            drChangeNo["fchrChangeNo"] = Tools.GetStringColumnValue(dr["fchrChangeNo"]);
                            dtChangeNo.Rows.Add(drChangeNo);
                        }
                    }
                }
                // The business date passed to the online call is parsed from the 单据日期 column of
                // the table's first row.
                DateTime dtBusiness = Convert.ToDateTime(Tools.GetStringColumnValue(dt.Rows[0]["单据日期"]));
                if (dtChangeNo != null && dtChangeNo.Rows.Count > 0) 
                {
                    // The status change is sent only while BusinessHelper reports a connection;
                    // with no connection this block is skipped and the method still reaches return
                    // true.
                    if (BusinessHelper.IsConnecttion())
                    {
                        ChangeNoOnlineOperator.OnlineSetChangeNo(ChangeNoOperationType.OtherInputDelete, dtBusiness,
                                                                 SysPara.GetString("StoreId"), strInOutVouchID, strVouchCode, dtChangeNo, ref strErrMsg);
                        // A non-empty error text filled through the ref parameter means the server
                        // update failed, so it is shown and the delete is refused.
                        if (strErrMsg != string.Empty)
                        {
                            RetailMessageBox.ShowExclamation(strErrMsg);
                            return false;
                        }
                    }
                }
                else 
                {
                    // This branch runs when no line of the selected voucher carries a change
                    // number; it shows the message and returns false.
                    RetailMessageBox.ShowExclamation("门店离线时不能使用提货券");
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// 提货券，数量一致性检查
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckTHQuantity(object sender, ExternalMethodCallArgs args)
        {
            // Starts true so the check passes for lines that are not linked to a pickup coupon
            // group.
            bool result = true;

            Control control = sender as Control;
            Form form = control.FindForm();

            // The grid row at CurrentRowIndex holds the quantity originally recorded for the line,
            // which is the value the edited quantity is compared against.
            ExUltraGrid exGrid = args.HandleEvent.InitFormClass.DGrid;
            DataSet ds_main = exGrid.DataSource as DataSet;
            DataTable dt = ds_main.Tables[ApplicationConstraints.DetailTableName];
            DataRow dr = dt.Rows[exGrid.CurrentRowIndex];

            // The editable quantity and group ID are read from the detail form's controls, not
            // from the grid row.
            Form detailForm = args.HandleEvent.InitFormClass.DetailForm;
            ExNumbericText quantity = HandleEventHelper.FindControl("flotQuantity", detailForm) as ExNumbericText;
            ExTextBox groupId = HandleEventHelper.FindControl("fchrGroupID", detailForm) as ExTextBox;

            // Only lines with a group ID are locked; an empty group ID skips the comparison
            // entirely.
            if (!string.IsNullOrEmpty(groupId.ControlValue))
            {
                // Quantities are compared as doubles; e.g. a stored 2 and a typed 3 show the
                // warning with the stored value formatted by SysPara.FormatQuantity and return
                // false.
                if (Tools.GetDblColumnValue(quantity.ControlValue) != Tools.GetDblColumnValue(dr["flotQuantity"]))
                {
                    RetailMessageBox.ShowWarning(
                        string.Format("商品{0}的数量必须为{1}！", dr["fchritemname"],
                                      Tools.GetDblColumnValue(dr["flotQuantity"]).ToString(SysPara.FormatQuantity())));
                    result = false;
                }
            }
            return result;
        }

        /// <summary>
        /// 删除当前行(针对有提货券的情况)
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool DeleteCurrentLineForTHQ(object sender, ExternalMethodCallArgs args)
        {
            // Returns true on every path that does not throw, so the caller always continues after
            // the row is removed.
            bool result = true;

            Control control = sender as Control;
            Form form = control.FindForm();

            ExUltraGrid exGrid = args.HandleEvent.InitFormClass.DGrid;
            DataSet ds_main = exGrid.DataSource as DataSet;
            DataTable dt = ds_main.Tables[ApplicationConstraints.DetailTableName];
            // DataRow.Delete marks a loaded row as Deleted so the change can be saved, while a row
            // added since the last AcceptChanges is removed from the table at once.
            dt.Rows[exGrid.CurrentRowIndex].Delete();

            return result;
        }

        /// <summary>
        /// 作废单据：预售订单
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool ItemRequireDatCompare(object sender, ExternalMethodCallArgs args)
        {
            // The result is taken entirely from UtilityOperate.BillDateOrCloseOffDateCompare
            // applied to the named control's value.
            bool result = false;
            //运算控件属性
            string dateControlName = args.ConfigNode.Attributes["DateControlName"].Value;
            //取得父窗体对象
            Control control = sender as Control;
            // The date control is located by the name given in the DateControlName attribute of
            // the config node, searched within the sender's form.
            Form form = control.FindForm();
            //通过属性获得要运算的值
            IValueControl control_values = HandleEventHelper.FindControl(dateControlName, form) as IValueControl;
            result = UFIDA.Retail.InputData.UtilityOperate.BillDateOrCloseOffDateCompare(control_values.ControlValue);

            return result;
        }

        /// <summary>
        /// 检查是否已经完成了单头的必输项
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckRequireDef(object sender, ExternalMethodCallArgs args)
        {
            // Holds the current field name so the loop can build both the lookup query and the
            // control name from it.
            string strUserDefCode = "";
            try
            {
                Control control = sender as Control;
                Form form = control.FindForm();
                // Checks the sixteen header custom fields fchrRequireVouchCDef1 to
                // fchrRequireVouchCDef16 in order and stops at the first one that is required but
                // left empty.
                for (int i = 1; i <= 16; i++)
                {
                    strUserDefCode = "fchrRequireVouchCDef" + i.ToString();
                    // fbitInput is read only for fields marked used; a field with no matching row
                    // gives null and is skipped.
                    string strSql = "select fbitInput from RMUserDefBase where fchrDicDbName='" + strUserDefCode + "' and fbitUsed=1";
                    object objRequireDef = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql);
                    // A bit column read through ExecuteScalar comes back as a Boolean, whose
                    // ToString is "True", so only required fields go on to the value check.
                    if (objRequireDef != null && objRequireDef.ToString() == "True")
                    {
                        IValueControl control_value = HandleEventHelper.FindControl(strUserDefCode, form) as IValueControl;
                        string controlValue = control_value.ControlValue;
                        // Both null and the empty string count as missing input.
                        if ((controlValue == null) || (controlValue.Equals("")))
                        {
                            // A second query fetches the field's display caption (fchrItem) so the
                            // message names the field the user sees.
                            strSql = "select fchrItem from RMUserDefBase where fchrDicDbName='" + strUserDefCode + "' and fbitUsed=1";
                            objRequireDef = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql);
                            RetailMessageBox.ShowExclamation(string.Format("项{0}为必输项！", objRequireDef.ToString()));
                            return false;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure, including a missing control or a null caption, is logged and
                // treated as a failed check, so the save does not continue.
                Logger.WriteLine(ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 作废单据：预售单(实收日期明细必须<=预售单日期明细且单头日期>=今天)
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool ItemHopeDateAttention(object sender, ExternalMethodCallArgs args)
        {
            // Stays false when the voucher date is later than the receive date, the one branch
            // that ends without returning directly.
            bool result = false;
            //运算控件属性
            string dateControlName = args.ConfigNode.Attributes["DateControlName"].Value;
            //取得父窗体对象
            Control control = sender as Control;
            Form form = control.FindForm();

            //通过传入的dateControlName属性获得对应字段的值
            IValueControl control_valuesActual = HandleEventHelper.FindControl(dateControlName, form) as IValueControl;

            //单据的作废日期
            IValueControl control_values = HandleEventHelper.FindControl("fdtmDate", form) as IValueControl;

            // The voucher date comes from the fdtmDate control and the receive date from the
            // control named in DateControlName.
            DateTime cancelBillDate, receiveDate, currentDate;
            DateTime submitDate = Tools.GetDateTime(control_values.ControlValue);
            // Formatting with SysPara.FormatDate and parsing again drops the time part, so both
            // dates compare at day level.
            cancelBillDate = Tools.GetDateTime(submitDate.ToString(SysPara.FormatDate()));

            DateTime date = Tools.GetDateTime(control_valuesActual.ControlValue);
            receiveDate = Tools.GetDateTime(date.ToString(SysPara.FormatDate()));

            // DateTime.Today carries no time part, matching the trimmed dates above.
            currentDate = DateTime.Today;
            
            //单据作废日期
            DateTime oldBillDate = cancelBillDate.Date;
            // Case one: a voucher date later than the receive date, e.g. voucher on day 10 and
            // receive on day 8, shows the RES_STR_INFO_0028 warning and fails.
            if (oldBillDate.CompareTo(receiveDate) > 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0028);
            }
            else if (receiveDate.Date.CompareTo(currentDate) > 0)
            {
                // Case two: a receive date after today passes without asking.
                result = true;
            }
            else
            {
                // Case three: a receive date on or before today asks the RES_STR_INFO_0029
                // question with No as the default button; answering No fails the check and any
                // other answer passes.
                if (System.Windows.Forms.DialogResult.No == RetailMessageBox.ShowQuestion(UFIDA_Retail_InputData.RES_STR_INFO_0029, MessageBoxDefaultButton.Button2))
                    return false;
                return true;
            }

            return result;
        }

        /// <summary>
        /// 用于创建当前时间
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public DateTime CreateBillDate(object sender, ExternalMethodCallArgs args)
        {
            //给出当前日期。门店参数。结账点参数。
            return Tools.CreateBillDate();
        }
        #region 设置实盘日期为当前最大日期
        /// <summary>
        /// 设置实盘日期为当前最大日期
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void SetCheckDate(object sender, ExternalMethodCallArgs args)
        {
            // The date control is filled in Form_SetCheckDate on the form's Shown event, when the
            // form's controls exist and are populated.
            Control control = sender as Control;
            Form form = control.FindForm();
            form.Shown += new EventHandler(Form_SetCheckDate);
        }

        public void Form_SetCheckDate(object sender, EventArgs e)
        {
            Control control = sender as Control;
            Form form = control.FindForm();
            // A ProfitAndLossDate parameter of 0 selects filling the check date automatically; any
            // other value leaves the control as it is.
            int iSetType = SysPara.GetInteger("ProfitAndLossDate");
            if (iSetType == 0)
            {
                ExDatePicker edp = HandleEventHelper.FindControl("fdtmCheckSetoutDate", form) as ExDatePicker;
                // Splitting the default DateTime string at spaces and keeping the first piece
                // leaves only the date part, dropping the time.
                edp.ControlValue = Tools.CreateBillDate().ToString().Split(" ".ToCharArray())[0];
            }
        }
        #endregion
        #region 设置实盘日期为当前最大日期
        /// <summary>
        /// 设置实盘日期为当前最大日期
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void SetCheckDateDif(object sender, ExternalMethodCallArgs args)
        {
            // Same Shown-event deferral as SetCheckDate, but Form_SetCheckDateDif also merges
            // difference rows and loads serial numbers.
            Control control = sender as Control;
            Form form = control.FindForm();
            form.Shown += new EventHandler(Form_SetCheckDateDif);
        }

        /// <summary>
        /// Runs once the form is shown: sets the check date, adds stock-check lines missing from
        /// the current document, then attaches serial numbers as a DTSerialNo table.
        /// </summary>
        public void Form_SetCheckDateDif(object sender, EventArgs e)
        {
            Control control = sender as Control;
            Form form = control.FindForm();
            int iSetType = SysPara.GetInteger("ProfitAndLossDate");
            if (iSetType == 0)
            {
                ExDatePicker edp = HandleEventHelper.FindControl("fdtmCheckSetoutDate", form) as ExDatePicker;
                // Unlike Form_SetCheckDate, the full DateTime string including time is written to
                // the control.
                edp.ControlValue = Tools.CreateBillDate().ToString();
            }

            // The stock-check ID on the label selects which check's detail lines are compared in
            // SetCheckSetoutDif.
            ExLabel elFchrCheckSetoutID = HandleEventHelper.FindControl("fchrCheckSetoutID", form) as ExLabel;
            string fchrCheckSetoutID = elFchrCheckSetoutID.ControlValue;

            ExUltraGrid exGridMain = HandleEventHelper.FindControl("NAME382", form) as ExUltraGrid;
            DataTable objTable = (exGridMain.DataSource as DataSet).Tables["DTDetail"];
            // Rows merged here have zero counted quantity, so they appear as full differences in
            // the detail table.
            SetCheckSetoutDif(fchrCheckSetoutID, objTable);
            
            //如果开启序列号管理，则关联序列号，修改盘点单，重新计算差额情况同添加的情况
            #region 序列号相关
            DataSet ds = exGridMain.DataSource as DataSet;
            //SerialNo数据，需要重新拉取
            string strReceiptDetailID = string.Empty;
            // Collects the detail IDs of every row that has one into a quoted, comma-separated
            // list, doubling single quotes; e.g. IDs a and b give 'a','b', after the trailing
            // comma is trimmed.
            foreach (DataRow dRow in objTable.Rows)
            {
                if ((dRow["fchrRealStocksDetailID"]!=DBNull.Value)&&(dRow["fchrRealStocksDetailID"].ToString() != String.Empty))
                    strReceiptDetailID += string.Format("'{0}',", dRow["fchrRealStocksDetailID"].ToString().Replace("'", "''"));
            }
            if (strReceiptDetailID.Length > 0)
                strReceiptDetailID = strReceiptDetailID.Substring(0, strReceiptDetailID.Length-1);

            string strSql = string.Empty;
            // With no IDs the query uses a condition that is never true, so an empty table with
            // the same columns is still produced and DTSerialNo always exists.
            if (strReceiptDetailID.Length > 0)
            {
                strSql = "select fchrID,fchrSN,fchrReceiptID,fchrReceiptDetailID "
                            + "from RealSerialNO where fchrReceiptDetailID in ({0})";
                strSql = string.Format(strSql, strReceiptDetailID);
            }
            else
            {
                strSql = "select fchrID,fchrSN,fchrReceiptID,fchrReceiptDetailID "
                            + "from RealSerialNO where 1!=1";
            }
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
            dt.TableName = "DTSerialNo";
            // The DataSet must not already hold a table named DTSerialNo, because
            // DataSet.Tables.Add rejects a duplicate table name.
            ds.Tables.Add(dt);
            #endregion
        }


        /// <summary>
        /// Returns a DataSet of three tables for one stock-check ID: keys of its own detail lines,
        /// keys of all lines in ViewCheckSetoutAll, and full display rows for its own lines with
        /// item data joined.
        /// </summary>
        private DataSet GetCheckSetoutDifByID(string fchrCheckSetoutID)
        {
            // Single quotes are doubled because the ID is embedded in the SQL text.
            string safeCheckSetoutID = fchrCheckSetoutID == null ? null : fchrCheckSetoutID.Replace("'", "''");
            StringBuilder sbSql = new StringBuilder();
            // fchrHashCode joins batch code, production date (cast to text, with a fixed date
            // standing in for null) and the ten free fields into one string, so lines differing in
            // any of these get different keys.
            sbSql.Append(" select fchrItemID,(IsNull(fchrBatchCode,'')+cast(IsNull(fdtmProduceDate,'1990-01-01')as nvarchar(50))+");
            sbSql.Append(" cast(IsNull(fdtmProduceDate,'1990-01-01')as nvarchar(50))+IsNull(fchrFree1,'')+");
            sbSql.Append(" IsNull(fchrFree2,'')+IsNull(fchrFree3,'')+IsNull(fchrFree4,'')+IsNull(fchrFree5,'')+IsNull(fchrFree6,'')+");
            sbSql.Append(" IsNull(fchrFree7,'')+IsNull(fchrFree8,'')+IsNull(fchrFree9,'')+IsNull(fchrFree10,'')) as fchrHashCode from CheckSetoutDetail ");
            sbSql.AppendFormat(" where fchrCheckSetoutID='{0}'", safeCheckSetoutID);
            sbSql.Append(" order by fchrItemID;");
            // The second table uses the same key expression against ViewCheckSetoutAll, so keys
            // from the two tables are directly comparable.
            sbSql.Append(" select fchrItemID,(IsNull(fchrBatchCode,'')+cast(IsNull(fdtmProduceDate,'1990-01-01')as nvarchar(50))+");
            sbSql.Append(" cast(IsNull(fdtmProduceDate,'1990-01-01')as nvarchar(50))+IsNull(fchrFree1,'')+");
            sbSql.Append(" IsNull(fchrFree2,'')+IsNull(fchrFree3,'')+IsNull(fchrFree4,'')+IsNull(fchrFree5,'')+IsNull(fchrFree6,'')+");
            sbSql.Append(" IsNull(fchrFree7,'')+IsNull(fchrFree8,'')+IsNull(fchrFree9,'')+IsNull(fchrFree10,'')) as fchrHashCode from ViewCheckSetoutAll ");
            sbSql.AppendFormat(" where fchrCheckSetoutID='{0}'", safeCheckSetoutID);
            sbSql.Append(" order by fchrItemID;");
            // The third table is sorted by fchrItemID like the first, so row i of each describes
            // the same detail line for SetCheckSetoutDif.
            sbSql.Append(" select  fchrCode, CheckSetout.fchrCheckSetoutID, fchrMemo, fbitCheck, fchrBatchCode, fdtmProduceDate,fdtmProduceDate as fdtmInvalidDate,");
            sbSql.Append(" fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6,");
            // flotQuantity is set to 0 so merged rows carry no counted quantity against their book
            // quantity in flotAccountQuantity.
            sbSql.Append(" fchrFree7, fchrFree8, flotQuantity=0,flotAccountQuantity,fchrFree9, fchrFree10,");
            sbSql.Append(" fchrSpec, Item.fchrItemID, fchrItemName, fchrAddCode, fbitOTC, fchrLevel,");
            sbSql.Append(" CheckSetoutDetail.fbitFree1,CheckSetoutDetail.fbitFree2, CheckSetoutDetail.fbitFree3,  ");
            sbSql.Append(" CheckSetoutDetail.fbitFree4, CheckSetoutDetail.fbitFree5, CheckSetoutDetail.fbitFree6,");
            sbSql.Append(" CheckSetoutDetail.fbitFree7, CheckSetoutDetail.fbitFree8,fchrItemCode, fchrUnitID,");
            sbSql.Append(" fchrItemCDef1,fchrItemCDef2,fchrItemCDef3,fchrItemCDef4,fchrItemCDef5,fchrItemCDef6,");
            sbSql.Append(" fchrItemCDef7,fchrItemCDef8,fchrItemCDef9,fchrItemCDef10,fchrItemCDef11,fchrItemCDef12,");
            sbSql.Append(" fchrItemCDef13,fchrItemCDef14,fchrItemCDef15,fchrItemCDef16, fchrUnitName, flotQuotePrice, CheckSetoutDetail.fbitfree9, CheckSetoutDetail.fbitfree10, ");
            sbSql.Append(" fbitSpecial, fchrProducingArea, fbitBatch, fbitValidDay, fbitFree=''");
            sbSql.Append(" from CheckSetoutDetail,CheckSetout,Item ");
            sbSql.Append(" where Item.fchrItemID=CheckSetoutDetail.fchrItemID ");
            sbSql.Append(" And CheckSetout.fchrCheckSetoutID=CheckSetoutDetail.fchrCheckSetoutID ");
            sbSql.AppendFormat(" And CheckSetoutDetail.fchrCheckSetoutID='{0}'", safeCheckSetoutID);
            sbSql.Append("  order by CheckSetoutDetail.fchrItemID;");
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sbSql.ToString());
            return ds;
        }

        /// <summary>
        /// Finds the lines of this stock check whose item-plus-attributes key does not appear in
        /// ViewCheckSetoutAll and whose book quantity is non-zero, then merges those rows into the
        /// form's detail table.
        /// </summary>
        private void SetCheckSetoutDif(string fchrCheckSetoutID, DataTable objTable)
        {
            DataSet ds = GetCheckSetoutDifByID(fchrCheckSetoutID);
            DataTable dataCur = ds.Tables[0];
            DataTable dataRef = ds.Tables[1];
            DataTable dataAll = ds.Tables[2];
            ArrayList alIn = new ArrayList();
            int intHashCode = 0;
            string str = "";
            string strHashCode = "";
            // Builds the lookup list from the reference table; each key is the lowercased item ID
            // followed by the lowercased attribute string, reduced to its String.GetHashCode
            // value.
            for (int i = 0; i < dataRef.Rows.Count; i++)
            {
                str = dataRef.Rows[i]["fchrItemID"].ToString().ToLower();
                strHashCode = dataRef.Rows[i]["fchrHashCode"].ToString().ToLower();
                str = str + strHashCode;
                // Keys are compared by their int hash, not by the full string.
                intHashCode = str.GetHashCode();
                alIn.Add(intHashCode);
            }
            // Clone copies only the schema, so dtFilter starts empty with the third table's
            // columns.
            DataTable dtFilter = dataAll.Clone();
            for (int i = 0; i < dataCur.Rows.Count; i++)
            {
                str = dataCur.Rows[i]["fchrItemID"].ToString().ToLower();
                strHashCode = dataCur.Rows[i]["fchrHashCode"].ToString().ToLower();
                str = str + strHashCode;
                intHashCode = str.GetHashCode();
                // Row i of the first table is paired with row i of the third table; e.g. an item
                // key absent from the reference list with book quantity 5 is copied, while one
                // with book quantity 0 is skipped.
                if ((!alIn.Contains(intHashCode)&& Tools.GetDblColumnValue( dataAll.Rows[i]["flotAccountQuantity"])!=0))
                {
                    dtFilter.Rows.Add(dataAll.Rows[i].ItemArray);
                }
            }
            // preserveChanges is true and MissingSchemaAction.Ignore drops columns the form table
            // lacks, so merged rows take only the form's existing columns.
            objTable.Merge(dtFilter, true, MissingSchemaAction.Ignore);
        }

        /// <summary>
        /// Sorts the DTDetail rows by item code then RealStocksCode and rebinds the grid to a new
        /// DataSet holding only the sorted table.
        /// </summary>
        private void SetCheckSetoutDifDataSort(ExUltraGrid objGrid)
        {
            DataSet ds = objGrid.DataSource as DataSet;
            DataTable dtTemp = ds.Tables["DTDetail"];
            string orderStr = "";
            string str = "fchrItemCode,RealStocksCode";

            orderStr += str;

            //排序
            DataView dv = dtTemp.DefaultView;
            dv.Sort = orderStr;
            // DataView.ToTable copies rows in the view's sort order, giving a detached sorted
            // table.
            DataTable temTb = dv.ToTable();
            temTb.TableName = "DTDetail";
            DataSet temDs = new DataSet();
            temDs.Tables.Add(temTb);
            // The grid is bound to the new DataSet, so tables such as DTSerialNo in the old
            // DataSet are no longer on its DataSource.
            objGrid.DataBind(temDs,"DTDetail");
            // AcceptChanges after binding marks all copied rows unchanged, so the sorted data is
            // not seen as pending edits.
            temDs.AcceptChanges();
        }

        #endregion

        #region 取得扫描枪对应的对象,防止切换到列表取得ultragrid对象
        /// <summary>
        /// 取得扫描枪对应的对象,防止切换到列表取得ultragrid对象
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void SetSerialInfo(object sender, ExternalMethodCallArgs args)
        {
            Control control = sender as Control;
            Form form = control.FindForm();
            // Serial numbers are loaded in objForm_Shown when the form is shown; the scale setup
            // below runs immediately.
            form.Shown += new System.EventHandler(objForm_Shown);
            #region 关联电子秤
            System.Xml.XmlNode _node = args.ConfigNode;
            // The form's runtime type name selects this form's FormInitialized event node inside
            // the config XML.
            string formInitFlag = form.GetType().Name;
            string strNodePath = string.Format("/Data/Events/{0}/FormInitialized", formInitFlag);
            System.Xml.XmlNode fomrInitEvent = _node.SelectSingleNode(strNodePath);
            // The scale is set up only when that node exists and carries an OpenDigitalScale
            // attribute; otherwise the form's scale settings are left untouched.
            if (fomrInitEvent != null && fomrInitEvent.Attributes["OpenDigitalScale"] != null)
            {
                // The cast assumes the form is a frmMain, whose scale fields and handler are set
                // here.
                frmMain _mainForm = form as frmMain;
                _mainForm.openDigitalScale = Tools.GetBoolColumnValue(fomrInitEvent.Attributes["OpenDigitalScale"].Value); //是否开启电子秤
                if (_mainForm.openDigitalScale)
                {
                    //打开win串口
                    _mainForm.digitalScale = DigitalScaleFactory.GetInstanceByType();
                    // DigitalScaleFactory chooses the scale implementation; Open is called before
                    // the data handler is attached.
                    _mainForm.digitalScale.Open();

                    // Each weight reading is written into the current detail row's quantity,
                    // subject to the checks below.
                    _mainForm.DigitalScaleDataChangeHandler += delegate(object senderx, DigitalScaleEventArgs e)
                    {
                        frmMain mainForm = sender as frmMain;
                        DataSet ds_CurrentData = mainForm.ParentGrid.DataSource as DataSet;
                        // Readings are ignored when the grid has no rows or no current row.
                        if (ds_CurrentData.Tables[0].Rows.Count <= 0)
                        {
                            return;
                        }
                        int iMainRow = mainForm.ParentGrid.CurrentRowIndex;
                        if (iMainRow < 0)
                        {
                            return;
                        }

                        DataTable tempTable = ds_CurrentData.Tables["DTDetail"];
                        //判断商品是否为空，如果为空，则返回
                        if (Tools.GetStringColumnValue(tempTable.Rows[iMainRow]["fchrItemID"]) == "")
                        {
                            return;
                        }
                        //判断商品是否为非称重商品（已使用电子秤成功分析商品编码），如果是则返回
                        if (Tools.GetIntColumnValue(tempTable.Rows[iMainRow]["fintSaleType"]) == 1)
                        {
                            return;
                        }
                        // The net weight is rounded through the quantity format before use; e.g. a
                        // net reading of 1.2345 with a two-decimal format becomes 1.23.
                        double dblResult = Tools.GetDblColumnValue(Tools.ConvertToDouble(e.Net, 0).ToString(SysPara.FormatQuantity()));
                        // Zero or negative readings leave the existing quantity unchanged.
                        if (dblResult > 0)
                        {
                            tempTable.Rows[iMainRow]["flotQuantity"] = dblResult;
                        }
                    };
                }
            }
            #endregion
        }

        /// <summary>
        /// Loads the serial numbers for the current detail rows into a DTSerialNo table of the
        /// grid's DataSet, in the same way as Form_SetCheckDateDif.
        /// </summary>
        private void objForm_Shown(object sender, EventArgs e)
        {
            Control control = sender as Control;
            Form form = control.FindForm();

            ExUltraGrid exGridMain = HandleEventHelper.FindControl("NAME382", form) as ExUltraGrid;
            DataTable dt_Detail = (exGridMain.DataSource as DataSet).Tables["DTDetail"];

            // sender is the form itself here, because this handler is attached to Form.Shown.
            Form f = sender as Form;

            HandleEvent.FindControl("fchrInOutVouchID", f);
            HandleEvent.FindControl("fchrCode", f);

            //SerialNo数据，需要重新拉取
            DataSet ds = exGridMain.DataSource as DataSet;
            string strReceiptDetailID = string.Empty;
            // Builds the quoted, comma-separated ID list from fchrRealStocksDetailID, doubling
            // single quotes and skipping null or empty IDs.
            foreach (DataRow dRow in dt_Detail.Rows)
            {
                if ((dRow["fchrRealStocksDetailID"] != DBNull.Value) && (dRow["fchrRealStocksDetailID"].ToString() != String.Empty))
                    strReceiptDetailID += string.Format("'{0}',", dRow["fchrRealStocksDetailID"].ToString().Replace("'", "''"));
            }
            if (strReceiptDetailID.Length > 0)
                strReceiptDetailID = strReceiptDetailID.Substring(0, strReceiptDetailID.Length-1);
            string strSql = string.Empty;
            if (strReceiptDetailID.Length > 0)
            {
                strSql = "select fchrID,fchrSN,fchrReceiptID,fchrReceiptDetailID "
                            + "from RealSerialNO where fchrReceiptDetailID in ({0})";
                strSql = string.Format(strSql, strReceiptDetailID);
            }
            else
            {
                strSql = "select fchrID,fchrSN,fchrReceiptID,fchrReceiptDetailID "
                            + "from RealSerialNO where 1!=1";
            }
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
            dt.TableName = "DTSerialNo";
            // Adding fails if the DataSet already contains a table named DTSerialNo.
            ds.Tables.Add(dt);
        }
        #endregion

        #region 独立的批次和生产日期管理
        /// <summary>
        /// 独立的批次和生产日期管理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public bool BatchManage(object sender, Components.ExternalMethodCallArgs args)
        {
            //判断类型
            bool bSysBatchType = SysPara.GetBoolean("ProductManageType");
            // With ProductManageType off, batch checks are skipped and the caller continues.
            if (!bSysBatchType)
            {
                return true;
            }
            try
            {
                HandleEvent _handleEvent = args.HandleEvent;
                //从条件获得属性值
                ExUltraGrid DGrid = HandleEventHelper.FindControl("NAME382", _handleEvent.SourceForm) as ExUltraGrid;
                DataSet dt = (DataSet)DGrid.DataSource;
                DataTable dtCurrent = dt.Tables["DTDetail"];
                // Without an fchrItemID column the rows cannot be matched to items, so the check
                // passes.
                if (!dtCurrent.Columns.Contains("fchrItemID"))
                {
                    return true;
                }
                // BatchCodeField names the detail column holding the batch code; CheckProduceDate
                // set to "1" turns on the production-date consistency check.
                string batchCodeField = args.ConfigNode.Attributes["BatchCodeField"].Value;
                string check = Tools.GetStringAttribute(args.ConfigNode as XmlElement, "CheckProduceDate");
                DataRow drType;
                string strItemID = "";
                string strItemName = "";

                #region 判断批次非空

                for (int i = 0; i < dtCurrent.Rows.Count; i++)
                {
                    // Rows marked Deleted are skipped, since their values are no longer accessible
                    // as current data.
                    if (dtCurrent.Rows[i].RowState != DataRowState.Deleted)
                    {
                        strItemID = Tools.GetStringColumnValue(dtCurrent.Rows[i]["fchrItemID"]);
                        // One Item lookup per row supplies the batch flag, valid-day flag and item
                        // name; an unknown item returns null and the row is skipped.
                        drType = GetBatchCodeProduceDate(strItemID);
                        if (drType != null && dtCurrent.Columns.Contains(batchCodeField))
                        {
                            // A batch-managed item with an empty batch code fails the check.
                            if (Tools.GetBoolColumnValue(drType["fbitBatch"])
                                                       && (Tools.GetStringColumnValue(dtCurrent.Rows[i][batchCodeField]).Equals("")))
                            {
                                strItemName = Tools.GetStringColumnValue(drType["fchritemname"]);
                                // The offending row is selected and made current before the
                                // warning so the user lands on it.
                                DGrid.UnSelectAll();
                                DGrid.Select(i);
                                DGrid.CurrentRowIndex = i;
                                RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0030, strItemName));
                                return false;
                            }
                            // The production-date check applies only when the back system
                            // parameter is not DRP860, the item is both batch and valid-day
                            // managed, and CheckProduceDate is "1".
                            if (Tools.GetStringSysPara("BackSystem") != "DRP860"
                                && Tools.GetBoolColumnValue(drType["fbitBatch"]) && Tools.GetBoolColumnValue(drType["fbitValidDay"])
                                && check != null && check == "1")
                            {
                                StringBuilder sbCheckProduceDate = new StringBuilder();
                                // The filter matches other rows with the same item, the same ten
                                // free fields and the same batch code.
                                sbCheckProduceDate.AppendFormat(" fchritemid='{0}'", dtCurrent.Rows[i]["fchritemid"]);
                                sbCheckProduceDate.AppendFormat(" And IsNull(fchrFree1,'')='{0}'", dtCurrent.Rows[i]["fchrFree1"]);
                                sbCheckProduceDate.AppendFormat(" And IsNull(fchrFree2,'')='{0}'", dtCurrent.Rows[i]["fchrFree2"]);
                                sbCheckProduceDate.AppendFormat(" And IsNull(fchrFree3,'')='{0}'", dtCurrent.Rows[i]["fchrFree3"]);
                                sbCheckProduceDate.AppendFormat(" And IsNull(fchrFree4,'')='{0}'", dtCurrent.Rows[i]["fchrFree4"]);
                                sbCheckProduceDate.AppendFormat(" And IsNull(fchrFree5,'')='{0}'", dtCurrent.Rows[i]["fchrFree5"]);
                                sbCheckProduceDate.AppendFormat(" And IsNull(fchrFree6,'')='{0}'", dtCurrent.Rows[i]["fchrFree6"]);
                                sbCheckProduceDate.AppendFormat(" And IsNull(fchrFree7,'')='{0}'", dtCurrent.Rows[i]["fchrFree7"]);
                                sbCheckProduceDate.AppendFormat(" And IsNull(fchrFree8,'')='{0}'", dtCurrent.Rows[i]["fchrFree8"]);
                                sbCheckProduceDate.AppendFormat(" And IsNull(fchrFree9,'')='{0}'", dtCurrent.Rows[i]["fchrFree9"]);
                                sbCheckProduceDate.AppendFormat(" And IsNull(fchrFree10,'')='{0}'", dtCurrent.Rows[i]["fchrFree10"]);
                                sbCheckProduceDate.AppendFormat(" And IsNull(fchrBatchCode,'')='{0}'", dtCurrent.Rows[i]["fchrBatchCode"]);
                                // If this row has no production date, any row in the same group
                                // that has one counts as a conflict; otherwise any row whose date
                                // differs does, e.g. two lines of batch B1 dated differently.
                                if (string.IsNullOrEmpty(Tools.GetStringColumnValue(dtCurrent.Rows[i]["fdtmProduceDate"])))
                                {
                                    sbCheckProduceDate.Append(" And fdtmProduceDate IS NOT NULL");
                                }
                                else
                                {
                                    sbCheckProduceDate.AppendFormat(" And ISNULL(fdtmProduceDate,'') <> '{0}' ", Tools.GetStringColumnValue(dtCurrent.Rows[i]["fdtmProduceDate"]));
                                }
                                // DataTable.Select excludes deleted rows by default, and the
                                // current row never matches because its own date fails the date
                                // condition.
                                DataRow[] drs = dtCurrent.Select(sbCheckProduceDate.ToString());
                                if (drs != null && drs.Length > 0)
                                {
                                    DGrid.UnSelectAll();
                                    DGrid.Select(i);
                                    DGrid.CurrentRowIndex = i;
                                    RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0031, Tools.GetStringColumnValue(dtCurrent.Rows[i]["fchritemcode"]), Tools.GetStringColumnValue(dtCurrent.Rows[i]["fchritemname"])));
                                    return false;
                                }
                            }
                        }
                    }
                }
                #endregion
            }
            catch (Exception e)
            {
                // Failures are logged and the method still returns true, so an error does not
                // block the caller.
                Logger.WriteLine("[InputData.ExteriorFunctionForReceipt][BatchManage]" + e.ToString());
            }
            return true;
        }

        /// <summary>
        /// Returns the first Item row for the ID with fbitBatch, fchritemname and fbitValidDay, or
        /// null when there is no match or the query fails.
        /// </summary>
        private DataRow GetBatchCodeProduceDate(string fchrItemID)
        {
            DataRow drReturn = null;
            try
            {
                // Quotes in the item ID are doubled because it is embedded in the SQL text.
                string strSql = string.Format("select fbitBatch ,fchritemname,fbitValidDay from Item Where fchrItemID='{0}'", fchrItemID == null ? null : fchrItemID.Replace("'", "''"));
                DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSql);
                DataTable dt = ds.Tables[0];
                if (dt.Rows.Count > 0)
                {
                    drReturn = dt.Rows[0];
                }
            }
            catch
            {
                // Any exception is swallowed and reported as null, the same result as an unknown
                // item.
                drReturn = null;
            }
            return drReturn;
        }
        #endregion
        /// <summary>
        /// 判断是否是新录单
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool IsNewAdd(object sender, ExternalMethodCallArgs args)
        {
            Control control = sender as Control;
            Form form = control.FindForm();
            // A new voucher is recognised only by the form's caption equalling the
            // RES_STR_INFO_0170 resource text, so a changed caption changes the result.
            if (form.Text == UFIDA_Retail_InputData.RES_STR_INFO_0170)
            {
                return true;
            }
            return false;
        }
    }
}
