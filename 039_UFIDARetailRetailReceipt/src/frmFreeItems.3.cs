/*
 * Works out how much of the parent row's item is available for each combination of its free
 * attribute values. Both query methods first call sp_GetItemFree to get the item's free column
 * names. GetStockQuantityData sends those names, plus filter fragments built from the form's
 * batch, production-date and location controls, to the GetRetailUseQuantity procedure.
 * GetMultiData instead builds one SELECT that sums stock rows and subtracts pending retail and
 * order quantities, optionally scoped to stockQuantityPosID. Every value placed inside a quoted
 * SQL literal is first passed through EscapeSqlText.
 */
#region
using System;
using DataRow = System.Data.DataRow;
using DataSet = System.Data.DataSet;
using DataTables = System.Data.DataTable;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.TouchKeys;
using SysPara = UFIDA.Retail.Common.SysPara;
using System.Text;
using CommandType = System.Data.CommandType;
using SqlParameter = System.Data.SqlClient.SqlParameter;

#endregion

namespace UFIDA.Retail.RetailReceipt
{
    public partial class frmFreeItems : UFormBase
    {
        /// <summary>
        /// Gets availability for the item on _parentRow, narrowed by whatever batch, production
        /// date and location the user has entered in pnContainer. It returns an empty, column-less
        /// table when the item ID is empty.
        /// </summary>
        private DataTables GetStockQuantityData()
        {
            string fchrItemID = Tools.GetStringColumnValue(_parentRow["fchrItemID"]);
            string fchrbatchcode = string.Empty;
            string fdtmproducedate = string.Empty;
            // The default location comes from stockQuantityPosID. Its NullValueID sentinel is
            // turned into an empty string, so it counts as "no location" in the checks below.
            string fchrPosID = Tools.GetStringColumnValue(stockQuantityPosID);
            //如果是泛商店情况时，查不到默认的stockQuantityPosID,需要以输入的值为准
            if (fchrPosID == ApplicationConstraints.NullValueID)
            {
                fchrPosID = string.Empty;
            }
            DataTables dtFrees = new DataTables();
            if (fchrItemID.Equals(""))
            {
                // Returns before any query runs, so callers must allow a table with no rows and no
                // columns.
                return dtFrees;
            }
            string strSql = string.Format("exec sp_GetItemFree @fchrItemID ='{0}';", EscapeSqlText(fchrItemID));
            DataSet dstest = SqlAccess.ExecuteDataset(SysPara.ConnectionString, System.Data.CommandType.Text, strSql);
            dtFrees = dstest.Tables[0];
            System.Text.StringBuilder builder = new System.Text.StringBuilder();
            // Joins the free column names into a comma list, e.g. rows A and B give "A,B,". The
            // trailing comma is trimmed further down.
            for (int i = 0; i < dtFrees.Rows.Count; i++)
            {
                builder.Append(dtFrees.Rows[i]["fchrFreeName"].ToString());
                builder.Append(",");
            }
            string postionBatch = string.Empty;
            string LocalbatchOr = string.Empty;
            string posOr = string.Empty;
            string postionPro = string.Empty;
            string LocalproOr = string.Empty;
            string OrFree = string.Empty;

            // Only controls that implement IValueControl are read. A value typed into fchrPosName
            // replaces the default location, and its NullValueID sentinel is cleared the same way.
            foreach (Control ctl in this.pnContainer.Controls)
            {
                IValueControl valCtl = ctl as IValueControl;
                if (valCtl == null)
                {
                    continue;
                }
                if (ctl.Name == "fchrbatchcode")
                {
                    fchrbatchcode = valCtl.ControlValue;
                }
                if (ctl.Name == "fdtmproducedate")
                {
                    fdtmproducedate = valCtl.ControlValue;
                }
                if (ctl.Name == "fchrPosName")
                {
                    fchrPosID = valCtl.ControlValue;
                    if (fchrPosID == ApplicationConstraints.NullValueID)
                    {
                        fchrPosID = string.Empty;
                    }
                }
            }
            // With no batch, date or location, every fragment becomes neutral: " AND (1=1) "
            // filters nothing and " OR (1=2) " adds nothing. The procedure therefore gets
            // well-formed text in all six slots.
            if (string.IsNullOrEmpty(fchrbatchcode)
                && string.IsNullOrEmpty(fdtmproducedate) && string.IsNullOrEmpty(fchrPosID))
            {
                postionBatch = " AND (1=1) ";
                LocalbatchOr = " OR (1=2) ";
                postionPro = " AND (1=1) ";
                LocalproOr = " OR (1=2) ";
                posOr = " AND (1=1) ";
                OrFree = " OR (1=2) ";
            }
            else
            {
                // Each fragment is later placed inside a quoted argument of the exec, so its
                // quotes are written as '' and the value is escaped twice. For example, batch a'b
                // becomes ''a''''b''. Once the literal is parsed, the procedure receives 'a''b',
                // which is still a valid quoted value.
                postionBatch = !string.IsNullOrEmpty(fchrbatchcode)
                                    ? " AND fchrbatchcode=''" + EscapeSqlText(EscapeSqlText(fchrbatchcode)) + "''"
                                    : " AND ((fchrbatchcode is null)or(fchrbatchcode = '''')) ";
                LocalbatchOr = !string.IsNullOrEmpty(fchrbatchcode)
                                    ? " OR fchrbatchcode<>''" + EscapeSqlText(EscapeSqlText(fchrbatchcode)) + "''"
                                    : " OR ((fchrbatchcode is NOT null)or(fchrbatchcode <>'''')) ";
                postionPro = !string.IsNullOrEmpty(fdtmproducedate)
                                    ? " AND fdtmproducedate=''" + EscapeSqlText(EscapeSqlText(fdtmproducedate)) + "''"
                                    : " AND ((fdtmproducedate is null)or(fdtmproducedate = '''')) ";
                LocalproOr = !string.IsNullOrEmpty(fdtmproducedate)
                                    ? " OR fdtmproducedate<>''" + EscapeSqlText(EscapeSqlText(fdtmproducedate)) + "''"
                                    : " OR ((fdtmproducedate is NOT null)or(fdtmproducedate <>'''')) ";
                // An empty location matches only rows whose fchrPosID is null, unlike batch and
                // date, which also match empty strings.
                posOr = !string.IsNullOrEmpty(fchrPosID)
                            ? " AND fchrPosID=''" + EscapeSqlText(EscapeSqlText(fchrPosID)) + "''"
                            : " AND ((fchrPosID is null)) ";
                OrFree = !string.IsNullOrEmpty(fchrPosID)
                            ? " OR fchrPosID<>''" + EscapeSqlText(EscapeSqlText(fchrPosID)) + "''"
                            : " OR ((fchrPosID is NOT null)) ";
            }
            // If sp_GetItemFree returned no rows, this is an empty string and is passed as such.
            string strFrees = builder.ToString().TrimEnd(",".ToCharArray());
            // PresellState is written into the call unquoted as the first, numeric argument. The
            // other ten arguments are quoted strings.
            int presellStateTemp = formRetail.ItemData.PresellState;
            // The argument order is positional: state, item, free columns, EC order detail, retail
            // detail, then the location, batch and date AND fragments, then the matching OR
            // fragments. Reordering the format slots changes which filter the procedure applies.
            string getSql = string.Format("exec GetRetailUseQuantity {0},'{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}','{9}','{10}'", presellStateTemp, EscapeSqlText(fchrItemID), strFrees, EscapeSqlText(ecOrderDetailID), EscapeSqlText(this.retailVouchDetailID), posOr, postionBatch, postionPro, OrFree, LocalbatchOr, LocalproOr);
            DataTables dts = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, getSql);
            return dts;
        }

        /// <summary>
        /// Returns one row per free-value combination with its net quantity, largest first. The net
        /// is stock minus deductions. For example, stock 10 with 2 on open EC orders and 3 on
        /// presell gives 5.
        /// </summary>
        private DataTables GetMultiData(String strItemID)
        {
            DataTables dtFrees = new DataTables();
            if (strItemID.Equals(""))
            {
                return dtFrees;
            }
            // The ID is escaped once here and then reused in every format below, so it must not be
            // escaped again.
            strItemID = EscapeSqlText(strItemID);
            string strSql = string.Format("exec sp_GetItemFree @fchrItemID ='{0}';", strItemID);
            DataSet dstest = SqlAccess.ExecuteDataset(SysPara.ConnectionString, System.Data.CommandType.Text, strSql);
            dtFrees = dstest.Tables[0];
            System.Text.StringBuilder builder = new System.Text.StringBuilder();
            for (int i = 0; i < dtFrees.Rows.Count; i++)
            {
                builder.Append(dtFrees.Rows[i]["fchrFreeName"].ToString());
                builder.Append(",");
            }
            string strFrees = builder.ToString().TrimEnd(",".ToCharArray());
            string strPosID = Tools.GetStringColumnValue(stockQuantityPosID);
            StringBuilder getMultiSql = new StringBuilder();
            // Chooses one of three scopes from stockQuantityPosID: an empty value means all
            // locations, NullValueID means stock rows with no location, and anything else means
            // that one location.
            if (strPosID == "")
            {
                // The outer query groups only by the free columns, so per-location rows in the
                // derived table add up into one total per combination.
                getMultiSql.AppendFormat("SELECT  Sum(flotQuantity) as flotQuantity,{0} From ", strFrees);
                getMultiSql.AppendFormat("(SELECT {0},Sum(flotQuantity) as flotQuantity from ItemStocks Where fchrItemID='{1}'  Group by {0} UNION ALL  ", strFrees, strItemID);
                // When OrderControlCalcItem is "2", quantities on EC orders still in state 0 are
                // subtracted.
                if (Tools.GetStringSysPara("OrderControlCalcItem") == "2")
                {
                    getMultiSql.AppendFormat(" SELECT {0},Sum(flotQuantity*-1) as flotQuantity from viewRetailVouchDetail where  fchrECOrderID IS NOT NULL AND fintECState=0 AND fchrItemID='{1}'  Group by {0} UNION ALL  ", strFrees, strItemID);
                }
                // When ReceiveMethod is "1", quantities on non-presell, unpaid, non-negative
                // retail details are subtracted.
                if (Tools.GetStringSysPara("ReceiveMethod") == "1")
                {
                    getMultiSql.AppendFormat(" SELECT {0},Sum(flotQuantity*-1) as flotQuantity from viewRetailVouchDetail  WITH(NoLock) Where fchrItemID='{1}' AND ", strFrees, strItemID);
                    getMultiSql.AppendFormat(" ((IsNull(fintPresellState,0)=0 AND IsNull(ftinPayment,0)=0) ) AND fbitNegative=0 ");
                    getMultiSql.AppendFormat(" Group by {0}  UNION ALL ", strFrees);
                }
                {
                    getMultiSql.AppendFormat("SELECT {0},Sum(flotQuantity*(-1)) as flotQuantity from viewRetailVouchDetail  WITH(NoLock) Where fchrItemID='{1}' ", strFrees, strItemID);
                    // Presell quantities in states 1 to 3 are subtracted only when the Setting row
                    // PreRetailCalcBalance is "1". That check runs inside SQL, not through
                    // Tools.GetStringSysPara.
                    getMultiSql.Append(" AND EXISTS(SELECT 1 FROM Setting WITH(NOLOCK) WHERE fchrCode='PreRetailCalcBalance' AND fchrValue='1') AND fchrECOrderID IS NULL AND (IsNull(fintPresellState,0)=1 OR IsNull(fintPresellState,0)=2  OR IsNull(fintPresellState,0)=3) ");
                    // Leaves out the detail being edited, so its own quantity is not subtracted
                    // from what it may use.
                    getMultiSql.AppendFormat(" AND fchrRetailVouchDetailID<>'{0}' ", EscapeSqlText(this.retailVouchDetailID));
                    getMultiSql.Append(" AND fbitNegative=0 ");
                    getMultiSql.AppendFormat(" Group by {0} ) as TempTable ", strFrees);
                    getMultiSql.AppendFormat(" Group by {0} Order by flotQuantity DESC ", strFrees);
                }
            }
            else if (strPosID == ApplicationConstraints.NullValueID)
            {
                getMultiSql.AppendFormat("SELECT  Sum(flotQuantity) as flotQuantity,{0} From ", strFrees);
                // Only stock rows with a null location are counted. The deduction parts below
                // carry fchrPosID but are not filtered by it.
                getMultiSql.AppendFormat("(SELECT {0},Sum(flotQuantity) as flotQuantity, fchrPosID from ItemStocks Where fchrItemID='{1}' AND fchrPosID IS NULL  Group by {0}, fchrPosID UNION ALL  ", strFrees, strItemID);
                if (Tools.GetStringSysPara("OrderControlCalcItem") == "2")
                {
                    getMultiSql.AppendFormat(" SELECT {0},Sum(flotQuantity*-1) as flotQuantity,NULL AS fchrPosID from viewRetailVouchDetail where  fchrECOrderID IS NOT NULL AND fintECState=0 AND fchrItemID='{1}'  Group by {0}, fchrPosID UNION ALL  ", strFrees, strItemID);
                }
                if (Tools.GetStringSysPara("ReceiveMethod") == "1")
                {
                    getMultiSql.AppendFormat(" SELECT {0},Sum(flotQuantity*-1) as flotQuantity,fchrPosID from viewRetailVouchDetail  WITH(NoLock) Where fchrItemID='{1}' AND ", strFrees, strItemID);
                    getMultiSql.AppendFormat(" ((IsNull(fintPresellState,0)=0 AND IsNull(ftinPayment,0)=0)) AND fbitNegative=0 ");
                    getMultiSql.AppendFormat(" Group by {0},fchrPosID  UNION ALL ", strFrees);
                }
                {
                    getMultiSql.AppendFormat("SELECT {0},Sum(flotQuantity*(-1)) as flotQuantity, fchrPosID from viewRetailVouchDetail  WITH(NoLock) Where fchrItemID='{1}' ", strFrees, strItemID);
                    getMultiSql.Append(" AND EXISTS(SELECT 1 FROM Setting WITH(NOLOCK) WHERE fchrCode='PreRetailCalcBalance' AND fchrValue='1') AND fchrECOrderID IS NULL AND (IsNull(fintPresellState,0)=1 OR IsNull(fintPresellState,0)=2  OR IsNull(fintPresellState,0)=3) ");
                    getMultiSql.AppendFormat(" AND fchrRetailVouchDetailID<>'{0}' ", EscapeSqlText(this.retailVouchDetailID));
                    getMultiSql.Append(" AND fbitNegative=0 ");
                    getMultiSql.AppendFormat(" Group by {0} , fchrPosID ) as TempTable ", strFrees);
                    getMultiSql.AppendFormat(" Group by {0} Order by flotQuantity DESC ", strFrees);
                }
            }
            else
            {
                getMultiSql.AppendFormat("SELECT  Sum(flotQuantity) as flotQuantity,{0} From ", strFrees);
                // The location value is escaped here because, unlike strItemID, it was not escaped
                // earlier.
                getMultiSql.AppendFormat("(SELECT {0},Sum(flotQuantity) as flotQuantity, fchrPosID from ItemStocks Where fchrItemID='{1}' AND fchrPosID='{2}'  Group by {0}, fchrPosID UNION ALL  ", strFrees, strItemID, EscapeSqlText(strPosID));
                if (Tools.GetStringSysPara("OrderControlCalcItem") == "2")
                {
                    getMultiSql.AppendFormat(" SELECT {0},Sum(flotQuantity*-1) as flotQuantity,NULL AS fchrPosID from viewRetailVouchDetail where  fchrECOrderID IS NOT NULL AND fintECState=0 AND fchrItemID='{1}' Group by {0} UNION ALL  ", strFrees, strItemID, strPosID);
                }
                if (Tools.GetStringSysPara("ReceiveMethod") == "1")
                {
                    getMultiSql.AppendFormat(" SELECT {0},Sum(flotQuantity*-1) as flotQuantity,fchrPosID from viewRetailVouchDetail  WITH(NoLock) Where fchrItemID='{1}' AND ", strFrees, strItemID);
                    getMultiSql.AppendFormat(" ((IsNull(fintPresellState,0)=0 AND IsNull(ftinPayment,0)=0)) AND fbitNegative=0 ");
                    getMultiSql.AppendFormat(" Group by {0},fchrPosID  UNION ALL ", strFrees);
                }
                {
                    getMultiSql.AppendFormat("SELECT {0},Sum(flotQuantity*(-1)) as flotQuantity, fchrPosID from viewRetailVouchDetail  WITH(NoLock) Where fchrItemID='{1}' ", strFrees, strItemID);
                    getMultiSql.Append(" AND EXISTS(SELECT 1 FROM Setting WITH(NOLOCK) WHERE fchrCode='PreRetailCalcBalance' AND fchrValue='1') AND fchrECOrderID IS NULL AND (IsNull(fintPresellState,0)=1 OR IsNull(fintPresellState,0)=2  OR IsNull(fintPresellState,0)=3) ");
                    getMultiSql.AppendFormat(" AND fchrRetailVouchDetailID<>'{0}' ", EscapeSqlText(this.retailVouchDetailID));
                    getMultiSql.Append(" AND fbitNegative=0 ");
                    getMultiSql.AppendFormat(" Group by {0} , fchrPosID ) as TempTable ", strFrees);
                    getMultiSql.AppendFormat(" Group by {0} Order by flotQuantity DESC ", strFrees);
                }

            }
            // Returns the first table of the result set produced by the built query.
            return SqlAccess.ExecuteDataset(SysPara.ConnectionString, System.Data.CommandType.Text, getMultiSql.ToString()).Tables[0];
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a '...' literal; for example, a'b
        /// becomes a''b. A null input returns null rather than throwing.
        /// </summary>
        private static string EscapeSqlText(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }
    }
}
