/*
 * Event handlers for an item-stock screen: each public method receives the triggering control and
 * an ExternalMethodCallArgs that carries the form, grid and config node. DataSynch gates the
 * new-document action. It blocks while unreceived outbound vouchers exist, and it can start a
 * stock download whose completion is handled asynchronously. DownLoadData stores the start time,
 * the args, a wait dialog and the success flags in fields before it starts the exchange, because
 * the finish and error callbacks read those fields later, possibly off the UI thread. The other
 * handlers validate serial-number stock, save a stock-check by staging rows in CheckSetoutItemList
 * and calling Data.Save, build a snapshot that is merged into the grid, and fill usable-quantity
 * and lunar-date fields from database queries.
 */
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common ;
using UFIDA.Retail.Components ;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.DataExchange;
using UFIDA.Retail.DataExchange.Front;
using UFIDA.Retail.Utility ;
using System;
using System.Data;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Text;
using System.Windows.Forms ;
using System.Xml;
using InitFormClass = UFIDA.Retail.Components.Init;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// Instances keep download state in fields shared between DownLoadData and its event callbacks,
    /// so the callbacks for one download must run on the same instance that started it.
    /// </summary>
    public class ItemStocksData
    {
        #region 数据同步

        /// <summary>
        /// Set to true at the start of each download and set to false only by the error callback.
        /// CompareDateTime reads it when no newer status row is found, to decide whether the run
        /// still counts as downloaded.
        /// </summary>
        private bool isSuccee = true;//判断是否成功s
        /// <summary>
        /// 数据同步
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public bool DataSynch(object sender, ExternalMethodCallArgs args)
        {
            // IndexOf returns -1 when StoreType does not contain the literal text, so stores of
            // any other type skip every check and are always allowed to continue.
            if (SysPara.GetString("StoreType").IndexOf("直营") == -1)
            {
                return true; 
            }
            try
            {
                // When this parameter is off, the store must first receive every outbound voucher
                // addressed to it. Each query counts vouchers that are not yet referenced as
                // fchrOutVouchID by a saved, non-temporary InOutVouch, and any nonzero count
                // blocks the action.
                if (!SysPara.GetBoolean("CheckAllowNoInFinish"))
                {
                    // BackSystem is upper-cased before each comparison, so the parameter's letter
                    // case does not matter. Only the three values tested below select a query.
                    string strSql = "";
                    if (SysPara.GetString("BackSystem").ToUpper() == "DRP860")
                    {
                        // Reads the outbound view and limits it to vouchers whose requiring
                        // warehouse is one listed in StoreDefine. The status literals exclude
                        // voided and closed vouchers.
                        strSql = "SELECT COUNT(*) FROM viewOutVouchForIn WHERE " +
"((fchrRequireWareHouseID IN (SELECT fchrWarehouseID FROM StoreDefine ) AND fbitSelfVouch='0' AND fbitNotUsed='未作废' AND fintState='未关闭' AND fchrInOutVouchID NOT IN (SELECT DISTINCT fchrOutVouchID FROM InOutVouch WHERE fchrOutVouchID IS NOT NULL and fbitTempSave=0) ))";
                    }
                    else if (SysPara.GetString("BackSystem").ToUpper() == "U8SCM")
                    {
                        // This variant selects on voucher type C20 instead of on a warehouse,
                        // using the general in/out voucher view.
                        strSql = "SELECT COUNT(*) FROM viewInOutVouch WHERE " +
                        "(fchrVouchType = 'C20' AND fbitSelfVouch='0'  AND fbitNotUsed='未作废' AND fintState='未关闭' AND fchrInOutVouchID NOT IN (SELECT DISTINCT fchrOutVouchID FROM InOutVouch WHERE fchrOutVouchID IS NOT NULL and fbitTempSave=0)) ";
                    }
                    else if (SysPara.GetString("BackSystem").ToUpper() == "NC5X")
                    {
                        // This variant uses type C09 and an equality against the StoreDefine
                        // subquery. With `=` the subquery must return at most one warehouse row,
                        // otherwise SQL Server raises an error, which the catch below turns into a
                        // false result.
                        strSql = "SELECT COUNT(*) FROM viewOutVouchForOutNC WHERE " +
                        "(fchrVouchType = 'C09' AND fbitSelfVouch='0' AND  fchrRequireWarehouseID = (select fchrWarehouseID from StoreDefine)  AND fbitNotUsed='未作废' AND fintState='未关闭' AND fchrInOutVouchID NOT IN (SELECT DISTINCT fchrOutVouchID FROM InOutVouch WHERE fchrOutVouchID IS NOT NULL and fbitTempSave=0))";
                    }
                    // A null table or a table with no rows is treated as a failed check and blocks
                    // the action without a message.
                    DataTable dtReturn = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                    if (dtReturn == null || dtReturn.Rows.Count == 0)
                    {
                        return false;
                    }
                    else if (dtReturn.Rows[0][0].ToString() != "0")
                    {
                        // The count is compared as text, so only the exact string "0" lets the
                        // action through. For example, a count of 2 shows the warning and returns
                        // false.
                        RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0120);
                        return false;
                    }
                }

                // With automatic download disabled, passing the pending-voucher check is enough to
                // allow the action.
                if (!SysPara.GetBoolean("CheckAutoDownload"))
                {
                    return true;
                }
                // The hidden label fbitHasDownLoaded works as a per-form flag. CompareDateTime
                // writes "1" into it after a successful download, so later calls on the same form
                // skip the download and return true.
                ExLabel elbl_Down = HandleEventHelper.FindControl("fbitHasDownLoaded", args.HandleEvent.SourceForm) as ExLabel;
                if (elbl_Down.ControlValue != "1")
                {
                    // The wait cursor is kept while DownLoadData runs, because that method may
                    // block in the modal wait dialog until a callback closes it. The cursor is
                    // reset once that dialog returns.
                    args.HandleEvent.SourceForm.Cursor = Cursors.WaitCursor;

                    DownLoadData(sender, args);

                    args.HandleEvent.SourceForm.Cursor = Cursors.Default;
                    // Returns false even after a successful download. Continuing is left to
                    // CompareDateTime, which sets the flag and clicks TBAR301 so that the action
                    // runs again and then passes the check above.
                    return false;
                }
                
                args.HandleEvent.SourceForm.Cursor = Cursors.Default;
                // Reached only when the download flag already reads "1".
                return true;
                
            }
            catch (Exception ex)
            {
                // Any exception, including a missing control or a failed query, is logged, the
                // cursor is restored and the action is blocked.
                Logger.WriteLine(ex.Message);
                args.HandleEvent.SourceForm.Cursor = Cursors.Default;
                return false;
            }
        }
        /// <summary>
        /// Captured just before the exchange starts. CompareDateTime counts only status rows whose
        /// last-download time is later than this value, so an older successful download does not
        /// count for this run.
        /// </summary>
        DateTime startTime = new DateTime(); //记录服务端开始导出数据时间
        /// <summary>
        /// Stored so that CompareDateTime can reach the form from a callback. CompareDateTime
        /// returns at once while this is null, which is the case before any download has started.
        /// </summary>
        ExternalMethodCallArgs callArgs = null;
        // 等待框
        FrmWaitting fw = null;
        /// <summary>
        /// Once set to true, later finish events do nothing. Nothing in this class sets it back to
        /// false.
        /// </summary>
        private bool isFinished = false; //下载数据是否完成

        //异步回调
        private delegate void CompareDateTimeCallBack();

        /// <summary>
        /// Runs one stock download. It checks that a database is reachable, asks the user, prepares
        /// the shared fields and then waits in a modal dialog until a callback ends the run.
        /// </summary>
        private void DownLoadData(object sender, ExternalMethodCallArgs args)
        {
            // Without a local database or an online store no download is attempted. DataSynch
            // still returns false in that case, so the action stays blocked.
            if(!SysPara.GetBoolean("IsLocalDatabase") && !SysPara.IsOnlineStore()){
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0119);
                return;
            }
            // Answering No leaves all fields unchanged and performs no download.
            if (RetailMessageBox.ShowQuestion(UFIDA_Retail_InputData.RES_STR_INFO_0118) == DialogResult.No)
                return;
            // The fields are set before the events are attached and before DoExchangeForStocks
            // runs, because the callbacks read them and may fire while the exchange is running.
            fw = new FrmWaitting();
            startTime = System.DateTime.Now;
            callArgs = args;
            // Reset so that an error from an earlier download does not make this run look failed.
            isSuccee = true;
            CDXSTaskForAuto cdxs = new CDXSTaskForAuto();
            // The finish event leads to CompareDateTime. The message-box event marks failure. The
            // output event is attached to an empty handler.
            cdxs.CDXSFinished += new CDXSTaskFinished(cdxs_CDXSFinished);//下载完成事件
            cdxs.CDXSShowMessageBox += new CDXSTaskShowMsgHandler(cdxs_CDXSShowMessageBox);//下载异常事件，未连上服务器
            cdxs.CDXSMessageOutPut += new CDXSTaskMessageHandler(cdxs_CDXSMessageOutPut);//下载数据
            // If the exchange has already finished (CanClose), or a callback has already disposed
            // the dialog, ShowDialog is skipped. Calling ShowDialog on a disposed form would throw
            // ObjectDisposedException.
            cdxs.DoExchangeForStocks();
            if (cdxs.CanClose || fw == null || fw.IsDisposed)
            {
                return;
            }

            // Blocks this method in a modal loop until a callback disposes fw, which closes the
            // dialog.
            fw.ShowDialog();
        }

        /// <summary>
        /// 下载数据记录
        /// </summary>
        /// <param name="item"></param>
        /// <param name="sDesc"></param>
        /// <param name="imgIndex"></param>
        private void cdxs_CDXSMessageOutPut(DataItemInfo item, string sDesc, ImageStatus imgIndex)
        {
        }

        /// <summary>
        /// 下载数据异常处理
        /// </summary>
        /// <param name="sDesc"></param>
        private void cdxs_CDXSShowMessageBox(string sDesc)
        {
            // Disposing the dialog ends the modal ShowDialog in DownLoadData. The flag makes
            // CompareDateTime treat a run without a newer status row as failed. DoEvents lets the
            // dialog close before the error box appears.
            fw.Dispose();
            isSuccee = false;
            Application.DoEvents();
            // Shows the exchange's own error text unchanged.
            RetailMessageBox.ShowError(sDesc);
        }

        /// <summary>
        /// 下载数据完成
        /// </summary>
        private void cdxs_CDXSFinished()
        {
            // Ignores repeated finish events after one comparison has already completed the
            // download.
            if (!isFinished)
            {
                // The actual success test and all UI updates happen in CompareDateTime.
                CompareDateTime();
            }
        }

        /// <summary>
        /// 判断是否下传成功
        /// </summary>
        private void CompareDateTime() // 判断是否同步成功，成功成继续下载，不成功显示错误信息
        {
            // No download has been started on this instance, so there is no form to update.
            if (callArgs == null)
            {
                return;
            }
            //异步调用
            if (callArgs.HandleEvent.SourceForm.InvokeRequired)
            {
                // When called from a worker thread, the method re-runs itself on the form's UI
                // thread through the synchronous Invoke and returns. As a result, all control
                // access below happens on the UI thread.
                CompareDateTimeCallBack callBack = new CompareDateTimeCallBack(CompareDateTime);
                callArgs.HandleEvent.SourceForm.Invoke(callBack);
                return;
            }
            // startTime.ToString() uses the current culture's date format, and SQL Server converts
            // that text when comparing it with fdtmLastDownLoaded. The query counts 'itemstocks'
            // status rows marked as downloaded after the run began.
            string strSql = string.Format("select count(*) from DataExchangeStatus where fchrName='itemstocks' and fbitDownload=1 and " +
                " fdtmLastDownLoaded>'{0}'", startTime.ToString());
            try
            {

                DataTable dtReturn = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                // A null table falls through without any change, so the dialog stays open and the
                // flag stays unset.
                if (dtReturn != null)
                {
                    // A nonzero count means this run wrote a new status row. The flag is set to
                    // "1", the dialog is closed, the download is marked finished and TBAR301 is
                    // clicked, which the trailing comment identifies as opening the new-document
                    // screen.
                    if (dtReturn.Rows.Count > 0 && dtReturn.Rows[0][0].ToString() != "0")
                    {
                        ExLabel elbl_Down = HandleEventHelper.FindControl("fbitHasDownLoaded", callArgs.HandleEvent.SourceForm) as ExLabel;
                        elbl_Down.ControlValue = "1";
                        if (fw != null)
                        {
                            fw.Dispose();
                            Application.DoEvents();
                        }
                        isFinished = true;
                        ExButton ebtn_New = HandleEventHelper.FindControl("TBAR301", callArgs.HandleEvent.SourceForm) as ExButton; // 下载后 弹出新增界面
                        ebtn_New.PerformClick();
                    }
                    else
                    {
                        // No newer status row exists. If no error callback has fired during this
                        // run, the outcome is still treated as a success and gets the same flag,
                        // dialog and button steps.
                        if (isSuccee)
                        {
                            ExLabel elbl_Down = HandleEventHelper.FindControl("fbitHasDownLoaded", callArgs.HandleEvent.SourceForm) as ExLabel;
                            elbl_Down.ControlValue = "1";
                            if (fw != null)
                            {
                                fw.Dispose();
                                Application.DoEvents();
                            }
                            isFinished = true;
                            ExButton ebtn_New = HandleEventHelper.FindControl("TBAR301", callArgs.HandleEvent.SourceForm) as ExButton; // 下载后 弹出新增界面
                            ebtn_New.PerformClick();
                            // Returns so that the shared return below is only reached on the
                            // failure path.
                            return;
                        }
                        else
                        {
                            // On failure only the dialog is closed. The flag is not set and
                            // isFinished stays false, so a later finish event can still run the
                            // comparison.
                            if (fw != null)
                            {
                                fw.Dispose();
                                Application.DoEvents();
                            }
                        }
                        // Both non-success branches end here without reporting anything further.
                        // The error text was already shown by the message-box callback.
                        return;
                    }
                }
            }
            catch (Exception exc)
            {
                // A failing query or a missing control closes the dialog first, so that the error
                // box is not hidden behind it, then logs and shows the exception message.
                if (fw != null)
                {
                    fw.Dispose();
                    Application.DoEvents();
                }
                Logger.WriteLine(exc.Message);
                RetailMessageBox.ShowError(exc.Message);
            }
        }
        #endregion

        /// <summary>
        /// 转义SQL字符串中的单引号
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        private static string EscapeSql(object value)
        {
            // Convert.ToString turns null and DBNull into an empty string. Doubling each single
            // quote keeps the value inside a quoted SQL literal: a'b becomes a''b.
            return Convert.ToString(value).Replace("'", "''");
        }

        #region 序列号验证
        /// <summary>
        /// Returns true unless strict serial management is both visible and checked. In that case,
        /// every serial-tracked stock row must have exactly as many serial-number records as its
        /// quantity, matched on item, position and each attribute the item enables.
        /// </summary>
        private bool IsCanSerialCheckOut(ExternalMethodCallArgs args)
        {
            //出货单序列号验证
            ExCheckBox serialStrictManage = HandleEventHelper.FindControl("fchrSerialStrictManage", args.HandleEvent.SourceForm) as ExCheckBox;
            // A hidden or unchecked box means no serial check is made and the snapshot may
            // continue.
            if (serialStrictManage.Visible && serialStrictManage.Checked)
            {

                // Lists every stock row, one per item, attribute, batch, date and position
                // combination, for items flagged fbitSerialNo=1. The query runs on the SysConn
                // connection.
                string strItemStocks = "select ItemStocks.fchrItemID,fchrItemName,fchrItemCode, fchrFree1,fchrFree2,fchrFree3,fchrFree4,fchrFree5,fchrFree6,fchrFree7, fchrFree8,fchrFree9,fchrFree10,fchrBatchCode,fdtmProduceDate,flotQuantity,fchrPosID " +
                           "from ItemStocks inner join Item on ItemStocks.fchrItemID=Item.fchrItemID " +
                           "where fbitSerialNo=1";
                DataTable dtItemStocks = SqlAccess.ExecuteDataTable(SysPara.GetSysPara("SysConn").ToString(), strItemStocks);
                // No serial-tracked stock means nothing to verify, so the method returns true
                // below.
                if (dtItemStocks.Rows.Count > 0)
                {
                    foreach (DataRow row in dtItemStocks.Rows)
                    {
                        string strItemID = Tools.GetStringColumnValue(row["fchrItemID"]);
                        // strWhere is not SQL. It collects a readable description of the row for
                        // the error message. strInvalid holds the real count query.
                        StringBuilder strWhere = new StringBuilder();
                        StringBuilder strInvalid = new StringBuilder();
                        string strPosID = Tools.GetStringColumnValue(row["fchrPosID"]);
                        // An empty position matches only serial rows whose position is NULL, so
                        // positioned and unpositioned stock are counted separately.
                        if (strPosID != string.Empty)
                        {
                            strInvalid.Append("select fchrItemID from viewSerialNoInVouch where " + " fchrPosID='" + EscapeSql(strPosID) + "'");
                        }
                        else
                        {
                            strInvalid.Append("select fchrItemID from viewSerialNoInVouch where " + " fchrPosID is null ");
                        }
                        // The item's flags decide which attributes take part in the match. A null
                        // result makes every CheckItemBitFree call return false, leaving only the
                        // item and position filters.
                        DataRow drBitFree = GetItemBitFree(strItemID);
                        // Without an item ID the query is not narrowed by item, and the
                        // description gets no code or name.
                        if (strItemID != string.Empty)
                        {
                            strInvalid.Append(string.Format(" and fchrItemID='{0}' ", EscapeSql(strItemID)));
                            // The description starts as "(code)name ", followed by each matched
                            // attribute value.
                            strWhere.Append(string.Format("({0}){1} ", Tools.GetStringColumnValue(row["fchrItemCode"]), Tools.GetStringColumnValue(row["fchrItemName"])));
                        }
                        string sFree1 = Tools.GetStringColumnValue(row["fchrFree1"]);
                        // An attribute adds a condition only when the item enables it and the
                        // stock row has a non-empty value. An empty value adds nothing, unlike the
                        // batch and date checks below, which require NULL.
                        if (CheckItemBitFree(drBitFree, "fbitfree1") && sFree1 != string.Empty)
                        {
                            strInvalid.Append(string.Format(" and fchrfree1='{0}' ", EscapeSql(sFree1)));
                            strWhere.Append(string.Format("{0} ", sFree1));
                        }
                        string sFree2 = Tools.GetStringColumnValue(row["fchrFree2"]);
                        // Attributes 2 through 10 repeat the same rule, each with its own item
                        // flag.
                        if (CheckItemBitFree(drBitFree, "fbitfree2") && sFree2 != string.Empty)
                        {
                            strInvalid.Append(string.Format(" and fchrfree2='{0}' ", EscapeSql(sFree2)));
                            strWhere.Append(string.Format("{0} ", sFree2));
                        }
                        string sFree3 = Tools.GetStringColumnValue(row["fchrFree3"]);
                        if (CheckItemBitFree(drBitFree, "fbitfree3") && sFree3 != string.Empty)
                        {
                            strInvalid.Append(string.Format(" and fchrfree3='{0}' ", EscapeSql(sFree3)));
                            strWhere.Append(string.Format("{0} ", sFree3));
                        }
                        string sFree4 = Tools.GetStringColumnValue(row["fchrFree4"]);
                        if (CheckItemBitFree(drBitFree, "fbitfree4") && sFree4 != string.Empty)
                        {
                            strInvalid.Append(string.Format(" and fchrfree4='{0}' ", EscapeSql(sFree4)));
                            strWhere.Append(string.Format("{0} ", sFree4));
                        }
                        string sFree5 = Tools.GetStringColumnValue(row["fchrFree5"]);
                        if (CheckItemBitFree(drBitFree, "fbitfree5") && sFree5 != string.Empty)
                        {
                            strInvalid.Append(string.Format(" and fchrfree5='{0}' ", EscapeSql(sFree5)));
                            strWhere.Append(string.Format("{0} ", sFree5));
                        }
                        string sFree6 = Tools.GetStringColumnValue(row["fchrFree6"]);
                        if (CheckItemBitFree(drBitFree, "fbitfree6") && sFree6 != string.Empty)
                        {
                            strInvalid.Append(string.Format(" and fchrfree6='{0}' ", EscapeSql(sFree6)));
                            strWhere.Append(string.Format("{0} ", sFree6));
                        }
                        string sFree7 = Tools.GetStringColumnValue(row["fchrFree7"]);
                        if (CheckItemBitFree(drBitFree, "fbitfree7") && sFree7 != string.Empty)
                        {
                            strInvalid.Append(string.Format(" and fchrfree7='{0}' ", EscapeSql(sFree7)));
                            strWhere.Append(string.Format("{0} ", sFree7));
                        }
                        string sFree8 = Tools.GetStringColumnValue(row["fchrFree8"]);
                        if (CheckItemBitFree(drBitFree, "fbitfree8") && sFree8 != string.Empty)
                        {
                            strInvalid.Append(string.Format(" and fchrfree8='{0}' ", EscapeSql(sFree8)));
                            strWhere.Append(string.Format("{0} ", sFree8));
                        }
                        string sFree9 = Tools.GetStringColumnValue(row["fchrFree9"]);
                        if (CheckItemBitFree(drBitFree, "fbitfree9") && sFree9 != string.Empty)
                        {
                            strInvalid.Append(string.Format(" and fchrfree9='{0}' ", EscapeSql(sFree9)));
                            strWhere.Append(string.Format("{0} ", sFree9));
                        }
                        // Same rule for the tenth attribute. Here the column is read each time it
                        // is needed instead of being held in a local variable.
                        if (CheckItemBitFree(drBitFree, "fbitfree10") && Tools.GetStringColumnValue(row["fchrFree10"]) != string.Empty)
                        {
                            strInvalid.Append(string.Format(" and fchrfree10='{0}' ", EscapeSql(Tools.GetStringColumnValue(row["fchrFree10"]))));
                            strWhere.Append(string.Format("{0} ", Tools.GetStringColumnValue(row["fchrFree10"])));
                        }
                        // When batches are enabled, an empty batch code must match a NULL batch,
                        // so unbatched serial rows are not counted against batched stock.
                        if (CheckItemBitFree(drBitFree, "fbitBatch"))
                        {
                            if (Tools.GetStringColumnValue(row["fchrBatchCode"]) != string.Empty)
                            {
                                strInvalid.Append(string.Format(" and fchrbatchcode='{0}' ", EscapeSql(Tools.GetStringColumnValue(row["fchrBatchCode"]))));
                                strWhere.Append(string.Format("{0} ", Tools.GetStringColumnValue(row["fchrBatchCode"])));
                            }
                            else
                            {
                                strInvalid.Append(" and fchrbatchcode is null ");
                            }
                        }
                        // The produce-date match is skipped entirely for the two BackSystem values
                        // named here, and also for items without fbitValidDay.
                        if (Tools.GetStringSysPara("BackSystem") != "NC5X" && Tools.GetStringSysPara("BackSystem") != "U8SCM" && CheckItemBitFree(drBitFree, "fbitValidDay"))
                        {
                            if (Tools.GetStringColumnValue(row["fdtmProduceDate"]) != string.Empty)
                            {
                                // CONVERT style 112 renders the stored date as yyyymmdd text, and
                                // the stock date is formatted the same way, so only the calendar
                                // day is compared and any time part is ignored.
                                strInvalid.Append(string.Format(" and ISNULL(CONVERT(nvarchar(50),fdtmProduceDate,112),'')='{0}' ", Convert.ToDateTime(Tools.GetStringColumnValue(row["fdtmProduceDate"])).ToString("yyyyMMdd")));
                                // The description shows the same day in yyyy-MM-dd form.
                                strWhere.Append(string.Format("{0} ", Convert.ToDateTime(Tools.GetStringColumnValue(row["fdtmProduceDate"])).ToString("yyyy-MM-dd")));
                            }
                            else
                            {
                                // An empty produce date must match NULL.
                                strInvalid.Append(" and fdtmProduceDate is null ");
                            }
                        }

                        // The position's name is added to the description only. A position with no
                        // row in the position table adds nothing.
                        if (strPosID != string.Empty)
                        {
                            string Sql = "select fchrPosName from position where " + " fchrPosID='" + EscapeSql(strPosID) + "'";
                            DataTable dv = SqlAccess.ExecuteDataTable(SysPara.GetSysPara("SysConn").ToString(), Sql);
                            if (dv != null && dv.Rows.Count > 0)
                            {
                                strWhere.Append(string.Format("{0} ", dv.Rows[0]["fchrPosName"].ToString()));
                            }
                        }
                        // The count runs on SysPara.ConnectionString, while the stock and item
                        // queries use the SysConn parameter. One query row corresponds to one
                        // serial record, so the row count is compared with the quantity.
                        DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strInvalid.ToString());
                        // A null table, or a count different from flotQuantity, stops the check at
                        // the first such row. For example, a quantity of 3 with only two matching
                        // serial rows gives 2 ≠ 3, which shows the error and returns false.
                        if (dt == null || (dt != null && dt.Rows.Count != Tools.GetIntColumnValue(row["flotQuantity"])))
                        {
                            RetailMessageBox.ShowError(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0174, strWhere));
                            return false;
                        }
                    }
                    // Every serial-tracked row matched its quantity.
                    return true;
                }
            }
            return true;
        }
        #endregion

        /// <summary>
        /// Returns the first Item row holding the batch, valid-day and ten attribute flags for the
        /// ID. It returns null when there is no such row or a SqlException occurs. Other exceptions
        /// propagate to the caller.
        /// </summary>
        private DataRow GetItemBitFree(string strItemID)
        {
            string strSql = string.Empty;
            try
            {
                strSql = string.Format("select fbitBatch,fbitValidDay,fbitfree1,fbitfree2,fbitfree3,fbitfree4,fbitfree5,fbitfree6,fbitfree7,fbitfree8,fbitfree9,fbitfree10  from Item WHERE fchrItemID='{0}'", EscapeSql(strItemID));
                DataTable bitTable = SqlAccess.ExecuteDataTable(SysPara.GetSysPara("SysConn").ToString(), strSql);
                if (bitTable.Rows.Count > 0)
                {
                    return bitTable.Rows[0];
                }
                else
                {
                    return null;
                }
            }
            catch (SqlException)
            {

            }
            return null;
        }

        /// <summary>
        /// True only when the flag column holds a nonzero integer. A null row, a zero value, or any
        /// exception, such as a missing column name, gives false, so an attribute is never used by
        /// mistake.
        /// </summary>
        private bool CheckItemBitFree(DataRow row, string strFreeName)
        {
            int bitFree = 0;
            try
            {
                if (row != null)
                {
                    bitFree = Tools.GetIntColumnValue(row[strFreeName]);
                }
                else
                {
                    bitFree = 0;
                }
                if (bitFree == 0)
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// True when at least one retail voucher that has a gathering voucher ID is dated after the
        /// given time.
        /// </summary>
        private bool CheckRetailVouch(DateTime date)
        {
            // The DateTime is placed into the SQL through string.Format, so it uses the current
            // culture's date format.
            string str = string.Format("select fdtmDate from RetailVouch where fdtmdate > '{0}' and fchrGatheringVouchID is not null ", date);
            DataTable table = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, str);
            if (table != null && table.Rows.Count > 0)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// True when any InOutVouch was made after the given time. The filter uses fdtmMakeDate,
        /// while the selected column is only used to count rows.
        /// </summary>
        private bool CheckInOutVouch(DateTime date)
        {
            string str = string.Format("select fdtmDate from InOutVouch where fdtmMakeDate > '{0}' ", date);
            DataTable table = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, str);
            if (table != null && table.Rows.Count > 0)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// True when any profit-and-loss record is dated after the given time. It uses the same
        /// culture-formatted comparison as the two checks above.
        /// </summary>
        private bool CheckProfitAndLoss(DateTime date)
        {
            string str = string.Format("select fdtmDate from ProfitAndLoss where fdtmdate > '{0}' ", date);
            DataTable table = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, str);
            if (table != null && table.Rows.Count > 0)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        #region 保存/删除后，判断一下按钮状态
        /// <summary>
        /// ItemStoksSerialStrictManage
        /// </summary>
        /// <param name="sender">事件发生体</param>
        /// <param name="args">参数</param>
        public void ItemStocksSerialStrictManage(object sender, ExternalMethodCallArgs args)
        {
            // Locks the serial-strict checkbox once the detail grid has live rows and unlocks it
            // when the grid is empty. This applies only when all three serial parameters are on;
            // otherwise the checkbox is left as it is.
            HandleEvent handle = args.HandleEvent;
            InitFormClass initFormClass = handle.InitFormClass; //主界面类
            XmlNode configNode = args.ConfigNode;//事件触发节点
            ExUltraGrid dataGrid = handle.GetDataGrid();
            DataSet ds = dataGrid.DataSource as DataSet;
            // Without a dataset bound to the grid there is nothing to count.
            if (ds == null)
                return; 
            // The checkbox is looked up on the main form. If it is absent, nothing changes.
            Control snFlag = HandleEventHelper.FindControl("fchrSerialStrictManage", args.HandleEvent.InitFormClass.MainForm);
            if (snFlag != null)
            {
                if (SysPara.GetBoolean("IsSerialNO") && SysPara.GetBoolean("InOutVouchCtrlSN_Status") && SysPara.GetBoolean("InOutVouchCtrlSN_Quantity"))
                {
                    int rowNum = 0;
                    // Deleted rows stay in the table until AcceptChanges, so they are skipped.
                    // Otherwise removed lines would keep the box locked.
                    foreach (DataRow row in ds.Tables[ApplicationConstraints.DetailTableName].Rows)
                    {
                        if (row.RowState != DataRowState.Deleted)
                        {
                            rowNum++;
                        }
                    }
                    // For example, one added row plus one deleted row gives a count of 1, so the
                    // box is disabled.
                    if (rowNum == 0)
                    {
                        snFlag.Enabled = true;
                    }
                    else
                    {
                        snFlag.Enabled = false;
                    }
                }
            }
        }

        #endregion

        #region 保存图层中的调用的方式保存
        /// <summary>
        /// Saves a stock-check voucher. It stages each live detail row in CheckSetoutItemList,
        /// builds a one-row main table from the form's value controls, calls Data.Save, then
        /// reports the returned voucher code, clears the grid and updates the serial checkbox.
        /// </summary>
        public void ItemStocksSave(object sender, ExternalMethodCallArgs args)
        {
            #region Initialize
            XmlElement elem = args.ConfigNode as XmlElement;//获取配置文件
            HandleEvent handle = args.HandleEvent;//触发事件事项
            Control ctl_Sender = sender as Control;//触发事件控件
            DataSet ds = new DataSet();
            DataTable main = new DataTable();
            DataRow drMain = null;
            Control ctl = null;
            XmlNodeList nodeList = null;
            XmlDocument XmlVouch = new XmlDocument();
            string strColumnName = "";//栏目的内部名称
            string strColumnValue = "";//栏目的值
            string strResult = "";//保存的结果
            string strErrMsg = "";//错误信息
            string strVouchCode = "";//单据号
            // The main table is always new here, so Clear has no rows to remove.
            main.Clear();

            #endregion


            // Without a grid the save ends silently, with no message.
            if (handle.InitFormClass.DGrid == null)
            {
                return;
            }
            ExUltraGrid dgrid = handle.InitFormClass.DGrid;//获取表控件
            ds = dgrid.DataSource as DataSet;// 获取数据源

            //如果dataset为空,退出程序
            if (ds == null)
            {
                // The same warning covers a missing dataset, a missing detail table, an empty
                // table, and a table whose rows are all deleted.
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0116);
                return;
            }

            //如果没有detail表退出程序
            if (!ds.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0116);
                return;
            }

            //如果detail表中没有记录退出程序
            if (ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0116);
                return;
            }

            //如果detail表中只有deleted的表退出程序
            DataTable dtBakup = ds.Tables[ApplicationConstraints.DetailTableName].GetChanges(DataRowState.Deleted);
            // GetChanges returns null when there are no deleted rows. When the deleted count
            // equals the table's row count, every row is deleted; for example, 3 rows with 3
            // deleted shows the warning.
            if (dtBakup != null)
            {
                if (dtBakup.Rows.Count == ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0116);
                    return;
                }
            }

            //根据盘点行进行插入
            //在Detail表中添加行序
            int iOrder = 0;
            // The order column is added on first save so that each live row can carry its
            // position.
            if (!ds.Tables[ApplicationConstraints.DetailTableName].Columns.Contains("ftinOrder"))
                ds.Tables[ApplicationConstraints.DetailTableName].Columns.Add(new DataColumn("ftinOrder", typeof(int)));
            List<string> commands = new List<string>();
            // The order counter advances only for live rows, which closes gaps: rows [live,
            // deleted, live] get orders 0 and 1.
            for (int i = 0; i < ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count; i++)
            {
                if (ds.Tables[ApplicationConstraints.DetailTableName].Rows[i].RowState != DataRowState.Deleted &&
                    ds.Tables[ApplicationConstraints.DetailTableName].Rows[i].RowState != DataRowState.Detached)
                {
                    ds.Tables[ApplicationConstraints.DetailTableName].Rows[i]["ftinOrder"] = iOrder;
                    iOrder++;
                    // Each live row becomes one INSERT into CheckSetoutItemList carrying its new
                    // order value.
                    string sSql = FormatInsertString(ds.Tables[ApplicationConstraints.DetailTableName].Rows[i]);
                    commands.Add(sSql);
                }
            }
            // All inserts are sent in a single ExecuteCommands call, and the call is skipped when
            // the list is empty.
            if (commands.Count > 0)
            {
                SqlAccess.ExecuteCommands(SysPara.GetSysPara(ApplicationConstraints.SysConn).ToString(), commands.ToArray());
            }
            //目的table插入数据
            if (ds.ExtendedProperties.Contains(ApplicationConstraints.TemplateIDName))
                ds.ExtendedProperties.Clear();
            // PropertyCollection.Add throws if the key already exists. For that reason the
            // collection is cleared beforehand whenever the template key is present, which also
            // removes every other extended property.
            ds.ExtendedProperties.Add(ApplicationConstraints.TemplateIDName, ApplicationConstraints.TemplateIDValueSave);
            // The main table becomes the header that Data.Save reads under the name MainTableName.
            main.TableName = ApplicationConstraints.MainTableName;
            main.Rows.Clear();
            ValueControls valctls = HandleEvent.GetValueControls(handle.SourceForm);
            // Without value controls the method returns before Data.Save, with no message.
            if (valctls == null) return;
            // The first pass creates a string column for each named control and the second pass
            // fills one row. Both passes skip controls with an empty Name, so columns and values
            // stay aligned.
            valctls.MoveFirst();
            while (valctls.MoveNext())
            {
                strColumnName = valctls.CurrentControl.Name;
                if (strColumnName != "")
                    main.Columns.Add(strColumnName, typeof(string));
            }
            drMain = main.NewRow();
            valctls.MoveFirst();
            while (valctls.MoveNext())
            {
                strColumnName = valctls.CurrentControl.Name;
                if (strColumnName != "")
                {
                    ctl = valctls.CurrentControl;
                    // The value is read by reflection through the property named in
                    // ValueControlPropName and cast to string. A property of another type would
                    // throw InvalidCastException.
                    strColumnValue = (string)ctl.GetType().InvokeMember(ApplicationConstraints.ValueControlPropName, System.Reflection.BindingFlags.GetProperty, null, ctl, null);
                    drMain[strColumnName] = strColumnValue;
                }
            }
            main.Rows.Add(drMain);

            //判断ds中是否有序列号严格录入的列
            if (ds.Tables.Contains(ApplicationConstraints.MainTableName))
                ds.Tables.Remove(ApplicationConstraints.MainTableName);

            // The stored flag is "1" only when all three serial parameters are on and the box is
            // checked. In every other case it is "0". If the checkbox is not found, the value read
            // by reflection is kept.
            if (main != null && main.Columns.Contains("fchrSerialStrictManage") && main.Rows.Count > 0)
            {
                ExCheckBox serialStrictManage = HandleEventHelper.FindControl("fchrSerialStrictManage", args.HandleEvent.InitFormClass.MainForm) as ExCheckBox;
                if (serialStrictManage != null)
                {
                    if (SysPara.GetBoolean("IsSerialNO") && SysPara.GetBoolean("InOutVouchCtrlSN_Status") && SysPara.GetBoolean("InOutVouchCtrlSN_Quantity"))
                    {
                        if (serialStrictManage.Checked)
                        {
                            main.Rows[0]["fchrSerialStrictManage"] = "1";
                        }
                        else
                        {
                            main.Rows[0]["fchrSerialStrictManage"] = "0";
                        }
                    }
                    else
                    {
                        main.Rows[0]["fchrSerialStrictManage"] = "0";
                    }
                }
            }

            // DataSet.Tables.Add throws DuplicateNameException when a table of the same name
            // exists, so an earlier main table must be removed first on every save.
            ds.Tables.Add(main);

            Data bizData = new Data();
            // A non-empty error text shows the warning and returns before the grid is cleared, so
            // the user's rows remain for another attempt.
            bizData.Save(ApplicationConstraints.XmlVouch, ds, ref strResult, ref strErrMsg);
            if (strErrMsg != "")
            {
                RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0115, strErrMsg));
                return;
            }
            // strResult is XML. The first node at the path built from Data, Slash and
            // CheckSetoutVouchCode supplies the new voucher code from its Value attribute.
            XmlVouch.LoadXml(strResult);
            nodeList = XmlVouch.SelectNodes(ApplicationConstraints.Data + ApplicationConstraints.Slash + ApplicationConstraints.CheckSetoutVouchCode);
            XmlNode nodeCurr = nodeList[0];
            strVouchCode = Tools.GetStringAttribute((XmlElement)nodeCurr, ApplicationConstraints.Value);

            // Clearing and then calling AcceptChanges leaves the detail table empty with no
            // pending changes, so nothing is saved twice.
            ds.Tables[ApplicationConstraints.DetailTableName].Clear();
            ds.AcceptChanges();
            RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0114, strVouchCode));
            frmMain mainForm;
            // Only a frmMain host has its HasChanged flag reset, which stops the unsaved-changes
            // prompt.
            if (ctl_Sender.FindForm() is frmMain)
            {
                mainForm = ctl_Sender.FindForm() as frmMain;
                mainForm.HasChanged = false;
            }
            Control snFlag = HandleEventHelper.FindControl("fchrSerialStrictManage", args.HandleEvent.InitFormClass.MainForm);
            if (snFlag != null)
            {
                if (SysPara.GetBoolean("IsSerialNO") && SysPara.GetBoolean("InOutVouchCtrlSN_Status") && SysPara.GetBoolean("InOutVouchCtrlSN_Quantity"))
                {
                    // The detail table was just cleared, so with the serial parameters on, this
                    // branch re-enables the checkbox.
                    if (ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count == 0)
                    {
                        snFlag.Enabled = true;
                    }
                    else
                    {
                        snFlag.Enabled = false;
                    }
                }
            }
        }
        #endregion

        #region 删除图层中的调用保存
        /// <summary>
        /// Only validates a delete request. It returns false with a warning when the first table is
        /// missing or empty, or when CheckPerAllowDeleteItem is off. No rows are removed here.
        /// </summary>
        public bool ItemStocksDelete(object sender, ExternalMethodCallArgs args)
        {
            HandleEvent handle = args.HandleEvent;
            InitFormClass initFormClass = handle.InitFormClass; //主界面类
            XmlNode configNode = args.ConfigNode;//事件触发节点
            ExUltraGrid dataGrid = handle.GetDataGrid();
            DataSet ds = dataGrid.DataSource as DataSet;// 获取数据源


            // Checks Tables[0] rather than looking up the detail table by name.
            if (ds == null || ds.Tables.Count <= 0 || ds.Tables[0].Rows.Count == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0113);
                return false;
            }
            if (Tools.GetBoolSysPara("CheckPerAllowDeleteItem") == false)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0112);
                return false;
            }
            return true;
        }


        /// <summary>
        /// 生成删除语句
        /// </summary>
        /// <param name="dr"></param>
        /// <returns></returns>
        private string FormatDeleteString(DataRow dr)
        {
            // RejectChanges restores the row's original values first, so the predicate describes
            // the row as it was loaded. The result has no WHERE keyword; it is a chain of
            // conditions ending with the produce date, and Delete then marks the row.
            dr.RejectChanges();
            StringBuilder strSql = new StringBuilder();
            strSql.Append("fchrItemID='" + EscapeSql(dr["fchrItemID"]) + "' AND ");
            // The GetType comparison with DBNull has the same effect as comparing to DBNull.Value.
            // Each key column contributes either "col='value' AND " or "col is null AND ".
            if (dr["fchrFree1"].GetType() != typeof(DBNull))
                strSql.Append("fchrFree1='" + EscapeSql(dr["fchrFree1"]) + "' AND ");
            else
                strSql.Append("fchrFree1 is null AND ");
            if (dr["fchrFree2"].GetType() != typeof(DBNull))
                strSql.Append("fchrFree2='" + EscapeSql(dr["fchrFree2"]) + "' AND ");
            else
                strSql.Append("fchrFree2 is null  AND ");
            if (dr["fchrFree3"].GetType() != typeof(DBNull))
                strSql.Append("fchrFree3='" + EscapeSql(dr["fchrFree3"]) + "' AND ");
            else
                strSql.Append("fchrFree3 is null  AND ");
            if (dr["fchrFree4"].GetType() != typeof(DBNull))
                strSql.Append("fchrFree4='" + EscapeSql(dr["fchrFree4"]) + "' AND ");
            else
                strSql.Append("fchrFree4 is null  AND ");
            if (dr["fchrFree5"].GetType() != typeof(DBNull))
                strSql.Append("fchrFree5='" + EscapeSql(dr["fchrFree5"]) + "' AND ");
            else
                strSql.Append("fchrFree5 is null  AND ");
            if (dr["fchrFree6"].GetType() != typeof(DBNull))
                strSql.Append("fchrFree6='" + EscapeSql(dr["fchrFree6"]) + "' AND ");
            else
                strSql.Append("fchrFree6 is null  AND ");
            if (dr["fchrFree7"].GetType() != typeof(DBNull))
                strSql.Append("fchrFree7='" + EscapeSql(dr["fchrFree7"]) + "' AND ");
            else
                strSql.Append("fchrFree7 is null  AND ");
            if (dr["fchrFree8"].GetType() != typeof(DBNull))
                strSql.Append("fchrFree8='" + EscapeSql(dr["fchrFree8"]) + "' AND ");
            else
                strSql.Append("fchrFree8 is null  AND ");
            if (dr["fchrFree9"].GetType() != typeof(DBNull))
                strSql.Append("fchrFree9='" + EscapeSql(dr["fchrFree9"]) + "' AND ");
            else
                strSql.Append("fchrFree9 is null  AND ");
            if (dr["fchrFree10"].GetType() != typeof(DBNull))
                strSql.Append("fchrFree10='" + EscapeSql(dr["fchrFree10"]) + "' AND ");
            else
                strSql.Append("fchrFree10 is null  AND ");
            if (dr["fchrBatchCode"].GetType() != typeof(DBNull))
                strSql.Append("fchrBatchCode='" + EscapeSql(dr["fchrBatchCode"]) + "' AND ");
            else
                strSql.Append("fchrBatchCode is null  AND ");
            if (dr["fchrPosID"].GetType() != typeof(DBNull))
                strSql.Append("fchrPosID='" + EscapeSql(dr["fchrPosID"]) + "' AND ");
            else
                strSql.Append("fchrPosID is null  AND ");
            // The last clause has no trailing AND, which closes the chain. The date is written
            // through Convert.ToString, so its text follows the current culture.
            if (dr["fdtmProduceDate"].GetType() != typeof(DBNull))
                strSql.Append("fdtmProduceDate='" + EscapeSql(dr["fdtmProduceDate"]) + "'");
            else
                strSql.Append("fdtmProduceDate is null");
            // The row is marked deleted only after its values have been read. Reading a deleted
            // row's current values would throw.
            dr.Delete();
            return strSql.ToString();
        }

        /// <summary>
        /// 生成insert 语句
        /// </summary>
        /// <param name="dr"></param>
        /// <returns></returns>
        private string FormatInsertString(DataRow dr)
        {
            // Builds one INSERT with 17 columns and 17 values: the literal source 'CheckSetout',
            // the item, ten attributes, the batch, the position, the invalid date, the produce
            // date and the order.
            StringBuilder strSql = new StringBuilder();
            strSql.Append("Insert Into CheckSetoutItemList (fchrSource,fchrItemID,fchrFree1,fchrFree2,fchrFree3, " +
            "fchrFree4,fchrFree5,fchrFree6, fchrFree7,fchrFree8,fchrFree9,fchrFree10, " +
            "fchrBatchCode,fchrPosID,fdtmInvalidDate, fdtmProduceDate,ftinOrder) " +
            " ");
            strSql.Append("values('CheckSetout',");
            // The item ID is always quoted. A null or DBNull value becomes '' rather than NULL.
            strSql.Append("'" + EscapeSql(dr["fchrItemID"]) + "',");

            // For attributes, batch and position, both DBNull and an empty string are stored as
            // NULL, so blank cells never become empty-string keys.
            if (dr["fchrFree1"] == System.DBNull.Value || dr["fchrFree1"].ToString() == "")
                strSql.Append("NULL,");
            else
                strSql.Append("'" + EscapeSql(dr["fchrFree1"]) + "',");

            if (dr["fchrFree2"] == System.DBNull.Value || dr["fchrFree2"].ToString() == "")
                strSql.Append("NULL,");
            else
                strSql.Append("'" + EscapeSql(dr["fchrFree2"]) + "',");

            if (dr["fchrFree3"] == System.DBNull.Value || dr["fchrFree3"].ToString() == "")
                strSql.Append("NULL,");
            else
                strSql.Append("'" + EscapeSql(dr["fchrFree3"]) + "',");

            if (dr["fchrFree4"] == System.DBNull.Value || dr["fchrFree4"].ToString() == "")
                strSql.Append("NULL,");
            else
                strSql.Append("'" + EscapeSql(dr["fchrFree4"]) + "',");

            if (dr["fchrFree5"] == System.DBNull.Value || dr["fchrFree5"].ToString() == "")
                strSql.Append("NULL,");
            else
                strSql.Append("'" + EscapeSql(dr["fchrFree5"]) + "',");

            if (dr["fchrFree6"] == System.DBNull.Value || dr["fchrFree6"].ToString() == "")
                strSql.Append("NULL,");
            else
                strSql.Append("'" + EscapeSql(dr["fchrFree6"]) + "',");

            if (dr["fchrFree7"] == System.DBNull.Value || dr["fchrFree7"].ToString() == "")
                strSql.Append("NULL,");
            else
                strSql.Append("'" + EscapeSql(dr["fchrFree7"]) + "',");

            if (dr["fchrFree8"] == System.DBNull.Value || dr["fchrFree8"].ToString() == "")
                strSql.Append("NULL,");
            else
                strSql.Append("'" + EscapeSql(dr["fchrFree8"]) + "',");

            if (dr["fchrFree9"] == System.DBNull.Value || dr["fchrFree9"].ToString() == "")
                strSql.Append("NULL,");
            else
                strSql.Append("'" + EscapeSql(dr["fchrFree9"]) + "',");

            if (dr["fchrFree10"] == System.DBNull.Value || dr["fchrFree10"].ToString() == "")
                strSql.Append("NULL,");
            else
                strSql.Append("'" + EscapeSql(dr["fchrFree10"]) + "',");

            if (dr["fchrBatchCode"] == System.DBNull.Value || dr["fchrBatchCode"].ToString() == "")
                strSql.Append("NULL,");
            else
                strSql.Append("'" + EscapeSql(dr["fchrBatchCode"]) + "',");

            if (dr["fchrPosID"] == System.DBNull.Value || dr["fchrPosID"].ToString() == "")
                strSql.Append("NULL,");
            else
                strSql.Append("'" + EscapeSql(dr["fchrPosID"]) + "',");


            // fdtmInvalidDate receives the produce date only when fbitValidDay is present and its
            // text is not "0" and a produce date exists; otherwise it is NULL. The row must have
            // an fbitValidDay column.
            if (dr["fbitValidDay"] == System.DBNull.Value || dr["fbitValidDay"].ToString() == "0")
                strSql.Append("NULL,");
            else if (dr["fdtmProduceDate"] == System.DBNull.Value || dr["fdtmProduceDate"].ToString() == "")
                strSql.Append("NULL,");
            else
                strSql.Append("'" + EscapeSql(dr["fdtmProduceDate"]) + "',");

            // The produce date is quoted text from Convert.ToString, so SQL Server parses it
            // according to the current culture's format.
            if (dr["fdtmProduceDate"] == System.DBNull.Value || dr["fdtmProduceDate"].ToString() == "")
                strSql.Append("NULL,");
            else
                strSql.Append("'" + EscapeSql(dr["fdtmProduceDate"]) + "',");

            // The order is written unquoted as a number, or as NULL, and this value closes the
            // VALUES list.
            if (dr["ftinOrder"] == System.DBNull.Value || dr["ftinOrder"].ToString() == "")
                strSql.Append("NULL)");
            else
                strSql.Append(dr["ftinOrder"].ToString() + ")");

            return strSql.ToString();
        }

        /// <summary>
        /// 判断商品是否是唯一的
        /// </summary>
        /// <param name="objTable"></param>
        /// <param name="objRow"></param>
        /// <returns></returns>
        private bool CheckItemOnly(DataTable objSTable, DataRow objRow)
        {
            // Returns false when objSTable already holds a row equal to objRow in every column
            // except those whose name contains "flotQuantity". This lets a snapshot row be skipped
            // when the grid already has it.
            StringBuilder sbFilterStr = new StringBuilder();
            string strItem = "";
            //构造Table筛选器
            for (int i = 0; i < objRow.Table.Columns.Count; i++)
            {
                // The name test is case-sensitive. flotQuantity and flotQuantityLoss are left out
                // of the match, while flotoldquantity and flotAccountQuantity are still compared.
                if (objRow.Table.Columns[i].ColumnName.IndexOf("flotQuantity") == -1)
                {
                    if (sbFilterStr.Length > 0)
                        sbFilterStr.Append(" AND ");
                    // Each clause is "(col='value')" or "(col is null)", and the clauses are
                    // joined with AND. DataTable.Select throws EvaluateException if objSTable
                    // lacks any column that the filter names.
                    strItem = string.Format(@"({0}{1})", objRow.Table.Columns[i].ColumnName, (Convert.IsDBNull(objRow[i])) ? " is null" : "='" + EscapeSql(objRow[i]) + "'");
                    sbFilterStr.Append(strItem);
                }
            }


            DataRow[] drReturn = objSTable.Select(sbFilterStr.ToString());
            // Any match means the row is a duplicate, so the result is false. No match means it is
            // unique.
            if (drReturn != null)
            {
                if (drReturn.Length > 0)
                    return false;
            }
            return true;
        }
        #endregion

        #region 使用数量查询算子
        /// <summary>
        /// ChangeUseQuantityOperator
        /// </summary>
        /// <param name="sender">触发事件控件</param>
        /// <param name="args">参数</param>
        public void ChangeUseQuantityOperator(object sender, ExternalMethodCallArgs args)
        {
            // 通过触发控件找到窗体
            Form frmMain = (sender as Control).FindForm();

            // The form title is compared with a resource string that the comment identifies as new
            // mode. In that mode the quantity and lunar date are filled and the method returns;
            // otherwise only the quantity is refreshed.
            if (frmMain.Text == UFIDA_Retail_InputData.RES_STR_INFO_0170) //如果是新增
            {
                IValueControl vctlUseQuantity = HandleEventHelper.FindControl("flotUseQuantity", frmMain) as IValueControl; // 使用数量
                IValueControl vctlFchrItemID = HandleEventHelper.FindControl("存货id", frmMain) as IValueControl; // 存货ID
                string strItemID = vctlFchrItemID.ControlValue;
                //在设置使用数量时，要根据一些条件判断系统参数是否选择根据零售子系统库存或者是DRP子系统计算商品的可用量,所以加入触发控件和窗体
                vctlUseQuantity.ControlValue = GetUseQuantity(strItemID, frmMain).ToString(); // 设置使用数量

                /*根据公历日期计算对应的农历日期*/
                IValueControl vctlNLDate = HandleEventHelper.FindControl("fdtmLunarRequireDate", frmMain) as IValueControl; // 要求日期农历
                // A form without the lunar-date field stops after the quantity has been set.
                if (vctlNLDate == null)
                    return;
                IValueControl vctlTempDate = HandleEventHelper.FindControl("fdtmRequireDate", frmMain) as IValueControl; // 设置临时日期
                vctlNLDate.ControlValue = GetNLRequireDateValue(vctlTempDate.ControlValue);
                // Lets the form repaint the changed fields before the handler returns.
                Application.DoEvents(); // 系统DoEvents处理
                return;
            }

            // Outside new mode the usable quantity is recalculated the same way.
            IValueControl vctlUseQuantity2 = HandleEventHelper.FindControl("flotUseQuantity", frmMain) as IValueControl; // 使用数量
            IValueControl vctlFchrItemID2 = HandleEventHelper.FindControl("存货id", frmMain) as IValueControl; // 存货ID
            string strItemID2 = vctlFchrItemID2.ControlValue;
            //在设置使用数量时，要根据一些条件判断系统参数是否选择根据零售子系统库存或者是DRP子系统计算商品的可用量,所以加入触发控件和窗体
            vctlUseQuantity2.ControlValue = GetUseQuantity(strItemID2, frmMain).ToString(); // 设置使用数量


            //为了解决弹出“数据是否修改了还需要保存？”提示框
            frmDetail detailForm = args.HandleEvent.InitFormClass.sourceForm as frmDetail;
            // Setting a value programmatically would mark the detail form as changed, so
            // HasChanged is cleared to prevent a save prompt. Only frmDetail sources are reset.
            if (detailForm != null)
            {
                detailForm.HasChanged = false;
            }

        }
        /// <summary>
        /// ItemUseQuantityOperator
        /// </summary>
        /// <param name="sender">触发事件控件</param>
        /// <param name="args">参数</param>
        public void ItemUseQuantityOperator(object sender, ExternalMethodCallArgs args)
        {
            // Runs only in new mode. Any exception, such as a missing control or a failing query,
            // is logged and the fields keep whatever values were already set.
            try
            {
                // 通过触发控件找到窗体
                Form frmMain = (sender as Control).FindForm();
                
                if (frmMain.Text != UFIDA_Retail_InputData.RES_STR_INFO_0170) //如果不是新增
                    return;
                args.HandleEvent.GetCurrentRow(args.HandleEvent.GetDataGrid().CurrentRowIndex, args.HandleEvent.GetDetailTable());
                IValueControl vctlUseQuantity = HandleEventHelper.FindControl("flotUseQuantity", frmMain) as IValueControl; // 使用数量
                IValueControl vctlMianUseQuantity = HandleEventHelper.FindControl("flotUnitUseQuantity", frmMain) as IValueControl; // 主单位数量
                IValueControl vctlFchrItemID = HandleEventHelper.FindControl("存货id", frmMain) as IValueControl; // 存货ID
                // The rate and unit controls are looked up on SourceForm, while the quantity and
                // item controls come from the triggering control's form.
                IValueControl vctlFlotRate = HandleEventHelper.FindControl("flotRate", args.HandleEvent.SourceForm) as IValueControl; //换算率
                IValueControl vctlFchrUnitID = HandleEventHelper.FindControl("fchrUnitID", args.HandleEvent.SourceForm) as IValueControl; //单位
                IValueControl vctlMianUnitName = HandleEventHelper.FindControl("fchrRMUnitID", args.HandleEvent.SourceForm) as IValueControl;//主单位
                string strItemID = vctlFchrItemID.ControlValue;
                // With a rate field, the main-unit quantity is computed first. When the chosen
                // unit differs from the main unit and a rate is given, usable quantity = main
                // quantity × rate, formatted with "Q". For example, 12 × 0.5 gives 6.
                if (vctlFlotRate != null)
                {
                    vctlMianUseQuantity.ControlValue = GetUseQuantity(strItemID, frmMain).ToString();
                    if (vctlFchrUnitID.ControlValue != vctlMianUnitName.ControlValue && !string.IsNullOrEmpty(vctlFlotRate.ControlValue))//主单位和非主单位需要进行转换
                    {
                        vctlUseQuantity.ControlValue = Tools.FormatText(Tools.GetStringColumnValue(Tools.GetDblColumnValue(vctlMianUseQuantity.ControlValue) * Tools.GetDblColumnValue(vctlFlotRate.ControlValue)), "Q");
                    }
                    else
                    {
                        // The same unit, or an empty rate, copies the main-unit quantity
                        // unchanged.
                        vctlUseQuantity.ControlValue = vctlMianUseQuantity.ControlValue;
                    }
                }
                else
                {
                    // Without a rate field the computed quantity is written directly into the
                    // usable-quantity field.
                    vctlUseQuantity.ControlValue = GetUseQuantity(strItemID, frmMain).ToString(); // 设置使用数量
                }


                /*根据公历日期计算对应的农历日期*/
                IValueControl vctlNLDate = HandleEventHelper.FindControl("fdtmLunarRequireDate", frmMain) as IValueControl; // 要求日期农历
                // Same lunar-date step as in ChangeUseQuantityOperator, skipped when the field is
                // absent.
                if (vctlNLDate == null)
                    return;
                IValueControl vctlTempDate = HandleEventHelper.FindControl("fdtmRequireDate", frmMain) as IValueControl; // 设置临时日期
                vctlNLDate.ControlValue = GetNLRequireDateValue(vctlTempDate.ControlValue);
            }
            catch (Exception exc)
            {
                Logger.WriteLine("[ItemStocksData][ItemUseQuantityOperator]" + exc.Message);
            }
        }

        /// <summary>
        /// 将要求日期转为农历要求日期
        /// </summary>
        /// <param name="fdtmTempRequireDate">公历日期</param>
        /// <returns></returns>
        private string GetNLRequireDateValue(string fdtmTempRequireDate)
        {
            // Passes the escaped date text and 1 to the database function f_ConvertSolarToLunar,
            // and returns the scalar result as text for the lunar-date field.
            StringBuilder strBSql = new StringBuilder();//存储过程语句拼装
            strBSql.AppendFormat("select dbo.f_ConvertSolarToLunar('{0}',1) ", EscapeSql(fdtmTempRequireDate));//公历转农历
            object dt = UFIDA.Retail.Utility.SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strBSql.ToString());//执行存储过程
            return dt.ToString();
        }

        /// <summary>
        /// 计算商品使用数量
        /// </summary>
        /// <param name="fchrItemID">商品ID</param>
        private double GetUseQuantity(string fchrItemID, Form objForm)
        {
            // Computes usable stock for an item, narrowed by every non-empty attribute field on
            // the form. It returns 0 for an empty item ID.
            IValueControl vctlItemID = HandleEventHelper.FindControl("存货id", objForm) as IValueControl; // 存货ID

            StringBuilder sbWhere = new StringBuilder();

            double dTotalQuantity = 0;
            //生成自由项限制值
            for (int i = 1; i <= 10; i++)
            {
                // Each of fchrFree1 to fchrFree10 must exist on the form. A non-empty value adds a
                // condition; for example, "Red" in attribute 2 adds " And fchrFree2='Red' ".
                vctlItemID = HandleEventHelper.FindControl("fchrFree" + i.ToString(), objForm) as IValueControl; // 查找控件
                if (!vctlItemID.ControlValue.Equals(""))
                {
                    sbWhere.Append(" And");
                    // Quotes are removed rather than doubled, so a'b is matched as ab.
                    sbWhere.AppendFormat(" fchrFree{0}='{1}' ", i.ToString(), vctlItemID.ControlValue.Replace("'", ""));
                }
            }
            // The item check comes after the filter is built, so the filter is built even for an
            // empty ID before 0 is returned.
            if (fchrItemID.Equals(""))
            {
                return 0;
            }
            double dDRP = 0;
            // Only when OrderControlCalcItem is "2" is the order-based quantity also fetched.
            if (Tools.GetStringSysPara("OrderControlCalcItem") == "2") // DRP+零售
            {
                dDRP = BusinessHelper.GetOrderUseQuantity(fchrItemID, sbWhere.ToString());
            }
            double dReatail = BusinessHelper.GetUseQuantity(fchrItemID, sbWhere.ToString());

            // In that mode the smaller of the two figures wins. For example, an order figure of 5
            // and a retail figure of 8 give 5, and equal figures give that same value.
            if (Tools.GetStringSysPara("OrderControlCalcItem") == "2")
            {
                if (dDRP > dReatail)
                {
                    dTotalQuantity = dReatail;
                }
                else
                {
                    dTotalQuantity = dDRP;
                }
            }
            else
            {
                // In every other mode only the retail stock figure is used.
                dTotalQuantity = dReatail;
            }

            return dTotalQuantity;
        }
        #endregion

        #region 校验出库单的出库日期不能早于对应入库单的出库日期
        /// <summary>
        /// Returns false with a warning only when the linked inbound voucher's date falls on a
        /// later day than the outbound date. Missing IDs, dates or records all allow the save.
        /// </summary>
        public bool InBillDate(object sender, ExternalMethodCallArgs args)
        {
            // 通过触发控件找到窗体
            Form frmMain = (sender as Control).FindForm();

            IValueControl vctlInOutVouchID = HandleEventHelper.FindControl("fchrOutVouchID", frmMain) as IValueControl; // 入库单ID
            // The control named fchrOutVouchID supplies the ID that is looked up below as
            // fchrInOutVouchID.
            if (vctlInOutVouchID.ControlValue.Trim().Equals(""))
            {
                return true;
            }

            IValueControl vctlDate = HandleEventHelper.FindControl("fdtmDate", frmMain) as IValueControl; // 出库日期
            if (vctlDate.ControlValue.Trim().Equals(""))
            {
                return true;
            }

            //查询该入库单的出库日期
            StringBuilder strSql = new StringBuilder();
            strSql.Append("select fdtmDate from InOutVouch where ");
            strSql.AppendFormat(" fchrInOutVouchID ='{0}'", EscapeSql(vctlInOutVouchID.ControlValue));
            object result = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql.ToString());
            // An unknown voucher, or one with no date, is not checked.
            if (result == null || result.ToString().Equals(""))
            {
                return true;
            }

            //出库日期只取年月日，然后比较大小
            DateTime dtOutVouchDate = Tools.GetDateTime(vctlDate.ControlValue); //出库日期
            // Formatting with SysPara.FormatDate and parsing again keeps only the parts that the
            // format contains. With a day-only format, an outbound time of 09:00 and an inbound
            // time of 15:00 on the same day compare equal and are allowed.
            DateTime dtBegin = Tools.GetDateTime(dtOutVouchDate.ToString(SysPara.FormatDate())); //出货日期取年月日
            DateTime dtEnd = Tools.GetDateTime(Tools.GetDateTime(result.ToString()).ToString(SysPara.FormatDate())); //入库日期取年月日
            // CompareTo is negative only when the outbound day is earlier. The warning shows the
            // inbound day.
            if (dtBegin.CompareTo(dtEnd) < 0)
            {
                RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0111,dtEnd.ToString(SysPara.FormatDate())));
                return false;
            }
            return true;
        }
        #endregion

        #region 盘点月初快照
        /// <summary>
        /// 月初快照
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void ItemStocksSnapShot(object sender, ExternalMethodCallArgs args)
        {
            // Builds a stock snapshot. It fills CheckSetoutItemList from current stock, drops
            // items that are on unchecked stock-checks, reads the rows back with item details and
            // merges new rows into the grid or binds them. Afterwards it clears the staging rows
            // and updates the memo.
            Cursor.Current = Cursors.WaitCursor;

            // A serial-number mismatch ends the snapshot before anything is written.
            if (!IsCanSerialCheckOut(args))
                return;
            XmlElement elem = args.ConfigNode as XmlElement;//获取配置文件
            HandleEvent handle = args.HandleEvent;//触发事件事项
            Control ctl_Sender = sender as Control;//触发事件控件

            string strcmp = "";
            string strWhere = "";
            string strSql = "";
            string strTag = "";
            string userMsg = null;

            int iRctWhere = 0;
            int iRow = 0;

            DataTable dt = new DataTable();
            SqlConnection conn = null;
            XmlNodeList nodeList = null;
            XmlDocument XmlVouch = new XmlDocument();
            DataSet ds = new DataSet();
            // The grid's runtime type is kept so that DataBind can be called by reflection later.
            Type type = handle.InitFormClass.DGrid.GetType();
            // One connection object is reused for the inserts, deletes and checks below.
            conn = new SqlConnection(SysPara.GetSysPara(ApplicationConstraints.SysConn).ToString());
            ExUltraGrid dgrid = handle.InitFormClass.DGrid;//获取表控件
            DataSet dsTable = dgrid.DataSource as DataSet;// 获取数据源
            ExTextBox etxMemo = HandleEventHelper.FindControl("fchrMemo", args.HandleEvent.InitFormClass.MainForm) as ExTextBox;//查找盘点原因表

            // The old row count includes deleted rows. Together with deleteCount it lets the memo
            // step detect that every earlier row was deleted.
            int iOldRowCount = dsTable.Tables[0].Rows.Count;//盘点前的个数
            DataRow[] deletedRows = dsTable.Tables[0].Select("", "", DataViewRowState.Deleted);
            int deleteCount = 0;
            if (deletedRows != null)
            {
                deleteCount = deletedRows.Length;
            }
            // When all items must be checked, the query dialog is replaced by a yes/no
            // confirmation and no conditions are applied.
            bool bCheckMustBeAllItem = Tools.GetBoolSysPara("CheckMustBeAllItem");

            if (!bCheckMustBeAllItem)
            {
                // The query dialog returns condition XML in strcmp, a tag and a user message. Any
                // tag other than "OK" cancels before the database is touched.
                handle.SelectqueryBackReceipt(elem, ctl_Sender, ref strcmp, ref strTag, ref userMsg);
                if (strTag != "OK")
                {
                    return;
                }
                // Stages one row for each distinct stock key (item, attributes, batch, date,
                // position) from viewItemStocks where fbitNoUsed='0'.
                strSql = "Insert Into CheckSetoutItemList (fchrSource,fchrItemID,fchrFree1,fchrFree2,fchrFree3, " +
                "fchrFree4,fchrFree5,fchrFree6, fchrFree7,fchrFree8,fchrFree9,fchrFree10, " +
                "fchrBatchCode, fdtmProduceDate, fchrPosID) " +
                " SELECT distinct 'CheckSetout',fchrItemID,fchrFree1,fchrFree2,fchrFree3, " +
                "fchrFree4,fchrFree5,fchrFree6, fchrFree7,fchrFree8,fchrFree9,fchrFree10, " +
                "fchrBatchCode, fdtmProduceDate, fchrPosID FROM viewItemStocks WHERE  "
                + " fbitNoUsed='0' ";
                if (strcmp != "")
                {
                    // Each condition node's Value attribute is a SQL fragment appended after
                    // ApplicationConstraints.AND. Two nodes produce base + AND + c1 + AND + c2.
                    XmlVouch.LoadXml(strcmp);
                    nodeList = XmlVouch.SelectNodes(ApplicationConstraints.When + ApplicationConstraints.Slash + ApplicationConstraints.Condition);
                    if (nodeList.Count > 0)
                    {
                        iRctWhere = nodeList.Count;
                        for (int i = 0; i < iRctWhere; i++)
                        {
                            XmlNode nodeInfo = nodeList[i];
                            strWhere = Tools.GetStringAttribute((XmlElement)nodeInfo, ApplicationConstraints.Value);
                            strSql = strSql + ApplicationConstraints.AND + strWhere;
                        }
                    }
                }
                // 写入快照表
                iRow = SqlAccess.ExecuteNonQuery(conn, CommandType.Text, strSql);
            }
            else
            {
                // Yes stages every in-use stock key and No cancels.
                DialogResult result = RetailMessageBox.ShowQuestion(UFIDA_Retail_InputData.RES_STR_INFO_0117);
                if (result == DialogResult.Yes)
                {
                    strSql = "Insert Into CheckSetoutItemList (fchrSource,fchrItemID,fchrFree1,fchrFree2,fchrFree3, " +
               "fchrFree4,fchrFree5,fchrFree6, fchrFree7,fchrFree8,fchrFree9,fchrFree10, " +
               "fchrBatchCode, fdtmProduceDate, fchrPosID) " +
               " SELECT distinct 'CheckSetout',fchrItemID,fchrFree1,fchrFree2,fchrFree3, " +
               "fchrFree4,fchrFree5,fchrFree6, fchrFree7,fchrFree8,fchrFree9,fchrFree10, " +
               "fchrBatchCode, fdtmProduceDate,fchrPosID FROM viewItemStocks WHERE  "
               + " fbitNoUsed='0' ";
                }
                else if (result == DialogResult.No)
                {
                    return;
                }
                // 写入快照表
                iRow = SqlAccess.ExecuteNonQuery(conn, CommandType.Text, strSql);
            }
            //去掉存在未审核盘点单的商品
            if (SysPara.IsPosManage())
            {
                // With position management, a staged row is removed when the same item at the same
                // position is on a stock-check with fbitCheck NULL or 0. NullValueID stands in for
                // NULL positions, so that NULL matches NULL.
                string strDelSql = "DELETE FROM CheckSetoutItemList WHERE  fchrSource='CheckSetout' AND " +
                    "EXISTS (SELECT DISTINCT fchrItemID, fchrPosID FROM CheckSetout,CheckSetoutDetail WHERE CheckSetout.fchrCheckSetoutID=CheckSetoutDetail.fchrCheckSetoutID " +
                    "AND ISNULL(CheckSetout.fbitCheck,0)=0 AND CheckSetoutDetail.fchrItemID = CheckSetoutItemList.fchrItemID AND ISNULL(CheckSetoutDetail.fchrPosID,'"+ApplicationConstraints.NullValueID+"') = ISNULL(CheckSetoutItemList.fchrPosID,'"+ApplicationConstraints.NullValueID+"'))";
                iRow = SqlAccess.ExecuteNonQuery(conn, CommandType.Text,strDelSql );
            }
            else
            {
                // Without position management, any unchecked stock-check containing the item
                // removes all of that item's staged rows, whatever their position.
                iRow = SqlAccess.ExecuteNonQuery(conn, CommandType.Text,
             "DELETE FROM CheckSetoutItemList WHERE  fchrSource='CheckSetout' and fchrItemID IN " +
             "(SELECT DISTINCT fchrItemID FROM CheckSetout,CheckSetoutDetail WHERE CheckSetout.fchrCheckSetoutID=CheckSetoutDetail.fchrCheckSetoutID " +
              "AND ISNULL(CheckSetout.fbitCheck,0)=0)");
            }

            // iRow holds the number of staged rows just removed. A positive count warns that some
            // items were left out of the snapshot.
            if (iRow > 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0089);
            }

            //查询库存快照数据
            strSql = "SELECT fchraddcode AS fchraddcode,fchraddcode AS chraddcode,fbitfree1 AS fbitfree1,fbitfree2 AS fbitfree2,fbitfree3 AS fbitfree3,fbitfree4 AS fbitfree4,fbitfree5 AS \r\n                        fbitfree5,fbitfree6 AS fbitfree6,fbitfree7 AS fbitfree7,fbitfree8 AS fbitfree8,fbitfree9 AS fbitfree9,fbitfree10 AS fbitfree10,fchritemid AS \r\n                        fchritemid,fchritemcode AS fchritemcode,fchritemname AS fchritemname,fchrbarcode AS fchrbarcode,fchrunitname AS fchrunitname,fchrlevel AS fchrlevel,fbitspecial AS \r\n                        fbitspecial,fbitdiscount AS fbitdiscount,fchrproducingarea AS fchrproducingarea,fbitotc AS fbitotc,flotquantity AS flotoldquantity,fchrfree1 AS \r\n                        fchrfree1,fchrfree2 AS fchrfree2,fchrfree3 AS fchrfree3,fchrfree4 AS fchrfree4,fchrfree5 AS fchrfree5,fchrfree6 AS fchrfree6,fchrfree7 AS fchrfree7,fchrfree8 \r\n                        AS fchrfree8,fchrfree9 AS fchrfree9,fchrfree10 AS fchrfree10,fchrbatchcode AS fchrbatchcode,fdtmproducedate AS fdtmproducedate,fbitValidDay AS \r\n                        fbitValidDay,fbitBatch AS fbitBatch,fchrSpec AS fchrSpec,fchrItemCDef1 AS fchrItemCDef1,fchrItemCDef2 AS fchrItemCDef2,fchrItemCDef3 AS \r\n                        fchrItemCDef3,fchrItemCDef4 AS fchrItemCDef4,fchrItemCDef5 AS fchrItemCDef5,fchrItemCDef6 AS fchrItemCDef6,fchrItemCDef7 AS fchrItemCDef7,fchrItemCDef8 AS \r\n                        fchrItemCDef8,fchrItemCDef9 AS fchrItemCDef9,fchrItemCDef10 AS fchrItemCDef10,fchrItemCDef11 AS fchrItemCDef11,fchrItemCDef12 AS fchrItemCDef12,fchrItemCDef13 \r\n                        AS fchrItemCDef13,fchrItemCDef14 AS fchrItemCDef14,fchrItemCDef15 AS fchrItemCDef15,fchrItemCDef16 AS fchrItemCDef16,0.00 AS flotQuantity,flotAccountQuantity \r\n                        AS flotAccountQuantity,flotQuantityLoss AS flotQuantityLoss,fintProcess AS fintProcess,null AS fchrStuffStockDetailID,fchrSource AS fchrSource" +
                             " ,fchrPosID AS fchrPosID " +
                             " ,fchrPosName AS fchrPosName" +
                             ",fchrPosCode as fchrPosCode" +
                             ",flotQuotePrice as flotQuotePrice" +
                             " FROM viewItemStocksCheck WHERE (( ftinItemModel=1 ) AND (  fchrSource = 'CheckSetout')) AND ( 1=1 ) \r\n                        ORDER BY  fchrItemcode,fchrfree1,fchrfree2,fchrfree3,fchrfree4,fchrfree5,fchrfree6,fchrfree7,fchrfree8,fchrfree9,fchrfree10,fchrbatchcode,fchrPosCode   ";
            // Reads the staged rows through viewItemStocksCheck for item model 1. Stock quantity
            // becomes flotoldquantity, the counted quantity starts at 0.00, and rows are ordered
            // by code, attributes, batch and position code.
            SqlAccess.FillDataset(new SqlConnection(SysPara.GetSysPara(ApplicationConstraints.SysConn).ToString()), CommandType.Text, strSql, ds, ApplicationConstraints.DetailTableName);
            
            dt = ds.Tables[ApplicationConstraints.DetailTableName];

            // Totals are calculated on the new snapshot table before it is merged or bound.
            handle.CalGridTotal(dt);

            // 合并快照数据到DataGrid
            #region 当前的盘点有数据，新快照的数据要合并
            if (dsTable != null && dsTable.Tables.Contains(ApplicationConstraints.DetailTableName) && dsTable.Tables[ApplicationConstraints.DetailTableName] != null
                && dsTable.Tables[ApplicationConstraints.DetailTableName].Rows.Count > 0)
            {
                // Only when the grid already has rows are the new rows filtered, so existing lines
                // are not duplicated.
                if (dt != null && dt.Rows.Count > 0)
                {
                    // Clone copies the grid table's schema without its rows, so accepted rows can
                    // be merged in one step.
                    DataTable newSdt = dsTable.Tables[ApplicationConstraints.DetailTableName].Clone();
                    foreach (DataRow objRow in dt.Rows)
                    {
                        // Only rows not already present in the grid are considered.
                        if (CheckItemOnly(dsTable.Tables[ApplicationConstraints.DetailTableName], objRow))
                        {
                            //快照集掉之前，先看是否存在未审核的盘点数据，如果存在则不允许继续快照
                            if (string.IsNullOrEmpty(objRow["fchrPosID"].ToString()))
                            {
                                // Looks for an unchecked stock-check of the same item and
                                // position, matching NULL positions explicitly.
                                strSql = "SELECT 1 FROM CheckSetout,CheckSetoutDetail WHERE CheckSetout.fchrCheckSetoutID=CheckSetoutDetail.fchrCheckSetoutID " +
                                     "AND ISNULL(CheckSetout.fbitCheck,0)=0 AND fchrItemID='" + EscapeSql(objRow["fchrItemID"]) + "' AND fchrPosID is NULL ";
                            }
                            else
                            {
                                strSql = "SELECT 1 FROM CheckSetout,CheckSetoutDetail WHERE CheckSetout.fchrCheckSetoutID=CheckSetoutDetail.fchrCheckSetoutID " +
                                       "AND ISNULL(CheckSetout.fbitCheck,0)=0 AND fchrItemID='" + EscapeSql(objRow["fchrItemID"]) + "' AND fchrPosID='" + EscapeSql(objRow["fchrPosID"]) + "'";
                            }
                            iRow = SqlAccess.ExecuteNonQuery(conn, CommandType.Text, strSql);
                            // A positive result shows the warning and ends the whole snapshot
                            // before any row is merged, leaving the grid as it was.
                            if (iRow > 0)
                            {
                                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0089);
                                return;
                            }
                            // ItemArray is copied by position, so the snapshot's column order must
                            // line up with the grid table's schema.
                            newSdt.Rows.Add(objRow.ItemArray);
                        }
                    }
                    if (newSdt.Rows.Count > 0)
                    {
                        // Merge with MissingSchemaAction.Ignore drops columns the grid table
                        // lacks. AcceptChanges then commits the whole table, which also removes
                        // rows that were marked deleted.
                        dsTable.Tables[ApplicationConstraints.DetailTableName].Merge(newSdt, true, MissingSchemaAction.Ignore);
                        dsTable.Tables[ApplicationConstraints.DetailTableName].AcceptChanges();
                    }
                    // Rebinding through reflection makes the grid show the merged table.
                    type.InvokeMember("DataBind", System.Reflection.BindingFlags.InvokeMethod, null, handle.InitFormClass.DGrid, new object[] { dsTable, ApplicationConstraints.DetailTableName });
                }
            }
            #endregion
            #region 当前的盘点没有数据，绑定新的快照数据
            else if (ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count > 0)//如果没有行，绑定新的快照数据
            {
                // With an empty grid, the new snapshot dataset is bound directly. If the snapshot
                // is empty too, nothing is bound.
                type.InvokeMember("DataBind", System.Reflection.BindingFlags.InvokeMethod, null, handle.InitFormClass.DGrid, new object[] { ds, ApplicationConstraints.DetailTableName });
            }
            #endregion

            // Removes empty rows from the grid; the staging rows for this source are deleted just
            // after.
            HandleEvent.FilterEmptyRows(handle.InitFormClass.DGrid);

            // 清除快照表
            SqlAccess.ExecuteNonQuery(conn, CommandType.Text,
             "delete from CheckSetoutItemList where fchrSource='CheckSetout'");
            Cursor.Current = Cursors.Default;

            #region 批量盘点明细，盘点原因的维护 ，盘点原因：首次快照，面不做添加
            // The data source is read again because binding may have replaced the grid's dataset.
            ExUltraGrid dgrid1 = handle.InitFormClass.DGrid;//获取表控件
            DataSet dsTable1 = dgrid1.DataSource as DataSet;// 获取数据源
            // The memo changes only when the grid ends up with rows.
            if (dsTable1.Tables[0].Rows.Count > 0)
            {
                if(!bCheckMustBeAllItem)
                {
                    // When every earlier row was deleted (for example, 4 old rows with 4 deleted),
                    // the memo is cleared before the new reason is appended.
                    if (iOldRowCount == deleteCount && deleteCount != 0 && dsTable1.Tables[0].Rows.Count > 0)
                    {
                        ExTextBox etxMemo1 = HandleEventHelper.FindControl("fchrMemo", args.HandleEvent.InitFormClass.MainForm) as ExTextBox;
                        etxMemo1.ControlValue = "";
                    }
                    // Query conditions append the user's message and ";" to the memo, and the
                    // result is cut to DefaultDescriptionLength characters when it grows longer.
                    if (strcmp != "")
                    {
                        etxMemo.ControlValue = etxMemo.ControlValue + userMsg + ";";
                        if (etxMemo.ControlValue.Length > ApplicationConstraints.DefaultDescriptionLength)
                        {
                            etxMemo.ControlValue = etxMemo.ControlValue.Substring(0, ApplicationConstraints.DefaultDescriptionLength);
                            return;
                        }
                    }
                    else
                    {
                        // A snapshot without conditions replaces the memo with a fixed resource
                        // text.
                        etxMemo.ControlValue = UFIDA_Retail_InputData.RES_STR_INFO_0171;
                        return;
                    }
                }
                else
                {
                    // In all-items mode the memo is always replaced with the same fixed text.
                    etxMemo.ControlValue = UFIDA_Retail_InputData.RES_STR_INFO_0171;
                }
               
            }
            #endregion
        }

        #endregion

    }
}
