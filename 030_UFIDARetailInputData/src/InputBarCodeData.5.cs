/*
 * Fills reference figures for a requisition item and keeps a detail grid in step with its detail
 * form. ResetQuantity reads the item code from the form and runs one batch of three queries:
 * pending C20 in/out quantity, recent requisitions, and recent retail sales net of returns. It
 * writes an in-transit quantity and cumulative day and week totals into the day grid, converting
 * by the rate when the chosen unit differs from the reference unit, and GetSumFlotQuantity does
 * the date-window sums. The grid's current-cell handler copies the current row's use quantity into
 * the open detail form on requisition screens. The detail form's closing handler removes
 * GUID-tagged rows and trailing rows without an item from the parent grid's DTDetail table, and
 * may then disable the parent's date picker.
 */
using System;
using System.Data;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
namespace UFIDA.Retail.InputData
{
    public partial class InputBarCodeData
    {
        #region 录入单据调价功能

        /// <summary>
        /// Event entry point. The sender must be a control on the form that holds the item code
        /// label, the flotInTranQuantity box and the dataGridDay grid. Results go only to the
        /// in-transit box, the unit id and name controls and the day grid's DataSet; nothing is
        /// written back to the database.
        /// </summary>
        public void ResetQuantity(object sender, ExternalMethodCallArgs args)
        {
            // Any failure, such as a missing control turning a cast into null or a grid with fewer
            // than five rows, is only logged. The screen can then be left partly updated, because
            // the unit and in-transit values are written before the grid step.
            try
            {
                Control sendControl = sender as Control;
                Form fm = sendControl.FindForm();
                ExLabel itemCodeCtl = HandleEventHelper.FindControl("存货编码", fm) as ExLabel;
                // Single quotes are doubled because the item code is spliced directly into the SQL
                // text built below.
                string itemCode = Tools.GetStringColumnValue(itemCodeCtl.ControlValue).Replace("'", "''");
                StringBuilder strSql = new StringBuilder();
                // Result table 0 holds one row with the summed quantity of this item's C20 in/out
                // vouchers that are not flagged self or referenced. An aggregate without GROUP BY
                // always returns one row, and ISNULL turns an empty sum into 0, so Rows[0] read
                // below exists even when nothing matches.
                strSql.AppendFormat(@"SELECT ISNULL(SUM(flotQuantity),0) as flotQuantity FROM viewInOutVouch inner join InOutVouchDetail on viewInOutVouch.fchrInOutVouchID=InOutVouchDetail.fchrInOutVouchID  WHERE ((fchrVouchType = 'C20' AND fbitSelfVouch='0')  AND  fbitReferenced= '0') and fchrItemCode='{0}';", itemCode);
                // One timestamp is taken and reused for both date-bounded queries and for every
                // window sum below, so all figures share the same reference moment.
                DateTime nowTime = System.DateTime.Now;
                // Result table 1 lists the date and quantity of each requisition line for the item
                // whose type is not 1, dated within the last 43 days. That range covers the
                // earliest bound used below, midnight 42 days back. Dates are embedded with
                // DateTime.ToString(), so their text follows the current culture.
                strSql.AppendFormat(@"SELECT fdtmDate,flotQuantity FROM RequireVouch inner join RequireVouchDetail on RequireVouch.fchrRequireVouchID=RequireVouchDetail.fchrRequireVouchID  inner join Item on RequireVouchDetail.fchrItemID=Item.fchrItemID  WHERE ((ftinRequireType !=1) AND (  fdtmDate BETWEEN '{0}' AND '{1}')) and Item.fchrItemCode='{2}';", nowTime.AddDays(-43).ToString(),nowTime.ToString(), itemCode);
                // Result table 2 lists retail lines for the item in the same 43-day range. The
                // first half keeps lines passing the fbitNegative/fchrcode/fbitAllBackItem,
                // fbitECOrder and CASE = '0' filters, with quantity as stored. The UNION ALL half
                // adds the other fbitNegative group with quantity negated, so summing a window
                // nets the two against each other.
                strSql.AppendFormat(@"SELECT fdtmDate,flotQuantity FROM viewretailvouch inner join RetailVouchDetail on viewRetailVouch.fchrRetailVouchID=RetailVouchDetail.fchrRetailVouchID  inner join Item on RetailVouchDetail.fchrItemID=Item.fchrItemID  WHERE (((((fbitNegative=0 and fchrcode <> 'LS') OR (fbitNegative=2 AND fbitAllBackItem = 0)) AND fbitECOrder = 0) )  AND (  fdtmdate BETWEEN '{0}' AND '{1}')) and Item.fchrItemCode='{2}'   AND  case when (fbitnegative=0 and ftinState=1) then '0' when (fintpresellstate=6) then '1' when (fintpresellstate=0 and fbitnegative=1) then '3' Else  '2' end  = '0'  union all SELECT fdtmDate,(-flotQuantity) as flotQuantity  FROM viewretailvouch inner join RetailVouchDetail on viewRetailVouch.fchrRetailVouchID=RetailVouchDetail.fchrRetailVouchID  inner join Item on RetailVouchDetail.fchrItemID=Item.fchrItemID  WHERE ((((fbitNegative=1 and fchrcode <> 'TH') OR (fbitNegative=2 AND fbitAllBackItem = 1)) )  AND (  fdtmdate BETWEEN '{0}' AND '{1}')) and Item.fchrItemCode='{2}'   ", nowTime.AddDays(-43).ToString(), nowTime.ToString(), itemCode);

                // The three statements run as one batch, so ds.Tables[0], [1] and [2] follow the
                // statement order above. Reordering the SQL would shift every table index used
                // below.
                DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString,CommandType.Text, strSql.ToString());
                DataTable dtInOutVouch = ds.Tables[0];
                #region 计算使用量
                // These controls are looked up on args.HandleEvent.SourceForm, while the item
                // label, the in-transit box and the day grid come from fm.
                IValueControl fchrUnitIDCtl = HandleEventHelper.FindControl("fchrUnitID", args.HandleEvent.SourceForm) as IValueControl;
                IValueControl fchrUnitNameCtl = HandleEventHelper.FindControl("fchrUnitName", args.HandleEvent.SourceForm) as IValueControl;
                IValueControl fchrRMUnitIDCtl = HandleEventHelper.FindControl("fchrRMUnitID", args.HandleEvent.SourceForm) as IValueControl;
                Control flotRMUnitQuantityCtl = HandleEventHelper.FindControl("flotRMUnitQuantity", args.HandleEvent.SourceForm);
                Control fchrRequireVouchUnitIDCtl = HandleEventHelper.FindControl("fchrRequireVouchUnitID", args.HandleEvent.SourceForm);
                Control fchrRequireVouchUnitID1Ctl = HandleEventHelper.FindControl("fchrRequireVouchUnitID", args.HandleEvent.SourceForm);
                Control fchrRequireVouchUnitNameCtl = HandleEventHelper.FindControl("fchrRequireVouchUnitName", args.HandleEvent.SourceForm);
                Control flotQuantityCtl = HandleEventHelper.FindControl("flotQuantity", args.HandleEvent.SourceForm);
                Control flotQuotePriceCtl = HandleEventHelper.FindControl("flotQuotePrice", args.HandleEvent.SourceForm);
                IValueControl flotRateCtl = HandleEventHelper.FindControl("flotRate", args.HandleEvent.SourceForm) as IValueControl;
                Control flotUseQuantityCtl = HandleEventHelper.FindControl("flotUseQuantity", args.HandleEvent.SourceForm);
                Control flotQuotePrice1Ctl = HandleEventHelper.FindControl("flotQuotePrice", args.HandleEvent.SourceForm);
                Control flotUnitQuotePriceCtl = HandleEventHelper.FindControl("flotUnitQuotePrice", args.HandleEvent.SourceForm);
                Control flotQuotePriceOCtl = HandleEventHelper.FindControl("flotQuotePrice0", args.HandleEvent.SourceForm);
                Control flotUnitUseQuantityCtl = HandleEventHelper.FindControl("flotUnitUseQuantity", args.HandleEvent.SourceForm);
                ExComboBox calcUnitsCombo = HandleEventHelper.FindControl("计量单位", args.HandleEvent.SourceForm) as ExComboBox;
                // Without a reference unit id nothing further is filled, and the in-transit box
                // and grid keep their earlier values.
                if (string.IsNullOrEmpty(fchrRMUnitIDCtl.ControlValue))
                    return;
                // The unit chosen in the 计量单位 combo is copied into the unit id and name controls
                // first, because the comparison with the reference unit just below reads this new
                // value.
                fchrUnitIDCtl.ControlValue = Tools.GetStringColumnValue(calcUnitsCombo.ControlValue);
                fchrUnitNameCtl.ControlValue = Tools.GetStringColumnValue(calcUnitsCombo.ControlValueName);
                ExNumbericText flotInTranQuantityText = HandleEventHelper.FindControl("flotInTranQuantity", fm) as ExNumbericText;
                // Conversion applies only when the chosen unit differs from the reference unit and
                // a rate is present. For example, a summed quantity of 12 with rate 0.5 shows 6;
                // otherwise the stored sum is shown unconverted.
                if (fchrUnitIDCtl.ControlValue != fchrRMUnitIDCtl.ControlValue && !string.IsNullOrEmpty(flotRateCtl.ControlValue))
                {
                    flotInTranQuantityText.ControlValue = Tools.FormatText(Tools.GetStringColumnValue(Tools.GetDblColumnValue(dtInOutVouch.Rows[0]["flotQuantity"]) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                }
                else
                {
                    flotInTranQuantityText.ControlValue = Tools.FormatText(Tools.GetStringColumnValue(dtInOutVouch.Rows[0]["flotQuantity"]), "Q");
                }
                // The formatted value is also kept in the box's Tag.
                flotInTranQuantityText.Tag = flotInTranQuantityText.ControlValue;
                // From here dtInOutVouch refers to the requisition table, table 1.
                dtInOutVouch = ds.Tables[1];
                #endregion
                #region 要货建议量按天计算
                // The grid's DataSource must be a DataSet whose first table has at least five rows
                // and the columns 前1 to 前6. Rows 0 and 1 get day windows and rows 3 and 4 get week
                // windows; row 2 is not touched here.
                ExUltraGrid objGridDay = HandleEventHelper.FindControl("dataGridDay", fm) as ExUltraGrid;
                DataSet yhjy = objGridDay.DataSource as DataSet;
                DataTable objDataRemindDay = yhjy.Tables[0];
                // Same unit test as above: when it holds, every window sum is multiplied by the
                // rate before formatting.
                if (fchrUnitIDCtl.ControlValue != fchrRMUnitIDCtl.ControlValue && !string.IsNullOrEmpty(flotRateCtl.ControlValue))
                {
                    // Row 0 takes requisitions in day columns, and each column is a cumulative
                    // window ending before today, not a single day. With today the 10th, 前6 sums
                    // lines dated after midnight of the 4th and before midnight of the 10th, i.e.
                    // the 4th through the 9th. 前1 covers only the 9th.
                    objDataRemindDay.Rows[0]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-6)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[0]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-5)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[0]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-4)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[0]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-3)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[0]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-2)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[0]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-1)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    // Row 3 takes requisitions in week columns. The windows start 42, 35, 28, 21,
                    // 14 and 7 days back and all end before today, so 前6 spans six weeks and 前1
                    // the last seven days before today.
                    objDataRemindDay.Rows[3]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-42)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[3]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-35)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[3]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-28)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[3]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-21)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[3]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-14)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[3]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-7)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");

                    // Switches to the retail table. Rows 1 and 4 repeat the same day and week
                    // windows on retail quantities, where the query has already negated the second
                    // group.
                    dtInOutVouch = ds.Tables[2];
                    objDataRemindDay.Rows[1]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-6)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[1]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-5)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[1]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-4)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[1]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-3)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[1]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-2)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[1]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-1)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[4]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-42)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[4]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-35)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[4]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-28)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[4]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-21)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[4]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-14)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                    objDataRemindDay.Rows[4]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-7)) * Tools.GetDblColumnValue(flotRateCtl.ControlValue)), "Q");
                }
                else
                {
                    // Unconverted branch: the same rows and windows, with values shown in the
                    // stored unit.
                    objDataRemindDay.Rows[0]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-6))), "Q");
                    objDataRemindDay.Rows[0]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-5))), "Q");
                    objDataRemindDay.Rows[0]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-4))), "Q");
                    objDataRemindDay.Rows[0]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-3))), "Q");
                    objDataRemindDay.Rows[0]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-2))), "Q");
                    objDataRemindDay.Rows[0]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-1))), "Q");
                    objDataRemindDay.Rows[3]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-42))), "Q");
                    objDataRemindDay.Rows[3]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-42))), "Q");
                    objDataRemindDay.Rows[3]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-35))), "Q");
                    objDataRemindDay.Rows[3]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-28))), "Q");
                    objDataRemindDay.Rows[3]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-21))), "Q");
                    objDataRemindDay.Rows[3]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-14))), "Q");
                    objDataRemindDay.Rows[3]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-7))), "Q");

                    dtInOutVouch = ds.Tables[2];
                    objDataRemindDay.Rows[1]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-6))), "Q");
                    objDataRemindDay.Rows[1]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-5))), "Q");
                    objDataRemindDay.Rows[1]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-4))), "Q");
                    objDataRemindDay.Rows[1]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-3))), "Q");
                    objDataRemindDay.Rows[1]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-2))), "Q");
                    objDataRemindDay.Rows[1]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-1))), "Q");
                    objDataRemindDay.Rows[4]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-42))), "Q");
                    objDataRemindDay.Rows[4]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-35))), "Q");
                    objDataRemindDay.Rows[4]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-28))), "Q");
                    objDataRemindDay.Rows[4]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-21))), "Q");
                    objDataRemindDay.Rows[4]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-14))), "Q");
                    objDataRemindDay.Rows[4]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dtInOutVouch, nowTime, nowTime.AddDays(-7))), "Q");
                }
                // The cells were edited in place on yhjy; the same DataSet is assigned back to the
                // grid's DataSource and Tag.
                objGridDay.DataSource = yhjy;
                objGridDay.Tag = yhjy;
                #endregion
            }
            catch (Exception ex)
            {
                // Only the message is logged and nothing is rethrown, so the caller sees no
                // failure.
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// Sums flotQuantity over rows of tb whose fdtmdate lies strictly between the start of
        /// beginTime's day and the start of endTime's day. Both bounds are cut to midnight by a
        /// round trip through the short date string, and the end comes first in the parameter list.
        /// An empty table gives 0. Example: rows on the 8th at 10:00 (qty 3) and the 9th at 14:00
        /// (qty 2), begin the 8th at 15:00, end the 10th at 09:00. The bounds become the 8th 00:00
        /// and the 10th 00:00, so the result is 5.
        /// </summary>
        private double GetSumFlotQuantity(DataTable tb,DateTime endTime,DateTime beginTime)
        {
            double num = 0;
            DateTime itemDate;
            foreach (DataRow dr in tb.Rows)
            {
                // Each row's date goes through its string form into Tools.GetDateTime. The column
                // is read as fdtmdate while the queries select fdtmDate; DataRow name lookup
                // ignores case when the name is unambiguous.
                itemDate = Tools.GetDateTime(Tools.GetStringColumnValue(dr["fdtmdate"]));
                // Both comparisons are strict, so a row stamped exactly at either midnight is left
                // out, and rows from endTime's own day never count.
                if (itemDate > Convert.ToDateTime(beginTime.ToShortDateString()) && itemDate < Convert.ToDateTime(endTime.ToShortDateString()))
                    num += Tools.GetDblColumnValue(dr["flotQuantity"]);
            }
            return num;
        }
        #endregion

        #region 要货申请单电商判断使用量
        /// <summary>
        /// Runs on each current-cell change of the main grid. It returns quietly unless the grid
        /// sits on an frmMain whose detail form exists, is visible and is not minimized, and the
        /// grid's DataSet has a non-empty DTDetail table with a flotUseQuantity column.
        /// </summary>
        private void objGrid_CurrentCellChanged(object sender, gerenalEventAgrs e)
        {
            ExUltraGrid grid = sender as ExUltraGrid;
            if (grid == null)
                return;
            frmMain main = grid.FindForm() as frmMain;
            if (main == null)
                return;
            if (main.init.DetailForm == null || !main.init.DetailForm.Visible || main.init.DetailForm.WindowState == FormWindowState.Minimized)
                return;
            DataSet ds = grid.DataSource as DataSet;
            if (ds == null || ds.Tables.Count == 0)
                return;
            DataTable dt = ds.Tables["DTDetail"];
            if (dt == null || dt.Rows.Count == 0 || !dt.Columns.Contains("flotUseQuantity"))
                return;

            // GetCurrentTableRowIndex maps the grid's current row to an index into DTDetail, and
            // that result is used directly as a row index.
            DataRow dr = dt.Rows[GetCurrentTableRowIndex(dt, grid.CurrentRowIndex)];
            // When the current row has no item id (DBNull or empty), the row just above it is used
            // instead. On the first table row there is no row above, so nothing is updated.
            if (dr == null || dr["fchrItemID"]==DBNull.Value || dr["fchrItemID"].ToString().Length==0)
            {
                if (GetCurrentTableRowIndex(dt, grid.CurrentRowIndex) >= 1)
                {
                    dr = dt.Rows[GetCurrentTableRowIndex(dt, grid.CurrentRowIndex) - 1];
                }
                else
                    dr = null;
            }
                
            // Only live rows are handled, since fields of a deleted row can't be read as current
            // values. It also acts only when the main form's title contains 要货申请单.
            if (dr != null && dr.RowState != DataRowState.Deleted && dr.RowState != DataRowState.Detached && main.Text.Contains("要货申请单"))
            {
                // SetRowUseQuantity runs before the row's flotUseQuantity is read, so the detail
                // form gets the value present after that call.
                SetRowUseQuantity(dr);
                IValueControl flotUseQuantityCtl = HandleEventHelper.FindControl("flotUseQuantity", main.init.DetailForm) as IValueControl;
                if (flotUseQuantityCtl != null)
                    flotUseQuantityCtl.ControlValue = dr["flotUseQuantity"].ToString();
            }
        }
        #endregion

        /// <summary>
        /// Closing handler for an frmDetail whose MyParent form holds the NAME382 grid. The
        /// FormClosingEventArgs is not consulted, so this handler never cancels the close.
        /// </summary>
        public void ItemDetailInitialized_FormClosing(object sender, FormClosingEventArgs e)
        {
            var main = sender as frmDetail;
            var form = main.MyParent;
            var exLabel = HandleEventHelper.FindControl("VipMinusRecordsID", main) as ExLabel;
            if (exLabel != null)
            {
                main.Controls.Remove(exLabel);
            }

            #region 编辑界面查询真正的固定出的记录，并删除

            string strGUID = "";

            // The parent grid must be bound to a DataSet with a DTDetail table. A missing grid or
            // table makes the member access throw, and this handler has no catch.
            var exDgrid = HandleEventHelper.FindControl("NAME382", form) as ExUltraGrid;
            var dataSet = (DataSet)exDgrid.DataSource;
            DataTable dt = dataSet.Tables["DTDetail"];
            // Without a fchrGUID column the method returns at once, so both the row trimming and
            // the date-picker step are skipped.
            if (!dt.Columns.Contains("fchrGUID"))
                return;
            {
                // Iterating a copy keeps the outer loop's indexes stable while rows are removed
                // from dt. Copy keeps row states, so rows deleted in dt are skipped in both
                // tables.
                DataTable objdt = dt.Copy();
                int nRow = dt.Rows.Count;

                string strItemID = "xxx-xxx";
                #region 删除多余行
                // For each live copy row with a non-empty fchrGUID (DBNull reads as empty), the
                // first live dt row with the same GUID is removed with RemoveAt. That drops the
                // row from the table rather than marking it Deleted. Matches are one-for-one: two
                // live rows sharing a GUID give two removals, so every live row carrying a GUID
                // ends up gone.
                for (var index = 0; index < nRow; index++)
                {
                    if (objdt.Rows[index].RowState != DataRowState.Deleted && objdt.Rows[index].RowState != DataRowState.Detached)
                    {
                        strGUID = objdt.Rows[index]["fchrGUID"].ToString();
                        if (!strGUID.Equals(""))
                        {
                            for (var i = 0; i < dt.Rows.Count; i++)
                            {
                                if (dt.Rows[i].RowState != DataRowState.Deleted && dt.Rows[i].RowState != DataRowState.Detached)
                                {
                                    if (strGUID.Equals(dt.Rows[i]["fchrGUID"].ToString()))
                                    {
                                        dt.Rows.RemoveAt(i);
                                        break;
                                    }
                                }
                            }

                        }
                    }
                }
                // Trailing rows are then trimmed from the bottom: live rows with an empty
                // fchritemid are removed until the first live row that has an item id. Deleted or
                // detached rows met on the way are stepped over and kept. For example, rows [A,
                // '', ''] become [A], and rows ['', A, ''] become ['', A].
                if (dt.Columns.Contains("fchritemid"))
                {
                    for (var i = dt.Rows.Count - 1; i >= 0; i--)
                    {
                        if (dt.Rows[i].RowState != DataRowState.Deleted && dt.Rows[i].RowState != DataRowState.Detached)
                        {
                            strItemID = dt.Rows[i]["fchritemid"].ToString();
                            if (!strItemID.Equals(""))
                                break;
                            dt.Rows.RemoveAt(i);
                        }
                    }
                }
                #endregion


            }

            #endregion

            // The last step needs the ExternalMethodCallArgs stored in the Tag of a control keyed
            // args on the detail form. Its config must also have an
            // Events/frmDetail/FormInitialized node whose ControlName attribute contains fdtmDate;
            // if any of these is missing, the handler ends.
            if (!main.Controls.ContainsKey("args"))
                return;
            var args = main.Controls["args"].Tag as ExternalMethodCallArgs;
            XmlNode node = args.ConfigNode.SelectSingleNode("Events/frmDetail/FormInitialized");
            if (node == null)
                return;
            if (node.Attributes["ControlName"] == null)
                return;
            string strControlName = node.Attributes["ControlName"].Value;
            if (!strControlName.Contains("fdtmDate"))
                return;
            // The loop only checks whether DTDetail still has a live row: it acts at the first one
            // and breaks. An empty or fully deleted table leaves the date control alone.
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                if (dt.Rows[i].RowState != DataRowState.Deleted && dt.Rows[i].RowState != DataRowState.Detached)
                {
                    var ctl = HandleEventHelper.FindControl("fdtmDate", form);
                    if (ctl != null)
                    {
                        // Except on forms whose title contains 退货申请, the parent's fdtmDate picker
                        // is disabled by setting EnableControl to the string "False". A control of
                        // another type is left as it is.
                        if (!form.Text.Contains("退货申请"))
                        {
                            var dp = ctl as ExDatePicker;
                            if (dp != null)
                                dp.EnableControl = "False";
                        }
                    }
                    break;
                }
            }
        }
    }
}
