/*
 * Saves gathering (payment) vouchers that belong to retail vouchers, and does the related database
 * and UI work. Data.Save stores the bill dataset on a transaction the caller supplies, and
 * GetPrimaryKeyAndNo reads the new key back from the result XML. UpdateRetailVouchState then
 * writes that key onto the retail voucher, and later calls record gift-token use and stored-value
 * card consumption in the same transaction. Most writes are T-SQL text with each value passed
 * through SqlText, which doubles single quotes. The instance connection and _tran come from
 * ConectoinOpen, so DetailTableOpen and DeleteDetailTable depend on it being called first. Static
 * helpers check card items and discount rights, print receipts, rewrite list-form query filters
 * and read card-reader timing from an XML file.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Components;
using UFIDA.Retail.GatheringReceipt.Modle;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.GatheringReceipt.business
{
    using Report;

    /// <summary>
    /// 业务操作
    /// </summary>
    public class BusinesOperate
    {

        /// <summary>
        /// 数据库链接
        /// </summary>
        private SqlConnection sqlconnection;

        /// <summary>
        /// 事务
        /// </summary>
        private IDbTransaction _tran;
        /// <summary>
        /// Exposes the transaction that ConectoinOpen starts, so callers can commit or roll back
        /// the statements DetailTableOpen and DeleteDetailTable run on it. Assigning a value here
        /// changes the transaction those methods use.
        /// </summary>
        public IDbTransaction Tran
        {
            get
            {
                return _tran;
            }
            set
            {
                _tran = value;
            }
        }

        /// <summary>
        /// 转义SQL字符串中的单引号
        /// </summary>
        private static string SqlText(string value)
        {
            // Doubling each apostrophe keeps the value inside a single-quoted SQL literal, e.g.
            // O'Neil becomes O''Neil. A null input stays null, and string.Format then renders it
            // as an empty literal ''.
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// 初始化数据链接
        /// </summary>
        public void ConectoinOpen()
        {
            try
            {
                // The connection is created once and kept in the field. Later calls reuse it and
                // only reopen it when its state is Closed.
                if (this.sqlconnection == null)
                {
                    this.sqlconnection = new SqlConnection(SysPara.ConnectionString);
                }

                // 如果数据库未被打开则打开数据库
                if (this.sqlconnection.State == ConnectionState.Closed)
                {
                    SqlAccess.Open(this.sqlconnection);
                }
                // Each call starts a new transaction and overwrites _tran. Any earlier transaction
                // must therefore be finished through Tran before calling again, or its reference
                // is lost.
                this._tran = SqlAccess.BeginTransaction(this.sqlconnection);
            }
            catch (Exception ex)
            {
                // Errors are only logged, so the caller gets no signal that opening failed. _tran
                // then keeps its previous value, which is null on first use.
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// 关闭数据库连接
        /// </summary>
        public void ConectoinClose()
        {
            // 如果数据库连接且打开则需要关闭
            if (this.sqlconnection != null && this.sqlconnection.State == ConnectionState.Open)
            {
                // Only closes an open connection. The transaction in _tran is neither committed
                // nor rolled back here, so the caller has to finish it through Tran first.
                SqlAccess.Close(this.sqlconnection);
            }
        }

        #region 操作数据库(明细)
        /// <summary>
        /// 更改数据库(明细)
        /// </summary>
        /// <param name="sqlstring">SQL语句</param>
        /// <param name="message">报错信息</param>
        /// <returns>成功与否</returns>
        public bool DetailTableOpen(string sqlstring, ref string message)
        {
           
            // Runs any SQL text on _tran from ConectoinOpen and returns true when no exception
            // occurs. On failure the full exception goes to the log and only its message is handed
            // back through message.
            bool flag = false;
            try
            {
                // The statement joins the open transaction, so nothing is final until the holder
                // of Tran commits it.
                SqlAccess.ExecuteNonQuery(this._tran, CommandType.Text, sqlstring);
                flag = true;
            }
            catch (Exception ex)
            {
                Logger.WriteLine("BusinesOperate.DetailTableOpen错误:" + ex.ToString());
                message = ex.Message;
            }
            return flag;
        }
        #endregion

        #region  删除数据库(明细)
        /// <summary>
        /// 删除数据库(明细)
        /// </summary>
        /// <param name="fchrRetailVouchID">RetailVouchId</param>
        /// <returns>成功与否</returns>
        public bool DeleteDetailTable(string fchrRetailVouchID)
        {
            // Deletes a retail voucher header and its detail rows as one batch on _tran. A second
            // transaction is begun on the same connection; it is used only to roll back when the
            // batch throws, and true is returned only when the batch ran.
            bool flag = false;
            IDbTransaction tran;
            tran = SqlAccess.BeginTransaction(this.sqlconnection);
            try
            {
                // Both DELETE statements share the {0} placeholder, so one escaped ID fills both,
                // e.g. ID R1 removes R1 from RetailVouch and from RetailVouchDetail in the same
                // batch.
                string sqlstring = "delete from RetailVouch where fchrRetailVouchID='{0}' " +
                                   " delete from RetailVouchDetail where fchrRetailVouchID='{0}'";
                string sqlstring1 = string.Format(sqlstring, SqlText(fchrRetailVouchID));

                SqlAccess.ExecuteNonQuery(this._tran, CommandType.Text, sqlstring1);
                flag = true;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                tran.Rollback();
            }
            return flag;
        }


        /// <summary>
        /// Works on its own new connection and transaction, separate from the instance connection.
        /// It deletes a gathering voucher header and its detail rows, commits on success and rolls
        /// back on any exception. The connection is closed on both paths before returning.
        /// </summary>
        public bool DeleteDetailAndGatheringVouch(string fchrGatheringVouchID)
        {
            bool flag = false;
            SqlConnection cnn;
            cnn = new SqlConnection(SysPara.ConnectionString);
            IDbTransaction tran;
            tran = SqlAccess.BeginTransaction(cnn);
            try
            {
                // Header and detail deletes go out as one batch, so they commit or roll back
                // together.
                string sqlstring = "delete from GatheringVouch where fchrGatheringVouchID='{0}' " +
                                   " delete from GatheringVouchDetail where fchrGatheringVouchID ='{0}'";
                string sqlstring1 = string.Format(sqlstring, SqlText(fchrGatheringVouchID));
                SqlAccess.ExecuteNonQuery(tran, CommandType.Text, sqlstring1);
                tran.Commit();
                flag = true;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                tran.Rollback();
            }
            // Reached after both commit and rollback, so the private connection is always
            // released.
            SqlAccess.Close(cnn);
            return flag;
        }

        #endregion

        /// <summary>
        /// 保存零售单据（收款）
        /// </summary>
        /// <param name="billData"></param>
        /// <returns></returns>
        public bool SaveGatheringVouch(IDbTransaction objITransaction, DataSet objBillData, decimal SellMoneyTotal, string fchrRetailVouchID
            , ref string gatheringVouchID)
        {
            // Saves the bill through Data.Save on the caller's transaction, reads the new
            // gathering voucher ID and number from the result XML, then links the retail voucher
            // to it. The method returns false at the first failing step, and the caller must still
            // commit or roll back objITransaction.
            bool blnRslt = true;
            try
            {
                string szResultXML = "";
                gatheringVouchID = "";

                string szfchrCode = "";

                // A positive total picks the Save_GatheringVouch template; zero or negative picks
                // Save_BackGatheringVouch, e.g. a refund total of -50 uses the back template.
                // ExtendedProperties.Add throws if TemplateID is already set, so each DataSet can
                // pass through here once.
                if (SellMoneyTotal > 0)
                {
                    objBillData.ExtendedProperties.Add("TemplateID", "Save_GatheringVouch");
                }
                else
                {
                    objBillData.ExtendedProperties.Add("TemplateID", "Save_BackGatheringVouch");
                }

                //保存第一步，生成后台需要的 fchrRetailVouchID
                if (!fchrRetailVouchID.Equals(""))
                {
                    //保存在原先的单据ID上
                    objBillData.Tables[0].Rows[0]["fchrRetailVouchID"] = fchrRetailVouchID;
                }

                // Data.Save reports failure through szErrorMessage1 rather than an exception, so
                // the text is checked, shown to the user and turned into false.
                Data objData = new Data();
                string szErrorMessage1 = "";
                objData.Transaction = objITransaction;
                objData.Save("<Data/>", objBillData, ref szResultXML, ref szErrorMessage1);
                if (!szErrorMessage1.Equals(""))
                {
                    blnRslt = false;
                    RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0001 + szErrorMessage1);
                    return blnRslt;
                }

                //得到主键与单号
                blnRslt = GetPrimaryKeyAndNo(szResultXML, ref gatheringVouchID, ref szfchrCode);
                // A false result means the result XML could not be read; GetPrimaryKeyAndNo has
                // already shown the warning.
                if (!blnRslt)
                {
                    return blnRslt;
                }

                // Runs on the same transaction as the save, so the voucher link commits or rolls
                // back together with the saved bill.
                blnRslt = UpdateRetailVouchState(objITransaction, gatheringVouchID, fchrRetailVouchID);
            }
            catch (Exception ex)
            {
                // Any exception is caught here, e.g. a null fchrRetailVouchID reaching Equals or a
                // duplicate TemplateID key. It is shown to the user and the method returns false.
                RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0001 + ex.Message);
                blnRslt = false;
            }
            return blnRslt;
        }

        /// <summary>
        /// 更新零售单的所有状态
        /// </summary>
        /// <returns></returns>
        private bool UpdateRetailVouchState(IDbTransaction objITransaction, string fchrGatheringVouchID, string fchrRetailVouchID)
        {
            // The UPDATE is built only when a gathering voucher ID was produced. With an empty ID
            // the builder stays empty, and the outcome of ExecuteNonQuery alone decides the
            // result.
            bool blnRslt = false;

            //语句命令
            StringBuilder sbCmdText = new StringBuilder();

            //过账状态(预售)
            if (!fchrGatheringVouchID.Equals(""))
            {
                // Writes fixed values onto the retail voucher: presell state 0, source 0, state 1,
                // payment 2 and export flag 0. It also stores the gathering voucher ID, so the
                // voucher points at its payment record.
                sbCmdText.Append(" UPDATE RetailVouch  SET ");
                sbCmdText.Append(" fintPresellState=0,ftinSource=0,ftinState=1,ftinPayment=2,");
                sbCmdText.AppendFormat(" fchrGatheringVouchID='{0}',fbitExport=0 WHERE fchrRetailVouchID='{1}'; "
                                    , SqlText(fchrGatheringVouchID), SqlText(fchrRetailVouchID));
            }

            //执行SQL语句
            try
            {
                // Errors are shown as an information box rather than thrown, so the caller only
                // sees false.
                SqlAccess.ExecuteNonQuery(objITransaction, CommandType.Text, sbCmdText.ToString());
                blnRslt = true;
            }
            catch (Exception ex)
            {
                blnRslt = false;
                RetailMessageBox.ShowInformation(ex.Message);
            }
            return blnRslt;
        }

        #region 礼品卡绑定
        /// <summary>
        /// The sale counts as a return when the actual total is below zero or every item is a
        /// return, e.g. a total of -20 or IsAllBackItem true. In that case SaveGiftToken does not
        /// mark tokens as used.
        /// </summary>
        public bool GiftTokenSave(IDbTransaction objITransaction, string fchrGatheringVouchID, DataTable objTable, double FactSellMoneyTotal,bool IsAllBackItem
            ,int PresellBillState,ref bool IsSubsequent)
        {
            bool blnRslt = false;
            bool isBackItem = false;
            // A total of exactly 0 with IsAllBackItem false is treated as a sale.
            if (FactSellMoneyTotal < 0 || IsAllBackItem)
            {
                isBackItem = true;
            }
            blnRslt = SaveGiftToken(objITransaction, fchrGatheringVouchID, objTable, isBackItem, PresellBillState,ref IsSubsequent);
            return blnRslt;
        }

        /// <summary>
        /// Builds one SQL batch that records gift-token payments for a saved gathering voucher. For
        /// each gift-token payment line it looks up, in objTable.ExtendedProperties keyed by settle
        /// ID, a table of the items paid with that line. Each item with positive quantity and money
        /// gets a GatheringVouchGiftToken row. Items with fintBackRule set also get one detail row
        /// per matching token in GiftTokenCodeData. The batch runs once, then UpdateNotExistItem
        /// decides the result.
        /// </summary>
        public bool SaveGiftToken(IDbTransaction objITransaction, string fchrGatheringVouchID, DataTable objTable, bool isBackItem
            ,int PresellBillState, ref bool IsSubsequent)
        {
            bool blnRslt = false;
            try
            {
                double flotQuantity = 0;
                double flotMoney = 0;
                bool blnIsBackRule = false;
                string fchritemid = "";
                string fchrGatheringVouchGiftTokenID = "";
                string fchrGiftTokenCode = "";

                string fchrGatheringVouchDetailID = "";

                //明细找使用券的商品,根据商品对应收款找消券码 fchrsetticeID
                DataTable dt = objTable.ExtendedProperties["GiftTokenCodeData"] as DataTable;
                StringBuilder sbSQL = new StringBuilder();
                // Only gift-token payment lines of this voucher with non-negative overflow money
                // take part. The query reads through the caller's transaction, so it sees detail
                // rows saved earlier in it.
                sbSQL.Append(" SELECT * FROM  GatheringVouchDetail WITH(NOLOCK) WHERE  flotOverflowMoney>=0 and fbitIsGiftToken=1 ");
                sbSQL.AppendFormat(" AND fchrGatheringVouchID ='{0}'", SqlText(fchrGatheringVouchID));
                // The builder is reset after the query and from here on collects only the INSERT
                // and UPDATE statements.
                DataTable DT_GatVouAdeatail = SqlAccess.ExecuteDataset(objITransaction, CommandType.Text, sbSQL.ToString()).Tables[0];
                sbSQL = new StringBuilder();
                // Both order counters run across the whole voucher and are not reset per payment
                // line. For example, two lines with two items each give ftinOrder values 1 to 4.
                int gatvoudetitemorder = 0;
                int giftitemorder = 0;
                for (int loop = 0; loop < DT_GatVouAdeatail.Rows.Count; loop++)
                {
                    string fchrsetticeid = Tools.GetStringColumnValue(DT_GatVouAdeatail.Rows[loop]["fchrSettleID"]);
                    fchrGatheringVouchDetailID = Tools.GetStringColumnValue(DT_GatVouAdeatail.Rows[loop]["fchrGatheringVouchDetailID"]);
                    //对应收款找使用券
                    if (objTable.ExtendedProperties.Contains(fchrsetticeid))
                    {
                        DataTable giftitemdat = objTable.ExtendedProperties[fchrsetticeid] as DataTable;
                        if (giftitemdat != null)
                        {
                            for (int giftLoop = 0; giftLoop < giftitemdat.Rows.Count; giftLoop++)
                            {
                                // A fresh GUID per item row ties the GatheringVouchGiftToken
                                // insert to its detail inserts below.
                                fchrGatheringVouchGiftTokenID = System.Guid.NewGuid().ToString();
                                flotQuantity = Tools.GetDblColumnValue(giftitemdat.Rows[giftLoop]["flotQuantity"]);
                                flotMoney = Tools.GetDblColumnValue(giftitemdat.Rows[giftLoop]["flotMoney"]);
                                // Items whose quantity or money is zero or negative are skipped
                                // entirely, e.g. quantity -1 on a returned item, and they do not
                                // advance the order counter.
                                if (flotQuantity > 0 && flotMoney > 0)
                                {
                                    gatvoudetitemorder = gatvoudetitemorder + 1;
                                    fchritemid = Tools.GetStringColumnValue(giftitemdat.Rows[giftLoop]["fchrItemID"]);
                                    blnIsBackRule = Tools.GetBoolColumnValue(giftitemdat.Rows[giftLoop]["fintBackRule"]);
                                    // Written as 0 here. UpdateNotExistItem may later set it to 1
                                    // for every token row of the voucher.
                                    int IsnotExit = 0;
                                    sbSQL.Append(" INSERT INTO [GatheringVouchGiftToken]([fchrGatheringVouchGiftTokenID], [fchrGatheringVouchDetailID],[fchrGatheringVouchID],");
                                    sbSQL.AppendFormat(" [fchrItemID], [flotMoney], [flotQuantity],[fbitIsNotExistItem],[ftinOrder])VALUES('{0}','{1}','{2}',", fchrGatheringVouchGiftTokenID, SqlText(fchrGatheringVouchDetailID), SqlText(fchrGatheringVouchID));
                                    sbSQL.AppendFormat("'{0}',{1},{2},{3},{4});", SqlText(fchritemid), flotMoney, flotQuantity, IsnotExit.ToString(), gatvoudetitemorder.ToString());
                                    if (blnIsBackRule)
                                    {

                                        // Scans every token row for each back-rule item, so work
                                        // grows with items times tokens.
                                        for (int loop1 = 0; loop1 < dt.Rows.Count; loop1++)
                                        {
                                            string fchrsettler = dt.Rows[loop1]["fchrSettleID"].ToString();
                                            string fchrItemID = dt.Rows[loop1]["fchrItemID"].ToString();
                                            string fchrSerialNo = dt.Rows[loop1]["fchrGiftTokenID"].ToString();
                                            fchrGiftTokenCode = dt.Rows[loop1]["fchrGiftTokenCode"].ToString();
                                            // A token row is used only when both its settle ID and
                                            // its item ID equal the current ones.
                                            if (fchrsettler == fchrsetticeid && fchrItemID == fchritemid)
                                            {
                                                giftitemorder = giftitemorder + 1;
                                                sbSQL.Append("INSERT INTO [GatheringVouchGiftTokenDetail]([fchrGatheringVouchGiftTokenDetailID], [fchrGatheringVouchGiftTokenID],");
                                                sbSQL.Append("[fchrGiftTokenID], [fchrItemID],[fchrGiftTokenCode],[ftinOrder])VALUES(");
                                                sbSQL.AppendFormat("NewID(),'{0}','{1}','{2}','{3}',{4});", fchrGatheringVouchGiftTokenID, SqlText(fchrSerialNo), SqlText(fchritemid), SqlText(fchrGiftTokenCode), giftitemorder.ToString());

                                                // The token is marked used (fintState=1) only on a
                                                // sale, and not when the presell state is 5 or 6.
                                                if (!isBackItem && (PresellBillState != 5 && PresellBillState != 6))
                                                {
                                                    sbSQL.AppendFormat("Update GiftToken SET fintState=1 Where fchrGiftTokenID='{0}';",
                                                        SqlText(fchrSerialNo));
                                                }
                                            } // 序列号

                                        }// 循环序列化
                                    }// 是否序列化
                                }// 金额数量校验
                            } // 循环折扣对应的商品明细
                        } // 折扣明细
                    }//如果存在
                }//循环折扣表

                // An empty builder means no item qualified, so no command is sent.
                if (!sbSQL.ToString().Equals(""))
                {
                    SqlAccess.ExecuteNonQuery(objITransaction, CommandType.Text, sbSQL.ToString());
                }
                // Once the batch succeeds, the result depends only on UpdateNotExistItem.
                blnRslt = UpdateNotExistItem(objITransaction, fchrGatheringVouchID);
            }
            catch (Exception ex)
            {
                blnRslt = false;
                // IsSubsequent is set to true whenever saving fails. For SqlException the error
                // code is added to the logged message.
                IsSubsequent = true;
                string sqlMessage = ex.Message;
                if (ex is SqlException)
                {
                    int errorCode = (ex as SqlException).ErrorCode;
                    sqlMessage = sqlMessage + "\n错误号码：" + errorCode.ToString();
                }
                Logger.WriteLine(sqlMessage);
            }
            return blnRslt;
        }



        /// <summary>
        /// Same return test as the other GiftTokenSave overload, but it forwards ds so that rows
        /// are staged in memory instead of written with SQL.
        /// </summary>
        public bool GiftTokenSave(DataSet ds, IDbTransaction objITransaction, string fchrGatheringVouchID, DataTable objTable, double FactSellMoneyTotal,bool IsAllBackItem
            ,int PresellBillState, ref bool IsSubsequent)
        {
            bool blnRslt = false;
            bool isBackItem = false;
            if (FactSellMoneyTotal < 0 || IsAllBackItem)
            {
                isBackItem = true;
            }
            blnRslt = SaveGiftToken(ds, objITransaction, fchrGatheringVouchID, objTable, isBackItem, PresellBillState, ref IsSubsequent);
            return blnRslt;
        }

        /// <summary>
        /// Stages the same gift-token rows as the SQL overload, but as new rows in ds. The token
        /// state updates become SQL strings stored in ds.ExtendedProperties under
        /// SQL_UpdateGiftToken plus the token row index. Reads and writes of ds use no database;
        /// the only database calls are the schema queries and procIsExistItem.
        /// </summary>
        public bool SaveGiftToken(DataSet ds, IDbTransaction objITransaction, string fchrGatheringVouchID, DataTable objTable, bool isBackItem
            , int PresellBillState, ref bool IsSubsequent)
        {
            bool blnRslt = false;

            try
            {
                #region 批量处理
                //1.命名表名
                if (!ds.Tables.Contains("GatheringVouchGiftToken"))
                {
                    // WHERE 1=2 returns no rows, only the column schema, which gives an empty
                    // table shaped like the database table. The query uses the connection string,
                    // not objITransaction.
                    DataTable Table = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT * FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE 1=2");
                    Table.TableName = "GatheringVouchGiftToken";
                    ds.Tables.Add(Table);
                }
                if (!ds.Tables.Contains("GatheringVouchGiftTokenDetail"))
                {
                    DataTable Table = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT * FROM GatheringVouchGiftTokenDetail WITH(NOLOCK) WHERE 1=2");
                    Table.TableName = "GatheringVouchGiftTokenDetail";
                    ds.Tables.Add(Table);
                }
                #endregion

                double flotQuantity = 0;
                double flotMoney = 0;
                bool blnIsBackRule = false;
                string fchritemid = "";
                string fchrGatheringVouchGiftTokenID = "";
                string fchrGiftTokenCode = "";

                string fchrGatheringVouchDetailID = "";

                //明细找使用券的商品,根据商品对应收款找消券码 fchrsetticeID
                DataTable dt = objTable.ExtendedProperties["GiftTokenCodeData"] as DataTable;
                // A DataTable.Select filter rather than SQL; its quoted literals also escape an
                // apostrophe by doubling it, so SqlText fits here too.
                string str = string.Format("flotOverflowMoney>=0 and fbitIsGiftToken=1"
                    + "  And fchrGatheringVouchID ='{0}'", SqlText(fchrGatheringVouchID));
                // ds must already hold a GatheringVouchDetail table with these columns; otherwise
                // the exception is caught and false is returned.
                DataRow[] rows = ds.Tables["GatheringVouchDetail"].Select(str);
                // Select returns an empty array when nothing matches, so in that case the loop
                // simply does not run.
                if (rows != null)
                {
                    foreach (DataRow GatVouAdeatailrow in rows)
                    {
                        // Unlike the SQL overload, the counters restart at 0 for each payment
                        // line, so ftinOrder counts within one line.
                        int gatvoudetitemorder = 0;
                        int giftitemorder = 0;
                        string fchrsetticeid = Tools.GetStringColumnValue(GatVouAdeatailrow["fchrSettleID"]);
                        fchrGatheringVouchDetailID = Tools.GetStringColumnValue(GatVouAdeatailrow["fchrGatheringVouchDetailID"]);
                        //对应收款找使用券
                        if (objTable.ExtendedProperties.Contains(fchrsetticeid))
                        {
                            DataTable giftitemdat = objTable.ExtendedProperties[fchrsetticeid] as DataTable;
                            if (giftitemdat != null)
                            {
                                for (int giftLoop = 0; giftLoop < giftitemdat.Rows.Count; giftLoop++)
                                {
                                    fchrGatheringVouchGiftTokenID = System.Guid.NewGuid().ToString();
                                    flotQuantity = Tools.GetDblColumnValue(giftitemdat.Rows[giftLoop]["flotQuantity"]);
                                    flotMoney = Tools.GetDblColumnValue(giftitemdat.Rows[giftLoop]["flotMoney"]);
                                    if (flotQuantity > 0 && flotMoney > 0)
                                    {
                                        gatvoudetitemorder = gatvoudetitemorder + 1;
                                        fchritemid = Tools.GetStringColumnValue(giftitemdat.Rows[giftLoop]["fchrItemID"]);
                                        blnIsBackRule = Tools.GetBoolColumnValue(giftitemdat.Rows[giftLoop]["fintBackRule"]);
                                        // Each item is checked in the database immediately through
                                        // procIsExistItem: 1 when the procedure returns a zero
                                        // count, otherwise or on error 0.
                                        int IsnotExit = IsNotExistItem(objITransaction, fchrGatheringVouchID, fchritemid);

                                        DataRow Gat =
                                            ds.Tables["GatheringVouchGiftToken"].NewRow();
                                        Gat["fchrGatheringVouchGiftTokenID"] = fchrGatheringVouchGiftTokenID;
                                        Gat["fchrGatheringVouchDetailID"] = fchrGatheringVouchDetailID;
                                        Gat["fchrGatheringVouchID"] = fchrGatheringVouchID;
                                        Gat["fchrItemID"] = fchritemid;
                                        Gat["flotMoney"] = flotMoney;
                                        Gat["flotQuantity"] = flotQuantity;
                                        Gat["fbitIsNotExistItem"] = IsnotExit;
                                        Gat["ftinOrder"] = gatvoudetitemorder;
                                        // The token header row is added before its detail rows,
                                        // which reference its GUID.
                                        ds.Tables["GatheringVouchGiftToken"].Rows.Add(Gat);

                                        if (blnIsBackRule)
                                        {
                                            for (int loop1 = 0; loop1 < dt.Rows.Count; loop1++)
                                            {
                                                string fchrsettler = dt.Rows[loop1]["fchrSettleID"].ToString();
                                                string fchrItemID = dt.Rows[loop1]["fchrItemID"].ToString();
                                                string fchrSerialNo = dt.Rows[loop1]["fchrGiftTokenID"].ToString();
                                                fchrGiftTokenCode = dt.Rows[loop1]["fchrGiftTokenCode"].ToString();
                                                if (fchrsettler == fchrsetticeid && fchrItemID == fchritemid)
                                                {
                                                    giftitemorder = giftitemorder + 1;
                                                    DataRow GatDetail =
                                                         ds.Tables["GatheringVouchGiftTokenDetail"].NewRow();
                                                    GatDetail["fchrGatheringVouchGiftTokenDetailID"] = System.Guid.NewGuid().ToString();
                                                    GatDetail["fchrGatheringVouchGiftTokenID"] = fchrGatheringVouchGiftTokenID;
                                                    GatDetail["fchrGiftTokenID"] = fchrSerialNo;
                                                    GatDetail["fchrItemID"] = fchritemid;
                                                    GatDetail["fchrGiftTokenCode"] = fchrGiftTokenCode;
                                                    GatDetail["ftinOrder"] = giftitemorder;
                                                    ds.Tables["GatheringVouchGiftTokenDetail"].Rows.Add(GatDetail);
                                                    if (!isBackItem && (PresellBillState != 5 && PresellBillState != 6))
                                                    {
                                                        string updateSql = string.Format("Update GiftToken SET fintState=1 Where fchrGiftTokenID='{0}';",
                                                          SqlText(fchrSerialNo));
                                                        // The key uses the token row index loop1. Add throws
                                                        // if that key is already present, e.g. the same
                                                        // token matching two items, and the catch then
                                                        // returns false with IsSubsequent set.
                                                        ds.ExtendedProperties.Add("SQL_UpdateGiftToken" + loop1, updateSql);
                                                       
                                                    }
                                                } // 序列号
                                               
                                            }// 循环序列化
                                        }// 是否序列化
                                    }// 金额数量校验
                                } // 循环折扣对应的商品明细
                            } // 折扣明细
                        }//如果存在
                    }//结束明细表
                }
                // Marks every row in every table of ds as unchanged, including the rows just
                // added, so they no longer count as pending changes.
                ds.AcceptChanges();
                blnRslt = true;
            }
            catch (Exception ex)
            {
                // Any exception, including a missing GiftTokenCodeData table once a back-rule item
                // is reached, sets IsSubsequent and is logged without the SQL error code.
                blnRslt = false;
                IsSubsequent = true;
                string sqlMessage = ex.Message;
                Logger.WriteLine(sqlMessage);
            }
            return blnRslt;
        }

        /// <summary>
        /// 查询不存在商品
        /// </summary>
        /// <param name="objITransaction"></param>
        /// <param name="fchrGatheringVouchID"></param>
        /// <param name="fchrItemID"></param>
        /// <returns></returns>
        private int IsNotExistItem(IDbTransaction objITransaction, string fchrGatheringVouchID, string fchrItemID)
        {
            // Runs procIsExistItem for one voucher and item and reads the first cell. A count of 0
            // maps to 1; any other count, or any error, maps to 0.
            int isnotexit = 0;
            try
            {
                StringBuilder sbSQL = new StringBuilder();
                sbSQL.AppendFormat("Exec procIsExistItem @fchrGatheringVouchID='{0}',@fchrItemID='{1}'", SqlText(fchrGatheringVouchID), SqlText(fchrItemID));
                DataTable dt = SqlAccess.ExecuteDataset(objITransaction, CommandType.Text, sbSQL.ToString()).Tables[0];
                // The cell goes through ToString and Tools.GetIntColumnValue; an empty result set
                // throws on Rows[0] and falls to the catch, giving 0.
                int count = Tools.GetIntColumnValue(dt.Rows[0][0].ToString());
                if (count == 0)
                {
                    isnotexit = 1;
                }
            }
            catch
            {
                isnotexit = 0;
            }
            return isnotexit;
        }

        /// <summary>
        /// 更新不存在的商品
        /// </summary>
        /// <param name="objITransaction"></param>
        /// <param name="fchrGatheringVouchID"></param>
        /// <returns></returns>
        private bool UpdateNotExistItem(IDbTransaction objITransaction, string fchrGatheringVouchID)
        {
            // Calls procIsExistItem with only the voucher ID. When its first cell is a positive
            // count, fbitIsNotExistItem is set to 1 on every gift-token row of the voucher. Errors
            // are logged and return false.
            bool blnfalg = false;
            try
            {
                StringBuilder sbSQL = new StringBuilder();
                sbSQL.AppendFormat("Exec procIsExistItem @fchrGatheringVouchID='{0}'", SqlText(fchrGatheringVouchID));
                DataSet ds = SqlAccess.ExecuteDataset(objITransaction, CommandType.Text, sbSQL.ToString());
                if (ds != null && ds.Tables.Count > 0)
                {
                    // A table with no rows throws here, and the catch turns that into false.
                    int count = Tools.GetIntColumnValue(ds.Tables[0].Rows[0][0].ToString());
                    if (count > 0)
                    {
                        // Applies to all token rows of the voucher at once, not to single items.
                        string sqlString = string.Format("UPDATE dbo.GatheringVouchGiftToken SET fbitIsNotExistItem = 1 WHERE fchrGatheringVouchid='{0}'", SqlText(fchrGatheringVouchID));
                        SqlAccess.ExecuteNonQuery(objITransaction, CommandType.Text, sqlString);
                    }
                }

                blnfalg = true;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
            return blnfalg;
        }
        #endregion

        /// <summary>
        /// 操作Xml检查单号
        /// </summary>
        /// <param name="sResultXML"></param>
        /// <param name="fchrGatheringVouchID"></param>
        /// <returns></returns>
        private bool GetPrimaryKeyAndNo(string sResultXML, ref string fchrGatheringVouchID, ref string fchrCode)
        {
            // Reads the Value attributes of the fchrGatheringVouchID and fchrCode children of the
            // result XML root into the ref parameters. Malformed XML or any other exception shows
            // a warning and returns false.
            XmlDocument tempxmlDoc = new XmlDocument();
            try
            {
                tempxmlDoc.LoadXml(sResultXML);
                // XPath is relative to the root element, so both nodes must be direct children of
                // it.
                XmlNode Nodeitem = tempxmlDoc.DocumentElement.SelectSingleNode("fchrGatheringVouchID");
                fchrGatheringVouchID = Tools.GetStringAttribute((XmlElement)Nodeitem, "Value");

                Nodeitem = tempxmlDoc.DocumentElement.SelectSingleNode("fchrCode");
                fchrCode = Tools.GetStringAttribute((XmlElement)Nodeitem, "Value");
            }
            catch
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0002);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 储值卡，必须属性测试
        /// </summary>
        /// <param name="CardInfo"></param>
        /// <returns></returns>
        public static string ProductLocalExiste(ref ReturnCardInfo CardInfo)
        {
            // Returns an empty string when the item passes or when CardInfo carries no item code.
            // Otherwise it returns a resource message naming the first failed check. On success it
            // writes the item ID and serial-number flag back into CardInfo.
            string strmessage = "";
            string itemcode = CardInfo.FchrItemCode;
            // A null item code skips every check and yields the empty success string.
            if (itemcode != null)
            {
                // fbitFree ORs the ten free-item flags. fbitBatch is ANDed with a subquery that
                // returns a row only when the ProductManageType setting has fbitLocal=1; with no
                // such row the AND gives NULL.
                string commandtext = string.Format("SELECT (fbitFree1|fbitFree2|fbitFree3|fbitFree4|fbitFree5|fbitFree6|fbitFree7|fbitFree8|fbitFree9|fbitFree10) AS fbitFree, "
                    + "(fbitBatch&(select ISNULL(fbitLocal,0) from dbo.Setting WITH(NOLOCK) where fchrCode='ProductManageType' AND fbitLocal=1)) AS fbitBatch,"
                    + "fbitValidDay,fbitNoUsed,fchritemid,fbitSerialNo FROM item WITH(NOLOCK) where fchrItemCode='{0}'", SqlText(itemcode));
                try
                {
                    DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, commandtext);
                    // An unknown item code gives no row and returns the not-found message.
                    if (dt == null || dt.Rows.Count == 0)
                    {
                        return UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0004;
                    }
                    //不用
                    if (Tools.GetBoolColumnValue(dt.Rows[0]["fbitNoUsed"]))
                    {
                        return UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0238;
                    }
                    //判断不启用
                    if (Tools.GetBoolColumnValue(dt.Rows[0]["fbitFree"])
                        || Tools.GetBoolColumnValue(dt.Rows[0]["fbitBatch"])
                        || Tools.GetBoolColumnValue(dt.Rows[0]["fbitValidDay"]))
                    {
                        //储值卡或 充值优惠券必须设置，属性，请不要使用批次、自由项、有效天数、序列号管理时管理时使用
                        return UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0005;
                    }
                    // Serial-number management is not refused here; its flag is copied into
                    // CardInfo for the caller.
                    CardInfo.FchrItemID = dt.Rows[0]["fchritemid"].ToString();
                    CardInfo.FbitSerialNo = Tools.GetBoolColumnValue(dt.Rows[0]["fbitSerialNo"]);
                }
                catch(Exception ex)
                {
                    strmessage = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0006;
                    Logger.WriteLine(ex.Message);
                }
            }

            return strmessage;
        }

        /// <summary>
        /// 判断是否有整单抹零权限
        /// </summary>
        /// <param name="SellMoneyTotal"></param>
        /// <param name="balancemoney"></param>
        /// <param name="fchrid"></param>
        /// <returns></returns>
        public static bool OperatorCanDo(double SellMoneyTotal, double balancemoney, string fchrid)
        {
            // Checks whether operator fchrid may settle SellMoneyTotal at balancemoney. Equal
            // amounts pass at once. Otherwise the ratio in percent and the amount taken off must
            // lie within the limits of the operator's row. Any exception returns false.
            bool retflag = false;
            // Exact double equality. Amounts differing by any fraction go on to the permission
            // query.
            if (SellMoneyTotal == balancemoney)
            {
                return true;
            }
            // Worked example: total 100, balance 95 gives ratio 95 and sum 5. The operator row
            // must then satisfy fintDiscountRatio <= 95 <= fintDiscountRatioHighLimit and
            // fintDiscountSum >= 5.
            double iflotDiscountRatio = balancemoney / SellMoneyTotal;
            double ifintDiscountSum = SellMoneyTotal - balancemoney;
            iflotDiscountRatio *= 100;
            try
            {
                string selectsql = "select count(*) as count from Operator WITH(noLock) where fchrId='" + SqlText(fchrid)
                                   + "' and  fintDiscountRatio <=" + iflotDiscountRatio
                                   + "  and  fintDiscountRatioHighLimit >=" + iflotDiscountRatio
                                   + " and  fintDiscountSum >=" + ifintDiscountSum;
                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, selectsql);
                if (dt != null)
                {
                    // COUNT(*) always returns one row, so Rows[0] exists whenever the query
                    // succeeds.
                    int count = Convert.ToInt32(dt.Rows[0]["count"]);
                    if (count > 0)
                    {
                        return true;
                    }
                }
            }
            catch
            {
            }
            return retflag;
        }

        /// <summary>
        /// 查询库存
        /// </summary>
        /// <param name="ItemID"></param>
        /// <param name="strPosID"></param>
        /// <returns></returns>
        public bool GetItemStocksQuantity(string ItemID, string strPosID)
        {
            // Returns true only when the first matching stock row, converted with Convert.ToInt32,
            // is positive. Convert.ToInt32 rounds to the nearest whole number, so a quantity of
            // 0.4 becomes 0 and gives false, while 0.6 becomes 1 and gives true. No row, or any
            // error, gives false.
            bool isnotexit = false;
            try
            {
                string selectsql = "select flotQuantity from ItemStocks where fchrItemID ='" + SqlText(ItemID) + "'";
                // An empty or null POS ID matches rows whose fchrPosID IS NULL, not every POS.
                if (!string.IsNullOrEmpty(strPosID))
                    selectsql += " and fchrPosID='" + SqlText(strPosID) + "'";
                else
                    selectsql += " and fchrPosID IS NULL";

                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, selectsql);
                if (dt != null)
                {
                    // Rows[0] throws when no stock row exists; the empty catch turns that into
                    // false.
                    int count = Convert.ToInt32(dt.Rows[0]["flotQuantity"]);
                    if (count > 0)
                    {
                        return true;
                    }
                }
            }
            catch
            {
            }
            return isnotexit;
        }

        /// <summary>
        /// 判断折扣是否小于等于整单抹零
        /// </summary>
        /// <param name="SellMoneyTotal"></param>
        /// <param name="balancemoney"></param>
        /// <returns></returns>
        public bool HaveDiscount(decimal SellMoneyTotal, decimal balancemoney)
        {
            // Equal amounts pass at once. Otherwise the paid share in percent must lie within the
            // system parameters flotCardDiscountDM and flotCardDiscountUM, both ends included.
            bool retflag = false;
            if (SellMoneyTotal == balancemoney)
            {
                return true;
            }
            try
            {
                // Worked example: total 200, balance 170 gives 85.00. A zero total with a
                // different balance makes decimal division throw, and the catch returns false.
                decimal iflotDiscountRatio = Math.Round((balancemoney * 100) / SellMoneyTotal, 2);
                decimal fchrCardDiscountLM = Convert.ToDecimal(Tools.GetDblSysPara("flotCardDiscountDM"));
                decimal fchrCardDiscountUM = Convert.ToDecimal(Tools.GetDblSysPara("flotCardDiscountUM"));
                // With bounds 80 and 90, the 85.00 above passes, while 79.99 or 90.01 fail.
                if ((iflotDiscountRatio >= fchrCardDiscountLM) && (iflotDiscountRatio <= fchrCardDiscountUM))
                {
                    retflag = true;
                }
            }
            catch
            {
            }
            return retflag;
        }

        /// <summary>
        /// 储值卡消费记录
        /// </summary>
        /// <param name="trans"></param>
        /// <param name="keyid"></param>
        /// <param name="ConsumeInfo"></param>
        /// <param name="Refundmentflag"></param>
        /// <param name="IsSubsequent"></param>
        /// <returns></returns>
        public bool InsertSavingCardConsumeNote(IDbTransaction trans, string keyid, Hashtable ConsumeInfo, bool Refundmentflag,
            ref bool IsSubsequent)
        {
            // Builds one SavingCardConsumeNote insert per card row for each settlement in
            // ConsumeInfo, where the key is the settle ID and the value is a DataTable of cards.
            // Each insert records the balance after the movement, the amount and the current time.
            // All inserts run as one batch on trans.
            string str_sql = "insert into [SavingCardConsumeNote]([fchrGatheringVouchID],[cardcode],[balanceMoney],[ConsumeMoney],[fdtmDate],[SettleID]) values ('{0}','{1}',{2},{3},'{4}','{5}')";
            string temp_sql = "";
            DateTime datetimenow = DateTime.Now;
            bool isfinaly = false;
            try
            {
                // An empty keyid inserts nothing, yet the method still returns true.
                if (!string.IsNullOrEmpty(keyid))
                {
                    foreach (DictionaryEntry items in ConsumeInfo)
                    {
                        if (items.Value != null)
                        {
                            DataTable dt = items.Value as DataTable;
                            foreach (DataRow rows in dt.Rows)
                            {
                                if (rows["cardacode"] != null)
                                {
                                    double money = Tools.GetDblColumnValue(rows["flaotMoney"]);
                                    double balBalace = Tools.GetDblColumnValue(rows["balanceValue"]);
                                    // On refund the absolute amount is added back to the balance;
                                    // on a sale the amount is subtracted. With balance 100 and
                                    // money 30, a sale gives 70 and a refund gives 130. A refund
                                    // with money -30 also gives 130.
                                    if (Refundmentflag)
                                    {
                                        double kk = 0;
                                        if (money < 0)
                                        {
                                            kk = money * -1;
                                            balBalace = kk + balBalace;
                                        }
                                        else
                                        {
                                            balBalace = (money) + balBalace;
                                        }
                                    }
                                    else
                                    {
                                        balBalace = balBalace - money;
                                    }

                                    // Statements are joined with spaces into one batch, so within
                                    // trans they all succeed or fail together. The timestamp is
                                    // the same for every row.
                                    temp_sql = temp_sql + string.Format(str_sql, SqlText(keyid), SqlText(Convert.ToString(rows["cardacode"])), balBalace,
                                                                        money,
                                                                        datetimenow.ToString(SysPara.FormatDateTime()),
                                                                        SqlText(Convert.ToString(items.Key))) + " ";
                                }
                            }
                        }
                    }
                }
                // No qualifying rows means no SQL is sent.
                if (temp_sql != "")
                {
                    SqlAccess.ExecuteNonQuery(trans, CommandType.Text, temp_sql);
                }

                isfinaly = true;
            }
            catch (Exception ex)
            {
                isfinaly = false;
                // IsSubsequent becomes true on failure. For SqlException its error code is added
                // to the logged text after a resource label.
                IsSubsequent = true;
                string sqlMessage = ex.Message;
                if (ex is SqlException)
                {
                    int errorCode = (ex as SqlException).ErrorCode;
                    sqlMessage = sqlMessage + UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0007 + errorCode.ToString();
                }
                Logger.WriteLine(sqlMessage);
            }
            return isfinaly;
        }

        /// <summary>
        /// 存款打印方法
        /// </summary>
        public static void PrintDeposit(string primaryKey, string cardcode, string depositMoney, string balanceMoney, string gatheringMoney, string sellerName, string isSell, string remark)
        {
            // These keys are the parameter names the deposit receipt template reads, so renaming
            // one stops that value from printing.
            Hashtable param = new Hashtable();
            param.Add("PrimaryKey", primaryKey);
            param.Add("cardcode", cardcode);
            param.Add("DepositValue", depositMoney);
            param.Add("BalanceValue", balanceMoney);
            param.Add("GatheringValue", gatheringMoney);
            param.Add("SellerName", sellerName);
            param.Add("IsSell", isSell);
            param.Add("Remark", remark);
            try
            {
                // The system parameter PrinterType "1" selects the template with the _C suffix;
                // any other value, including none, selects the plain one. Print errors are shown
                // as a warning and logged, never thrown.
                if (Tools.GetStringSysPara("PrinterType") == "1")
                {
                    PrintReceipt.Print("LSSavingCardPrint_C", param);
                }
                else
                {
                    PrintReceipt.Print("LSSavingCardPrint", param);
                }
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0003);
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// 余额查询打印
        /// </summary>
        /// <param name="cardcode"></param>
        /// <param name="blanaMoney"></param>
        public static void PrintBalance(string cardcode, string blanaMoney)
        {
            // The keys Balancecardcode and BalanceQueryValue are what the balance template binds
            // to. Template choice follows PrinterType exactly as in PrintDeposit.
            Hashtable param = new Hashtable();
            param.Add("Balancecardcode", cardcode);
            param.Add("BalanceQueryValue", blanaMoney);
            try
            {
                if (Tools.GetStringSysPara("PrinterType") == "1")
                {
                    PrintReceipt.Print("LSStordCardBalance_C", param);
                }
                else
                {
                    PrintReceipt.Print("LSStordCardBalance", param);
                }
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0003);
                Logger.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// True only for one or more ASCII letters or digits, e.g. "AB12" is true while "AB-12" and
        /// "" are false. A null input makes IsMatch throw ArgumentNullException.
        /// </summary>
        public static bool IsNumbOrChart(string inputstring)
        {
            Regex objRegex = new Regex("^[a-zA-Z0-9]+$");
            return objRegex.IsMatch(inputstring);
        }

        /// <summary>
        /// 存取卡界面,更改商品查询
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void ChangeOutVouchSearchText(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                // The sender must be a frmQuery whose InitForm.MainForm is a frmList. Anything
                // else throws, the error is logged and the filter stays unchanged.
                frmQuery frm = sender as frmQuery;
                frmList list = frm.InitForm.MainForm as frmList;
                string whereStr = list.WhereAs;
                if (whereStr == "")
                {
                    return;
                }
                // {0} receives the quoted IN list from Changeid, so the condition keeps only
                // vouchers that have a detail line for one of the given item IDs.
                string strSql =
                    " is not null and  fchrInOutVouchID  in (select fchrInOutVouchID from [InOutVouchDetail] WITH(noLock)  where fchrItemID in ({0}) group by fchrInOutVouchID)";
                XmlDocument xml = new XmlDocument();
                xml.LoadXml(whereStr);
                StringBuilder builder = new StringBuilder();
                builder.Append("<Where>");

                string str = "";

                XmlNodeList xmlList = xml.SelectNodes("Where/Node");
                foreach (XmlNode node in xmlList)
                {
                    // Each Node element needs Name and Value attributes; a missing one throws and
                    // is logged, leaving WhereAs as it was.
                    switch (node.Attributes["Name"].Value)
                    {
                        case "出入库单ID":
                            str = string.Format(strSql, Changeid(node.Attributes["Value"].Value.Trim()));
                            node.Attributes["Value"].Value = str;
                            break;

                        default:
                            break;
                    }
                }

                // The edits live only in the parsed XmlDocument until InnerXml is written back to
                // the list form.
                list.WhereAs = xml.InnerXml;


            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }


        /// <summary>
        /// 存取卡界面,更改商品查询
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void ChangeStuffStockSearchText(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                // Same sender requirements as ChangeOutVouchSearchText: a frmQuery whose main form
                // is a frmList.
                frmQuery frm = sender as frmQuery;
                frmList list = frm.InitForm.MainForm as frmList;

                string whereStr = list.WhereAs;
                if (whereStr == "")
                {
                    return;
                }
                string strSql =
                    " is not null and  fchrStuffStockID  in (select fchrStuffStockID from [StuffStockDetail] WITH(noLock)  where fchrItemID in ({0}) group by fchrStuffStockID)";
                XmlDocument xml = new XmlDocument();
                xml.LoadXml(whereStr);
                StringBuilder builder = new StringBuilder();
                builder.Append("<Where>");

                string str = "";


                XmlNodeList xmlList = xml.SelectNodes("Where/Node");
                foreach (XmlNode node in xmlList)
                {
                    switch (node.Attributes["Name"].Value)
                    {
                        // Replaces the node's Value with a subquery keeping stock vouchers that
                        // have a detail line for one of the given item IDs.
                        case "fchrStuffStockID":
                            str = string.Format(strSql, Changeid(node.Attributes["Value"].Value.Trim()));
                            node.Attributes["Value"].Value = str;
                            break;
                        //单据时间查询
                        case "单据日期":
                            {
                                str = string.Format(strSql, Changeid(node.Attributes["Value"].Value.Trim()));
                                // A value under 12 characters is taken as date only and gets "
                                // 00:00:00". A 10-character date therefore starts at midnight of
                                // its day.
                                if (node.Attributes["Value"].Value.Length < 12)
                                {
                                    node.Attributes["Value"].Value = node.Attributes["Value"].Value + " 00:00:00";
                                }
                                // The end value gets " 23:59:59", so the range covers the whole
                                // last day. The node must carry a Value1 attribute or the
                                // exception is logged and nothing is written back.
                                if (node.Attributes["Value1"].Value.Length < 12)
                                {
                                    node.Attributes["Value1"].Value = node.Attributes["Value1"].Value + " 23:59:59";
                                }
                            }
                            break;
                        default:
                            break;
                    }
                }

                // Writing InnerXml back is what applies both the item and date rewrites to the
                // list query.
                list.WhereAs = xml.InnerXml;


            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }


        /// <summary>
        /// Escapes the text and wraps it in quotes, then turns each comma into a quote-comma-quote,
        /// e.g. "A01,B02" becomes " 'A01','B02'". Spaces are kept, so "A, B" gives " 'A',' B'".
        /// </summary>
        public string Changeid(string chanstring)
        {
            string temp = "";
            temp = " '" + SqlText(chanstring) + "'";
            // Escaping runs before the comma split, so apostrophes inside items stay doubled in
            // every element of the list.
            if (chanstring.Contains(","))
            {
                temp = temp.Replace(",", "','");
            }
            return temp;
        }

        /// <summary>
        /// Hooks the fchrStoredCode query box so that entering it opens the card picker. The
        /// control must exist and be an ExTextBox. Each call adds one more handler.
        /// </summary>
        public void FormLoaded(object sender, ReportEventArgs e)
        {
            ExTextBox storedCode = e.QueryControls["fchrStoredCode"] as ExTextBox;
            storedCode.Enter += new EventHandler(fchrStoredCode_Enter);
        }

        private void fchrStoredCode_Enter(object sender, EventArgs e)
        {
            // The picker is modal, so focus returns to the box only after the dialog closes.
            frmQualification selectCard = new frmQualification();
            DialogResult result = selectCard.ShowDialog();

            // The box changes only when the dialog returns OK; any other result leaves the current
            // value.
            if (result == DialogResult.OK)
            {
                ExTextBox textBox = sender as ExTextBox;
                textBox.ControlValue = selectCard.Cardcode;
            }
        }


        #region 读卡器配置

        /// <summary>
        /// 读卡器配置文件路径
        /// </summary>
        public static readonly string ReadCardInputRatePath = System.IO.Path.Combine(
            AppConfig.Instance.RootDirectory,
            @"Data\XML\Config\ReadCardInputRate.xml");

        /// <summary>
        /// 字符间隔时间
        /// </summary>
        private int _timeInterval = 300;
        /// <summary>
        /// Filled by GetReadConfig from the XML file. It stays at 300 when the file is absent or
        /// holds a value of 0 or less.
        /// </summary>
        public int TimeInterval
        {
            get { return _timeInterval; }
            set { _timeInterval = value; }
        }

        /// <summary>
        /// 字符个数的取值范围
        /// </summary>
        private int _maxReadLength = 3;
        /// <summary>
        /// Filled by GetReadConfig from the XML file. It falls back to 3 when the stored value is 0
        /// or less.
        /// </summary>
        public int MaxReadLength
        {
            get { return _maxReadLength; }
            set { _maxReadLength = value; }
        }

        /// <summary>
        /// 得到配置信息
        /// </summary>
        public void GetReadConfig()
        {
            // Loads time and maxReadLength from the root of the config XML. A missing file leaves
            // both values as they are. Missing nodes or non-numeric text throw and are swallowed;
            // since the interval is set first, a bad length can leave a new interval with the old
            // length.
            try
            {
                // A missing file is a normal case and keeps the current values without error.
                if (!File.Exists(ReadCardInputRatePath))
                { return; }
                //打开XML文档读取相关参数
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.Load(ReadCardInputRatePath);
                XmlElement xe = xmlDoc.DocumentElement;
                XmlNode time = xe.SelectSingleNode("time");
                XmlNode maxReadLength = xe.SelectSingleNode("maxReadLength");
                // Both values are stored before validation, and the checks below then replace any
                // that are 0 or negative.
                _timeInterval = Convert.ToInt32(time.InnerText);
                _maxReadLength = Convert.ToInt32(maxReadLength.InnerText);
                // A value of 0 or less is replaced by the default, e.g. -5 becomes 300.
                if (_timeInterval < 0 || _timeInterval == 0)
                {
                    _timeInterval = 300;
                }
                if (_maxReadLength < 0 || _maxReadLength == 0)
                {
                    _maxReadLength = 3;
                }
            }
            catch
            {
            }
        }
        #endregion
    }
}
