/*
 * Handles the loaded event of a report grid and switches it between a summary layout and a detail
 * layout, driven by the "fbitShowDetail" checkbox among the report's query controls. On load it
 * subscribes to the checkbox's value changes and applies the layout once. SetDetailStatus works
 * only on band 0 of the grid and addresses each column by key, so the report layout is expected to
 * define all of these keys. In detail mode the item columns are shown, and several of them depend
 * on boolean system parameters. The two display columns get sum formulas in detail mode and plain
 * row references in summary mode.
 */
using System;
using UFIDA.Retail.Report;
using Infragistics.Win.UltraWinGrid;
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.RetailReceipt.Report
{
    public class PreSellForOtherDetail
    {

        public void PreSellForOtherLoaded(object sender, ReportEventArgs e)
        {
            ExCheckBox chkShowDetail = e.QueryControls["fbitShowDetail"] as ExCheckBox;
            chkShowDetail.ValueChanged += new EventHandler(chkShowDetail_ValueChanged);
            // This applies the layout right away, so the grid matches the checkbox's value at load
            // time.
            SetDetailStatus(chkShowDetail, e.Grid);
        }
        void chkShowDetail_ValueChanged(object sender, EventArgs e)
        {

        }
        private void SetDetailStatus(ExCheckBox chkShowDetail, UltraGrid grid)
        {
            // The method returns without touching any column when the checkbox, the grid or its
            // data source is missing.
            if (chkShowDetail == null || grid == null || grid.DataSource == null)
                return;

            DataTable toShow = null;

            if (grid.DataSource.GetType() == typeof(DataView))
                toShow = (grid.DataSource as DataView).ToTable();
            else if (grid.DataSource.GetType() != typeof(DataSet))
            {
                if (grid.DataSource.GetType() == typeof(DataTable))
                    toShow = grid.DataSource as DataTable;
            }

            // Convert.ToBoolean turns a null ControlValue into false, so a missing value gives the
            // summary layout.
            bool showDetail = Convert.ToBoolean(chkShowDetail.ControlValue);
            if (showDetail)
            {
                // In detail mode the item code and item name are always shown, whatever the system
                // parameters say.
                grid.DisplayLayout.Bands[0].Columns["fchrItemCode"].Hidden = false;
                grid.DisplayLayout.Bands[0].Columns["fchrItemName"].Hidden = false;
                // Each optional detail column follows its own system parameter and is hidden
                // explicitly when that parameter is false, so switching modes never leaves a stale
                // visibility.
                if (Tools.GetBoolSysPara("IsShowSpec"))
                {
                    grid.DisplayLayout.Bands[0].Columns["fchrSpec"].Hidden = false;
                }
                else
                {
                    grid.DisplayLayout.Bands[0].Columns["fchrSpec"].Hidden = true;
                }
                if (Tools.GetBoolSysPara("IsShowYears"))
                {
                    grid.DisplayLayout.Bands[0].Columns["fchrYear"].Hidden = false;
                }
                else
                {
                    grid.DisplayLayout.Bands[0].Columns["fchrYear"].Hidden = true;
                }
                // The quarter column reads the same "IsShowYears" parameter as the year column, so
                // the two are always shown or hidden together.
                if (Tools.GetBoolSysPara("IsShowYears"))
                {
                    grid.DisplayLayout.Bands[0].Columns["fchrQuarter"].Hidden = false;
                }
                else
                {
                    grid.DisplayLayout.Bands[0].Columns["fchrQuarter"].Hidden = true;
                }
                if (Tools.GetBoolSysPara("IsOTC"))
                {
                    grid.DisplayLayout.Bands[0].Columns["fchrOTC"].Hidden = false;
                }
                else
                {
                    grid.DisplayLayout.Bands[0].Columns["fchrOTC"].Hidden = true;
                }
                if (Tools.GetBoolSysPara("ShowBatchProductDate"))
                {
                    grid.DisplayLayout.Bands[0].Columns["fdtmProduceDate"].Hidden = false;
                }
                else
                {
                    grid.DisplayLayout.Bands[0].Columns["fdtmProduceDate"].Hidden = true;
                }
                // Batch code shares the "ShowBatchProductDate" parameter with the produce-date
                // column.
                if (Tools.GetBoolSysPara("ShowBatchProductDate"))
                {
                    grid.DisplayLayout.Bands[0].Columns["fchrBatchCode"].Hidden = false;
                }
                else
                {
                    grid.DisplayLayout.Bands[0].Columns["fchrBatchCode"].Hidden = true;
                }
                grid.DisplayLayout.Bands[0].Columns["fchrUnitName"].Hidden = false;
                // In detail mode the quantity display column takes the formula
                // sum([flotQuantity]). "#ERR" is what the cell shows if the formula fails to
                // evaluate.
                grid.DisplayLayout.Bands[0].Columns["flotQuantityDisplay"].Formula = "sum([flotQuantity])";
                grid.DisplayLayout.Bands[0].Columns["flotQuantityDisplay"].FormulaErrorValue = "#ERR";
                grid.DisplayLayout.Bands[0].Columns["flotMoney"].Hidden = false;
                grid.DisplayLayout.Bands[0].Columns["flotDiscountRate"].Hidden = false;
                grid.DisplayLayout.Bands[0].Columns["flotSalemoney"].Hidden = false;
                grid.DisplayLayout.Bands[0].Columns["flotMoneyReceivedDisplay"].Formula = "sum([flotMoneyReceived])";
                grid.DisplayLayout.Bands[0].Columns["flotMoneyReceivedDisplay"].FormulaErrorValue = "#ERR";
            }
            else
            {
                // Summary mode hides every detail column without consulting the system parameters.
                grid.DisplayLayout.Bands[0].Columns["fchrItemCode"].Hidden = true;
                grid.DisplayLayout.Bands[0].Columns["fchrItemName"].Hidden = true;
                grid.DisplayLayout.Bands[0].Columns["fchrSpec"].Hidden = true;
                grid.DisplayLayout.Bands[0].Columns["fchrYear"].Hidden = true;
                grid.DisplayLayout.Bands[0].Columns["fchrQuarter"].Hidden = true;
                grid.DisplayLayout.Bands[0].Columns["fchrOTC"].Hidden = true;
                grid.DisplayLayout.Bands[0].Columns["fdtmProduceDate"].Hidden = true;
                grid.DisplayLayout.Bands[0].Columns["fchrBatchCode"].Hidden = true;
                grid.DisplayLayout.Bands[0].Columns["fchrUnitName"].Hidden = true;
                // In summary mode the display formulas go back to plain references to each row's
                // own flotQuantity and flotMoneyReceived.
                grid.DisplayLayout.Bands[0].Columns["flotQuantityDisplay"].Formula = "[flotQuantity]";
                grid.DisplayLayout.Bands[0].Columns["flotQuantityDisplay"].FormulaErrorValue = "#ERR";
                grid.DisplayLayout.Bands[0].Columns["flotMoney"].Hidden = true;
                grid.DisplayLayout.Bands[0].Columns["flotDiscountRate"].Hidden = true;
                grid.DisplayLayout.Bands[0].Columns["flotSalemoney"].Hidden = true;
                grid.DisplayLayout.Bands[0].Columns["flotMoneyReceivedDisplay"].Formula = "[flotMoneyReceived]";
                grid.DisplayLayout.Bands[0].Columns["flotMoneyReceivedDisplay"].FormulaErrorValue = "#ERR";
            }
        }
    }
}
