/*
 * Splits a retail payment voucher (GatheringVouch with its GatheringVouchDetail lines) when a sale
 * contains returned items, and keeps two parallel versions of the same logic. One version builds a
 * batch of SQL statements and runs it inside the caller's transaction. The other edits the rows of
 * an in-memory DataSet holding the GatheringVouch, GatheringVouchDetail, RetailVouch and
 * RetailVouchDetail tables. Both versions branch the same way: when every item is returned, the
 * existing break voucher is turned negative with absolute amounts. Otherwise a second voucher is
 * created from the first, and for a negative amount the two voucher IDs on the MDLSellBill are
 * swapped first. Helpers supply the default settle style ID, the summed retail detail money and
 * the current detail count used as the next order number; both public entry points log any
 * exception, set IsSubsequent to true and return false.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;
    
    namespace UFIDA.Retail.RetailReceipt
    {
        public class SplitVouchOperator
        {
            /// <summary>
            /// 拆分销售单收款单
            /// </summary>
            /// <param name="ITransaction">事务对象</param>
            /// <param name="objMDLSellBill">销售信息</param>
            /// <param name="moneyISPositiveMumber">金额是否为正数</param>
            /// <param name="IsSubsequent">是否后续业务</param>
            /// <returns>成功返回true 失败返回false</returns>
            public bool SplitGatheringVouchBill(IDbTransaction ITransaction, MDLSellBill objMDLSellBill, bool moneyISPositiveMumber, ref bool IsSubsequent)
            {
                // Stays false unless the whole SQL batch runs without throwing.
                bool bRet = false;
    
                try
                {
                    //拆分退货收款单
                    string strSql = GetBackItemGatheringVouchBill(ITransaction, objMDLSellBill, moneyISPositiveMumber);
                    // The batch is one command text of semicolon-terminated statements, so they
                    // run in the order they were appended, inside the caller's transaction;
                    // nothing here commits or rolls back.
                    SqlAccess.ExecuteNonQuery(ITransaction, CommandType.Text, strSql);
                    bRet = true;
                }
                catch (Exception error)
                {
                    bRet = false;
                    // IsSubsequent is only ever set to true, never cleared, so a caller that
                    // passes true keeps true even when the split succeeds.
                    IsSubsequent = true;
                    string showMsg = error.Message;
                    // For SQL Server errors the ErrorCode is appended after the split-failure
                    // label, so the log line carries both the message and the number.
                    if (error is SqlException)
                    {
                        int errorCode = (error as SqlException).ErrorCode;
                        showMsg = showMsg + ("\n拆分单出错\n错误号码：" + errorCode.ToString());
                    }
                    // The exception is logged and swallowed; the caller learns of the failure only
                    // through the false return and IsSubsequent.
                    Logger.WriteLine(showMsg);
                }
                return bRet;
            }
    
            /// <summary>
            /// Doubles each single quote so the value can sit inside a '...' SQL literal, e.g.
            /// O'Neil becomes O''Neil; null comes back as null, which string.Format renders as
            /// empty text.
            /// </summary>
            private static string EscapeSqlValue(string value)
            {
                return value == null ? null : value.Replace("'", "''");
            }
    
            /// <summary>
            /// Builds the write batch without running it, but runs read queries (GetSettleID,
            /// GetMoney, GetOrder, ExistSettleMoney) while building, so amounts and order numbers
            /// reflect the database before any statement of the batch executes.
            /// </summary>
            private string GetBackItemGatheringVouchBill(IDbTransaction ITransaction, MDLSellBill objMDLSellBill, bool isMoneyISPositiveMumber)
            {
                StringBuilder strUpdateSql = new StringBuilder();
                // All-returned case: no new voucher is created; the break voucher header is marked
                // negative, and its change, gathering and detail amounts are made absolute.
                if (objMDLSellBill.IsAllBackItem)
                {
                    strUpdateSql.Append("UPDATE GatheringVouch SET fbitNegative='1',flotChangeMoney=ABS(flotChangeMoney),flotGatheringMoney=ABS(flotGatheringMoney)");
                    strUpdateSql.Append(string.Format(" WHERE fchrGatheringVouchID='{0}';", EscapeSqlValue(objMDLSellBill.fchrBreakGatheringVouchID)));
                    strUpdateSql.Append(string.Format("UPDATE GatheringVouchDetail SET flotMoney=ABS(flotMoney) WHERE fchrGatheringVouchID='{0}';", EscapeSqlValue(objMDLSellBill.fchrBreakGatheringVouchID)));
                }
                else
                {
                    // Evaluated once, before any swap, against the original voucher ID; it decides
                    // between raising an existing positive default-settle line and inserting a new
                    // payment line.
                    bool bCanSettleMoney = ExistSettleMoney(ITransaction, objMDLSellBill.fchrGatheringVouchID);          // true 插入GatheringVouchDetail表
                    string fchrVouchID;
                    // Positive amount: the original voucher keeps its IDs, and a new negative
                    // voucher is copied from it under the break IDs.
                    if (isMoneyISPositiveMumber)
                    {
                        #region "金额是正的"
                        //插入新记录,处理红字部分  
                        strUpdateSql.Append("INSERT INTO GatheringVouch(fchrGatheringVouchID,fdtmDate,fchrDepartmentID,fchrEmployeeID, ");
                        strUpdateSql.Append("fchrSquadID,fbitExport,fbitNegative,fchrCode,fchrExchangeItemID,flotChangeMoney,");
                        strUpdateSql.Append("flotGatheringMoney,fchrMaker,fchrMemo,fchrRetailVouchID)");
                        // INSERT ... SELECT copies date, department, employee, squad, exchange
                        // item, maker and memo from the original header row, with export 0,
                        // negative 1, both money columns 0, and the break voucher ID, code and
                        // retail voucher ID.
                        strUpdateSql.AppendFormat("SELECT '{0}',fdtmDate,", EscapeSqlValue(objMDLSellBill.fchrBreakGatheringVouchID));
                        strUpdateSql.AppendFormat("fchrDepartmentID,fchrEmployeeID,fchrSquadID,0,1,'{0}',", EscapeSqlValue(objMDLSellBill.fchrBreakGathCode));
                        strUpdateSql.AppendFormat("fchrExchangeItemID,0,0,fchrMaker,fchrMemo,'{0}' ", EscapeSqlValue(objMDLSellBill.fchrBreakRetailVouchID));
                        strUpdateSql.AppendFormat(" FROM dbo.GatheringVouch WITH(NOLOCK)  WHERE fchrGatheringVouchID='{0}'; ", EscapeSqlValue(objMDLSellBill.fchrGatheringVouchID));
                        //插入收款单明细表
                        strUpdateSql.Append("INSERT INTO GatheringVouchDetail(fchrGatheringVouchDetailID,fchrSettleID,fchrGatheringVouchID,");
                        strUpdateSql.Append("flotMoney,ftinOrder,fchrBankName,fchrBankAccNo,fchrNotesNo) SELECT NewID() as fchrGatheringVouchDetailID,");
                        // ftinOrder is the number of detail rows already stored for the break
                        // voucher when the batch is built, so a voucher with no details gets 0;
                        // the money is the RetailVouchDetail sum for the break retail voucher.
                        strUpdateSql.AppendFormat("'{0}','{1}','{2}',{3},Null,Null,Null;", EscapeSqlValue(GetSettleID()), EscapeSqlValue(objMDLSellBill.fchrBreakGatheringVouchID), GetMoney(ITransaction, objMDLSellBill.fchrBreakRetailVouchID), GetOrder(ITransaction, objMDLSellBill.fchrBreakGatheringVouchID).ToString());
    
                        // When a positive default-settle line already exists on the original
                        // voucher, its amount grows by the absolute break money, e.g. 100 with
                        // break money -30 becomes 130.
                        if (bCanSettleMoney)
                        {
                            strUpdateSql.Append(string.Format("UPDATE GatheringVouchDetail SET flotMoney=flotMoney +ABS({0}) WHERE ", GetMoney(ITransaction, objMDLSellBill.fchrBreakRetailVouchID)));
                            strUpdateSql.Append(string.Format(" fchrSettleID='{0}' AND   fchrGatheringVouchID='{1}'  AND flotMoney > 0 ;", EscapeSqlValue(GetSettleID()), EscapeSqlValue(objMDLSellBill.fchrGatheringVouchID)));
                        }
                        else  //加付款记录
                        {
                            // Otherwise the break money is written as a new default-settle line on
                            // the original voucher, ordered after that voucher's existing details.
                            strUpdateSql.Append("INSERT INTO GatheringVouchDetail( fchrGatheringVouchDetailID,fchrSettleID,fchrGatheringVouchID,");
                            strUpdateSql.Append("flotMoney,ftinOrder,fchrBankName,fchrBankAccNo,fchrNotesNo)SELECT NewID() as fchrGatheringVouchDetailID,");
                            strUpdateSql.AppendFormat("'{0}','{1}','{2}',{3},Null,Null,Null;", EscapeSqlValue(GetSettleID()), EscapeSqlValue(objMDLSellBill.fchrGatheringVouchID), GetMoney(ITransaction, objMDLSellBill.fchrBreakRetailVouchID), GetOrder(ITransaction, objMDLSellBill.fchrGatheringVouchID).ToString());
                        }
    
                        //update RetailVouch
                        strUpdateSql.Append(string.Format("UPDATE RetailVouch SET fchrGatheringVouchID='{0}' WHERE fchrRetailVouchID='{1}';", EscapeSqlValue(objMDLSellBill.fchrBreakGatheringVouchID), EscapeSqlValue(objMDLSellBill.fchrBreakRetailVouchID)));
    
                        #endregion
                    }
                    else
                    {
                        #region "金额是负的"
                        //交换前镜后镜
                        fchrVouchID = objMDLSellBill.fchrBreakGatheringVouchID;
                        // After this swap fchrBreakGatheringVouchID holds the original voucher ID
                        // and fchrGatheringVouchID the former break ID; codes and retail voucher
                        // IDs are not swapped, and the caller's MDLSellBill keeps the swapped
                        // values after return even if the batch later fails.
                        objMDLSellBill.fchrBreakGatheringVouchID = objMDLSellBill.fchrGatheringVouchID;
                        objMDLSellBill.fchrGatheringVouchID = fchrVouchID;
    
                        // The existing voucher, now addressed by the break ID, is converted in
                        // place into the negative one: negative flag, absolute amounts, break code
                        // and break retail voucher ID.
                        strUpdateSql.AppendFormat("UPDATE GatheringVouch SET fbitNegative='1',flotChangeMoney=ABS(flotChangeMoney),fchrCode='{0}',", EscapeSqlValue(objMDLSellBill.fchrBreakGathCode));
                        strUpdateSql.AppendFormat(" fchrRetailVouchID='{0}',", EscapeSqlValue(objMDLSellBill.fchrBreakRetailVouchID));
                        strUpdateSql.Append(string.Format("flotGatheringMoney=ABS(flotGatheringMoney) WHERE fchrGatheringVouchID='{0}';", EscapeSqlValue(objMDLSellBill.fchrBreakGatheringVouchID)));
                        // Runs before the later settle-line update in the same batch, so that
                        // update's flotMoney > 0 condition sees the absolute values.
                        strUpdateSql.Append(string.Format("UPDATE GatheringVouchDetail SET flotMoney=ABS(flotMoney) WHERE fchrGatheringVouchID='{0}';", EscapeSqlValue(objMDLSellBill.fchrBreakGatheringVouchID)));
    
                        //update RetailVouch
                        strUpdateSql.Append(string.Format("UPDATE RetailVouch SET fchrGatheringVouchID='{0}' WHERE fchrRetailVouchID='{1}';", EscapeSqlValue(objMDLSellBill.fchrBreakGatheringVouchID), EscapeSqlValue(objMDLSellBill.fchrBreakRetailVouchID)));
    
                        //插入新记录,处理红字部分   
                        strUpdateSql.Append("INSERT INTO GatheringVouch(fchrGatheringVouchID,fdtmDate,fchrDepartmentID,fchrEmployeeID,");
                        // The new non-negative voucher is copied from the converted header under
                        // the former break ID, taking the gathering code and retail voucher ID
                        // from the non-break fields.
                        strUpdateSql.Append("fchrSquadID,fbitExport,fbitNegative,fchrCode,fchrExchangeItemID,");
                        strUpdateSql.Append("flotChangeMoney,flotGatheringMoney,fchrMaker,fchrMemo,fchrRetailVouchID)");
                        strUpdateSql.AppendFormat("SELECT '{0}' ,", EscapeSqlValue(objMDLSellBill.fchrGatheringVouchID));
                        strUpdateSql.AppendFormat("fdtmDate,fchrDepartmentID,fchrEmployeeID,fchrSquadID,0,0,'{0}',", EscapeSqlValue(objMDLSellBill.fchrGathCode));
                        strUpdateSql.AppendFormat("fchrExchangeItemID,0,0,fchrMaker,fchrMemo,'{0}' ", EscapeSqlValue(objMDLSellBill.fchrRetailVouchID));
                        strUpdateSql.AppendFormat(" FROM dbo.GatheringVouch WITH(NOLOCK)  WHERE fchrGatheringVouchID='{0}';", EscapeSqlValue(objMDLSellBill.fchrBreakGatheringVouchID));
    
                        //插入收款单明细表
                        strUpdateSql.Append("INSERT INTO GatheringVouchDetail(fchrGatheringVouchDetailID,fchrSettleID,fchrGatheringVouchID,");
                        strUpdateSql.Append("flotMoney,ftinOrder,fchrBankName,fchrBankAccNo,fchrNotesNo) SELECT NewID() as fchrGatheringVouchDetailID,");
                        // Money here is the RetailVouchDetail sum for the non-break retail
                        // voucher, and the order counts details already stored under the new
                        // voucher ID at build time.
                        strUpdateSql.AppendFormat("'{0}','{1}','{2}',{3},Null,Null,Null;", EscapeSqlValue(GetSettleID()), EscapeSqlValue(objMDLSellBill.fchrGatheringVouchID), GetMoney(ITransaction, objMDLSellBill.fchrRetailVouchID), GetOrder(ITransaction, objMDLSellBill.fchrGatheringVouchID).ToString());
    
                        // bCanSettleMoney was checked on the original voucher, which after the
                        // swap is the break ID, so the check and the update below refer to the
                        // same voucher.
                        if (bCanSettleMoney)
                        {
                            strUpdateSql.Append(string.Format("UPDATE GatheringVouchDetail SET flotMoney=flotMoney +ABS({0}) WHERE ", GetMoney(ITransaction, objMDLSellBill.fchrRetailVouchID)));
                            strUpdateSql.Append(string.Format("fchrSettleID='{0}' AND fchrGatheringVouchID='{1}' AND flotMoney > 0;", EscapeSqlValue(GetSettleID()), EscapeSqlValue(objMDLSellBill.fchrBreakGatheringVouchID)));
                        }
                        else  //加付款记录
                        {
                            strUpdateSql.Append("INSERT INTO GatheringVouchDetail(fchrGatheringVouchDetailID,fchrSettleID,fchrGatheringVouchID,");
                            strUpdateSql.Append("flotMoney,ftinOrder,fchrBankName,fchrBankAccNo,fchrNotesNo)SELECT NewID() as fchrGatheringVouchDetailID,");
                            strUpdateSql.AppendFormat("'{0}','{1}','{2}',{3},Null,Null,Null;", EscapeSqlValue(GetSettleID()), EscapeSqlValue(objMDLSellBill.fchrBreakGatheringVouchID), GetMoney(ITransaction, objMDLSellBill.fchrRetailVouchID), GetOrder(ITransaction, objMDLSellBill.fchrBreakGatheringVouchID).ToString());
                        }
                        //update RetailVouch
                        strUpdateSql.Append(string.Format("UPDATE RetailVouch SET fchrGatheringVouchID='{0}' WHERE fchrRetailVouchID='{1}';", EscapeSqlValue(objMDLSellBill.fchrGatheringVouchID), EscapeSqlValue(objMDLSellBill.fchrRetailVouchID)));
                        #endregion
                    }
                }
                // The caller executes this string as a single command; an empty string is never
                // returned because every branch appends at least one statement.
                return strUpdateSql.ToString();
            }
    
            /// <summary>
            /// DataTable.Compute sums the in-memory RetailVouchDetail money for one retail voucher;
            /// when no row matches, Compute returns DBNull and the decimal cast throws, which the
            /// public DataSet overload catches and logs.
            /// </summary>
            private decimal GetMoney(DataSet ds, string strRetailVouchID)
            {
                string strFilter = string.Format("fchrRetailVouchID='{0}'", strRetailVouchID);
                decimal money = (decimal)ds.Tables["RetailVouchDetail"].Compute("SUM(flotMoney)", strFilter);
                return money;
            }
    
            /// <summary>
            /// Counts matching in-memory detail rows and uses the count as the next ftinOrder; with
            /// two existing details the new line gets 2.
            /// </summary>
            private int GetOrder(DataSet ds, string fchrGatheringVouchID)
            {
                string strFilter = string.Format("fchrGatheringVouchID='{0}'", fchrGatheringVouchID);
                int order = (int)ds.Tables["GatheringVouchDetail"].Compute("Count(flotMoney)", strFilter);
                return order;
            }
    
            /// <summary>
            /// Same contract as the transaction overload, but changes only the DataSet in memory
            /// and writes nothing to the database.
            /// </summary>
            public bool SplitGatheringVouchBill(DataSet ds, MDLSellBill objMDLSellBill, bool moneyISPositiveMumber, ref bool IsSubsequent)
            {
                bool bRet = false;
    
                try
                {
                    //拆分退货收款单
                    bRet = SplittBackItemGatheringVouchBill(ds, objMDLSellBill, moneyISPositiveMumber);
                }
                catch (Exception error)
                {
                    bRet = false;
                    IsSubsequent = true;
                    Logger.WriteLine(error.Message);
                }
                return bRet;
            }
    
            /// <summary>
            /// Edits ds in place and ends with AcceptChanges, so rows added or modified here are no
            /// longer marked Added or Modified afterwards.
            /// </summary>
            private bool SplittBackItemGatheringVouchBill(DataSet ds, MDLSellBill objMDLSellBill, bool isMoneyISPositiveMumber)
            {
                string strFilter;
                DataRow[] rows = null;
                if (objMDLSellBill.IsAllBackItem)
                {
    
                    //修改收款主单
                    strFilter = string.Format("fchrGatheringVouchID='{0}'", objMDLSellBill.fchrBreakGatheringVouchID);
                    // Select returns an empty array rather than null when nothing matches, so the
                    // loop is then simply skipped.
                    rows = ds.Tables["GatheringVouch"].Select(strFilter);
                    if (rows != null)
                    {
                        foreach (DataRow item in rows)
                        {
                            item["fbitNegative"] = 1;
                            item["flotChangeMoney"] = Math.Abs(Tools.GetDblColumnValue(item["flotChangeMoney"]));
                        }
                    }
                    //修改收款明细表
                    rows = ds.Tables["GatheringVouchDetail"].Select(strFilter);
                    if (rows != null)
                    {
                        foreach (DataRow item in rows)
                        {
                            item["flotMoney"] = Math.Abs(Tools.GetDblColumnValue(item["flotMoney"]));
                        }
                    }
                }
                else
                {
    
    
                    // Counted before any row is added or any ID is swapped; in the negative branch
                    // this count therefore describes the voucher that ends up under the break ID.
                    strFilter = string.Format("fchrGatheringVouchID='{0}' AND fchrSettleID='{1}' And flotMoney > 0 ", objMDLSellBill.fchrGatheringVouchID, GetSettleID());
                    int hadMoney = (int)ds.Tables["GatheringVouchDetail"].Compute("Count(flotMoney)", strFilter);
                    bool bCanSettleMoney = hadMoney > 0 ? true : false; //据此标志判定已经有了前镜后镜的DETAIL
    
                    if (isMoneyISPositiveMumber)
                    {
                        #region "金额是正的"
    
                        //插入新记录,处理红字部分  
                        strFilter = string.Format("fchrGatheringVouchID='{0}'", objMDLSellBill.fchrGatheringVouchID);
                        rows = ds.Tables["GatheringVouch"].Select(strFilter);
                        if (rows != null)
                        {
                            foreach (DataRow item in rows)
                            {
                                // ItemArray copies every column of the original header into the
                                // new row, after which flags, amounts, IDs, code and retail
                                // voucher ID are overwritten.
                                DataRow newGatheringVouch = ds.Tables["GatheringVouch"].NewRow();
                                newGatheringVouch.ItemArray = item.ItemArray;
                                newGatheringVouch["fbitNegative"] = 1;
                                newGatheringVouch["fbitExport"] = 0;
                                newGatheringVouch["flotGatheringMoney"] = 0;
                                newGatheringVouch["flotChangeMoney"] = 0;
                                newGatheringVouch["fchrGatheringVouchID"] = objMDLSellBill.fchrBreakGatheringVouchID;
                                newGatheringVouch["fchrCode"] = objMDLSellBill.fchrBreakGathCode;
                                newGatheringVouch["fchrRetailVouchID"] = objMDLSellBill.fchrBreakRetailVouchID;
                                newGatheringVouch["fchrGatheringVouchID"] = objMDLSellBill.fchrBreakGatheringVouchID;
                                ds.Tables["GatheringVouch"].Rows.Add(newGatheringVouch);
                            }
                        }
    
                        //插入收款单明细表
                        DataRow newGatheringVouchDetail = ds.Tables["GatheringVouchDetail"].NewRow();
                        // A fresh GUID string serves as the detail key, matching NewID() in the
                        // SQL version.
                        newGatheringVouchDetail["fchrGatheringVouchDetailID"] = Guid.NewGuid().ToString();
                        newGatheringVouchDetail["fchrSettleID"] = GetSettleID();
                        newGatheringVouchDetail["fchrGatheringVouchID"] = objMDLSellBill.fchrBreakGatheringVouchID;
                        newGatheringVouchDetail["flotMoney"] = GetMoney(ds, objMDLSellBill.fchrBreakRetailVouchID);
                        // The count is taken before this row is added, so the row does not count
                        // itself.
                        newGatheringVouchDetail["ftinOrder"] = GetOrder(ds, objMDLSellBill.fchrBreakGatheringVouchID);
                        newGatheringVouchDetail["fchrBankName"] = DBNull.Value;
                        newGatheringVouchDetail["fchrBankAccNo"] = DBNull.Value;
                        newGatheringVouchDetail["fchrNotesNo"] = DBNull.Value;
                        ds.Tables["GatheringVouchDetail"].Rows.Add(newGatheringVouchDetail);
                        // The cast to decimal requires flotMoney to be a decimal column; the added
                        // amount is the absolute break money, as in the SQL version.
                        if (bCanSettleMoney)
                        {
                            strFilter = string.Format("fchrSettleID='{0}' AND   fchrGatheringVouchID='{1}'  AND flotMoney > 0", GetSettleID(), objMDLSellBill.fchrGatheringVouchID);
                            rows = ds.Tables["GatheringVouchDetail"].Select(strFilter);
                            if (rows != null)
                            {
                                foreach (DataRow item in rows)
                                {
                                    item["flotMoney"] = (decimal)item["flotMoney"] + Math.Abs(GetMoney(ds, objMDLSellBill.fchrBreakRetailVouchID));
                                }
                            }
                        }
                        else  //加付款记录
                        {
                            // The new payment line goes on the original voucher, ordered after its
                            // existing details.
                            newGatheringVouchDetail = ds.Tables["GatheringVouchDetail"].NewRow();
                            newGatheringVouchDetail["fchrGatheringVouchDetailID"] = Guid.NewGuid().ToString();
                            newGatheringVouchDetail["fchrSettleID"] = GetSettleID();
                            newGatheringVouchDetail["fchrGatheringVouchID"] = objMDLSellBill.fchrGatheringVouchID;
                            newGatheringVouchDetail["flotMoney"] = GetMoney(ds, objMDLSellBill.fchrBreakRetailVouchID);
                            newGatheringVouchDetail["ftinOrder"] = GetOrder(ds, objMDLSellBill.fchrGatheringVouchID);
                            newGatheringVouchDetail["fchrBankName"] = DBNull.Value;
                            newGatheringVouchDetail["fchrBankAccNo"] = DBNull.Value;
                            newGatheringVouchDetail["fchrNotesNo"] = DBNull.Value;
                            ds.Tables["GatheringVouchDetail"].Rows.Add(newGatheringVouchDetail);
                        }
                        // update RetailVouch
                        strFilter = string.Format("fchrRetailVouchID='{0}'", objMDLSellBill.fchrBreakRetailVouchID);
                        // Links the break retail voucher to the new break payment voucher.
                        rows = ds.Tables["RetailVouch"].Select(strFilter);
                        if (rows != null)
                        {
                            foreach (DataRow item in rows)
                            {
                                item["fchrGatheringVouchID"] = objMDLSellBill.fchrBreakGatheringVouchID;
                            }
                        }
                        // When the original voucher ID is set and the first RetailVouch row is not
                        // marked as owed, GatheringMoney becomes the sum of all detail lines of
                        // the original voucher, which by now includes the raised or added settle
                        // amount; Rows[0] is the table's first row regardless of any filter and
                        // throws when the table is empty.
                        if (ds.Tables.Contains("GatheringVouchDetail"))
                        {
                            if (!string.IsNullOrEmpty(objMDLSellBill.fchrGatheringVouchID))
                            {
                                DataRow row = ds.Tables["RetailVouch"].Rows[0];
                                if (!Tools.GetBoolColumnValue(row["fbitIsOwe"]))
                                {
                                    objMDLSellBill.GatheringMoney = Tools.GetDblColumnValue(ds.Tables["GatheringVouchDetail"].Compute("sum(flotMoney)", "fchrGatheringVouchID='" + objMDLSellBill.fchrGatheringVouchID + "'"));
                                }
                            }
                        }
                        #endregion
                    }
                    else
                    {
                        #region "金额是负的"
    
                        //交换前镜后镜
                        string fchrVouchID = objMDLSellBill.fchrBreakGatheringVouchID;
                        // Same swap as in the SQL version; later steps and the caller see the
                        // swapped IDs.
                        objMDLSellBill.fchrBreakGatheringVouchID = objMDLSellBill.fchrGatheringVouchID;
                        objMDLSellBill.fchrGatheringVouchID = fchrVouchID;
    
                        //修改收款主单
                        strFilter = string.Format("fchrGatheringVouchID='{0}'", objMDLSellBill.fchrBreakGatheringVouchID);
                        // Converts the existing header, now under the break ID, into the negative
                        // voucher with absolute amounts and the break code and retail voucher ID.
                        rows = ds.Tables["GatheringVouch"].Select(strFilter);
                        if (rows != null)
                        {
                            foreach (DataRow item in rows)
                            {
                                item["fbitNegative"] = 1;
                                item["flotChangeMoney"] = Math.Abs(Tools.GetDblColumnValue(item["flotChangeMoney"]));
                                item["fchrCode"] = objMDLSellBill.fchrBreakGathCode;
                                item["fchrRetailVouchID"] = objMDLSellBill.fchrBreakRetailVouchID;
                                item["flotGatheringMoney"] = Math.Abs(Tools.GetDblColumnValue(item["flotGatheringMoney"]));
                            }
                        }
                        strFilter = string.Format("fchrGatheringVouchID='{0}'", objMDLSellBill.fchrBreakGatheringVouchID);
                        //修改收款明细表
                        rows = ds.Tables["GatheringVouchDetail"].Select(strFilter);
                        if (rows != null)
                        {
                            foreach (DataRow item in rows)
                            {
                                item["flotMoney"] = Math.Abs(Tools.GetDblColumnValue(item["flotMoney"]));
                            }
                        }
                        // update RetailVouch
                        strFilter = string.Format("fchrRetailVouchID='{0}'", objMDLSellBill.fchrBreakRetailVouchID);
                        rows = ds.Tables["RetailVouch"].Select(strFilter);
                        if (rows != null)
                        {
                            foreach (DataRow item in rows)
                            {
                                item["fchrGatheringVouchID"] = objMDLSellBill.fchrBreakGatheringVouchID;
                            }
                        }
                        //插入新记录,处理红字部分   
                        strFilter = string.Format("fchrGatheringVouchID='{0}'", objMDLSellBill.fchrBreakGatheringVouchID);
                        // This Select runs after the conversion above, so the new header is copied
                        // from the already converted row and then gets export 0, negative 0, zero
                        // amounts and the non-break ID, code and retail voucher ID.
                        rows = ds.Tables["GatheringVouch"].Select(strFilter);
                        if (rows != null)
                        {
                            foreach (DataRow item in rows)
                            {
                                // The array from Select is a snapshot, so the row added inside
                                // this loop is not visited again.
                                DataRow newGatheringVouch = ds.Tables["GatheringVouch"].NewRow();
                                newGatheringVouch.ItemArray = item.ItemArray;
                                newGatheringVouch["fdtmDate"] = item["fdtmDate"];
                                newGatheringVouch["fchrDepartmentID"] = item["fchrDepartmentID"];
                                newGatheringVouch["fchrEmployeeID"] = item["fchrEmployeeID"];
                                newGatheringVouch["fchrSquadID"] = item["fchrSquadID"];
                                newGatheringVouch["fbitExport"] = 0;
                                newGatheringVouch["fbitNegative"] = 0;
                                newGatheringVouch["fchrExchangeItemID"] = item["fchrExchangeItemID"];
                                newGatheringVouch["flotChangeMoney"] = 0;
                                newGatheringVouch["flotGatheringMoney"] = 0;
                                newGatheringVouch["fchrMaker"] = item["fchrMaker"];
                                newGatheringVouch["fchrMemo"] = item["fchrMemo"];
                                newGatheringVouch["fchrGatheringVouchID"] = objMDLSellBill.fchrGatheringVouchID;
                                newGatheringVouch["fchrCode"] = objMDLSellBill.fchrGathCode;
                                newGatheringVouch["fchrRetailVouchID"] = objMDLSellBill.fchrRetailVouchID;
                                ds.Tables["GatheringVouch"].Rows.Add(newGatheringVouch);
                            }
                        }
                        //插入收款单明细表
                        DataRow newGatheringVouchDetail = ds.Tables["GatheringVouchDetail"].NewRow();
                        newGatheringVouchDetail["fchrGatheringVouchDetailID"] = Guid.NewGuid().ToString();
                        newGatheringVouchDetail["fchrSettleID"] = GetSettleID();
                        newGatheringVouchDetail["fchrGatheringVouchID"] = objMDLSellBill.fchrGatheringVouchID;
                        // Money comes from the in-memory RetailVouchDetail sum for the non-break
                        // retail voucher.
                        newGatheringVouchDetail["flotMoney"] = GetMoney(ds, objMDLSellBill.fchrRetailVouchID);
                        newGatheringVouchDetail["ftinOrder"] = GetOrder(ds, objMDLSellBill.fchrGatheringVouchID).ToString();
                        newGatheringVouchDetail["fchrBankName"] = DBNull.Value;
                        newGatheringVouchDetail["fchrBankAccNo"] = DBNull.Value;
                        newGatheringVouchDetail["fchrNotesNo"] = DBNull.Value;
                        ds.Tables["GatheringVouchDetail"].Rows.Add(newGatheringVouchDetail);
    
                        // Refers to the voucher that was checked before the swap, now under the
                        // break ID.
                        if (bCanSettleMoney)
                        {
                            strFilter = string.Format("fchrSettleID='{0}' AND fchrGatheringVouchID='{1}' AND flotMoney > 0", GetSettleID(), objMDLSellBill.fchrBreakGatheringVouchID);
                            rows = ds.Tables["GatheringVouchDetail"].Select(strFilter);
                            if (rows != null)
                            {
                                foreach (DataRow item in rows)
                                {
                                    item["flotMoney"] = (decimal)item["flotMoney"] + Math.Abs(GetMoney(ds, objMDLSellBill.fchrRetailVouchID));
                                }
                            }
                        }
                        else  //加付款记录
                        {
                            newGatheringVouchDetail = ds.Tables["GatheringVouchDetail"].NewRow();
                            newGatheringVouchDetail["fchrGatheringVouchDetailID"] = Guid.NewGuid().ToString();
                            newGatheringVouchDetail["fchrSettleID"] = GetSettleID();
                            newGatheringVouchDetail["fchrGatheringVouchID"] = objMDLSellBill.fchrBreakGatheringVouchID;
                            newGatheringVouchDetail["flotMoney"] = GetMoney(ds, objMDLSellBill.fchrRetailVouchID);
                            newGatheringVouchDetail["ftinOrder"] = GetOrder(ds, objMDLSellBill.fchrBreakGatheringVouchID);
                            newGatheringVouchDetail["fchrBankName"] = DBNull.Value;
                            newGatheringVouchDetail["fchrBankAccNo"] = DBNull.Value;
                            newGatheringVouchDetail["fchrNotesNo"] = DBNull.Value;
                            ds.Tables["GatheringVouchDetail"].Rows.Add(newGatheringVouchDetail);
                        }
    
                        // update RetailVouch
                        strFilter = string.Format("fchrRetailVouchID='{0}'", objMDLSellBill.fchrRetailVouchID);
                        // Links the non-break retail voucher to the newly created voucher.
                        rows = ds.Tables["RetailVouch"].Select(strFilter);
                        if (rows != null)
                        {
                            foreach (DataRow item in rows)
                            {
                                item["fchrGatheringVouchID"] = objMDLSellBill.fchrGatheringVouchID;
                            }
                        }
    
                        #endregion
                    }
    
                }
                if (ds != null)
                {
                    // AcceptChanges applies to every table in ds, so pending changes made before
                    // this call are accepted too.
                    ds.AcceptChanges();
                }
                return true;
            }
    
            /// <summary>
            /// Reads the fchrSettleID of the SettleStyle row flagged as default, through a
            /// connection built from the SysConn parameter rather than the caller's transaction;
            /// returns an empty string when there is no result or a SqlException occurs.
            /// </summary>
            private string GetSettleID()
            {
                SqlConnection sqlConn = new SqlConnection();
                sqlConn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
                string strRet = "";
                string strSql = "";
                try
                {
                    strSql = @"Select fchrSettleID FROM SettleStyle with(nolock) WHERE fbitDefault='1'";
                    // It runs once for each call, and the builders call it several times per
                    // split, so each call issues its own query.
                    object obj = SqlAccess.ExecuteScalar(sqlConn, CommandType.Text, strSql);
                    if (obj != null)
                    {
                        strRet = Tools.GetStringColumnValue(obj.ToString());
                    }
                    else
                    {
                        strRet = "";
                    }
                }
                catch (SqlException)
                {
                    return "";
                }
                return strRet;
            }
    
            /// <summary>
            /// Sums RetailVouchDetail money within ITransaction, so rows written earlier in that
            /// transaction are included; returns 0 when the scalar is null or a SqlException
            /// occurs.
            /// </summary>
            private double GetMoney(IDbTransaction ITransaction, string strRetailVouchID)
            {
                SqlConnection sqlConn = new SqlConnection();
                sqlConn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
                double money = 0;
                string strSql = "";
                try
                {
                    strSql = string.Format("Select SUM(flotMoney) AS flotMoney FROM RetailVouchDetail WITH(NOLOCK)  WHERE fchrRetailVouchID='{0}'", EscapeSqlValue(strRetailVouchID));
                    object obj = SqlAccess.ExecuteScalar(ITransaction, CommandType.Text, strSql);
                    if (obj != null)
                    {
                        money = Tools.GetDblColumnValue(obj.ToString());
                    }
                    else
                    {
                        money = 0;
                    }
                }
                catch (SqlException)
                {
                    return 0;
                }
                return money;
            }
    
            /// <summary>
            /// Counts the stored detail rows of one voucher within ITransaction for use as the next
            /// ftinOrder; returns 0 on a null result or a SqlException.
            /// </summary>
            private int GetOrder(IDbTransaction ITransaction, string fchrGatheringVouchID)
            {
                SqlConnection sqlConn = new SqlConnection();
                sqlConn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
                int order = 0;
                string strSql = "";
                try
                {
                    strSql = string.Format("select count(*) from GatheringVouchDetail WITH(NOLOCK)  where fchrGatheringVouchID='{0}'", EscapeSqlValue(fchrGatheringVouchID));
                    object obj = SqlAccess.ExecuteScalar(ITransaction, CommandType.Text, strSql);
                    if (obj != null)
                    {
                        order = Tools.GetIntColumnValue(obj.ToString());
                    }
                    else
                    {
                        order = 0;
                    }
                }
                catch (SqlException)
                {
                    order = 0;
                    return order;
                }
                return order;
            }
    
            /// <summary>
            /// True only when the voucher already has a detail line with the default settle ID and
            /// a positive amount.
            /// </summary>
            private bool ExistSettleMoney(IDbTransaction ITransaction, string fchrGatheringVouchID)
            {
                string settleID = GetSettleID();
                string strSql = "";
                try
                {
                    strSql = string.Format("SELECT COUNT(*) AS ExistSettleMoney FROM GatheringVouchDetail WITH(NOLOCK) WHERE fchrGatheringVouchID='{0}' AND fchrSettleID='{1}' And flotMoney > 0 ", EscapeSqlValue(fchrGatheringVouchID), EscapeSqlValue(settleID));
                    object obj = SqlAccess.ExecuteScalar(ITransaction, CommandType.Text, strSql);
                    if (obj != null)
                    {
                        int order = Tools.GetIntColumnValue(obj.ToString());
                        if (order > 0)
                            return true;
                        else
                            return false;
                    }
                    else
                    {
                        return false;
                    }
                }
                catch
                {
                    // Any exception yields false, which makes the builders insert a new payment
                    // line instead of raising an existing one.
                    return false;
                }
            }
        }
    }
