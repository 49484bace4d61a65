/*
 * Handles a request to enter detail numbers for the selected product line of the sales grid. It
 * reads the grid's dataset and checks whether the form's receive/send type treats gift tokens as a
 * sale. It then combines system-wide switches with flags on the selected detail row. From these it
 * either calls InputSerialNo, InputUnSerialGiftToKen or InputSavingCardNO with the same config
 * node and control, or shows a warning and stops.
 */
using System;
using System.Xml;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;
using System.Windows.Forms;
using System.Data;
using UFIDA.Retail.Utility;
namespace UFIDA.Retail.InputData
{
    public partial class InputBarCodeData
    {
        /// <summary>
        /// The sender must be a Control hosted on a form, because its form is used to find the grid
        /// by name.
        /// </summary>
        public void InputLineDetail(object sender, ExternalMethodCallArgs args)
        {
            Control control = sender as Control;
            XmlElement configNode = args.ConfigNode as XmlElement;
            System.Windows.Forms.Form form = control.FindForm();
            HandleEvent handleEvent = args.HandleEvent; ;

            //取商品行列数据
            ExUltraGrid UltGrid = HandleEventHelper.FindControl("NAME382", form) as ExUltraGrid;
            // Runs before the data source is read, so the empty-table and current-row checks below
            // see the filtered grid.
            HandleEvent.FilterEmptyRows(UltGrid);
            DataSet dataSet = (DataSet)UltGrid.DataSource;

            // If this reference control is absent, isSale keeps its default of true.
            RefControl control1 = HandleEvent.FindControl("fchrRSTypeID", handleEvent.SourceForm) as RefControl;

            HandleEvent hEvent = new HandleEvent();
            if (dataSet == null)
            {
                RetailMessageBox.ShowWarning("没有录入的商品行记录！");
                return;
            }
            bool isSale = true;//是否视同销售
            if (control1 != null)
            {
                // Quotes are doubled before the ID is placed in the SQL literal, so O'1 becomes
                // O''1.
                string rsTypeId = Convert.ToString(control1.RefID).Replace("'", "''");
                string sqlSale = string.Format("select fbitGiftTokenAsSale from ReceiveSendType where fchrRSTypeID='{0}'", rsTypeId);
                DataTable saleTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlSale);
                if (saleTable != null && saleTable.Rows.Count > 0)
                {
                    // Only the first returned row is read; with no rows the default of true
                    // stands.
                    isSale = Tools.GetBoolColumnValue(saleTable.Rows[0]["fbitGiftTokenAsSale"]);
                }
            }
            // These are system switches; the similarly named isSerialNo, isStoredCard and
            // isGiftToKen below are flags of the selected row.
            bool isSerial = SysPara.GetBoolean("IsSerialNO");//采用序列号系统
            bool storedIsCard = SysPara.GetBoolean("IsStoredCard");//采用储值卡系统
            bool isGiftToken = SysPara.GetBoolean("IsGiftToken");


            DataTable detailTable = dataSet.Tables[ApplicationConstraints.DetailTableName];
            if (detailTable == null || detailTable.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning("没有录入的商品行记录！");
                return;
            }
            // An index of -1 means no row is selected.
            if (UltGrid.CurrentRowIndex == -1)
            {
                RetailMessageBox.ShowWarning("请选择要录入的商品行记录！");
                return;
            }
            DataRow detailRow = hEvent.GetCurrentRow(UltGrid.CurrentRowIndex, detailTable);
            bool isSerialNo = Tools.GetBoolColumnValue(detailRow["fbitserialno"]);
            bool isStoredCard = Tools.GetBoolColumnValue(detailRow["fbitIsStoredCard"]);
            bool isGiftToKen = Tools.GetBoolColumnValue(detailRow["fbitIsGiftToken"]);
            string fintBackRule = Tools.GetStringColumnValue(detailRow["fintBackRule"]);
            // Outside a sale, stored-card and gift-token rows are rejected unless the row is
            // serial-tracked, in which case they go on to serial entry.
            if (!isSale && !isSerialNo)
            {
                if (isStoredCard)
                {
                    RetailMessageBox.ShowWarning("非视同销售时不允许录入储值卡号！");
                    return;
                }
            }
            if (!isSale && !isSerialNo)
            {
                if (isGiftToKen)
                {
                    RetailMessageBox.ShowWarning("非视同销售时不允许录入礼券号！");
                    return;
                }
            }
            // Because && binds tighter than ||, take isSerial=true, isSerialNo=true,
            // isStoredCard=true and isSale=true: both clauses are false, so the stored-card path
            // in the else branch runs.
            if (isSerial && isSerialNo != false && !isStoredCard && isSale != false || (isSerial && isSerialNo != false && !isSale))
            {
                if (isGiftToken)
                {
                    if (isGiftToKen)
                    {
                        // The server check applies only when the gift-token system is on, the row
                        // is a gift token, and the line is a sale.
                        if (isSale && !BusinessHelper.IsConnecttion())
                        {
                            RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                            return;
                        }
                    }
                }
                InputSerialNo(configNode, control);
            }
            else
            {
                if (isGiftToken)
                {
                    // Non-serial gift-token entry needs fintBackRule to be exactly "1"; any other
                    // value falls through to the stored-card check.
                    if (isGiftToKen && fintBackRule == "1")
                    {
                        if (!BusinessHelper.IsConnecttion())
                        {
                            RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                            return;
                        }
                        InputUnSerialGiftToKen(configNode, control);
                        return;
                    }
                }
                if (storedIsCard)
                {
                    if (isStoredCard)
                    {
                        // Stored-card entry needs a server connection; without one, the warning is
                        // shown instead.
                        if (BusinessHelper.IsConnecttion())
                        {
                            InputSavingCardNO(configNode, control);
                            return;
                        }
                        else
                        {
                            RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                            return;
                        }
                    }
                }
                // Reached when no entry path applies, for example a gift-token row with another
                // back rule that is not a stored card.
                RetailMessageBox.ShowWarning("当前商品行记录无需录入明细信息！");
            }



        }




    }
}
