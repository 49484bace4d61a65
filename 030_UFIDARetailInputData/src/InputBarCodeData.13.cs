/*
 * Adds lunar-date and last-year quantity lookups to InputBarCodeData, along with a one-row
 * use-quantity recalculation for requisition bills. It also adds checks that run before a bill is
 * deleted from the exception list. These checks read the current row's bill ID through the main
 * form's PrimaryKey property. They then either test stock for the deletion or look in
 * InOutSerialNO for serial numbers of this bill that appear on another bill of the opposite
 * direction. A serial number found that way is shown in a warning and blocks the delete.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// 要货申请单的使用量、农历日期，以及异常单据删除前的库存与序列号检查。
    /// </summary>
    public partial class InputBarCodeData
    {
        /// <summary>
        /// 入库类的单据类型（其余类型为出库），与单据保存时判断序列号进出的类型一致。
        /// </summary>
        private const string InVouchTypes = "'C30','E01','C15','C18','C20'";

        /// <summary>
        /// 根据阳历希望到货日期取农历日期
        /// </summary>
        private string GetTempRequireDateValue(string fdtmTempRequireDate)
        {
            return new ExteriorFunctionForReceipt().GetNLRequireDateValue(fdtmTempRequireDate);
        }

        /// <summary>
        /// 去年同期（农历）的销售数量
        /// </summary>
        private double GetLunarQuantityValue(DataRow objRow)
        {
            return new ExteriorFunctionForReceipt().GetLunarQuantityValue(objRow);
        }

        /// <summary>
        /// 重新计算一行的使用量（与整表计算的条件相同）
        /// </summary>
        private void SetRowUseQuantity(DataRow row)
        {
            // A table without flotUseQuantity is left unchanged.
            if (!row.Table.Columns.Contains("flotUseQuantity"))
            {
                return;
            }
            // The row is copied into an empty clone of its table, so SetUseQuantity, which works
            // on a whole table, computes only this row. The copy's value is cleared first, and the
            // result is then copied back.
            DataTable single = row.Table.Clone();
            single.ImportRow(row);
            single.Rows[0]["flotUseQuantity"] = DBNull.Value;
            SetUseQuantity(single);
            row["flotUseQuantity"] = single.Rows[0]["flotUseQuantity"];
        }

        /// <summary>
        /// 单独计算当前行的使用量；当前行没有商品时取上一行
        /// </summary>
        public void SingleModifyUseQuantity(object sender, ExternalMethodCallArgs args)
        {
            ExUltraGrid grid = args.HandleEvent.InitFormClass.DGrid;
            DataTable dtDetail = args.HandleEvent.GetDetailTable();
            if (grid == null || dtDetail == null || dtDetail.Rows.Count == 0)
            {
                return;
            }
            // The grid's current row index is translated to a table row index before use.
            int index = GetCurrentTableRowIndex(dtDetail, grid.CurrentRowIndex);
            DataRow dr = index >= 0 && index < dtDetail.Rows.Count ? dtDetail.Rows[index] : null;
            // Example: with the cursor on an empty line at index 3, row 2 is used; at index 0 with
            // no item, nothing is computed.
            if (dr == null || dr.RowState == DataRowState.Deleted || Tools.GetStringColumnValue(dr["fchrItemID"]).Length == 0)
            {
                dr = index >= 1 ? dtDetail.Rows[index - 1] : null;
            }
            // Deleted or detached rows are never recalculated.
            if (dr != null && dr.RowState != DataRowState.Deleted && dr.RowState != DataRowState.Detached)
            {
                SetRowUseQuantity(dr);
            }
        }

        /// <summary>
        /// 删除店存入库单前，检查删除后库存是否足够（与删除其他入库单的检查相同）
        /// </summary>
        private bool CheckStockInputByDelete(object sender, ExternalMethodCallArgs args)
        {
            return CheckStorkForOtherIn(GetExceptionReceiptID(args));
        }

        /// <summary>
        /// 删除出库单前：单据上的序列号若已由其他入库单重新入库，删除后会重复在库，不能删除
        /// </summary>
        private bool IsExitsInStocksSerialNO(object sender, ExternalMethodCallArgs args)
        {
            string sn = FindSerialNoOnOtherVouch(GetExceptionReceiptID(args), "IN");
            if (sn == null)
            {
                return true;
            }
            RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0191, sn));
            return false;
        }

        /// <summary>
        /// 删除其他入库单前：单据上的序列号若已由其他单据出库，不能删除
        /// </summary>
        private bool IsExitsOtherInSerialNO(object sender, ExternalMethodCallArgs args)
        {
            string sn = FindSerialNoOnOtherVouch(GetExceptionReceiptID(args), "NOT IN");
            if (sn == null)
            {
                return true;
            }
            RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0192, sn));
            return false;
        }

        /// <summary>
        /// 本单的序列号中，出现在其他入库（IN）或出库（NOT IN）单据上的第一个；没有时为 null
        /// </summary>
        private static string FindSerialNoOnOtherVouch(string receiptID, string direction)
        {
            // direction is put into the SQL text as IN or NOT IN around the inbound type list. The
            // bill itself is excluded by the receipt ID comparison, and only the first matching
            // serial number is returned.
            string sql = "SELECT TOP 1 s.fchrSN FROM InOutSerialNO s WHERE s.fchrReceiptID = @ReceiptID AND EXISTS ("
                + "SELECT 1 FROM InOutSerialNO o INNER JOIN InOutVouch v ON v.fchrInOutVouchID = o.fchrReceiptID "
                + "WHERE o.fchrSN = s.fchrSN AND o.fchrReceiptID <> @ReceiptID AND v.fchrVouchType " + direction + " (" + InVouchTypes + "))";
            object sn = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sql, new SqlParameter("@ReceiptID", receiptID));
            // No row or a NULL value gives null, which both callers treat as allowing the delete.
            return sn == null || sn == DBNull.Value ? null : sn.ToString();
        }

        /// <summary>
        /// 异常单据列表当前行的单据ID
        /// </summary>
        private string GetExceptionReceiptID(ExternalMethodCallArgs args)
        {
            HandleEvent handle = args.HandleEvent;
            ExUltraGrid grid = handle.GetDataGrid();
            // Reads the first table of the DataSet bound to the grid, at the grid's current row
            // index.
            DataTable table = ((DataSet)grid.DataSource).Tables[0];
            // The key column name comes by reflection from the main form's PrimaryKey property, so
            // the same code serves any exception list form.
            PropertyInfo keyInfo = handle.GetPropertyInfo(handle.InitFormClass.MainForm, "PrimaryKey");
            string key = GetPropertyValue(handle.InitFormClass.MainForm, keyInfo);
            return table.Rows[grid.CurrentRowIndex][key].ToString();
        }
    }
}
