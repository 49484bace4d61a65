/*
 * Saves a receive/dispatch voucher from a form grid and keeps its card, gift token and serial
 * number lists in step with the database and an online number service. TempSaveReceipt first
 * checks each detail row against the child tables in the grid's DataSet, then opens one SQL
 * transaction and saves the main voucher through HandleEvent.SaveMainWithTransaction. If the
 * receive/send type counts gift tokens as sale, it rewrites ReceiptGiftTokenNO and
 * ReceiptSavingCardNO inside that transaction and marks the gift token numbers online through
 * SNOnlineOperator. It then commits, or reverts the online numbers and rolls back. The edit and
 * delete helpers reuse the same save methods and online calls, and EditSerialNo shares state with
 * other code through the SysPara keys "VIPPointSN" and "CancelSN".
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Utility;
namespace UFIDA.Retail.InputData
{
    public partial class ExteriorFunctionForReceipt
    {
        /// <summary>
        /// 临时保存收发货单数据
        /// </summary>
        public bool TempSaveReceipt(object sender, ExternalMethodCallArgs args,out string outXml)
        {
            string strError = string.Empty;
            outXml = "";
            if (!string.IsNullOrEmpty(strError))
            {
                RetailMessageBox.ShowError(strError);
                return false;
            }
            HandleEvent hevn = args.HandleEvent;
            Control ctlSender = sender as Control;
            // The RefID of this reference control picks the ReceiveSendType row that decides below
            // whether gift tokens count as sale.
            RefControl RSTypeID = HandleEvent.FindControl("fchrRSTypeID", hevn.SourceForm) as RefControl;
            // The grid is found by control name and its DataSource must be a DataSet, because the
            // cast on the next line fails for any other type.
            ExUltraGrid grid = UFIDA.Retail.Components.HandleEventHelper.FindControl("NAME382", hevn.SourceForm) as ExUltraGrid;
            HandleEvent.FindControl("fdtmDate", hevn.SourceForm);
            UFIDA.Retail.Components.HandleEvent.FindControl("fchrVIPCardClassID", args.HandleEvent.SourceForm);
            
            // DTDetail holds the detail rows despite the dtMaster name; the three child tables are
            // matched to a detail row by fchrReceiptDetailID. A missing table gives null, which
            // the loop reports as a missing-number error only for rows that need that table.
            DataSet ds = (DataSet)grid.DataSource;
            DataTable dtMaster = ds.Tables["DTDetail"];
            DataTable dt = ds.Tables["DTGiftToKenNO"];
         
            DataTable dtChargeSlipNO = ds.Tables["DTSavingCardNO"];
            DataTable dtSN = ds.Tables["DTSerialNo"];
            string errorString = string.Empty;
            string errorStringEx = string.Empty;
            string VIPCardCode = string.Empty;
            string fchrReceiptID = string.Empty;
            string strCode = string.Empty;
            bool bGiftToken = false;
            // The type ID passes through QuoteSqlValue before it goes into the literal. If no row
            // comes back, bGiftToken stays false and only serial-numbered rows are checked.
            string sql = string.Format(@"select fbitGiftTokenAsSale from ReceiveSendType where fchrRSTypeID='{0}'", QuoteSqlValue(RSTypeID.RefID));
            //发礼券不产生礼品兑换单据，收礼券产生礼品兑换单据
            DataTable dtGiftToken = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
            if (dtGiftToken != null && dtGiftToken.Rows.Count > 0)
            {
                bGiftToken = Tools.GetBoolColumnValue(dtGiftToken.Rows[0]["fbitGiftTokenAsSale"]);
            }

            // The same config element is later handed to SaveMainWithTransaction and ClearClick.
            XmlElement config = (XmlElement)args.ConfigNode;
            bool bUpdate = false;
            if (config.HasAttribute("SaveEdit"))
            {
                bUpdate = Tools.GetBoolAttribute(config, "SaveEdit");
            }

            // The loop stops at the first failing row and keeps one message; i + 1 gives a 1-based
            // row number, so index 0 shows as row 【1】. Deleted and detached rows are skipped
            // because their fields can't be read.
            for (int i = 0; i < dtMaster.Rows.Count; i++)
            {
                if (dtMaster.Rows[i].RowState != DataRowState.Deleted && dtMaster.Rows[i].RowState != DataRowState.Detached)
                {
                    HandleEvent ddd = new HandleEvent();
                    DataRow drMaster = dtMaster.Rows[i];
                    bool bSerialNo = Tools.GetBoolColumnValue(drMaster["fbitserialno"]);
                    bool bStoredCard = Tools.GetBoolColumnValue(drMaster["fbitIsStoredCard"]);
                    bool bGiftCard = Tools.GetBoolColumnValue(drMaster["fbitIsGiftToken"]);
                    double flotQuantity = Tools.GetDblColumnValue(drMaster["flotQuantity"]);
                    // With gift tokens as sale, stored card rows need card numbers, non-serial
                    // gift token rows need gift token numbers, serial gift token rows need serial
                    // numbers, and other rows go unchecked.
                    if (bGiftToken)
                    {
                        //检验储值卡
                        if (bStoredCard)
                        {
                            if (dtChargeSlipNO == null)
                            {
                                errorString = string.Format("第【{0}】行数据没有输入储值卡号！", i + 1);
                                break;
                            }

                            // Child rows are matched on the detail row's fchrInOutVouchDetailID.
                            DataRow[] drsCharge = dtChargeSlipNO.Select(string.Format("fchrReceiptDetailID='{0}'", drMaster["fchrInOutVouchDetailID"]));
                            if (drsCharge == null || drsCharge.Length == 0)
                            {
                                errorString = string.Format("第【{0}】行数据没有输入储值卡号！", i + 1);
                                break;
                            }
                            else
                            {
                                // The count of numbers must equal the quantity exactly, compared
                                // as double. For example, quantity 3 with 2 card numbers gives the
                                // mismatch message "3" and "2", and a fractional quantity such as
                                // 2.5 can never match.
                                if (drsCharge.Length != flotQuantity)
                                {
                                    errorString = string.Format("第【{0}】行输入的数量与储值卡号数量不一致！\n\n输入的数量为：{1},储值卡号数量为：{2}", i + 1, flotQuantity.ToString(), drsCharge.Length.ToString());
                                    break;
                                }

                                // An offline check ends the save at once with its own warning and
                                // leaves errorString empty.
                                bool bIsconn = UFIDA.Retail.Business.Common.BusinessHelper.IsConnecttion();
                                if (!bIsconn)
                                {
                                    RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                                    return false;
                                }
                            }

                        }
                        else
                        {
                            if (bGiftCard)
                            {
                                if (bSerialNo == false)
                                {
                                    if (dt == null)
                                    {
                                        errorString = string.Format("第【{0}】行数据没有输入礼券号！", i + 1);
                                        break;
                                    }

                                    DataRow[] drsGift = dt.Select(string.Format("fchrReceiptDetailID='{0}'", drMaster["fchrInOutVouchDetailID"]));
                                    if (drsGift == null || drsGift.Length == 0)
                                    {
                                        errorString = string.Format("第【{0}】行数据没有输入礼券号！", i + 1);
                                        break;
                                    }
                                    else
                                    {
                                        if (drsGift.Length != flotQuantity)
                                        {
                                            errorString = string.Format("第【{0}】行输入的数量与礼券号数量不一致！\n\n输入的数量为：{1},礼券号数量为：{2}", i + 1, flotQuantity.ToString(), drsGift.Length.ToString());
                                            break;
                                        }

                                        bool bIsconn = UFIDA.Retail.Business.Common.BusinessHelper.IsConnecttion();
                                        if (!bIsconn)
                                        {
                                            RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                                            return false;
                                        }
                                    }
                                } 
                                
                                // This branch and the one above test opposite values of bSerialNo,
                                // so each gift token row takes exactly one of them.
                                if (bSerialNo == true)
                                {
                                    if (dtSN == null)
                                    {
                                        errorString = string.Format("第【{0}】行数据没有输入序列号！", i + 1);
                                        break;
                                    }

                                    DataRow[] drsSN = dtSN.Select(string.Format("fchrReceiptDetailID='{0}'", drMaster["fchrInOutVouchDetailID"]));
                                    if (drsSN == null || drsSN.Length == 0)
                                    {
                                        errorString = string.Format("第【{0}】行数据没有输入序列号！", i + 1);
                                        break;
                                    }
                                    else
                                    {
                                        if (drsSN.Length != flotQuantity)
                                        {
                                            errorString = string.Format("第【{0}】行输入的数量与序列号数量不一致！\n\n输入的数量为：{1},序列号数量为：{2}", i + 1, flotQuantity.ToString(), drsSN.Length.ToString());
                                            break;
                                        }

                                        bool bIsconn = UFIDA.Retail.Business.Common.BusinessHelper.IsConnecttion();
                                        if (!bIsconn)
                                        {
                                            RetailMessageBox.ShowWarning("无法连接到服务器，请确保网络连接正常！");
                                            return false;
                                        }
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // Without the gift token flag only serial-numbered rows are checked, and
                        // no connectivity test is made.
                        if (bSerialNo == true)
                        {
                            if (dtSN == null)
                            {
                                errorString = string.Format("第【{0}】行数据没有输入序列号！", i + 1);
                                break;
                            }

                            DataRow[] drsSN = dtSN.Select(string.Format("fchrReceiptDetailID='{0}'", drMaster["fchrInOutVouchDetailID"]));
                            if (drsSN == null || drsSN.Length == 0)
                            {
                                errorString = string.Format("第【{0}】行数据没有输入序列号！", i + 1);
                                break;
                            }
                            else if (drsSN.Length != flotQuantity)
                            {
                                errorString = string.Format("第【{0}】行输入的数量与序列号数量不一致！\n\n输入的数量为：{1},序列号数量为：{2}", i + 1, flotQuantity.ToString(), drsSN.Length.ToString());
                                break;
                            }
                        }
                    }
                }

            }

            if (!string.IsNullOrEmpty(errorString))
            {
                RetailMessageBox.ShowWarning(errorString);
                return false;
            }

            // Only the transaction runs on this connection. The SELECTs below use
            // SysPara.ConnectionString on their own connections, outside the transaction, and the
            // finally block closes this one on every exit from the try.
            SqlConnection conn = new SqlConnection(SysPara.ConnectionString);
            if (conn.State != ConnectionState.Open)
            {
                SqlAccess.Open(conn);
            }
            IDbTransaction tran = SqlAccess.BeginTransaction(conn);
            try
            {
                // Select without a state filter returns current rows only, so deleted details drop
                // out. Two matching rows with IDs A and B build the list 'A','B' for
                // SyncSerialNoData.
                DataRow[] drsSnMaster = dtMaster.Select("fbitIsStoredCard=1 AND fbitSerialNo=1");
             
                string strReceiptDetailID = "";
                if (drsSnMaster.Length > 0)
                {
                    foreach (DataRow dr in drsSnMaster)
                    {
                        if (strReceiptDetailID.Length == 0)
                        {
                            strReceiptDetailID = "'" + UFIDA.Retail.Common.Tools.GetStringColumnValue(dr["fchrInOutVouchDetailID"]) + "'";
                        }
                        else
                        {
                            strReceiptDetailID = strReceiptDetailID + ",'" + UFIDA.Retail.Common.Tools.GetStringColumnValue(dr["fchrInOutVouchDetailID"]) + "'";
                        }
                    }
                    SyncSerialNoData(ds, strReceiptDetailID);
                }


                // fchrReceiptID is still empty here, so the main voucher is saved through the
                // shared transaction. The returned XML carries the saved header.
                if (string.IsNullOrEmpty(fchrReceiptID))
                {
                    outXml = hevn.SaveMainWithTransaction((XmlElement)args.ConfigNode, ctlSender, tran);
                }


                // An empty result from the main save counts as failure.
                if (string.IsNullOrEmpty(outXml))
                {
                    return false;
                }

                bool AssignSerialNO = true;
                // When gift tokens don't count as sale, nothing beyond the main save is written.
                // The method commits and returns before the print and ClearClick steps at the end.
                if (!bGiftToken)
                {
                    tran.Commit();
                    return true;
                }
                bool bNeedCancelGTNO = false;
                //保持储值卡信息
                XmlDocument xmlDocument = new XmlDocument();
                // Both values come from the Value attribute of Data/fchrInOutVouchID and
                // Data/fchrCode. A missing node throws, and the catch below rolls back.
                xmlDocument.LoadXml(outXml);
                fchrReceiptID = xmlDocument.SelectSingleNode("Data/fchrInOutVouchID").Attributes["Value"].Value;
                strCode = xmlDocument.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;
               
         
                // Only the first storedefine row is read, and empty values are skipped when the
                // fragment is built.
                string sqlsto = string.Format(@"SELECT fchrDepartmentID ,fchrWarehouseID FROM storedefine");
                DataTable dtsto = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlsto);
                string fchrDepartmentID = string.Empty;
                string fchrWarehouseID = string.Empty;
                if (dtsto != null && dtsto.Rows.Count > 0)
                {
                    fchrDepartmentID = dtsto.Rows[0]["fchrDepartmentID"].ToString();
                    fchrWarehouseID = dtsto.Rows[0]["fchrWarehouseID"].ToString();
                }
                // Each part starts with a comma, so department D1 and warehouse W1 give
                // ",fchrDepartmentID='D1',fchrWarehouseID='W1'".
                string sqlUpdate = string.Empty;
                if (!string.IsNullOrEmpty(fchrDepartmentID))
                {
                    sqlUpdate += string.Format(",fchrDepartmentID='{0}'",fchrDepartmentID);
                }
                if (!string.IsNullOrEmpty(fchrWarehouseID))
                {
                    sqlUpdate += string.Format(",fchrWarehouseID='{0}'",fchrWarehouseID);
                }
                // These flags start true so that a step that never runs doesn't fail the success
                // test further down.
                bool insertSavingResult = true;
                bool insertGiftResult = true;
                bool AddSerialNOSuccess = true;
                bool bStoredCardSet = false;
                bool isSuccessSave = false;
                DataTable dtGiftSN = null;
                string sqlDel = "";
                if (bGiftToken)
                {
                    string sqlSN = string.Empty;
                    dtGiftSN = new DataTable();
                    // Existing gift token rows for this receipt are deleted inside the transaction
                    // before the re-insert, so saving the same receipt again doesn't duplicate
                    // them.
                    sqlDel = string.Format(@"DELETE FROM ReceiptGiftTokenNO WHERE fchrReceiptID = '{0}'", QuoteSqlValue(fchrReceiptID));
                    SqlAccess.ExecuteNonQuery(tran, CommandType.Text, sqlDel);
                    insertGiftResult = SaveGiftToKenInfo(tran, ds, fchrReceiptID, ref errorString);
                    // isSuccessSave is later passed to RollbackSN and decides whether gift token
                    // numbers are included in the online revert.
                    isSuccessSave = insertGiftResult;
                    // The query lists this receipt's gift token numbers tagged 'saled' with fbitSN
                    // 0, the item quote price as flotDiscount, and the voucher code as
                    // fchrReceiptNO. It runs on a separate connection, and WITH(NOLOCK) lets it
                    // read the rows the open transaction has just written instead of waiting on
                    // their locks.
                    sqlSN = string.Format(@"  SELECT dbo.Item.fchrItemID, fchrGTNO as fchrSN, '0' AS flotRate,'saled' AS fchrType,0 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO
                                                        FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                        INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                        INNER JOIN dbo.ReceiptGiftTokenNO WITH(NOLOCK) ON dbo.ReceiptGiftTokenNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                        WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{0}'", QuoteSqlValue(fchrReceiptID), QuoteSqlValue(strCode));

                    dtGiftSN = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlSN);

                    int offLine = 0;
                    // AddSerialNo sends the numbers to the online service with a Delete operation;
                    // an empty result table makes no call and returns true.
                    AddSerialNOSuccess = AddSerialNo(dtGiftSN, ref bNeedCancelGTNO, ref errorString, ref offLine);
                    // Card numbers are saved only if no error has been recorded. SaveGiftToKenInfo
                    // resets errorString, and AddSerialNo sets it on failure.
                    if (errorString == "")
                    {
                                bool IsSaveSavingCard = true;
                                sqlDel = string.Format(@"DELETE FROM ReceiptSavingCardNO WHERE fchrReceiptID = '{0}'", QuoteSqlValue(fchrReceiptID));
                                SqlAccess.ExecuteNonQuery(tran, CommandType.Text, sqlDel);
                                insertSavingResult = SaveStoredCardInfo(tran, ds, fchrReceiptID, ref errorString);
                                if (insertSavingResult)
                                {
                                    // The check result decides success and also sets
                                    // bStoredCardSet, which gates the cleanup of failed online
                                    // records below.
                                    insertSavingResult = CheckAndSaveSavingCardInfo(ds, IsSaveSavingCard, ref bStoredCardSet, ref errorString);
                                    bStoredCardSet = insertSavingResult;
                                }
                    }
                }
                // Commit needs all three outcomes: online marking, card rows and gift token rows.
                if (AddSerialNOSuccess && insertSavingResult != false && insertGiftResult != false)
                {
                  
                    if (bStoredCardSet)
                    {
                        string CancelVIPkey = "";
                        if (string.IsNullOrEmpty(CancelVIPkey))
                        {
                            CancelVIPkey = fchrReceiptID;
                        }
                        else
                        {
                            CancelVIPkey = CancelVIPkey;
                        }
                        // The key here resolves to fchrReceiptID, so the failed online records of
                        // this receipt are removed in the same transaction.
                        sqlDel = string.Format(@"DELETE FROM OnLineFailedRecord WHERE fchrMainID = '{0}'", QuoteSqlValue(CancelVIPkey));
                        SqlAccess.ExecuteNonQuery(tran, CommandType.Text, sqlDel);
                    }
                    // After commit, the two number tables are dropped from the grid's DataSet. The
                    // save methods treat a missing table as nothing to save, so later saves don't
                    // write them again.
                    tran.Commit();
                    if (ds.Tables.Contains("DTSavingCardNO"))
                    {
                        ds.Tables.Remove("DTSavingCardNO");
                    }

                    if (ds.Tables.Contains("DTGiftToKenNO"))
                    {
                        ds.Tables.Remove("DTGiftToKenNO");
                    }

                    // A message can remain after a successful save; it is logged and not shown.
                    if (!string.IsNullOrEmpty(errorString))
                    {
                        Logger.WriteLine(errorString);
                    }
                }
                else
                {
                    bool SetSNBackSuccess = false;
                    string strSetSNBackMessage = "";
                    DataTable dtbackSN = new DataTable();

                    if (AssignSerialNO)
                    {
                        // RollbackSN runs before tran.Rollback because its query reads the receipt
                        // rows that the rollback removes. The "saled" type it stamps is flipped to
                        // "unsaled" by CancelSerialNo before the online revert.
                        dtbackSN = RollbackSN(fchrReceiptID, strCode, isSuccessSave, "saled", ref strSetSNBackMessage);

                    }


                    if (dtbackSN != null && dtbackSN.Rows.Count != 0)
                    {
                        SetSNBackSuccess = CancelSerialNo(dtbackSN, ref strSetSNBackMessage);

                        if (!SetSNBackSuccess && !string.IsNullOrEmpty(strSetSNBackMessage))
                        {
                            Logger.WriteLine("在线回滚礼券号码出错：" + strSetSNBackMessage);
                        }
                    }
                    // The database is rolled back only after the online numbers have been
                    // reverted, or after a failed attempt to revert them.
                    tran.Rollback();
                    if (!string.IsNullOrEmpty(strSetSNBackMessage))
                    {
                        Logger.WriteLine("在线回滚礼券号码出错：" + strSetSNBackMessage);
                    }
                    if (!string.IsNullOrEmpty(errorString))
                    {
                        Logger.WriteLine(errorString);
                    }
                    RetailMessageBox.ShowWarning("保存失败！失败原因："+ errorString);
                    return false;


                }

            }
            catch (Exception ex)
            {
                // Any exception in the save path rolls back, logs the full exception and returns
                // false without a message box.
                tran.Rollback();
                Logger.WriteLine(ex.ToString());
                return false;
            }
            finally
            {
                if (conn.State == ConnectionState.Open)
                {
                    SqlAccess.Close(conn);
                }
            }
            try
            {
                // A missing NeedPrint attribute or a value Convert.ToBoolean can't parse throws
                // here, and the empty catch ignores it.
                bool bPrintForReceipt = Convert.ToBoolean(args.ConfigNode.Attributes["NeedPrint"].Value);
            }
            catch
            {

            }
            
            // Reached only after a commit on the gift token path, this passes the config node and
            // sender to ClearClick.
            hevn.ClearClick(config, ctlSender);
            return true;

           
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a '...' SQL literal; for example
        /// a'b becomes a''b, and Convert.ToString turns null into an empty string.
        /// </summary>
        private static string QuoteSqlValue(object value)
        {
            return Convert.ToString(value).Replace("'", "''");
        }

        /// <summary>
        /// 出错时回滚在线号码
        /// </summary>
        private DataTable RollbackSN(string receiptId, string receiptCode, bool bNeedCancelGTNO, string fchrType, ref string errorString)
        {
            try
            {
                string sqlBack = string.Empty;
                // With the flag set, the query unions serial numbers from InOutSerialNO (fbitSN 1)
                // with gift token numbers from ReceiptGiftTokenNO (fbitSN 0). Without it, only
                // serial numbers are returned. Both forms take only gift token details of the
                // receipt and tag each row with the given type and receipt code.
                if (bNeedCancelGTNO)
                {
                    sqlBack = string.Format(@"SELECT dbo.Item.fchrItemID, fchrSN,'0' AS flotRate, '{0}' AS fchrType,1 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID
                                                            FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                            INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                            INNER JOIN dbo.InOutSerialNO WITH(NOLOCK) ON dbo.InOutSerialNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                            WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{2}'
                                                            union all
                                                            SELECT dbo.Item.fchrItemID, fchrGTNO as fchrSN, '0' AS flotRate,'{0}' AS fchrType,0 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID
                                                            FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                            INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                            INNER JOIN dbo.ReceiptGiftTokenNO WITH(NOLOCK) ON dbo.ReceiptGiftTokenNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                            WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{2}'",
                        QuoteSqlValue(fchrType), QuoteSqlValue(receiptCode), QuoteSqlValue(receiptId));
                }

                else
                {
                    // The column order differs from the union form but the names match, so
                    // CancelSerialNo reads both shapes the same way.
                    sqlBack = string.Format(@"SELECT dbo.Item.fchrItemID, '0' AS flotRate,fchrSN, '{0}' AS fchrType,1 AS fbitSN, Item.flotQuotePrice AS flotDiscount, '0' AS flotRealAmount, fchrInOutVouchDetailID as fchrReceiptDetailID, '{1}' as fchrReceiptNO ,fchrReceiptID
                                                            FROM dbo.InOutVouchDetail WITH(NOLOCK)
                                                            INNER JOIN dbo.Item ON dbo.InOutVouchDetail.fchrItemID = dbo.Item.fchrItemID
                                                            INNER JOIN dbo.InOutSerialNO WITH(NOLOCK) ON dbo.InOutSerialNO.fchrReceiptDetailID = dbo.InOutVouchDetail.fchrInOutVouchDetailID
                                                            WHERE fbitIsGiftToken = 1 AND fchrInOutVouchID = '{2}'",
                         QuoteSqlValue(fchrType), QuoteSqlValue(receiptCode), QuoteSqlValue(receiptId));

                }

                // This query runs on its own connection, not in the caller's transaction.
                DataTable dtBackSN = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlBack);
                return dtBackSN;
            }
            catch (Exception ex)
            {
                // On failure the message goes back through errorString and null is returned, which
                // the caller takes as nothing to revert.
                errorString = ex.Message.ToString();
                return null;
            }
        }
        /// <summary>
        /// 编辑录入储值卡信息
        /// </summary>
        private bool EditStoredCardInfo(IDbTransaction tran, DataSet ds, string strInOutVouchID, ref string errorString)
        {
            bool bReturn = false;
            string sqlstring = "";
            //记录被删除的储值卡票号
            string SqlSelect = string.Format(@"select ReceiptSavingCardNO.*,InOutVouchDetail.fchrItemID from ReceiptSavingCardNO WITH(NOLOCK) LEFT JOIN InOutVouchDetail WITH(NOLOCK) ON ReceiptSavingCardNO.fchrReceiptDetailID = InOutVouchDetail.fchrInOutVouchDetailID WHERE ReceiptSavingCardNO.fchrReceiptID = '{0}'", QuoteSqlValue(Tools.GetStringColumnValue(strInOutVouchID)));
            DataTable dtDSChargeCardNO = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, SqlSelect);

            // The snapshot is added to ds under this name after saving. ds must not already hold a
            // table named DelReceiptSavingCardNO, or the Add throws.
            dtDSChargeCardNO.TableName = "DelReceiptSavingCardNO";

            //删除已有的储值卡信息
            sqlstring = string.Format(@"DELETE FROM ReceiptSavingCardNO WHERE fchrReceiptID = '{0}'", QuoteSqlValue(strInOutVouchID));
            // The delete and the re-insert share the caller's transaction, so the replaced list is
            // committed or rolled back together with the voucher.
            SqlAccess.ExecuteNonQuery(tran, CommandType.Text, sqlstring);
            //保存信息
            bReturn = SaveStoredCardInfo(tran, ds, strInOutVouchID, ref errorString);
            ds.Tables.Add(dtDSChargeCardNO);
            return bReturn;
        }

        /// <summary>
        /// Copies each DTSavingCardNO row into a new ReceiptSavingCardNO row with a fresh GUID and
        /// the given voucher ID, then bulk-copies them through the transaction. The target schema
        /// comes from a WHERE 1=2 query that returns columns but no rows. A missing table counts as
        /// success with nothing written; an existing table with no rows is still passed to the bulk
        /// copy as an empty DataSet. AcceptChanges runs before the loop, so the fchrReceiptID
        /// stamped on the source rows leaves them Modified. Any exception returns false with the
        /// full ex.ToString() in errorString.
        /// </summary>
        private bool SaveStoredCardInfo(IDbTransaction tran, DataSet ds, string strInOutVouchID, ref string errorString)
        {
            errorString = "";
            bool bReturn = false;
            try
            {
                DataSet DSChargeCardNO = new DataSet();
                DataTable dtstoreCardNO = null;
                if (ds.Tables.Contains("DTSavingCardNO"))
                {
                    dtstoreCardNO = ds.Tables["DTSavingCardNO"];
                    dtstoreCardNO.AcceptChanges();
                    if (dtstoreCardNO != null && dtstoreCardNO.Rows.Count > 0)
                    {
                        DataTable dtbCardNO = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT * FROM ReceiptSavingCardNO WITH(NOLOCK) WHERE 1=2");
                        dtbCardNO.TableName = "ReceiptSavingCardNO";
                        for (int j = 0; j < dtstoreCardNO.Rows.Count; j++)
                        {
                            dtstoreCardNO.Rows[j]["fchrReceiptID"] = strInOutVouchID;
                            DataRow drC = dtbCardNO.NewRow();
                            drC["fchrID"] = Guid.NewGuid();
                            drC["fchrReceiptID"] = strInOutVouchID;
                            drC["fchrReceiptDetailID"] = Tools.GetStringColumnValue(dtstoreCardNO.Rows[j]["fchrReceiptDetailID"]);
                            drC["fchrSCNO"] = dtstoreCardNO.Rows[j]["fchrSCNO"].ToString();
                            dtbCardNO.Rows.Add(drC);
                        }
                        if (DSChargeCardNO.Tables.Contains("ReceiptSavingCardNO"))
                        {
                            DSChargeCardNO.Tables.Remove("ReceiptSavingCardNO");
                        }
                        DSChargeCardNO.Tables.Add(dtbCardNO);
                    }
                    SqlAccess.ExecuteSqlBulkCopy(tran, SysPara.ConnectionString, DSChargeCardNO);
                    bReturn = true;
                }
                else
                {
                    bReturn = true;
                }               
            }
            catch (Exception ex)
            {
                errorString = ex.ToString();
                bReturn = false;
            }
            return bReturn;
        }

        /// <summary>
        /// 编辑录入礼券号码信息
        /// </summary>
        private bool EditGiftToKenInfo(IDbTransaction tran, DataSet ds, string strInOutVouchID, string receiptCode, ref string errorString)
        {
            bool bReturn = false;
            string sqlstring = "";                   
            //删除已有的礼券信息
            sqlstring = string.Format(@"DELETE FROM ReceiptGiftTokenNO WHERE fchrReceiptID = '{0}'", QuoteSqlValue(strInOutVouchID));
            // Both steps use the caller's transaction, so the old gift token list is replaced
            // atomically with the rest of the voucher.
            SqlAccess.ExecuteNonQuery(tran, CommandType.Text, sqlstring);
            //保存信息
            bReturn = SaveGiftToKenInfo(tran, ds, strInOutVouchID, ref errorString);
            return bReturn;
        }

        /// <summary>
        /// Does the same as SaveStoredCardInfo, but for DTGiftToKenNO into ReceiptGiftTokenNO with
        /// fchrGTNO. AcceptChanges runs after the source rows are stamped with the voucher ID, so
        /// they end unchanged. On failure errorString gets only ex.Message.
        /// </summary>
        private bool SaveGiftToKenInfo(IDbTransaction tran, DataSet ds, string strInOutVouchID, ref string errorString)
        {
            errorString = "";
            bool bReturn = false;
            try
            {
                DataSet DSGiftCardNO = new DataSet();
                DataTable dtGiftToken = null;
                if (ds.Tables.Contains("DTGiftToKenNO"))
                {
                    dtGiftToken = ds.Tables["DTGiftToKenNO"];

                    if (dtGiftToken != null && dtGiftToken.Rows.Count > 0)
                    {
                        DataTable dtbGiftToken = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT * FROM ReceiptGiftTokenNO WITH(NOLOCK) WHERE 1=2");
                        dtbGiftToken.TableName = "ReceiptGiftTokenNO";
                        for (int j = 0; j < dtGiftToken.Rows.Count; j++)
                        {
                            dtGiftToken.Rows[j]["fchrReceiptID"] = strInOutVouchID;
                            DataRow drC = dtbGiftToken.NewRow();
                            drC["fchrID"] = Guid.NewGuid();
                            drC["fchrReceiptID"] = strInOutVouchID;
                            drC["fchrReceiptDetailID"] = Tools.GetStringColumnValue(dtGiftToken.Rows[j]["fchrReceiptDetailID"]);
                            drC["fchrGTNO"] = dtGiftToken.Rows[j]["fchrGTNO"].ToString();
                            dtbGiftToken.Rows.Add(drC);
                        }
                        dtGiftToken.AcceptChanges();
                        if (DSGiftCardNO.Tables.Contains("ReceiptGiftTokenNO"))
                        {
                            DSGiftCardNO.Tables.Remove("ReceiptGiftTokenNO");
                        }
                        DSGiftCardNO.Tables.Add(dtbGiftToken);
                    }
                    SqlAccess.ExecuteSqlBulkCopy(tran, SysPara.ConnectionString, DSGiftCardNO);
                    bReturn = true;
                }
                else
                {
                    bReturn = true;
                }               
            }
            catch (Exception ex)
            {
                errorString = ex.Message.ToString();
                bReturn = false;
            }
            return bReturn;
        }

        /// <summary>
        /// 添加录入串号信息
        /// </summary>
        private bool AddSerialNo(DataTable dtSN, ref bool bNeedCancel, ref string errorString,ref int offLine)
        {
            // A null or empty table makes no online call and returns true with bNeedCancel
            // unchanged.
            if (dtSN != null && dtSN.Rows.Count > 0)
            {
                SNOperationType snOperType = SNOperationType.Delete;
                string message = string.Empty;
                // The Delete operation is sent with the configured employee, the store and the
                // current time.
                bool bResult = SNOnlineOperator.SetSNStatus(snOperType, SysPara.AutoEmployee, SysPara.StoreId, DateTime.Now, dtSN, out message);
                if (!bResult)
                {                    
                    if (!string.IsNullOrEmpty(message))
                    {
                        // The disconnect case is told apart by comparing against
                        // WSOnlineAgent.DisConnectMsg; it sets offLine to 1 and replaces the
                        // message with the network warning.
                        if (message == UFIDA.Retail.Business.Common.WSOnlineAgent.DisConnectMsg)
                        {
                            offLine = 1;
                            errorString = "无法连接到服务器，请确保网络连接正常！";
                            return false;
                        }                       
                        errorString = message;
                        return false;
                    }

                   
               }
                else
                {
                    // bNeedCancel becomes true only after the online call succeeds, telling the
                    // caller that there are numbers to revert.
                    bNeedCancel = true;
                }
            }
            return true;
        }
        /// <summary>
        /// 删除串号信息
        /// </summary>
        private bool CancelSerialNo(DataTable dtSN, ref string errorString)
        {
            if (dtSN != null && dtSN.Rows.Count > 0)
            {
                // Each row's type is flipped: "unsaled" becomes "saled", and any other value,
                // including the "saled" from RollbackSN, becomes "unsaled".
                foreach (DataRow dr in dtSN.Rows)
                {
                    if (Tools.GetStringColumnValue(dr["fchrType"]) == "unsaled")
                    {
                        dr["fchrType"] = "saled";
                    }
                    else
                    {
                        dr["fchrType"] = "unsaled";
                    }
                }
                dtSN.AcceptChanges();
                SNOperationType snOperType = SNOperationType.Add;
                string message = string.Empty;
                bool bNeedCancel = false;
                // The flipped rows are sent back with an Add operation, the reverse of the Delete
                // in AddSerialNo.
                bool bResult = SNOnlineOperator.SetVIPSNBack(snOperType, SysPara.AutoEmployee, SysPara.StoreId, DateTime.Now, 0, dtSN, ref bNeedCancel, ref message);
                if (!bResult)
                {
                    if (!string.IsNullOrEmpty(message))
                    {
                        if (message == UFIDA.Retail.Business.Common.WSOnlineAgent.DisConnectMsg)
                        {
                            errorString = "无法连接到服务器，请确保网络连接正常！";
                            return false;
                        }
                        errorString = message;
                        return false;
                    }
                   

                  // A failed call returns false even when the service gives no message.
                  return false;
                }
            }
            return true;
        }


        /// <summary>
        /// 编辑修改时,先取消校验,然后校验新串号
        /// </summary>
        public bool EditSerialNo( DataTable dtSN, ref string errorString)
        {

            // A null table skips all checks and returns true.
            if (dtSN != null)
            {
                // The numbers from before the edit must already be stored in SysPara under
                // "VIPPointSN" as a DataTable; otherwise the edit is refused.
                DataTable dtSNOld = SysPara.GetSysPara("VIPPointSN") as DataTable;
                if (dtSNOld == null)
                {
                    errorString = "获取编辑前号码错误。";
                    return false;
                }
                if (dtSN.Rows.Count == 0 && dtSNOld.Rows.Count == 0)
                {
                    return true;
                }
                else
                {                    
                    DataTable dtCancelSN = new DataTable(); 
                    if (dtSNOld.Rows.Count > 0)
                    {
                        // MergeDataTable drops pairs that match on detail ID and number from both
                        // tables and keeps the rest. For example, old {A/1, A/2} and new {A/2,
                        // A/3} give A/3 plus A/1. dtSN and dtSNOld are both changed in place.
                        dtCancelSN = MergeDataTable(dtSN, dtSNOld, "fchrReceiptDetailID", "fchrSN");
                    }
                    else
                    {
                        dtCancelSN = dtSN.Copy();
                    }
                    // The merged table is published under "CancelSN" before the online call,
                    // whatever the call's result.
                    SysPara.AddSysPara("CancelSN", dtCancelSN);
                    if (dtCancelSN != null && dtCancelSN.Rows.Count > 0)
                    {
                       
                        SNOperationType snOperType = SNOperationType.Delete;
                        string message = string.Empty;
                        bool bNeedCancel = false;
                        // Only the rows that differ between the old and new lists are sent, with a
                        // Delete operation.
                        bool bResult = SNOnlineOperator.SetVIPSNBack(snOperType, SysPara.AutoEmployee, SysPara.StoreId, DateTime.Now, 0, dtCancelSN, ref bNeedCancel, ref message);
                        if (!bResult)
                        {
                            if (!string.IsNullOrEmpty(message))
                            {
                                if (message == UFIDA.Retail.Business.Common.WSOnlineAgent.DisConnectMsg)
                                {
                                    // A disconnect gets a message that already-verified documents
                                    // can't be changed offline.
                                    errorString = "已在线校验过礼券号码的单据离线状态下不能修改或者删除，需先连接到管理端";
                                }
                                else
                                {
                                    errorString = message;
                                }                              
                                return false;
                            }
                          
                        }
                    }
                }                
            }
            return true;
        }

        /// <summary>
        /// 删除时, 校验删掉的票据
        /// </summary>
        private bool DeleteSerialNo(DataTable dtSN, ref string errorString)
        {
            // A null or empty table skips the online call and returns true.
            if (dtSN != null && dtSN.Rows.Count > 0)
            {
                SNOperationType snOperType = SNOperationType.Add;
                string message = string.Empty;
                bool bNeedCancel = false;
                // The numbers of the deleted document are sent with an Add operation, the same
                // direction CancelSerialNo uses.
                bool bResult = SNOnlineOperator.SetVIPSNBack(snOperType, SysPara.AutoEmployee, SysPara.StoreId, DateTime.Now, 0, dtSN, ref bNeedCancel, ref message);
                if (!bResult)
                {
                    if (!string.IsNullOrEmpty(message))
                    {
                        if (message == UFIDA.Retail.Business.Common.WSOnlineAgent.DisConnectMsg)
                        {
                            errorString = "已在线校验过礼券号码的单据离线状态下不能修改或者删除，需先连接到管理端。";
                        }
                        else
                        {
                            errorString = message;
                        }
                        return false;
                    }                   
                }

            }
            return true;
        }

        /// <summary>
        /// Finds rows of dt1 and dt2 that match on both key columns, removes them from both tables
        /// after the scan, then merges what is left of dt2 into dt1 and returns dt1. Rows are
        /// collected first and removed after the loops because removing a row while enumerating
        /// Rows would break the foreach. The scan compares every pair, so its cost grows with the
        /// product of the two row counts. Both input tables are changed in place, and any exception
        /// returns null, which EditSerialNo stores and then sends nothing online.
        /// </summary>
        private DataTable MergeDataTable(DataTable dt1, DataTable dt2, string key1, string key2)
        {
            try
            {
                ArrayList delDt1 = new ArrayList();
                ArrayList delDt2 = new ArrayList();
                foreach (DataRow drDt1 in dt1.Rows)
                {
                    string strValue1 = drDt1[key1].ToString(); string strValue2 = drDt1[key2].ToString();
                    foreach (DataRow drDt2 in dt2.Rows)
                    {
                        if (drDt2[key1].ToString() == strValue1 && drDt2[key2].ToString() == strValue2)
                        {
                            delDt1.Add(drDt1);
                            delDt2.Add(drDt2);
                        }
                    }
                }
                foreach (object obj in delDt1)
                {
                    dt1.Rows.Remove(obj as DataRow);
                }
                foreach (object obj in delDt2)
                {
                    dt2.Rows.Remove(obj as DataRow);
                }
                dt1.Merge(dt2);
                return dt1;
            }
            catch
            {
                return null;
            }
        }
    }
}
