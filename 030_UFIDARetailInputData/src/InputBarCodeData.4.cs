/*
 * Fills the detail form's quantity figures for the item whose code is shown in the 存货编码 label. One
 * batched SQL text with three SELECTs returns three tables, read in statement order. The first is
 * a total of unreferenced, non-self C20 voucher quantities. The second holds dated requisition
 * rows, and the third holds dated retail sales net of returns, both limited to the last 43 days.
 * The total goes into the flotInTranQuantity box, and the dated rows are summed into the 前6…前1
 * columns of rows 0, 1, 3 and 4 of the first table bound to the dataGridDay grid. When the
 * selected unit differs from fchrRMUnitID and flotRate is set, every figure is multiplied by that
 * rate.
 */
using System;
using System.Data;
using System.Text;
using System.Windows.Forms;
using UFIDA.Retail.BarcodeInput;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Report;
using UFIDA.Retail.Utility;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.NPos.DigitalScale;

namespace UFIDA.Retail.InputData
{
    public partial class InputBarCodeData
    {
        /// <summary>
        /// Runs as an external method call whose sender must be a control hosted on a frmDetail.
        /// Every lookup below goes through that form, so a sender on any other form leads to a null
        /// reference and ends in the catch block.
        /// </summary>
        public void InitQuantity(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                Control objc = sender as Control;
                frmDetail detailForm = objc.FindForm() as frmDetail;
                ExLabel cInventoryCode = HandleEventHelper.FindControl("存货编码", detailForm) as ExLabel;
                Form objForm = detailForm;
                // Doubles each single quote so the item code can sit inside the quoted SQL
                // literals that the three statements below build by string formatting.
                string itemCode = Convert.ToString((object)cInventoryCode.ControlValue).Replace("'", "''");
                StringBuilder sqlBuilder = new StringBuilder();
                // SUM with no GROUP BY always yields exactly one row, and ISNULL turns an empty
                // match into 0. This is why dt.Rows[0] is read later without a row-count check.
                sqlBuilder.AppendFormat("SELECT ISNULL(SUM(flotQuantity),0) as flotQuantity FROM viewInOutVouch inner join InOutVouchDetail on viewInOutVouch.fchrInOutVouchID=InOutVouchDetail.fchrInOutVouchID " +
                    " WHERE ((fchrVouchType = 'C20' AND fbitSelfVouch='0')  AND  fbitReferenced= '0') and fchrItemCode='{0}';", itemCode);
                // Captured once so the SQL date range and every window passed to
                // GetSumFlotQuantity share the same end instant.
                DateTime timenow = System.DateTime.Now;
                // Requisition lines of any require type except 1, dated from 43 days ago up to
                // now, for this item. The 43-day span covers the earliest 42-day window used for
                // rows 3 and 4. The dates are embedded as DateTime.ToString() text, which uses the
                // current culture.
                sqlBuilder.AppendFormat("SELECT fdtmDate,flotQuantity FROM RequireVouch inner join RequireVouchDetail on RequireVouch.fchrRequireVouchID=RequireVouchDetail.fchrRequireVouchID " +
                    " inner join Item on RequireVouchDetail.fchrItemID=Item.fchrItemID " +
                    " WHERE ((ftinRequireType !=1) AND (" +
                    " fdtmDate BETWEEN '{0}' AND '{1}')) and Item.fchrItemCode='{2}';", timenow.AddDays(-43).ToString(), timenow.ToString(), itemCode);
                // Sales rows are kept only when the CASE expression yields '0'. The UNION ALL part
                // adds return rows with their quantity negated, so summing this table gives sales
                // net of returns. For example, sales of 10 and 3 with a return of 2 sum to 11.
                sqlBuilder.AppendFormat("SELECT fdtmDate,flotQuantity FROM viewretailvouch inner join RetailVouchDetail on viewRetailVouch.fchrRetailVouchID=RetailVouchDetail.fchrRetailVouchID " +
                    " inner join Item on RetailVouchDetail.fchrItemID=Item.fchrItemID " +
                    " WHERE (((((fbitNegative=0 and fchrcode <> 'LS') OR (fbitNegative=2 AND fbitAllBackItem = 0)) AND fbitECOrder = 0) " +
                    " )  AND (" +
                    " fdtmdate BETWEEN '{0}' AND '{1}')) and Item.fchrItemCode='{2}' " +
                    "  AND " +
                    " case when (fbitnegative=0 and ftinState=1) then '0' when (fintpresellstate=6) then '1' when (fintpresellstate=0 and fbitnegative=1) then '3' Else  '2' end " +
                    "  = '0'" +
                    " union all SELECT fdtmDate,(-flotQuantity) as flotQuantity " +
                    " FROM viewretailvouch inner join RetailVouchDetail on viewRetailVouch.fchrRetailVouchID=RetailVouchDetail.fchrRetailVouchID " +
                    " inner join Item on RetailVouchDetail.fchrItemID=Item.fchrItemID " +
                    " WHERE ((((fbitNegative=1 and fchrcode <> 'TH') OR (fbitNegative=2 AND fbitAllBackItem = 1)) )  AND (" +
                    " fdtmdate BETWEEN '{0}' AND '{1}')) and Item.fchrItemCode='{2}' " +
                    "  ", timenow.AddDays(-43).ToString(), timenow.ToString(), itemCode);
                // The statements run as one batch, so ds.Tables[0], [1] and [2] follow the order
                // of the three SELECTs above.
                DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, System.Data.CommandType.Text,
                    sqlBuilder.ToString());

                DataTable dt = ds.Tables[0];

                //当前存货的销售计量单位
                IValueControl objUnit = HandleEventHelper.FindControl("fchrUnitID", objForm) as IValueControl;
                IValueControl objUnitName = HandleEventHelper.FindControl("fchrUnitName", objForm) as IValueControl;
                //当前存货的进销计量单位
                IValueControl objRMUnitID = HandleEventHelper.FindControl("fchrRMUnitID", objForm) as IValueControl;
                HandleEventHelper.FindControl("flotRMUnitQuantity", objForm);
                HandleEventHelper.FindControl("fchrRequireVouchUnitID", objForm);
                HandleEventHelper.FindControl("fchrRequireVouchUnitID", objForm);
                HandleEventHelper.FindControl("fchrRequireVouchUnitName", objForm);
                HandleEventHelper.FindControl("flotQuantity", objForm);
                HandleEventHelper.FindControl("flotQuotePrice", objForm);
                IValueControl objflotRate = HandleEventHelper.FindControl("flotRate", objForm) as IValueControl;
                HandleEventHelper.FindControl("flotUseQuantity", objForm);
                HandleEventHelper.FindControl("flotQuotePrice", objForm);
                HandleEventHelper.FindControl("flotUnitQuotePrice", objForm);
                HandleEventHelper.FindControl("flotQuotePrice0", objForm);
                HandleEventHelper.FindControl("flotUnitUseQuantity", objForm);
                // The unit combo box supplies the selected unit, which is compared with
                // fchrRMUnitID to decide whether flotRate conversion applies.
                ExComboBox objCombox = HandleEventHelper.FindControl("计量单位", objForm) as ExComboBox;
                // With no fchrRMUnitID value, the method leaves without writing anything, even
                // though the query has already run.
                if (string.IsNullOrEmpty(objRMUnitID.ControlValue))
                {
                    return;
                }
                // Copies the combo's selected value and display name into the hidden unit fields
                // before they are compared below.
                objUnit.ControlValue = Tools.GetStringColumnValue(objCombox.ControlValue);
                objUnitName.ControlValue = Tools.GetStringColumnValue(objCombox.ControlValueName);
                ExNumbericText objCurtot = HandleEventHelper.FindControl("flotInTranQuantity", detailForm) as ExNumbericText;
                // Conversion applies only when the units differ and a rate is present. For
                // example, a total of 12 with rate 0.5 shows 6. Otherwise the raw total is
                // formatted with the "Q" format.
                if (objUnit.ControlValue != objRMUnitID.ControlValue && !string.IsNullOrEmpty(objflotRate.ControlValue))
                    objCurtot.ControlValue = Tools.FormatText(Tools.GetStringColumnValue(Tools.GetDblColumnValue(dt.Rows[0]["flotQuantity"]) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                else
                    objCurtot.ControlValue = Tools.FormatText(Tools.GetStringColumnValue(dt.Rows[0]["flotQuantity"]), "Q");
                // Keeps a copy of the displayed total in Tag alongside the visible value.
                objCurtot.Tag = objCurtot.ControlValue;
                // From here dt holds the requisition rows, which feed grid rows 0 and 3.
                dt = ds.Tables[1];
                //退货计量转化为进销计量
                ExUltraGrid objItem = HandleEventHelper.FindControl("dataGridDay", detailForm) as ExUltraGrid;
                // The grid's own bound DataSet is edited in place. Its first table must already
                // have at least five rows with 前1 to 前6 columns, or the indexers throw.
                DataSet dataSet = objItem.DataSource as DataSet;
                DataTable table = dataSet.Tables[0];
                if (objUnit.ControlValue != objRMUnitID.ControlValue && !string.IsNullOrEmpty(objflotRate.ControlValue))
                {
                    // Rows 0 and 1 use daily windows: 前6 spans now back 6 days, and each next
                    // column steps one day closer, down to 前1 at 1 day. The rate is applied to
                    // each sum.
                    table.Rows[0]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-6)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[0]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-5)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[0]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-4)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[0]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-3)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[0]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-2)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[0]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-1)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");

                    // Rows 3 and 4 use weekly windows: 前6 starts 42 days back and each next column
                    // moves 7 days closer, down to 前1 at 7 days. All windows end at timenow.
                    table.Rows[3]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-42)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[3]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-35)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[3]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-28)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[3]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-21)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[3]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-14)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[3]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-7)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");

                    // Switches to the net sales table, which fills rows 1 and 4 with the same
                    // daily and weekly windows.
                    dt = ds.Tables[2];
                    table.Rows[1]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-6)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[1]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-5)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[1]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-4)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[1]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-3)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[1]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-2)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[1]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-1)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");

                    table.Rows[4]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-42)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[4]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-35)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[4]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-28)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[4]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-21)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[4]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-14)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                    table.Rows[4]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-7)) * Tools.GetDblColumnValue(objflotRate.ControlValue)), "Q");
                }
                else
                {
                    // Same layout as the branch above, but the sums are shown in their own unit
                    // with no rate applied.
                    table.Rows[0]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-6))), "Q");
                    table.Rows[0]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-5))), "Q");
                    table.Rows[0]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-4))), "Q");
                    table.Rows[0]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-3))), "Q");
                    table.Rows[0]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-2))), "Q");
                    table.Rows[0]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-1))), "Q");

                    table.Rows[3]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-42))), "Q");
                    table.Rows[3]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-42))), "Q");
                    table.Rows[3]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-35))), "Q");
                    table.Rows[3]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-28))), "Q");
                    table.Rows[3]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-21))), "Q");
                    table.Rows[3]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-14))), "Q");
                    table.Rows[3]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-7))), "Q");

                    // Net sales rows feed rows 1 and 4 here as well. Row 2 is not written by
                    // either branch.
                    dt = ds.Tables[2];
                    table.Rows[1]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-6))), "Q");
                    table.Rows[1]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-5))), "Q");
                    table.Rows[1]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-4))), "Q");
                    table.Rows[1]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-3))), "Q");
                    table.Rows[1]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-2))), "Q");
                    table.Rows[1]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-1))), "Q");

                    table.Rows[4]["前6"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-42))), "Q");
                    table.Rows[4]["前5"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-35))), "Q");
                    table.Rows[4]["前4"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-28))), "Q");
                    table.Rows[4]["前3"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-21))), "Q");
                    table.Rows[4]["前2"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-14))), "Q");
                    table.Rows[4]["前1"] = Tools.FormatText(Tools.GetStringColumnValue(GetSumFlotQuantity(dt, timenow, timenow.AddDays(-7))), "Q");
                }
                // Puts the edited DataSet back on the grid and also keeps it in the grid's Tag.
                objItem.DataSource = dataSet;
                objItem.Tag = dataSet;
            }
            catch (Exception objex)
            {
                // Only the message is logged and the exception is swallowed. Controls written
                // before the failure keep their new values.
                Logger.WriteLine(objex.Message);
            }
        }
    }
}
