/*
 * Serial-number queries for receipt details, kept in this part of the partial class Data. Some
 * methods read or test the serials saved on an in/out, profit-and-loss or position-adjustment
 * receipt, or find saved serials that a detail row no longer carries. Others ask
 * viewSerialNoInVouch whether a serial exists for an item with given free items, batch, produce
 * date and position. The SNIsExists methods build their WHERE clause as a chain of " and
 * column=@parameter " pieces through AppendFilter, AppendItemFilters and AppendProduceDate, while
 * the GetSQLText overloads build the same kind of chain as literal text. Every query here runs
 * through ExecuteQuery. The BackSystem parameter, together with the item's flags, decides whether
 * produce dates are compared.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.DataAccess
{
    public partial class Data
    {
        /// <summary>
        /// 最近生成的单据号
        /// </summary>
        private static string receiptNo = string.Empty;

        #region 序列号查询

        /// <summary>
        /// 明细行在行集中的位置
        /// </summary>
        private int GetIndex(DataRow[] rows, DataRow row)
        {
            // DataRow does not override Equals, so this finds the same row object rather than an
            // equal one, and gives -1 when the row is absent.
            return Array.IndexOf(rows, row);
        }

        /// <summary>
        /// 持有序列号的明细行是否就是指定ID的明细行
        /// </summary>
        private bool IsEquals(DataRow detailRow, string detailID)
        {
            return Tools.GetStringColumnValue(detailRow["fchrInOutVouchDetailID"]) == detailID;
        }

        /// <summary>
        /// 出入库单明细已保存的序列号（含批号、生产日期、仓位）
        /// </summary>
        private DataTable GetSerialNO(string fchrInOutVouchID, string fchrInOutVouchDetailID)
        {
            // The join to the detail row adds its batch, produce date and position to each serial.
            // Both keys must match, so a detail ID from another receipt returns no rows.
            string sql = "select s.fchrSN, d.fchrbatchcode, d.fdtmProduceDate, d.fchrPosID from InOutSerialNO s, InOutVouchDetail d " +
                "where s.fchrReceiptDetailID = d.fchrInOutVouchDetailID and s.fchrReceiptID = @fchrReceiptID and s.fchrReceiptDetailID = @fchrReceiptDetailID";
            return ExecuteQuery(SysPara.ConnectionString, sql, CreateParameter("@fchrReceiptID", fchrInOutVouchID), CreateParameter("@fchrReceiptDetailID", fchrInOutVouchDetailID));
        }

        /// <summary>
        /// 仓位调整单明细已保存的序列号（仓位为调入仓位）
        /// </summary>
        private DataTable GetAdjustPositionSerialNO(string fchrAdjustPositionID, string fchrAdjustPositionDetailID)
        {
            // The in-position is renamed fchrPosID so this table has the same columns as the one
            // from GetSerialNO.
            string sql = "select s.fchrSN, d.fchrbatchcode, d.fdtmProduceDate, d.fchrInPosID as fchrPosID from AdjustPositionSerialNO s, AdjustPositionDetail d " +
                "where s.fchrReceiptDetailID = d.fchrAdjustPositionDetailID and s.fchrReceiptID = @fchrReceiptID and s.fchrReceiptDetailID = @fchrReceiptDetailID";
            return ExecuteQuery(SysPara.ConnectionString, sql, CreateParameter("@fchrReceiptID", fchrAdjustPositionID), CreateParameter("@fchrReceiptDetailID", fchrAdjustPositionDetailID));
        }

        /// <summary>
        /// 序列号是否已保存在出入库单上
        /// </summary>
        private bool IsExitsSerialNO(string fchrInOutVouchID, string fchrSN)
        {
            // True when at least one row holds this serial on this receipt; other receipts are not
            // looked at.
            return ExecuteQuery(SysPara.ConnectionString, "select fchrSN from InOutSerialNO where fchrReceiptID = @fchrReceiptID and fchrSN = @fchrSN",
                CreateParameter("@fchrReceiptID", fchrInOutVouchID), CreateParameter("@fchrSN", fchrSN)).Rows.Count > 0;
        }

        /// <summary>
        /// 序列号是否已保存在损益单上
        /// </summary>
        private bool IsExitsProfitSerialNO(string fchrProfitAndLossID, string fchrSN)
        {
            return ExecuteQuery(SysPara.ConnectionString, "select fchrSN from ProfitAndLossSerialNO where fchrReceiptID = @fchrReceiptID and fchrSN = @fchrSN",
                CreateParameter("@fchrReceiptID", fchrProfitAndLossID), CreateParameter("@fchrSN", fchrSN)).Rows.Count > 0;
        }

        /// <summary>
        /// 序列号是否已保存在仓位调整单上
        /// </summary>
        private bool IsExitsAdjustPositionSerialNO(string fchrAdjustPositionID, string fchrSN)
        {
            return ExecuteQuery(SysPara.ConnectionString, "select fchrSN from AdjustPositionSerialNO where fchrReceiptID = @fchrReceiptID and fchrSN = @fchrSN",
                CreateParameter("@fchrReceiptID", fchrAdjustPositionID), CreateParameter("@fchrSN", fchrSN)).Rows.Count > 0;
        }

        /// <summary>
        /// 是否NC后台的直营门店（可以修改以前的单据）
        /// </summary>
        private bool IsOwnedNCStore()
        {
            // Needs both the store test and a back system of NC5X.
            return SysPara.IsOwnedStore() && Tools.GetStringSysPara("BackSystem") == "NC5X";
        }

        /// <summary>
        /// 明细行原来保存的、现已不在该行上的序列号
        /// </summary>
        private DataRow[] GetOriginalRows(DataSet ds, DataTable dtMain, DataRow[] currentDetailSNRows, string detailID)
        {
            // A main table with a fchrProfitAndLossID column means a profit-and-loss receipt, and
            // any other table is read as an in/out receipt. The lookup is by detail ID only.
            string table = dtMain.Columns.Contains("fchrProfitAndLossID") ? "ProfitAndLossSerialNO" : "InOutSerialNO";
            DataTable saved = ExecuteQuery(SysPara.ConnectionString, "select fchrSN, fchrReceiptDetailID from " + table + " where fchrReceiptDetailID = @fchrReceiptDetailID",
                CreateParameter("@fchrReceiptDetailID", detailID));
            List<DataRow> rows = new List<DataRow>();
            // Keeps each saved row whose serial no current row carries. For example, saved A, B
            // and C with current B returns the rows for A and C, taken from the saved table with
            // its two columns.
            foreach (DataRow row in saved.Rows)
            {
                bool current = false;
                foreach (DataRow currentRow in currentDetailSNRows)
                {
                    if (Tools.GetStringColumnValue(currentRow["fchrSN"]) == Tools.GetStringColumnValue(row["fchrSN"]))
                    {
                        current = true;
                        break;
                    }
                }
                if (!current)
                {
                    rows.Add(row);
                }
            }
            return rows.ToArray();
        }

        /// <summary>
        /// 商品、自由项、批号、生产日期的附加条件（值为空的不加）
        /// </summary>
        // Data.6's serial-number queries put this into their SQL text with string.Format, so the values go in as
        // escaped literals (AppendSQLText) and not as parameters.
        private string GetSQLText(string fchrItemID, string fchrFree1, string fchrFree2, string fchrFree3, string fchrFree4, string fchrFree5, string fchrFree6, string fchrFree7,
            string fchrFree8, string fchrFree9, string fchrFree10, string fchrbatchcode, string fdtmProduceDate)
        {
            // Item and free-item conditions come first, then batch, then the produce date unless
            // the back system is NC5X or U8SCM. An empty date adds a test for no date. A date is
            // compared by its yyyyMMdd digits against the column in CONVERT style 112, which gives
            // the same eight digits.
            StringBuilder sql = new StringBuilder(GetSQLText(fchrItemID, fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8, fchrFree9, fchrFree10));
            AppendSQLText(sql, "fchrbatchcode", fchrbatchcode);
            if (Tools.GetStringSysPara("BackSystem") != "NC5X" && Tools.GetStringSysPara("BackSystem") != "U8SCM")
            {
                if (!string.IsNullOrEmpty(fdtmProduceDate))
                    sql.AppendFormat(" and ISNULL(CONVERT(nvarchar(50),fdtmProduceDate,112),'')='{0}' ", Convert.ToDateTime(fdtmProduceDate).ToString("yyyyMMdd"));
                else
                    sql.Append(" and fdtmProduceDate is null ");
            }
            return sql.ToString();
        }

        /// <summary>
        /// 商品、自由项的附加条件（值为空的不加）
        /// </summary>
        private string GetSQLText(string fchrItemID, string fchrFree1, string fchrFree2, string fchrFree3, string fchrFree4, string fchrFree5, string fchrFree6, string fchrFree7,
            string fchrFree8, string fchrFree9, string fchrFree10)
        {
            // Empty or null values add nothing, so all-empty input gives an empty string.
            StringBuilder sql = new StringBuilder();
            AppendSQLText(sql, "fchrItemID", fchrItemID);
            string[] frees = new string[] { fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8, fchrFree9, fchrFree10 };
            for (int i = 0; i < frees.Length; i++)
            {
                // Array position i becomes column fchrfree(i+1), so the ten values must come in
                // order.
                AppendSQLText(sql, "fchrfree" + (i + 1), frees[i]);
            }
            return sql.ToString();
        }

        private static void AppendSQLText(StringBuilder sql, string columnName, string value)
        {
            if (!string.IsNullOrEmpty(value))
            {
                // Each piece starts with " and ", so the result is appended after a WHERE that
                // already has a condition.
                sql.AppendFormat(" and {0}='{1}' ", columnName, ToSqlLiteral(value));
            }
        }

        /// <summary>
        /// 检查序列号表（序列号、商品、自由项、批号、生产日期）
        /// </summary>
        public bool SNIsExists(string fchrSN, string fchrItemID, string fchrFree1, string fchrFree2, string fchrFree3, string fchrFree4, string fchrFree5, string fchrFree6, string fchrFree7, string fchrFree8, string fchrFree9, string fchrFree10,
                                    string fchrbatchcode, string fdtmProduceDate)
        {
            StringBuilder rSql = new StringBuilder("select * from viewSerialNoInVouch where fchrSN = @fchrSN ");
            List<SqlParameter> parameters = new List<SqlParameter>();
            parameters.Add(CreateParameter("@fchrSN", fchrSN));
            // The item filter is added even when the item ID is empty, unlike the free items and
            // batch below.
            AppendFilter(rSql, parameters, "fchrItemID", fchrItemID);
            string[] frees = new string[] { fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8, fchrFree9, fchrFree10 };
            for (int i = 0; i < frees.Length; i++)
            {
                // Only string.Empty is skipped; a null free value still adds a filter, which
                // CreateParameter compares against an empty string.
                if (frees[i] != string.Empty)
                    AppendFilter(rSql, parameters, "fchrfree" + (i + 1), frees[i]);
            }
            if (fchrbatchcode != string.Empty)
                AppendFilter(rSql, parameters, "fchrbatchcode", fchrbatchcode);
            // Passing true compares the produce date for any item, unless the back system is NC5X
            // or U8SCM.
            AppendProduceDate(rSql, parameters, fdtmProduceDate, true);
            return ExecuteQuery(SysPara.ConnectionString, rSql.ToString(), parameters.ToArray()).Rows.Count > 0;
        }

        /// <summary>
        /// 检查序列号表（按仓位ID；空仓位只匹配无仓位的序列号；只比较商品启用的自由项、批号、生产日期）
        /// </summary>
        public bool SNIsExistsByPosID(string fchrSN, string fchrPosID, string fchrItemID, string fchrFree1, string fchrFree2, string fchrFree3, string fchrFree4, string fchrFree5, string fchrFree6, string fchrFree7, string fchrFree8, string fchrFree9, string fchrFree10,
                    string fchrbatchcode, string fdtmProduceDate)
        {
            StringBuilder rSql = new StringBuilder("select * from viewSerialNoInVouch where fchrSN = @fchrSN ");
            List<SqlParameter> parameters = new List<SqlParameter>();
            parameters.Add(CreateParameter("@fchrSN", fchrSN));
            // An empty position adds fchrPosID is null, so a serial stored with a position is not
            // found. An item missing from Item is matched by item ID and position alone.
            if (fchrPosID != string.Empty)
                AppendFilter(rSql, parameters, "fchrPosID", fchrPosID);
            else
                rSql.Append(" and fchrPosID is null ");
            AppendItemFilters(rSql, parameters, fchrItemID, new string[] { fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8, fchrFree9, fchrFree10 }, fchrbatchcode, fdtmProduceDate);
            return ExecuteQuery(SysPara.ConnectionString, rSql.ToString(), parameters.ToArray()).Rows.Count > 0;
        }

        /// <summary>
        /// 检查序列号表（按仓位名称，损益单用；空名称只匹配无仓位的序列号）
        /// </summary>
        private bool SNIsExistsByPosName(string fchrSN, string fchrPosName, string fchrItemID, string fchrFree1, string fchrFree2, string fchrFree3, string fchrFree4, string fchrFree5, string fchrFree6, string fchrFree7, string fchrFree8, string fchrFree9, string fchrFree10,
                    string fchrbatchcode, string fdtmProduceDate)
        {
            // The left join keeps serials without a position, which the empty-name branch needs.
            // The name filter's parameter becomes @p_fchrPosName because AppendFilter replaces the
            // dot.
            StringBuilder rSql = new StringBuilder("select v.* from viewSerialNoInVouch v left join Position p on v.fchrPosID = p.fchrPosID where v.fchrSN = @fchrSN ");
            List<SqlParameter> parameters = new List<SqlParameter>();
            parameters.Add(CreateParameter("@fchrSN", fchrSN));
            if (fchrPosName != string.Empty)
                AppendFilter(rSql, parameters, "p.fchrPosName", fchrPosName);
            else
                rSql.Append(" and v.fchrPosID is null ");
            AppendItemFilters(rSql, parameters, fchrItemID, new string[] { fchrFree1, fchrFree2, fchrFree3, fchrFree4, fchrFree5, fchrFree6, fchrFree7, fchrFree8, fchrFree9, fchrFree10 }, fchrbatchcode, fdtmProduceDate);
            return ExecuteQuery(SysPara.ConnectionString, rSql.ToString(), parameters.ToArray()).Rows.Count > 0;
        }

        /// <summary>
        /// 商品及商品启用的自由项、批号、生产日期条件
        /// </summary>
        private static void AppendItemFilters(StringBuilder rSql, List<SqlParameter> parameters, string fchrItemID, string[] frees, string fchrbatchcode, string fdtmProduceDate)
        {
            // Without an Item row every flag reads false, so no free item, batch or produce-date
            // condition is added, only the item ID.
            DataRow row = GetItemBitFree(fchrItemID);
            if (fchrItemID != string.Empty)
                AppendFilter(rSql, parameters, "fchrItemID", fchrItemID);
            for (int i = 0; i < frees.Length; i++)
            {
                // Example: with fbitfree2 set and free 2 "Red", this adds " and
                // fchrfree2=@fchrfree2 " with "Red". A free value on an item whose flag is 0 is
                // ignored.
                if (CheckItemBitFree(row, "fbitfree" + (i + 1)) && frees[i] != string.Empty)
                    AppendFilter(rSql, parameters, "fchrfree" + (i + 1), frees[i]);
            }
            if (CheckItemBitFree(row, "fbitBatch") && fchrbatchcode != string.Empty)
                AppendFilter(rSql, parameters, "fchrbatchcode", fchrbatchcode);
            // The date is compared only when the item's fbitValidDay flag is set.
            AppendProduceDate(rSql, parameters, fdtmProduceDate, CheckItemBitFree(row, "fbitValidDay"));
        }

        /// <summary>
        /// 生产日期按天比较（NC5X、U8SCM后台不比较）；空日期要求无生产日期
        /// </summary>
        private static void AppendProduceDate(StringBuilder rSql, List<SqlParameter> parameters, string fdtmProduceDate, bool itemUsesDate)
        {
            // Returns with nothing added when the back system is NC5X or U8SCM, or when the item
            // has no produce date.
            if (Tools.GetStringSysPara("BackSystem") == "NC5X" || Tools.GetStringSysPara("BackSystem") == "U8SCM" || !itemUsesDate)
                return;
            if (!string.IsNullOrEmpty(fdtmProduceDate))
            {
                // The column is turned into yyyymmdd text, or an empty string when null, and
                // compared with the parameter. Text that Convert.ToDateTime cannot read throws a
                // FormatException to the caller.
                rSql.Append(" and ISNULL(CONVERT(nvarchar(50),fdtmProduceDate,112),'')=@fdtmProduceDate ");
                parameters.Add(CreateParameter("@fdtmProduceDate", Convert.ToDateTime(fdtmProduceDate).ToString("yyyyMMdd")));
            }
            else
                rSql.Append(" and fdtmProduceDate is null ");
        }

        /// <summary>
        /// 商品的批号、生产日期、自由项启用状态
        /// </summary>
        private static DataRow GetItemBitFree(string strItemID)
        {
            DataTable table = ExecuteQuery(SysPara.ConnectionString, "select fbitBatch,fbitValidDay,fbitfree1,fbitfree2,fbitfree3,fbitfree4,fbitfree5,fbitfree6,fbitfree7,fbitfree8,fbitfree9,fbitfree10 from Item WHERE fchrItemID=@fchrItemID",
                CreateParameter("@fchrItemID", strItemID));
            // Null when the item does not exist; the first row is used if several match.
            return table.Rows.Count > 0 ? table.Rows[0] : null;
        }

        private static bool CheckItemBitFree(DataRow row, string strFreeName)
        {
            // Any nonzero value means enabled; a null row means none.
            return row != null && Tools.GetIntColumnValue(row[strFreeName]) != 0;
        }

        private static SqlParameter CreateParameter(string parameterName, string value)
        {
            // Null becomes an empty string, since SqlClient treats a parameter whose value is null
            // as not supplied.
            return new SqlParameter(parameterName, value ?? string.Empty);
        }

        private static void AppendFilter(StringBuilder sql, List<SqlParameter> parameters, string columnName, string value)
        {
            // Parameter names come from column names, so they stay unique only because each query
            // adds a column at most once.
            string parameterName = "@" + columnName.Replace(".", "_");
            sql.AppendFormat(" and {0}={1} ", columnName, parameterName);
            parameters.Add(CreateParameter(parameterName, value));
        }

        private static DataTable ExecuteQuery(string connectionString, string sql, params SqlParameter[] parameters)
        {
            DataTable table = new DataTable();
            // A new connection for each query. Fill opens and closes it, and the using blocks
            // dispose connection, command and adapter even when the query throws.
            using (SqlConnection connection = new SqlConnection(connectionString))
            using (SqlCommand command = new SqlCommand(sql, connection))
            using (SqlDataAdapter adapter = new SqlDataAdapter(command))
            {
                command.Parameters.AddRange(parameters);
                adapter.Fill(table);
            }
            return table;
        }

        #endregion
    }
}
