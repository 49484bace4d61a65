/*
 * Deletes the inbound/outbound voucher selected in the main grid, and checks stored-value card
 * details before a save. DeleteReceipt reads the grid's data and the form's primary key through
 * reflection, then rejects the delete if the voucher is missing from the database or already
 * exported. After the user confirms, it opens a SQL transaction. If the voucher's receive/send
 * type registers gift tokens, it clears those tokens and the card sales online and deletes their
 * local rows inside that transaction. It then deletes the voucher row through the data layer,
 * commits and refreshes the grid. CheckAndSaveSavingCardInfo hands the card check to
 * BeforeSaveChecker and reports through a ref flag when an online write may need cancelling.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using System.Windows.Forms;
using UFIDA.Retail.Busniness.LogicLayer;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataExchange.Front;
using UFIDA.Retail.NPos.DigitalScale;
using UFIDA.Retail.Utility;
using UFIDA.Retail.VipDoWith;
using UFIDA.Retail.BarcodeInput;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// 收发
    /// </summary>
    public partial class ExteriorFunctionForReceipt
    {
        /// <summary>
        /// 删除单据
        /// </summary>
        public void DeleteReceipt(object sender, ExternalMethodCallArgs args)
        {
            // errMessage is passed by ref to DeleteSerialNo, SetCardSaleStatus and dx.Delete. Any
            // non-empty value after the online steps counts as a failure, even when the call
            // itself returned true.
            string errMessage = string.Empty;
            HandleEvent handleEvent = args.HandleEvent;
            // The grid is looked up by the fixed name "MainDataGrid" on the source form. Its
            // DataSource, CurrentRowIndex and DataBind are all reached through reflection, not
            // through typed members.
            ExPageGrid queryBrowser = HandleEventHelper.FindControl("MainDataGrid", args.HandleEvent.SourceForm) as ExPageGrid;
            System.Windows.Forms.Form form = args.HandleEvent.SourceForm;
            string sGetID = string.Empty;
            // The template ID travels to dx.Delete in the extended properties of the command
            // DataSet.
            string templateID = "Delete_OtherOut";
            Type queryBrowserType = queryBrowser.GetType();
            PropertyInfo pqb = handleEvent.GetPropertyInfo(queryBrowser, "DataSource");
            DataSet ds = (DataSet)pqb.GetValue(queryBrowser, null);
            // If there is no DataSet, no table, or no detail table, the user is warned and nothing
            // is deleted.
            if ((null == ds) || (ds.Tables.Count <= 0) || !ds.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                RetailMessageBox.ShowWarning("没有要删除的数据！");
                return;
            }
            DataTable dtSource = ds.Tables[ApplicationConstraints.DetailTableName];
            if (ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning("没有记录!");
                return;
            }

            // CurrentRowIndex comes back as an object array. An empty array means no row is
            // chosen; otherwise only the first element is used as the row to delete.
            object[] ao = (object[])queryBrowserType.InvokeMember("CurrentRowIndex", System.Reflection.BindingFlags.GetProperty, null, queryBrowser, null);
            if (ao.Length == 0)
            {
                RetailMessageBox.ShowWarning("请选择要删除的数据！");
                return;
            }
            // The index is parsed from its string form and used directly as a row position in
            // dtSource, so it must follow that table's row order.
            int selectedRowIndex = int.Parse(ao[0].ToString());
            pqb = handleEvent.GetPropertyInfo(form, "PrimaryKey");
            // The key column name comes from the form's PrimaryKey property. Its value in the
            // chosen row is the voucher ID used by the voucher queries and deletes below.
            string primaryKey = pqb.GetValue(form, null).ToString();
            if (string.IsNullOrEmpty(primaryKey))
            {
                RetailMessageBox.ShowWarning("主键不能为空！");
                return;
            }
            string sPrimaryValue = dtSource.Rows[selectedRowIndex][primaryKey].ToString();

            // The voucher number from the "单据号" column is only copied into the fchrReceiptNO
            // column of the gift-token query.
            string receiptCode = dtSource.Rows[selectedRowIndex]["单据号"].ToString();
            // Single quotes are doubled before each value is embedded in a SQL literal, here and
            // in every query below. The check reads the database rather than the grid, so a
            // voucher already gone from the database is reported as missing.
            string strSql = string.Format("SELECT fbitExport FROM InOutVouch WITH(NOLOCK) WHERE fchrInOutVouchID = '{0}'", sPrimaryValue.Replace("'", "''"));
            DataTable dt= UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(UFIDA.Retail.Common.SysPara.ConnectionString, strSql);
            if (dt == null || dt.Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning("不能进行删除操作。\n原因是:不存在此单据！");
                return;
            }
            // A true fbitExport means the voucher was uploaded, and uploaded vouchers cannot be
            // deleted.
            if (Tools.GetBoolColumnValue(dt.Rows[0][0])) //已上传的单据不能删除
            {
                RetailMessageBox.ShowWarning("不能进行删除操作。\n原因是:不能删除已上传的单据！");
                return;
            }

            //确认删除提示
            if (RetailMessageBox.ShowQuestion("是否真的要删除这张单据？", MessageBoxDefaultButton.Button2) == DialogResult.No)
                return;

            DataRow rowDelete = dtSource.Rows[selectedRowIndex];

            // Builds a one-row command set. Clone copies only the schema, so the row's values are
            // copied through ItemArray, and the table is renamed "Main" to match the DataSet name.
            var deleteCmdData = new DataSet("Main");
            var deleteData = dtSource.Clone();
            deleteCmdData.Tables.Add(deleteData);
            var toDelRow = deleteData.NewRow();
            toDelRow.ItemArray = rowDelete.ItemArray;
            deleteData.Rows.Add(toDelRow);
            deleteData.TableName = "Main";
            deleteCmdData.ExtendedProperties.Add("TemplateID", templateID);
            bool bSuccess = false;
            bool bOnlineCancel = false;
            DataTable dtSerialNO = new DataTable();
            // The transaction starts before the online steps. This lets the local deletes of
            // ReceiptGiftTokenNO and ReceiptSavingCardNO rows be rolled back on every failure path
            // below.
            SqlConnection currentConn = new SqlConnection(SysPara.ConnectionString);
            if (currentConn.State != ConnectionState.Open)
            {
                SqlAccess.Open(currentConn);
            }
            IDbTransaction transaction = SqlAccess.BeginTransaction(currentConn);

            // 是否暂存 marks a temporarily saved voucher. Such vouchers skip all gift-token and card
            // handling.
            bool isTempSave = false;
            if (deleteData != null && deleteData.Rows.Count > 0)
            {
                isTempSave = Tools.GetBoolColumnValue(deleteData.Rows[0]["是否暂存"]);
            }
            string strSQL = "";
            bool isReceiveSendStatus = false;
            // The receive/send type's fbitGiftTokenAsSale flag decides whether gift tokens were
            // registered. If no type row is found, the flag stays false and the token branch is
            // skipped.
            string fchrRSTypeID = Tools.GetStringColumnValue(deleteData.Rows[0]["收发类别ID"]);
            string strSql89 = string.Format(@"select fbitGiftTokenAsSale from ReceiveSendType where fchrRSTypeID='{0}'", fchrRSTypeID.Replace("'", "''"));
            DataTable dtReceiveSendType = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(UFIDA.Retail.Common.SysPara.ConnectionString, strSql89);
            if (dtReceiveSendType != null && dtReceiveSendType.Rows.Count > 0)
            {
                isReceiveSendStatus = Tools.GetBoolColumnValue(dtReceiveSendType.Rows[0]["fbitGiftTokenAsSale"]);
            }
            //小票不是暂存，并且登记礼券作为礼券登记
            if (!isTempSave && isReceiveSendStatus != false)
            {
                //账务删除序列号时只处理礼券登记状态
                string sql = string.Format(@"SELECT dbo.Item.fchrItemID, fchrSN, '0' AS flotRate,'unsaled' AS fchrType,1 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID
                                                            FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                            INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                            INNER JOIN dbo.InOutSerialNO WITH(NOLOCK) ON dbo.InOutSerialNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                            WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}'
                                                            union all
                                                            SELECT dbo.Item.fchrItemID, fchrGTNO as fchrSN, '0' AS flotRate,'unsaled' AS fchrType,0 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID
                                                            FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                            INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                            INNER JOIN dbo.ReceiptGiftTokenNO WITH(NOLOCK) ON dbo.ReceiptGiftTokenNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                            WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}'", sPrimaryValue.Replace("'", "''"), receiptCode.Replace("'", "''"));
                // The union collects serial-numbered tokens from InOutSerialNO (fbitSN 1) and
                // numbered tokens from ReceiptGiftTokenNO (fbitSN 0). Each row is marked 'unsaled'
                // with zero rate and amount and becomes the input to DeleteSerialNo.
                dtSerialNO = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql); //取得小票明细的礼券数据
                // The server connection is required only when there are tokens to undo. An empty
                // result goes straight on without a network check.
                if (dtSerialNO != null && dtSerialNO.Rows.Count > 0 && !BusinessHelper.IsConnecttion())
                {
                    transaction.Rollback();
                    RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                    return;
                }
                //删除先前登记的礼券
                bSuccess = DeleteSerialNo(dtSerialNO, ref errMessage);
                // bOnlineCancel records that the online token deletion succeeded. If a later step
                // fails, CancelSerialNo is then called with the same token table.
                bOnlineCancel = bSuccess;

                //删除小票时，礼券不是登记状态后，去掉删除礼券的明细表
                strSQL = string.Format(@"DELETE FROM ReceiptGiftTokenNO WHERE fchrReceiptID = '{0}'", sPrimaryValue.Replace("'", "''"));
                // This local delete runs whether or not DeleteSerialNo succeeded. A failure is
                // still undone by the rollback below.
                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSQL);

                // Card sales are handled only after the tokens were deleted online.
                if (bSuccess)
                {
                    //在线删除保存售卡信息
                    sql = string.Format(@"select ReceiptSavingCardNO.*,InOutVouchDetail.fchrItemID from InOutVouchDetail WITH(NOLOCK) INNER JOIN ReceiptSavingCardNO WITH(NOLOCK) ON ReceiptSavingCardNO.fchrReceiptDetailID = InOutVouchDetail.fchrInOutVouchDetailID WHERE ReceiptSavingCardNO.fchrReceiptID = '{0}'", sPrimaryValue.Replace("'", "''"));
                    // The card rows are read through a separate connection, outside the
                    // transaction, before the delete below removes them. This keeps their details
                    // available for the online update.
                    DataTable delDTReceiptSavingCardNO = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql); //取得小票售卡明细
                    delDTReceiptSavingCardNO.TableName = "DelReceiptSavingCardNO";
                    //删除本地售卡信息
                    strSQL = string.Format(@"DELETE FROM ReceiptSavingCardNO WHERE fchrReceiptID = '{0}'", sPrimaryValue.Replace("'", "''"));
                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSQL);
                    //本地售卡信息一步删除后，同步调账务
                    if (delDTReceiptSavingCardNO != null && delDTReceiptSavingCardNO.Rows.Count > 0)
                    {
                        if (!BusinessHelper.IsConnecttion())
                        {
                            transaction.Rollback();
                            RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                            return;
                        }
                        //账务同步删除保存售卡信息
                        #region 旧账务同步删除保存售卡信息
                        if (!delDTReceiptSavingCardNO.Columns.Contains("fbitSaled"))
                        {
                            // Columns used by SetCardSaleStatus are added when absent. fchrItemID
                            // normally already comes from the query's join with InOutVouchDetail.
                            delDTReceiptSavingCardNO.Columns.Add("fbitSaled", typeof(string));
                        }
                        if (!delDTReceiptSavingCardNO.Columns.Contains("fbitIsGift"))
                        {
                            delDTReceiptSavingCardNO.Columns.Add("fbitIsGift", typeof(string));
                        }
                        if (!delDTReceiptSavingCardNO.Columns.Contains("flotAmount"))
                        {
                            delDTReceiptSavingCardNO.Columns.Add("flotAmount", typeof(string));
                        }
                        if (!delDTReceiptSavingCardNO.Columns.Contains("flotDisAmount"))
                        {
                            delDTReceiptSavingCardNO.Columns.Add("flotDisAmount", typeof(string));
                        }
                        if (!delDTReceiptSavingCardNO.Columns.Contains("fchrItemID"))
                        {
                            delDTReceiptSavingCardNO.Columns.Add("fchrItemID", typeof(string));
                        }
                        if (!delDTReceiptSavingCardNO.Columns.Contains("flotRealAmount"))
                        {
                            delDTReceiptSavingCardNO.Columns.Add("flotRealAmount", typeof(string));
                        }

                        // Every card row is set to not sold and not a gift, with all amounts set
                        // to zero as strings, before the table is passed to SetCardSaleStatus.
                        foreach (DataRow row in delDTReceiptSavingCardNO.Rows)
                        {
                            row["fbitSaled"] = "0";
                            row["fbitIsGift"] = "0";
                            row["flotAmount"] = string.Format("{0}", 0);
                            row["flotRealAmount"] = string.Format("{0}", 0);
                            row["flotDisAmount"] = string.Format("{0}", 0);
                        }

                        // This result replaces bSuccess, so a card failure also leads to the
                        // rollback below.
                        bSuccess = UFIDA.Retail.Business.Common.CardOnLineHelper.SetCardSaleStatus(delDTReceiptSavingCardNO, ref errMessage);
                        #endregion
                    }
                }
            }
            else
            {
                // Temporarily saved vouchers, and types that do not register tokens, have nothing
                // to undo online.
                bSuccess = true; //未登记状态不记序列号，所以定义为true
            }
            // Example: DeleteSerialNo succeeds, so bOnlineCancel is true, but SetCardSaleStatus
            // fails. CancelSerialNo then runs with dtSerialNO, and its failure is only logged. The
            // transaction is rolled back and the user sees errMessage.
            if (bSuccess == false || !string.IsNullOrEmpty(errMessage))
            {
                string cancelMessage = string.Empty;
                if (bOnlineCancel)
                {
                    bool iResult = true;
                    iResult = CancelSerialNo(dtSerialNO, ref cancelMessage);
                    if (!iResult && !string.IsNullOrEmpty(cancelMessage))
                    {
                        UFIDA.Retail.Utility.Logger.WriteLine("删除在线回写礼券状态失败，" + cancelMessage);
                    }
                }
                transaction.Rollback();
                RetailMessageBox.ShowWarning("删除失败！\n原因可能是:" + errMessage);
                UFIDA.Retail.Utility.Logger.WriteLine(errMessage);
                return;
            }

            UFIDA.Retail.DataAccess.Data dx = new UFIDA.Retail.DataAccess.Data();

            // dx.Delete receives the one-row "Main" set carrying the template ID. Failure is
            // judged only by errMessage, not by a return value.
            dx.Delete("<Data/>", deleteCmdData, ref sGetID, ref errMessage);
            if (!string.IsNullOrEmpty(errMessage))
            {
                transaction.Rollback();
                RetailMessageBox.ShowWarning("删除失败！\n原因可能是:" + errMessage);
                UFIDA.Retail.Utility.Logger.WriteLine(errMessage);
                return;
            }
            // Commit happens only after dx.Delete reports no error. The row is then removed from
            // the in-memory table, and DataSource is reassigned and DataBind invoked so the grid
            // shows the change.
            transaction.Commit();
            RetailMessageBox.ShowInformation("删除成功！");
            dtSource.Rows.Remove(rowDelete);
            queryBrowserType.InvokeMember("DataSource", System.Reflection.BindingFlags.SetProperty, null, queryBrowser, new object[] { ds });
            queryBrowserType.InvokeMember("DataBind", System.Reflection.BindingFlags.InvokeMethod, null, queryBrowser, null);
            dtSource.Dispose();
            dx = null;
            deleteCmdData.Dispose();


        }


        /// <summary>
        /// 检查和保存售卡信息
        /// </summary>
        private bool CheckAndSaveSavingCardInfo(DataSet ds, bool bSave, ref bool bNeedCancelSCNO, ref string errorString)
        {
            errorString = "";
            bool ret = false;
            // bNeedSave starts from bSave and is passed by ref to DoCheckSavingCardNO, which may
            // change it.
            bool bNeedSave = bSave;
            //是否启用售卡功能
            bool bUseSavingCardFunc = SysPara.GetBoolean("IsStoredCard");
            if (bUseSavingCardFunc == false)
                return true;
            // The detail table must be named "DTDetail". When it has no rows, the method returns
            // true.
            DataTable dtDetail = ds.Tables["DTDetail"];
            if (dtDetail.Rows.Count > 0)
            {
                //是否存在售卡商品
                DataRow[] selectedRows = dtDetail.Select("fbitIsStoredCard=1");
                if (selectedRows.Length > 0)
                {
                    //检查售卡信息：有售卡商品，再检查售卡的相关信息是否存在
                    UFIDA.Retail.Busniness.LogicLayer.BeforeSaveChecker checker = new UFIDA.Retail.Busniness.LogicLayer.BeforeSaveChecker();
                    //小票收发
                    checker.DetailPKID = "fchrinoutvouchdetailid";
                    checker.IsGift = true;

                    ret = checker.DoCheckSavingCardNO(ds, ref errorString, ref bNeedSave, true);
                    if (ret == true)
                    {
                        //在线回写成功后，保存时出问题，则需要取消在线回写售卡信息
                        if (bNeedSave)
                        {
                            // bNeedCancelSCNO is only ever set to true here and never cleared, so
                            // the caller must initialise it. It is set only when the check passed
                            // and the checker left bNeedSave true, marking an online card write to
                            // cancel if the later save fails.
                            bNeedCancelSCNO = true;
                        }
                    }
                    return ret;
                }
                else
                {
                    //不存在
                    return true;
                }
            }
            return true;
        }
    }
}
