/*
 * Suspends and saves retail bills. SuspendReceipt stores the current head and item rows as a
 * RetailVouch record with fbitNegative set to 2. It uses empty tables read from the database as
 * the shape for one bulk copy and uses CopyRow to move matching columns across, all inside a
 * single transaction that is either committed or rolled back. A bill suspended again after being
 * taken out of suspension is deleted and rewritten under its old ID, and the ID and code go back
 * to the caller through ref parameters. SaveReceipt leaves the actual save to SaveRetailBill and
 * passes it the suspended ID kept by the form.
 */
using System;
using System.Data;
using System.Linq;
using System.Data.SqlClient;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 零售单的挂单与保存：挂单存为 fbitNegative=2 的零售单（表头、商品行），解挂时由
    /// DealSuspendBillOperate 读回；保存走 SaveRetailBill 的收款与保存流程。
    /// </summary>
    public class SaveRetailReceipt
    {
        /// <summary>
        /// May stay null, in which case SaveReceipt passes an empty suspended-bill ID.
        /// </summary>
        private FormRetail objFormRetail;

        /// <summary>
        /// 单据主窗口
        /// </summary>
        public FormRetail FormRetail
        {
            get { return objFormRetail; }
            set { objFormRetail = value; }
        }

        /// <summary>
        /// 挂起单据。解挂后再挂起的单据（dealSuspendID 不为空）替换原挂单，沿用原单号。
        /// </summary>
        public bool SuspendReceipt(ref ModelRetailVouch objMdlRetailVouch, ref ItemData objItemData, ref string dealSuspendID)
        {
            SqlConnection connection = new SqlConnection(SysPara.ConnectionString);
            IDbTransaction transaction = null;
            try
            {
                SqlAccess.Open(connection);
                transaction = SqlAccess.BeginTransaction(connection);

                DataSet bulk = new DataSet();
                // WHERE 1=2 returns no rows, only the table schemas, so new rows are built with
                // the database's own columns and types.
                SqlAccess.FillDataset(transaction, CommandType.Text, "SELECT * FROM RetailVouch WHERE 1=2", bulk, "RetailVouch");
                SqlAccess.FillDataset(transaction, CommandType.Text, "SELECT * FROM RetailVouchDetail WHERE 1=2", bulk, "RetailVouchDetail");

                // Reusing the ID of a bill taken out of suspension makes the new rows replace the
                // old ones instead of adding a second suspended bill.
                string retailVouchID = string.IsNullOrEmpty(dealSuspendID) ? Guid.NewGuid().ToString() : dealSuspendID;
                string code = objMdlRetailVouch.Code;
                if (!string.IsNullOrEmpty(dealSuspendID))
                {
                    // Detail lines are deleted by bill ID alone. The head is deleted only while it
                    // is still marked as suspended (fbitNegative 2).
                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text,
                        "DELETE RetailVouchDetail WHERE fchrRetailVouchID=@id; DELETE RetailVouch WHERE fchrRetailVouchID=@id AND fbitNegative=2",
                        new SqlParameter("@id", dealSuspendID));
                }
                // A code already on the bill is kept, and only a bill without one takes a new
                // number.
                if (string.IsNullOrEmpty(code))
                {
                    string error = "";
                    // 挂单取零售单（整单退货取退货单）的单号，调出保存时沿用
                    code = ReceiptNoRule.SetNewReceiptNoWithTran(transaction, objItemData.IsAllBackItem ? "退货单" : "零售单", objMdlRetailVouch.Date, ref error);
                    if (error.Length > 0 || string.IsNullOrEmpty(code))
                    {
                        // If the rule fails or gives nothing, suspension still goes ahead with GD
                        // followed by the current time to the second.
                        code = "GD" + DateTime.Now.ToString("yyyyMMddHHmmss");
                    }
                }

                DataTable mainData = objMdlRetailVouch.GetRetailVouch();
                DataRow main = CopyRow(mainData.Rows[0], bulk.Tables["RetailVouch"]);
                main["fchrRetailVouchID"] = retailVouchID;
                main["fchrCode"] = code;
                // The value 2 is what the delete above matches when this bill is suspended again.
                main["fbitNegative"] = 2;
                if (main["fdtmDate"] == DBNull.Value)
                {
                    main["fdtmDate"] = DateTime.Now;
                }
                bulk.Tables["RetailVouch"].Rows.Add(main);

                DataTable detail = bulk.Tables["RetailVouchDetail"];
                for (int i = 0; i < objItemData.Rows.Count; i++)
                {
                    DataRow source = objItemData.Rows[i];
                    if (source.RowState == DataRowState.Deleted || Tools.GetStringColumnValue(source["fchrItemID"]).Length == 0)
                    {
                        continue;
                    }
                    DataRow row = CopyRow(source, detail);
                    row["fchrRetailVouchDetailID"] = Guid.NewGuid().ToString();
                    row["fchrRetailVouchID"] = retailVouchID;
                    if (detail.Columns.Contains("ftinOrder"))
                    {
                        // The count is read before Add, so kept rows are numbered 1, 2, 3 with no
                        // gaps where rows were skipped.
                        row["ftinOrder"] = detail.Rows.Count + 1;
                    }
                    detail.Rows.Add(row);
                }
                // 各行都为空的列不写入，按表的缺省值保存
                foreach (DataTable table in bulk.Tables)
                {
                    // Walking backwards keeps the unchecked indexes valid after RemoveAt. A table
                    // with no rows counts as all-null for every column, so all of its columns are
                    // dropped.
                    for (int i = table.Columns.Count - 1; i >= 0; i--)
                    {
                        if (table.Rows.Cast<DataRow>().All(r => r.IsNull(i)))
                        {
                            table.Columns.RemoveAt(i);
                        }
                    }
                }
                // The ID and code reach the caller only after commit, so on failure the caller's
                // values stay as they were.
                SqlAccess.ExecuteSqlBulkCopy(transaction, SysPara.ConnectionString, bulk);
                transaction.Commit();
                dealSuspendID = retailVouchID;
                objMdlRetailVouch.Code = code;
                return true;
            }
            catch (Exception ex)
            {
                // SqlTransaction clears Connection once it has finished, so the check avoids
                // rolling back a transaction that is no longer open.
                if (transaction != null && transaction.Connection != null)
                {
                    transaction.Rollback();
                }
                Logger.WriteLine("[SaveRetailReceipt][SuspendReceipt]" + ex);
                RetailMessageBox.ShowExclamation(ex.Message);
                return false;
            }
            finally
            {
                SqlAccess.Close(connection);
            }
        }

        /// <summary>
        /// 保存零售单（按收款方式收款后保存），保存成功返回 true
        /// </summary>
        public bool SaveReceipt(ref ModelRetailVouch objMdlRetailVouch, ref ItemData objItemData, ref ModelPrint objMdlPrint)
        {
            SaveRetailBill saveRetailBill = new SaveRetailBill();
            string dealSuspendID = objFormRetail == null ? "" : objFormRetail.DealSuspendID;
            bool saved = saveRetailBill.SaveBill(ref objMdlRetailVouch, ref objItemData, ref objMdlPrint, dealSuspendID);
            // The save counts as done when SaveBill returns true, or when SaveRetailBill reports
            // success through IsSuceess even though SaveBill returned false.
            return saved || saveRetailBill.IsSuceess;
        }

        /// <summary>
        /// 按列名把值复制到目标表的新行（目标表没有的列不复制）
        /// </summary>
        private static DataRow CopyRow(DataRow source, DataTable target)
        {
            // The target's columns drive the copy, so extra source columns are ignored and missing
            // ones keep the table default.
            DataRow row = target.NewRow();
            foreach (DataColumn column in target.Columns)
            {
                if (source.Table.Columns.Contains(column.ColumnName))
                {
                    object value = source[column.ColumnName];
                    // Nulls, and empty strings bound for non-string columns, are left unset so
                    // that the column default applies.
                    if (value == null || value == DBNull.Value || (value is string && ((string)value).Length == 0 && column.DataType != typeof(string)))
                    {
                        continue;
                    }
                    // 单据中的标志列是文字：参与折扣、VIP、OTC、可改价为“是”/“否”，读过电子秤为“1”
                    if (column.DataType == typeof(bool) && value is string)
                    {
                        // For example, "是" gives true and "否" gives false. Any other text, such as
                        // "1", is decided by Tools.GetBoolColumnValue.
                        value = Equals(value, "是") || (!Equals(value, "否") && Tools.GetBoolColumnValue(value));
                    }
                    try
                    {
                        // A value the column rejects is skipped, so one bad field does not stop
                        // the whole row.
                        row[column] = value;
                    }
                    catch (ArgumentException)
                    {
                        // 类型不符的值（如空串写入数值列）不复制，按表的缺省值保存
                    }
                }
            }
            return row;
        }
    }
}
