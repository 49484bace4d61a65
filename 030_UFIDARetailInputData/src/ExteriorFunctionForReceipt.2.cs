/*
 * Handles the receipt form's external-method events: each public handler receives the sending
 * control and an ExternalMethodCallArgs, and either validates input or recomputes detail rows in
 * place. Validators return false only after showing a warning, usually after moving focus or the
 * grid selection to the offending field or row. Recalculators write into the detail DataTable,
 * either "DTDetail" behind grid "NAME382" or the one from args.HandleEvent, and most loops skip
 * Deleted and Detached rows. The private helpers build SQL text with values passed through
 * EscapeSqlValue and run it on Common.SysPara.ConnectionString to sum stock, sum sales for a lunar
 * date, or collect batch keys for comparison.
 */
using System;
using System.Collections;
using System.Text;
using System.Data;
namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// 收货单外部方法类
    /// </summary>
    public partial class ExteriorFunctionForReceipt
    {
        /// <summary>
        /// 数量检查（数量不能为0）
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool QuantityCheck(object sender, UFIDA.Retail.Components.ExternalMethodCallArgs args)
        {
            // The config node's FieldName attribute names the control that holds the quantity; an
            // empty result falls back to the flotQuantity control.
            string strColumnName = Common.Tools.GetStringAttribute(args.ConfigNode, "FieldName");
            if (strColumnName.Equals(""))
            {
                strColumnName = "flotQuantity";
            }
            // The sender is expected to be a Control hosted on a form, because the quantity
            // control is searched for on that form.
            System.Windows.Forms.Control c = sender as System.Windows.Forms.Control;
            System.Windows.Forms.Form objForm = c.FindForm();

            UFIDA.Retail.Components.IValueControl objQuantity = Components.HandleEventHelper.FindControl(strColumnName, objForm) as UFIDA.Retail.Components.IValueControl;
            // If the form has no such value control, the check passes instead of blocking the
            // save.
            if (objQuantity == null)
                return true;
            double dblQuantity = Common.Tools.GetDblColumnValue(objQuantity.ControlValue);
            // Only an exact zero is rejected; any non-zero value, including a negative one,
            // passes.
            if (dblQuantity == 0)
            {
                // The quantity control is taken to be an ExNumbericText so that focus can be put
                // back into it before the warning is shown.
                UFIDA.Retail.Components.ExNumbericText txt = objQuantity as UFIDA.Retail.Components.ExNumbericText;
                txt.TextBox.Focus();//解决焦点未获取问题
                txt.SetFocus();
                Common.RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0032);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 检查是否输入范围
        /// </summary>
        /// <param name="p_objSender"></param>
        /// <param name="p_objArgs"></param>
        /// <returns></returns>
        public bool CheckInputItemRange(object sender, UFIDA.Retail.Components.ExternalMethodCallArgs args)
        {
            // Every input is accepted; this check always returns true.
            return true;
        }

        /// <summary>
        /// 增加换算库存的操作
        /// </summary>
        /// <param name="p_objSender"></param>
        /// <param name="p_objArgs"></param>
        public void StockQuantity(object sender, UFIDA.Retail.Components.ExternalMethodCallArgs args)
        {
            // The detail grid is looked up by name on the main form, and its DataSource must be a
            // DataSet that contains the "DTDetail" table.
            Components.frmMain objFrm = args.HandleEvent.InitFormClass.MainForm as Components.frmMain;
            UFIDA.Retail.Components.ExUltraGrid dg = Components.HandleEventHelper.FindControl("NAME382", objFrm) as UFIDA.Retail.Components.ExUltraGrid;
            System.Data.DataSet dtSour = dg.DataSource as System.Data.DataSet;
            System.Data.DataTable dt = dtSour.Tables["DTDetail"];
            string strItemID = "";
            for (int i = 0; i < dt.Rows.Count; i++)
            {

                // Deleted rows are skipped because reading their current values throws, and
                // Detached rows are not part of the table's live data.
                if (dt.Rows[i].RowState != System.Data.DataRowState.Deleted && dt.Rows[i].RowState != System.Data.DataRowState.Detached)
                {
                    strItemID = Common.Tools.GetStringColumnValue(dt.Rows[i]["fchrItemID"]);
                    // Rows without an item ID are left unchanged, including their flotMoney.
                    if (!strItemID.Equals(""))
                    {
                        // Unit conversion runs only when the table has both unit columns;
                        // otherwise only the stock quantity is refreshed.
                        if (dt.Columns.Contains("fchrUnitID") && dt.Columns.Contains("fchrRMUnitID"))
                        {
                            // Quantities are converted only when the two units differ and flotRate
                            // is non-zero; the non-zero rate also keeps the division in the else
                            // branch from dividing by zero.
                            if (Common.Tools.GetStringColumnValue(dt.Rows[i]["fchrUnitID"]) != Common.Tools.GetStringColumnValue(dt.Rows[i]["fchrRMUnitID"]) && Common.Tools.GetDblColumnValue(dt.Rows[i]["flotRate"]) != 0)
                            {
                                // The column being edited decides the direction of conversion:
                                // with flotRate 12, entering flotRMUnitQuantity 2 sets
                                // flotQuantity to 24, while entering flotQuantity 36 sets
                                // flotRMUnitQuantity to 3.
                                if (dg.CurrentColumnValue == "flotRMUnitQuantity")
                                {
                                    // The summed ItemStocks quantity is scaled by the same rate,
                                    // so stock is expressed the same way as flotQuantity.
                                    dt.Rows[i]["flotStockQuantity"] = RowsStocks(dt.Rows[i]) * Common.Tools.GetDblColumnValue(dt.Rows[i]["flotRate"]);
                                    dt.Rows[i]["flotQuantity"] = Common.Tools.GetDblColumnValue(dt.Rows[i]["flotRMUnitQuantity"]) * Common.Tools.GetDblColumnValue(dt.Rows[i]["flotRate"]);
                                }
                                else
                                {
                                    dt.Rows[i]["flotStockQuantity"] = RowsStocks(dt.Rows[i]) * Common.Tools.GetDblColumnValue(dt.Rows[i]["flotRate"]);
                                    dt.Rows[i]["flotRMUnitQuantity"] = Common.Tools.GetDblColumnValue(dt.Rows[i]["flotQuantity"]) / Common.Tools.GetDblColumnValue(dt.Rows[i]["flotRate"]);
                                }

                            }
                            else
                            {
                                // When the units match or the rate is zero, the two quantity
                                // columns are copied one to one with no scaling.
                                if (dg.CurrentColumnValue == "flotRMUnitQuantity")
                                {
                                    dt.Rows[i]["flotStockQuantity"] = RowsStocks(dt.Rows[i]);
                                    dt.Rows[i]["flotQuantity"] = Common.Tools.GetDblColumnValue(dt.Rows[i]["flotRMUnitQuantity"]);
                                }
                                else
                                {
                                    dt.Rows[i]["flotStockQuantity"] = RowsStocks(dt.Rows[i]);
                                    dt.Rows[i]["flotRMUnitQuantity"] = dt.Rows[i]["flotQuantity"];
                                }
                            }
                        }
                        else
                        {
                            dt.Rows[i]["flotStockQuantity"] = RowsStocks(dt.Rows[i]);
                        }
                        // Money is recomputed after the conversions so that it uses the updated
                        // flotQuantity; for example, 24 × quote price 1.5 = 36.
                        dt.Rows[i]["flotMoney"] = Common.Tools.GetDblColumnValue(dt.Rows[i]["flotQuantity"]) * Common.Tools.GetDblColumnValue(dt.Rows[i]["flotQuotePrice"]);
                    }
                }
            }
        }

        /// <summary>
        /// 增加批量修改农历数量的操作
        /// </summary>
        /// <param name="p_objSender"></param>
        /// <param name="p_objArgs"></param>
        public void BatchModifyLunarQuantity(object sender, UFIDA.Retail.Components.ExternalMethodCallArgs args)
        {
        }
        /// <summary>
        /// 增加批量修改农历数量的操作
        /// </summary>
        /// <param name="p_objSender"></param>
        /// <param name="p_objArgs"></param>
        public void ModifyLunarQuantity(DataRow dr)
        {
            // Recalculates a single detail row: its stock quantity, its out and required
            // quantities scaled by flotRate, and its lunar quantity. Unlike StockQuantity, it
            // reads fchrUnitID, fchrRMUnitID and flotRate without first checking that those
            // columns exist, so the table must contain them.
            string strItemID = "";
            if (dr.RowState != System.Data.DataRowState.Deleted && dr.RowState != System.Data.DataRowState.Detached)
            {
                strItemID = Common.Tools.GetStringColumnValue(dr["fchrItemID"]);
                if (!strItemID.Equals(""))
                {
                    if (Common.Tools.GetStringColumnValue(dr["fchrUnitID"]) != Common.Tools.GetStringColumnValue(dr["fchrRMUnitID"]) && Common.Tools.GetDblColumnValue(dr["flotRate"]) != 0)
                    {
                        // Stock is scaled by the rate only when the units differ and the rate is
                        // non-zero, using the same rule as StockQuantity.
                        dr["flotStockQuantity"] = RowsStocks(dr) * Common.Tools.GetDblColumnValue(dr["flotRate"]);
                    }
                    else
                    {
                        dr["flotStockQuantity"] = RowsStocks(dr);
                    }

                    // The out quantity is derived only when the column exists and holds a non-zero
                    // value; for example, 3 out units × rate 6 gives flotOutQuantity 18.
                    if (dr.Table.Columns.Contains("flotOutUnitQuantity") && Common.Tools.GetDblColumnValue(dr["flotOutUnitQuantity"]) != 0)
                    {
                        if (Common.Tools.GetStringColumnValue(dr["fchrUnitID"]) != Common.Tools.GetStringColumnValue(dr["fchrRMUnitID"]) && Common.Tools.GetDblColumnValue(dr["flotRate"]) != 0)
                        {
                            dr["flotOutQuantity"] = Common.Tools.GetDblColumnValue(dr["flotOutUnitQuantity"]) * Common.Tools.GetDblColumnValue(dr["flotRate"]);
                        }
                        else
                        {
                            dr["flotOutQuantity"] = dr["flotOutUnitQuantity"];
                        }
                    }

                    // This runs only when flotRequiredQuantity is already non-zero, and then
                    // overwrites it from flotRequiredUnitQuantity, scaled by the rate when the
                    // units differ.
                    if (dr.Table.Columns.Contains("flotRequiredQuantity") && Common.Tools.GetDblColumnValue(dr["flotRequiredQuantity"]) !=0)
                    {
                        if (Common.Tools.GetStringColumnValue(dr["fchrUnitID"]) != Common.Tools.GetStringColumnValue(dr["fchrRMUnitID"]) && Common.Tools.GetDblColumnValue(dr["flotRate"]) != 0)
                        {
                            dr["flotRequiredQuantity"] = Common.Tools.GetDblColumnValue(dr["flotRequiredUnitQuantity"]) * Common.Tools.GetDblColumnValue(dr["flotRate"]);
                        }
                        else
                        {
                            dr["flotRequiredQuantity"] = dr["flotRequiredUnitQuantity"];
                        }
                    }
                    if (dr.Table.Columns.Contains("flotLunarQuantity"))
                    {
                        // The lunar quantity is stored as text formatted with FormatQuantity, and
                        // a zero sum is stored as an empty string so the cell shows blank.
                        double dblLunarQuantity = GetLunarQuantityValue(dr);
                        if (dblLunarQuantity != 0)
                        {
                            if (Common.Tools.GetStringColumnValue(dr["fchrUnitID"]) != Common.Tools.GetStringColumnValue(dr["fchrRMUnitID"]) && Common.Tools.GetDblColumnValue(dr["flotRate"]) != 0)
                            {
                                dr["flotLunarQuantity"] = (GetLunarQuantityValue(dr) * Common.Tools.GetDblColumnValue(dr["flotRate"])).ToString(Common.SysPara.FormatQuantity());
                            }
                            else
                            {
                                dr["flotLunarQuantity"] = GetLunarQuantityValue(dr).ToString(Common.SysPara.FormatQuantity());
                            }
                        }
                        else
                        {
                            dr["flotLunarQuantity"] = "";
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Doubles every single quote so the value can sit inside a '...' SQL literal (O'Neil
        /// becomes O''Neil); null becomes an empty string.
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            return value == null ? "" : value.Replace("'", "''");
        }

        /// <summary>
        /// Sums flotQuantity in ItemStocks for the row's item, narrowed by each non-empty fchrFree1
        /// to fchrFree10 value. An empty free value adds no filter, so it matches any stored value.
        /// The row must have all ten fchrFree columns.
        /// </summary>
        private double RowsStocks(DataRow objRow)
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append("Select Sum(flotQuantity) as flotQuantity From ItemStocks  WITH(NoLock)  where ");
            strSql.AppendFormat(" fchrItemID='{0}'", EscapeSqlValue(objRow["fchrItemID"].ToString()));
            string strColName = "fchrFree";
            string strColValue = "";
            // Free columns are numbered 1 to 10 inclusive; for example, fchrFree2 = "Red" appends
            // " And fchrFree2='Red'".
            for (int i = 1; i <= 10; i++)
            {
                strColValue = Common.Tools.GetStringColumnValue(objRow[strColName + i.ToString()]);
                if (!strColValue.Equals(""))
                {
                    strSql.AppendFormat(" And {0}='{1}'", strColName + i.ToString(), EscapeSqlValue(strColValue));
                }
            }
            DataSet objDs = Utility.SqlAccess.ExecuteDataset(Common.SysPara.ConnectionString, CommandType.Text, strSql.ToString());
            double dblStocks = 0;
            // The scalar is read only when the query returned a row; otherwise the stock stays 0.
            if (objDs.Tables[0].Rows.Count > 0)
            {
                dblStocks = Common.Tools.GetDblColumnValue(objDs.Tables[0].Rows[0]["flotQuantity"]);
            }
            return dblStocks;
        }

        /// <summary>
        /// 匹配U8SCM的批次产品入库
        /// </summary>
        /// <param name="p_objSender"></param>
        /// <param name="p_objArgs"></param>
        /// <returns></returns>
        public bool CheckBatchProduceForU8SCM(object sender, UFIDA.Retail.Components.ExternalMethodCallArgs args)
        {
            // The grid and its "DTDetail" table are fetched before the early exits, so the grid
            // "NAME382" must exist on the source form even when the check is skipped.
            Components.HandleEvent objHandleEven = args.HandleEvent;
            Components.ExUltraGrid dg = Components.HandleEventHelper.FindControl("NAME382", objHandleEven.SourceForm) as UFIDA.Retail.Components.ExUltraGrid;
            System.Data.DataSet dtSour = (DataSet)dg.DataSource;
            System.Data.DataTable dt = dtSour.Tables["DTDetail"];
            // The batch check is skipped entirely when BackSystem is "DRP860" or when
            // ProductManageType is off.
            if (Common.SysPara.GetString("BackSystem").Equals("DRP860"))
            {
                return true;
            }
            if (!Common.SysPara.GetBoolean("ProductManageType"))
            {
                return true;
            }
            // The check set-out ID label is required, because its value selects the previously
            // stored batch records.
            Components.ExLabel objCheckSetoutID = Components.HandleEventHelper.FindControl("fchrCheckSetoutID", (sender as System.Windows.Forms.Control).FindForm()) as UFIDA.Retail.Components.ExLabel;
            string strCheckSetoutID = objCheckSetoutID.ControlValue;
            bool blnBatch = false;
            string strRealStocksID = "";
            // The real-stocks ID control is optional; without it the ID stays empty and no
            // existing real-stocks record is excluded from the lookup.
            UFIDA.Retail.Components.IValueControl objRealStocksID = Components.HandleEventHelper.FindControl("fchrRealStocksID", (sender as System.Windows.Forms.Control).FindForm()) as UFIDA.Retail.Components.IValueControl;
            if (objRealStocksID != null)
            {
                strRealStocksID = objRealStocksID.ControlValue;
            }
            // The helper returns four parallel lists in a fixed order (hash, code, produce date,
            // tag), so the same index j refers to the same stored record in each.
            ArrayList arrOldRealStock = GetOldRealStockHashCode(strCheckSetoutID, strRealStocksID);
            ArrayList arrOldRealStockHashCode = arrOldRealStock[0] as ArrayList;
            ArrayList arrOldRealStockBatchCode = arrOldRealStock[1] as ArrayList;
            ArrayList arrOldRealStockRequireDate = arrOldRealStock[2] as ArrayList;
            ArrayList arrOldTag = arrOldRealStock[3] as ArrayList;

            // These are two parallel lists (hash and produce date) that cover only the grid's live
            // batch rows.
            ArrayList arrSelectGrid = GetNewHashCode(dt);
            ArrayList arrNewRealStockHashCode = arrSelectGrid[0] as ArrayList;
            ArrayList arrNewRealStockRequireDate = arrSelectGrid[1] as ArrayList;
            int iHashCode = 0;
            int iTag = 0;
            string strDate = "";
            string strSecondate = "";
            string strOldsSecondate = "";
            string strItemCode = "";
            string strItemName = "";
            // Each live batch row must agree on produce date with every grid batch row that has
            // the same key, and then with every stored record that has that key. The first
            // mismatch selects the row, warns, and returns false.
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                if (dt.Rows[i].RowState != System.Data.DataRowState.Deleted && dt.Rows[i].RowState != System.Data.DataRowState.Detached)
                {
                    blnBatch = Common.Tools.GetBoolColumnValue(dt.Rows[i]["fbitBatch"]);
                    if (blnBatch)
                    {
                        strSecondate = dt.Rows[i]["fdtmProduceDate"].ToString();
                        if (!strSecondate.Equals(""))
                        {
                            // The time part is dropped by splitting the culture-formatted DateTime
                            // text at its first space; the helpers do the same, so both sides
                            // compare date strings in one format.
                            strSecondate = Common.Tools.GetDateTime((dt.Rows[i]["fdtmProduceDate"]).ToString()).ToString().Split(" ".ToCharArray())[0];
                        }
                        // The key is computed from item ID, batch code and the ten free columns in
                        // lower case, the same way GetNewHashCode builds its list, so a row always
                        // matches its own entry.
                        iHashCode = GetRowHashCode(dt.Rows[i]);
                        for (int j = 0; j < arrNewRealStockHashCode.Count; j++)
                        {
                            if ((int)arrNewRealStockHashCode[j] == iHashCode)
                            {
                                strDate = arrNewRealStockRequireDate[j].ToString();
                                if (strDate != strSecondate)
                                {
                                    // The selection is cleared and only the offending row is
                                    // selected and made current, so the user lands on it when the
                                    // warning closes.
                                    dg.UnSelectAll();
                                    dg.Select(i);
                                    dg.CurrentRowIndex = i;
                                    strItemCode = dt.Rows[i]["fchrItemCode"].ToString();
                                    strItemName = dt.Rows[i]["fchrItemName"].ToString();
                                    Common.RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0033, strItemCode, strItemName));
                                    return false;
                                }
                            }
                        }
                        // IndexOf compares the boxed ints by value, so this test only decides
                        // whether any stored record has the same key before the full scan below.
                        if (arrOldRealStockHashCode.Count != 0 && arrOldRealStockHashCode.IndexOf((int)iHashCode) != -1)
                        {
                            for (int j = 0; j < arrOldRealStockHashCode.Count; j++)
                            {
                                if ((int)arrOldRealStockHashCode[j] == iHashCode)
                                {
                                    strOldsSecondate = arrOldRealStockRequireDate[j].ToString();
                                    if (strOldsSecondate != strSecondate)
                                    {
                                        dg.Select(i);
                                        dg.CurrentRowIndex = i;
                                        strItemCode = dt.Rows[i]["fchrItemCode"].ToString();
                                        strItemName = dt.Rows[i]["fchrItemName"].ToString();
                                        // The tag was stored as text; 0 marks a check set-out
                                        // record and 1 a real-stocks record, and this selects
                                        // message 0034 or 0035.
                                        iTag = Common.Tools.GetIntColumnValue(arrOldTag[j].ToString());
                                        if (iTag == 0)
                                        {
                                            Common.RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0034, arrOldRealStockBatchCode[j].ToString(), strItemCode, strItemName));
                                        }
                                        else
                                        {
                                            Common.RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0035, arrOldRealStockBatchCode[j].ToString(), strItemCode, strItemName));
                                        }
                                        return false;
                                    }
                                }
                            }
                        }

                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Collects the batch records already stored for the check set-out: check set-out details
        /// are tagged 0 and other real-stocks details are tagged 1, and only rows with a non-empty
        /// batch code are included. The UNION joins both sources into one result, and the current
        /// real-stocks ID, when given, is excluded so the form is not compared with its own saved
        /// copy.
        /// </summary>
        private ArrayList GetOldRealStockHashCode(string fchrCheckSetoutID, string fchrRealStocksID)
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" Select * from (select intTag=0,fchrItemID,fchrCode,fdtmProduceDate,(IsNull(fchrBatchCode,'')+");
            strSql.Append(" IsNull(fchrFree1,'')+");
            strSql.Append(" IsNull(fchrFree2,'')+IsNull(fchrFree3,'')+IsNull(fchrFree4,'')+IsNull(fchrFree5,'')+IsNull(fchrFree6,'')+");
            // NULL parts become '' before they are concatenated, so a missing free value adds
            // nothing to the key, the same as an empty grid cell.
            strSql.Append(" IsNull(fchrFree7,'')+IsNull(fchrFree8,'')+IsNull(fchrFree9,'')+IsNull(fchrFree10,'')) as fchrHashCode");
            strSql.Append(" from CheckSetout INNER JOIN CheckSetoutDetail ON  CheckSetout.fchrCheckSetoutID = CheckSetoutDetail.fchrCheckSetoutID");
            strSql.AppendFormat(" where  IsNull(fchrBatchCode,'')<>'' And CheckSetout.fchrCheckSetoutID='{0}' ", EscapeSqlValue(fchrCheckSetoutID));
            strSql.Append(" ");
            strSql.Append(" UNION ");
            strSql.Append(" select intTag=1,fchrItemID,fchrCode,fdtmProduceDate,(IsNull(fchrBatchCode,'')+");
            strSql.Append(" IsNull(fchrFree1,'')+");
            strSql.Append(" IsNull(fchrFree2,'')+IsNull(fchrFree3,'')+IsNull(fchrFree4,'')+IsNull(fchrFree5,'')+IsNull(fchrFree6,'')+");
            strSql.Append(" IsNull(fchrFree7,'')+IsNull(fchrFree8,'')+IsNull(fchrFree9,'')+IsNull(fchrFree10,'')) as fchrHashCode from RealStocksDetail,RealStocks ");
            strSql.AppendFormat(" where RealStocks.fchrRealStocksID=RealStocksDetail.fchrRealStocksID And IsNull(fchrBatchCode,'')<>'' And fchrCheckSetoutID='{0}' ", EscapeSqlValue(fchrCheckSetoutID));
            if (!fchrRealStocksID.Equals(""))
            {
                strSql.AppendFormat(" And RealStocks.fchrRealStocksID<>'{0}' ", EscapeSqlValue(fchrRealStocksID));
            }
            // Ordering by item does not affect matching, because the caller scans every entry.
            strSql.Append(") as tempTable order by fchrItemID;");
            DataTable dt = Utility.SqlAccess.ExecuteDataset(Common.SysPara.ConnectionString, CommandType.Text, strSql.ToString()).Tables[0];
            ArrayList arrOldHashCode = new ArrayList();
            ArrayList arrOldBatchCode = new ArrayList();
            ArrayList arrOldRequireDate = new ArrayList();
            ArrayList arrOldTag = new ArrayList();
            string strItemID = "";
            string strBatchCode = "";
            int iHashCode = 0;
            string strDate = "";
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                // Lower-casing the item ID plus the concatenated batch and free values gives the
                // same string GetRowHashCode builds for a grid row, so equal keys produce equal
                // hash values.
                strItemID = dt.Rows[i]["fchrItemID"].ToString().ToLower();
                strBatchCode = dt.Rows[i]["fchrHashCode"].ToString().ToLower();
                strItemID += strBatchCode;
                iHashCode = strItemID.GetHashCode();
                arrOldHashCode.Add(iHashCode);
                arrOldBatchCode.Add(dt.Rows[i]["fchrCode"].ToString());
                strDate = dt.Rows[i]["fdtmProduceDate"].ToString();
                if (!strDate.Equals(""))
                {
                    // The produce date is cut to its date part in the same way as the grid side,
                    // and an empty date stays "".
                    strDate = Common.Tools.GetDateTime((dt.Rows[i]["fdtmProduceDate"]).ToString()).ToString().Split(" ".ToCharArray())[0];
                }
                arrOldRequireDate.Add(strDate);
                arrOldTag.Add(dt.Rows[i]["intTag"].ToString());
            }
            // The element order (hash, code, date, tag) is relied on by index in
            // CheckBatchProduceForU8SCM.
            return new ArrayList { arrOldHashCode, arrOldBatchCode, arrOldRequireDate, arrOldTag };
        }

        /// <summary>
        /// Builds hash and produce-date lists for the grid's live rows flagged fbitBatch, in row
        /// order; non-batch rows are left out.
        /// </summary>
        private ArrayList GetNewHashCode(DataTable dtGrid)
        {
            bool blnBatch = false;
            ArrayList arrNewRealStockHashCode = new ArrayList();
            ArrayList arrNewRealStockRequireDate = new ArrayList();
            string strDate = "";
            for (int i = 0; i < dtGrid.Rows.Count; i++)
            {
                if (dtGrid.Rows[i].RowState != System.Data.DataRowState.Deleted && dtGrid.Rows[i].RowState != System.Data.DataRowState.Detached)
                {
                    blnBatch = Common.Tools.GetBoolColumnValue(dtGrid.Rows[i]["fbitBatch"]);
                    if (blnBatch)
                    {
                        strDate = dtGrid.Rows[i]["fdtmProduceDate"].ToString();
                        if (!strDate.Equals(""))
                        {
                            strDate = Common.Tools.GetDateTime((dtGrid.Rows[i]["fdtmProduceDate"]).ToString()).ToString().Split(" ".ToCharArray())[0];
                        }
                        arrNewRealStockHashCode.Add(GetRowHashCode(dtGrid.Rows[i]));
                        arrNewRealStockRequireDate.Add(strDate);
                    }
                }
            }
            return new ArrayList { arrNewRealStockHashCode, arrNewRealStockRequireDate };
        }

        /// <summary>
        /// The key is the item ID, the batch code and fchrFree1 to fchrFree10 concatenated,
        /// lower-cased and hashed; for example, item "A1", batch "b7", free1 "X" and the rest empty
        /// gives "a1b7x".
        /// </summary>
        private int GetRowHashCode(DataRow objRow)
        {
            string strItemID = Common.Tools.GetStringColumnValue(objRow["fchrItemID"]);
            string strBatchCode = Common.Tools.GetStringColumnValue(objRow["fchrBatchCode"]);
            StringBuilder strHashCode = new StringBuilder();
            strHashCode.Append(strItemID);
            strHashCode.Append(strBatchCode);
            for (int k = 1; k <= 10; k++)
            {
                strHashCode.Append(Common.Tools.GetStringColumnValue(objRow["fchrFree" + k.ToString()]));
            }
            return strHashCode.ToString().ToLower().GetHashCode();
        }

        /// <summary>
        /// 应单据日期刷新需求时间
        /// </summary>
        /// <param name="p_objSender"></param>
        /// <param name="p_objArgs"></param>
        public void FullRequireDate(object sender, UFIDA.Retail.Components.ExternalMethodCallArgs args)
        {
            // A sender whose Tag is "1" suppresses the refresh completely.
            System.Windows.Forms.Control c = sender as System.Windows.Forms.Control;
            if (c.Tag != null && c.Tag.ToString() == "1")
            {
                return;
            }
            System.Windows.Forms.Form objForm = c.FindForm();
            // One hidden zero-width label per form holds the event state in its Tag across calls,
            // and it is created on first use.
            System.Windows.Forms.Label lblChange = new System.Windows.Forms.Label();//确认是否激活dategroup值改变
            if (objForm.Controls.ContainsKey("ValueChanged"))
            {
                lblChange = objForm.Controls["ValueChanged"] as System.Windows.Forms.Label;
            }
            else
            {
                lblChange.Name = "ValueChanged";
                lblChange.Tag = 0;
                lblChange.Width = 0;
                lblChange.Visible = false;
                objForm.Controls.Add(lblChange);
            }
            // A DropDown event only marks the state as 1 and returns, so ValueChanged events
            // raised while the list is open are ignored until CloseUp resets it.
            if (args.ConfigNode.ParentNode.Name.Equals("DropDown"))//文本框下筛选数据
            {
                lblChange.Tag = 1;
                return;
            }
            // A ValueChanged event is ignored while the state reads as true, which is state 1 set
            // by DropDown.
            if (args.ConfigNode.ParentNode.Name.Equals("ValueChanged") && lblChange.Tag != null && Common.Tools.GetBoolColumnValue(lblChange.Tag))
            {
                return;
            }
            if (args.ConfigNode.ParentNode.Name.Equals("CloseUp"))
            {
                lblChange.Tag = 0;
            }
            // State "2" is consumed once: it is reset to 0 and this call makes no update.
            if (lblChange.Tag.ToString() == "2")
            {
                lblChange.Tag = 0;
                return;
            }
            UFIDA.Retail.Components.IValueControl objRequireDate = Components.HandleEventHelper.FindControl("fdtmTempRequireDate", objForm) as UFIDA.Retail.Components.IValueControl;
            DateTime dtCompareDate = Common.Tools.GetDateTime(objRequireDate.ControlValue);
            DataTable dt = args.HandleEvent.GetDetailTable();
            Components.IValueControl objDate = Components.HandleEventHelper.FindControl("fdtmDate", objForm) as UFIDA.Retail.Components.IValueControl;
            // The bill date is reduced to its date part before the comparison, so a require date
            // on the same day is not treated as earlier.
            DateTime dtBilldate = Common.Tools.GetDateTime(objDate.ControlValue.Split(" ".ToCharArray())[0]);
            objRequireDate = Components.HandleEventHelper.FindControl("fdtmTempRequireDate", objForm) as UFIDA.Retail.Components.IValueControl;
            DateTime dtRequireDate = Common.Tools.GetDateTime(dtCompareDate.ToString().Split(" ".ToCharArray())[0]);
            int iCompareValue = dtRequireDate.CompareTo(dtBilldate);
            // With no detail table or no rows, there is nothing to refresh.
            if (dt == null)//注释：add 为修改父类dataaccess加的保护！
            {
                return;
            }
            if (dt.Rows.Count == 0)
            {
                return;
            }
            // A require date earlier than the bill date only shows warning 0028 and leaves the
            // rows unchanged.
            if (iCompareValue.Equals(-1))
            {
                Common.RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0028);
                return;
            }
            // The rows are overwritten only after the user answers Yes.
            System.Windows.Forms.DialogResult dtResult = Common.RetailMessageBox.ShowQuestion(UFIDA_Retail_InputData.RES_STR_INFO_0036);
            if (dtResult == System.Windows.Forms.DialogResult.Yes)
            {
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    if (dt.Rows[i].RowState != System.Data.DataRowState.Deleted && dt.Rows[i].RowState != System.Data.DataRowState.Detached)
                    {
                        // fdtmRequireDate must be written first, because both the lunar date and
                        // GetLunarQuantityValue read it back from the row.
                        dt.Rows[i]["fdtmRequireDate"] = dtCompareDate.ToString(Common.SysPara.FormatDate());
                        if (dt.Columns.Contains("fdtmLunarRequireDate"))
                        {
                            dt.Rows[i]["fdtmLunarRequireDate"] = GetNLRequireDateValue(dt.Rows[i]["fdtmRequireDate"].ToString());
                            double dblQuantity = GetLunarQuantityValue(dt.Rows[i]);
                            if (dblQuantity == 0)
                            {
                                dt.Rows[i]["flotLunarQuantity"] = "";
                            }
                            else
                            {
                                // A zero lunar sum is stored as an empty string; any other sum is
                                // formatted with FormatQuantity.
                                dt.Rows[i]["flotLunarQuantity"] = GetLunarQuantityValue(dt.Rows[i]).ToString(Common.SysPara.FormatQuantity());
                            }
                        }
                    }
                }
            }
        }

        #region 农历数量及农历日期
        /// <summary>
        /// 获取农历数量
        /// </summary>
        /// <param name="objRow"></param>
        /// <returns></returns>
        public double GetLunarQuantityValue(DataRow objRow)
        {
            // One SQL batch first fills any null RetailVouch.fdtmLunarDate and then sums sale
            // quantities; ExecuteScalar reads the first value of the first result set, which the
            // UPDATE does not produce, so the result is the sum. The window is the single lunar
            // day one month before the row's require date converted to lunar, counting only
            // vouchers with ftinState 1, fbitNegative 0 and fchrCode other than 'LS' or 'TH'.
            StringBuilder strSql = new StringBuilder();
            string strRequireDate = objRow["fdtmRequireDate"].ToString();
            DateTime dtmLunar = GetLunarRequireDateValueByDate(strRequireDate);
            // AddMonths(-1) keeps the day of month and clamps it when the earlier month is
            // shorter; the date part of the culture-formatted text becomes the day bound.
            string strLunarDate = dtmLunar.AddMonths(-1).ToString().Split(new char[] { ' ' })[0];
            strSql.Append("update RetailVouch Set fdtmLunarDate=dbo.f_ConvertSolarToLunar(fdtmDate,0) ");
            strSql.Append("where fdtmLunarDate is null;");
            strSql.Append("Select sum(flotQuantity) from RetailVouchDetail With(NOLOCK) INNER JOIN RetailVouch With(NOLOCK) ON  ");
            strSql.Append("dbo.RetailVouch.fchrRetailVouchID = dbo.RetailVouchDetail.fchrRetailVouchID  Where ");
            strSql.AppendFormat("fchrItemID='{0}' ", EscapeSqlValue(objRow["fchrItemID"].ToString()));
            strSql.AppendFormat("And fdtmLunarDate>='{0}' ", strLunarDate);
            // The upper bound adds 23:59:59 so that every time on that day is included.
            strSql.AppendFormat("And fdtmLunarDate<='{0} 23:59:59' ", strLunarDate);
            strSql.Append(" And IsNull(ftinState,0)=1  AND fbitNegative=0 AND fchrCode<>'LS' AND fchrCode<>'TH' ");
            for (int i = 1; i <= 10; i++)
            {
                // All ten free columns must match exactly, with NULL read as ''; this differs from
                // RowsStocks, where an empty free value matches anything.
                strSql.AppendFormat(" And IsNull(fchrFree{0},'')='{1}' ", i.ToString(), EscapeSqlValue(objRow["fchrFree" + i.ToString()].ToString()));
            }
            object objValue = Utility.SqlAccess.ExecuteScalar(Common.SysPara.ConnectionString, CommandType.Text, strSql.ToString());
            return Common.Tools.GetDblColumnValue(objValue);
        }
        /// <summary>
        /// 根据阳历日期获取农历日期-fdtmLunarRequireDate不再维护农历日期
        /// </summary>
        /// <param name="fdtmRequireDate">阳历日期</param>
        /// <returns>农历日期</returns>
        private DateTime GetLunarRequireDateValueByDate(string fdtmRequireDate)
        {
            StringBuilder strSql = new StringBuilder();
            // Mode 0 of f_ConvertSolarToLunar is used here, and only the date part of its result
            // is parsed into a DateTime.
            strSql.AppendFormat("select dbo.f_ConvertSolarToLunar('{0}',0) ", EscapeSqlValue(fdtmRequireDate));
            object objValue = Utility.SqlAccess.ExecuteScalar(Common.SysPara.ConnectionString, CommandType.Text, strSql.ToString());
            return Common.Tools.GetDateTime(objValue.ToString().Split(" ".ToCharArray())[0]);

        }
        /// <summary>
        /// 根据阳历日期获取农历日期
        /// </summary>
        /// <param name="fdtmTempRequireDate"></param>
        /// <returns></returns>
        internal string GetNLRequireDateValue(string fdtmTempRequireDate)
        {
            StringBuilder strSql = new StringBuilder();
            // Mode 1 of the same database function is used, and its result is returned as raw
            // text, which FullRequireDate stores in fdtmLunarRequireDate.
            strSql.AppendFormat("select dbo.f_ConvertSolarToLunar('{0}',1) ", EscapeSqlValue(fdtmTempRequireDate));
            object objValue = Utility.SqlAccess.ExecuteScalar(Common.SysPara.ConnectionString, CommandType.Text, strSql.ToString());
            return objValue.ToString();
        }
        #endregion

        /// <summary>
        /// 检查需求时间的合法性：需求时间应在单据日期之后
        /// </summary>
        /// <param name="p_objSender"></param>
        /// <param name="p_objArgs"></param>
        /// <returns></returns>
        public bool CheckRequireDate(object sender, UFIDA.Retail.Components.ExternalMethodCallArgs args)
        {
            // Uses the same date-only comparison as FullRequireDate: a require date on or after
            // the bill date passes, and only an earlier one fails.
            System.Windows.Forms.Control c = sender as System.Windows.Forms.Control;
            System.Windows.Forms.Form objForm = c.FindForm();

            UFIDA.Retail.Components.IValueControl objRequireDate = Components.HandleEventHelper.FindControl("fdtmTempRequireDate", objForm) as UFIDA.Retail.Components.IValueControl;
            DateTime dtCompareDate = Common.Tools.GetDateTime(objRequireDate.ControlValue);
            Components.IValueControl objDate = Components.HandleEventHelper.FindControl("fdtmDate", objForm) as UFIDA.Retail.Components.IValueControl;
            DateTime dtBilldate = Common.Tools.GetDateTime(objDate.ControlValue.Split(" ".ToCharArray())[0]);
            objRequireDate = Components.HandleEventHelper.FindControl("fdtmTempRequireDate", objForm) as UFIDA.Retail.Components.IValueControl;
            DateTime dtRequireDate = Common.Tools.GetDateTime(dtCompareDate.ToString().Split(" ".ToCharArray())[0]);
            int iCompareValue = dtRequireDate.CompareTo(dtBilldate);
            if (iCompareValue.Equals(-1))
            {
                // The require date control is selected and focused before the warning, so the user
                // can correct it right away.
                Components.HandleEventHelper.FindControl("fdtmTempRequireDate", objForm).Select();
                Components.HandleEventHelper.FindControl("fdtmTempRequireDate", objForm).Focus();
                Common.RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0028);
                return false;
            }
            return true;
        }

        #region 参数VIPMinusAllowInsertItem，为true时允许POS录入商品，否则不允许。

        /// <summary>
        /// 参数VIPMinusAllowInsertItem，为true时允许POS录入商品，否则不允许。
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool VIPMinusAllowInsertItem(object sender, UFIDA.Retail.Components.ExternalMethodCallArgs args)
        {
            // A false system parameter blocks the item entry and shows warning 0037; true passes
            // silently.
            bool result = Common.SysPara.GetBoolean("VIPMinusAllowInsertItem");
            if (!result)
            {
                Common.RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0037);
            }
            return result;
        }

        #endregion

        #region 判断消费记录选择收货需求日期为空时弹出警告

        /// <summary>
        /// 消费记录选择收货需求日期为空时弹出警告
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckVipMinusRecordsSelected(object sender, UFIDA.Retail.Components.ExternalMethodCallArgs args)
        {
            bool flag = true;
            // The config node must carry a DateControlName attribute naming the date control to
            // check.
            string dateControlName = args.ConfigNode.Attributes["DateControlName"].Value;
            System.Windows.Forms.Control c = sender as System.Windows.Forms.Control;
            System.Windows.Forms.Form objForm = c.FindForm();
            UFIDA.Retail.Components.IValueControl objRequireDate = Components.HandleEventHelper.FindControl(dateControlName, objForm) as UFIDA.Retail.Components.IValueControl;
            // A null or empty date value fails the check with warning 0038.
            if (string.IsNullOrEmpty(objRequireDate.ControlValue))
            {
                Common.RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0038);
                flag = false;
            }
            return flag;
        }

        #endregion

        #region 退货数量不得大于原单数量，退货金额不得大于原单金额
        /// <summary>
        /// 退货数量不得大于原单数量，退货金额不得大于原单金额
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool ItemReturnQuantityCompare(object sender, UFIDA.Retail.Components.ExternalMethodCallArgs args)
        {
            // Each row is compared with its original values: flotQuantity against
            // flotTempQuantity, then flotMoney against flotTempMoney. The first row that exceeds
            // either one is selected and reported with a 1-based number, so when i = 2 has
            // quantity 6 against an original 5, row 3 is reported with limit 5.
            UFIDA.Retail.Components.ExUltraGrid dg = args.HandleEvent.GetDataGrid();
            System.Data.DataTable dt = args.HandleEvent.GetDetailTable();
            double dblOldQuantity = 0;
            double dblOldMoney = 0;
            double dblQuantity = 0;
            double dblMoney = 0;
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                dblOldQuantity = Common.Tools.GetDblColumnValue(dt.Rows[i]["flotTempQuantity"]);
                dblQuantity = Common.Tools.GetDblColumnValue(dt.Rows[i]["flotQuantity"]);

                dblOldMoney = Common.Tools.GetDblColumnValue(dt.Rows[i]["flotTempMoney"]);
                dblMoney = Common.Tools.GetDblColumnValue(dt.Rows[i]["flotMoney"]);

                // Quantity is checked before money, so a row that exceeds both is reported only
                // for quantity.
                if (dblQuantity > dblOldQuantity)
                {
                    dg.UnSelectAll();
                    dg.Select(i);
                    dg.CurrentRowIndex = i;
                    Common.RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0039, (i + 1), dblOldQuantity.ToString(Common.SysPara.FormatQuantity())));
                    return false;
                }
                if (dblMoney > dblOldMoney)
                {
                    dg.UnSelectAll();
                    dg.Select(i);
                    dg.CurrentRowIndex = i;
                    Common.RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0040, (i + 1), dblOldMoney.ToString(Common.SysPara.FormatMoney())));
                    return false;
                }
            }
            return true;
        }
        #endregion
    }
}
