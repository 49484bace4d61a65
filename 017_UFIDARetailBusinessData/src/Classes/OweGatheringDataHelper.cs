/*
 * Saves an owed-payment collection voucher for retail sales on credit, and replays a half-finished
 * one from a stored session. SaveVouch runs BeforeSave, DoSave and AfterSave in order on one
 * caller transaction. BeforeSave creates the gathering voucher and sets its ID on the session;
 * DoSave needs that ID to read rows, save gift tokens and build the write-off data; AfterSave
 * marks the retail vouchers and settles saving cards. When IsUploadOnline holds, a serialized
 * session copy is kept while the online update runs. The public DealUnNormalVouch later uses that
 * copy to repeat the save with isRepair set, inside its own transaction.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;
using System.Xml;
using UFIDA.Retail.Utility;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;
using VouchSession = UFIDA.Retail.Business.Session.VouchSession;

namespace UFIDA.Retail.Business.Data.Classes
{
    /// <summary>
    /// 欠款收款
    /// </summary>
    public class OweGatheringDataHelper : UFIDA.Retail.Business.Data.Classes.IRepaireDataHelper
    {
       
        /// <summary>
        /// Turns the session into the string stored by the agent and back; created on first use by
        /// DealUnNormalVouch or SaveVouch.
        /// </summary>
        private VouchSerializable serializer;
        /// <summary>
        /// Session agent shared by every step; it holds the error text behind Message, the stored
        /// session, and the before/after update handlers set up in SaveVouch.
        /// </summary>
        private OweGatheringSessionAgent agent;
        /// <summary>
        /// True only while a stored session is being replayed; DoSave then rebuilds from the
        /// session's bulkDataSet, and no session copy is inserted and no saving card is charged
        /// again.
        /// </summary>
        private bool isRepair = false;

        #region IRepaireDataHelper

        /// <summary>
        /// Last error reported by the agent, or an empty string before any agent exists.
        /// </summary>
        public string Message
        {
            get
            {
                return agent == null ? string.Empty : agent.strErrorMsg;
            }
        }

        /// <summary>
        /// Looks for a stored online session and acts on the code from CheckSession: 0 replays it,
        /// -99 resets its status, and any other code deletes it. The result is true when no session
        /// exists or the delete succeeded, and false after a replay, a reset or a read error.
        /// </summary>
        public bool DealUnNormalVouch()
        {
            bool status = true;
            if (this.serializer == null)
            {
                this.serializer = new VouchSerializable();
            }
            if (agent == null)
            {
                agent = new OweGatheringSessionAgent();
            }

            // The voucher type must be set before IsSessionExisted, so the lookup targets
            // owed-payment sessions.
            agent.vouchType = VouchSession.VouchDataType.OweGatheringVouchOL;

            OweGatheringSession session = null;
            string data = "";
            int result = -1;

            if (agent.IsSessionExisted())
            {
                data = agent.GetSessionData();

                // A read error is reported through Message, and nothing is deserialized.
                if (!string.IsNullOrEmpty(agent.strErrorMsg))
                {
                    return false;
                }

                session = (OweGatheringSession)serializer.Deserialize(data);
                agent.data = session;

                result = agent.CheckSession();
                if (result == 0)
                {
                    // The private overload below is registered as the repair handler, and isRepair
                    // is raised around DoRepaire so DoSave and AfterSave take their replay
                    // branches.
                    agent.RepaireHanle = new VouchSession.VouchSessionAgent.RepairHandleDelegate(DealUnNormalVouch);
                    this.isRepair = true;
                    status = agent.DoRepaire(session, ref agent.strErrorMsg);
                    if (status)
                    {
                        status = agent.DeleteSession();
                    }
                    else
                    {
                        agent.RepairSessionStatus();
                    }
                    this.isRepair = false;
                    // After a replay the method returns false even when it succeeded and the
                    // session was deleted, so the caller treats the stored voucher as handled
                    // rather than normal.
                    status = false;
                }
                else if (result == -99)
                {
                    agent.RepairSessionStatus();
                    status = false;
                }
                else
                {
                    status = agent.DeleteSession();
                }
            }
            return status;
        }


        /// <summary>
        /// 处理非正常单据
        /// </summary>
        /// <param name="data">非正常单据的XML数据封装的实体</param>
        /// <param name="message">处理消息</param>
        /// <returns>是否处理成功</returns>
        private bool DealUnNormalVouch(ISerializableData data, ref string message)
        {
            // Replays a stored session in a transaction of its own: DoSave, then AfterSave, then
            // the agent's report data, then the write-off update in mode 2. It commits only if
            // every step succeeds and rolls back otherwise. After a commit, message lists the
            // codes of the retail and gathering vouchers from the session's bulkDataSet, together
            // with the customer name.
            bool bStatus = false;
            bool isNeedUpdateOweRelations = false;
            string strMsg = "";
            DataTable dtRetailVouch = null;
            DataTable dtGatheringVouch = null;
            bool negative = false;
            SqlConnection objIConn = new SqlConnection(SysPara.ConnectionString);
            SqlAccess.Open(objIConn);
            IDbTransaction objITransaction = SqlAccess.BeginTransaction(objIConn);

            OweGatheringSession session = data as OweGatheringSession;
            // isRepair is already true here, so DoSave bulk-copies the stored tables instead of
            // querying fresh ones.
            bStatus = DoSave(data, objITransaction, ref isNeedUpdateOweRelations, ref message);
            if (bStatus)
            {
                bStatus = AfterSave(data, objITransaction, ref isNeedUpdateOweRelations, ref message);
                if (bStatus)
                {
                    bStatus = this.agent.CreateReportData(objITransaction, ref message);
                    if (bStatus)
                    {
                        //零售不必再更新核销关系，因为零售上传的时候已经重建了核销关系
                        bStatus = BusinessHelper.DoUpdateOweRelations(objITransaction, session.onLineDataSet, 2, OweRelationMode.OweRelation, ref message);
                    }
                }
            }
            if (bStatus)
            {
                objITransaction.Commit();

                #region 向上层返回单据号
                dtRetailVouch = session.bulkDataSet.Tables["RetailVouch"];
                dtGatheringVouch = session.bulkDataSet.Tables["GatheringVouch"];

                negative = false;
                if (dtRetailVouch != null)
                {
                    foreach (DataRow row in dtRetailVouch.Rows)
                    {
                        negative = Tools.GetBoolColumnValue(row["fbitNegative"]);

                        string fchrCode = Tools.GetStringColumnValue(row["fchrCode"]);

                        if (!string.IsNullOrEmpty(fchrCode))
                        {
                            // The line break is added only when strMsg is still empty, that is
                            // after the first code. Every later code is appended straight after
                            // it.
                            strMsg += string.Concat(negative ? UFIDA_Retail_Business_Data.RES_STR_INFO_0007 : UFIDA_Retail_Business_Data.RES_STR_INFO_0008, fchrCode, strMsg.Length > 0 ? "" : "\r\n");
                        }
                    }
                }

                if (dtGatheringVouch != null)
                {
                    foreach (DataRow row in dtGatheringVouch.Rows)
                    {
                        negative = Tools.GetBoolColumnValue(row["fbitNegative"]);

                        string fchrCode = Tools.GetStringColumnValue(row["fchrCode"]);

                        if (!string.IsNullOrEmpty(fchrCode))
                        {
                            strMsg += string.Concat(negative ? UFIDA_Retail_Business_Data.RES_STR_INFO_0009 : UFIDA_Retail_Business_Data.RES_STR_INFO_0010, fchrCode, strMsg.Length > 0 ? "" : "\r\n");
                        }
                    }
                }

                // The owed customer on the session is read here, so a replay expects oweCustomer
                // to be set.
                message = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0011, strMsg, session.oweCustomer.OCTName);
                #endregion
            }
            else
            {
                objITransaction.Rollback();
            }
            objIConn.Close();

            return bStatus;
        }

        /// <summary>
        /// 判断该单据是否需要上传
        /// </summary>
        /// <param name="session"></param>
        /// <returns></returns>
        public bool IsUploadOnline(OweGatheringSession session)
        {
            // Online upload needs the IsOweSale and IsCreditManage parameters, a customer with a
            // non-empty OweCustID, and either a controlled customer or a non-empty
            // StoreCreditValue parameter. If any of these fails the result is false.
            OweCustomer customer = session.oweCustomer;
            int receiveMethod = Tools.GetIntSysPara("ReceiveMethod");
            if (Tools.GetBoolSysPara("IsOweSale") && Tools.GetBoolSysPara("IsCreditManage") && customer != null && !string.IsNullOrEmpty(customer.OweCustID))
            {
                if (customer.IsControl || !string.IsNullOrEmpty(Tools.GetStringSysPara("StoreCreditValue")))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Only creates the gathering voucher. A success leaves session.gatheringVouchID and
        /// gatheringVouchNo set, which DoSave and AfterSave need.
        /// </summary>
        public bool BeforeSave(ISerializableData data, IDbTransaction transaction, ref bool isContinue, ref string message)
        {
            OweGatheringSession session = data as OweGatheringSession;
            bool bStatus = false;

            bStatus = SaveGatheringVouch(session, transaction, ref isContinue, ref message);
            if (!bStatus)
            {
                Logger.WriteLine("SaveGatheringVouch 保存收款单 Err");
                return bStatus;
            }

            return bStatus;
        }

        /// <summary>
        /// 保存
        /// </summary>
        /// <param name="data"></param>
        /// <param name="transaction"></param>
        /// <param name="isContinue"></param>
        /// <param name="message"></param>
        /// <returns></returns>
        public bool DoSave(ISerializableData data, IDbTransaction transaction, ref bool isContinue, ref string message)
        {
            // Gathers the retail and gathering rows, bulk-inserts the write-off relations, saves
            // gift tokens, and puts seven tables into dsSave. When the voucher goes online and
            // this is not a replay, dsSave becomes session.onLineDataSet and the write-off
            // relations are updated in mode 1. If gatheringVouchID is empty, no gift token is
            // saved and the result stays false unless that online update runs.
            OweGatheringSession session = data as OweGatheringSession;
            bool bStatus = false;
            DataSet dsSave = new DataSet();
            DataTable dtRetailVouch = new DataTable();
            DataTable dtRetailVouchDetail = new DataTable();
            DataTable dtGatheringVouch = new DataTable();
            DataTable dtGatheringVouchDetail = new DataTable();
            DataTable dtGatheringVouchGiftToken = new DataTable();
            DataTable dtGatheringVouchGiftTokenDetail = new DataTable();
            string sql = "";
            DataTable dtOweRelations = null;
            DataSet dsReportData = new DataSet();
            if (!this.isRepair)
            {
                #region Set dsBulkData
                {
                    // The tables read below are copied into bulkDataSet, which is serialized with
                    // the session, so a replay can rebuild the save without reading the database
                    // again.
                    session.bulkDataSet = new DataSet();

                    // These reads use the connection string, not the transaction. With the NOLOCK
                    // hint they can see rows that the open transaction has written but not yet
                    // committed.
                    sql = string.Format("SELECT * FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID IN ('{0}')", EscapeSqlInList(session.retailVouchIDs));
                    dtRetailVouch = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);

                    sql = string.Format("SELECT * FROM RetailVouchDetail WITH(NOLOCK) WHERE fchrRetailVouchID IN ('{0}')", EscapeSqlInList(session.retailVouchIDs));
                    dtRetailVouchDetail = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);

                    sql = string.Format("SELECT * FROM GatheringVouch WITH(NOLOCK) WHERE fchrGatheringVouchID = '{0}'", EscapeSqlValue(session.gatheringVouchID));
                    dtGatheringVouch = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);

                    sql = string.Format("SELECT * FROM GatheringVouchDetail WITH(NOLOCK) WHERE fchrGatheringVouchID = '{0}'", EscapeSqlValue(session.gatheringVouchID));
                    dtGatheringVouchDetail = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);

                    dtRetailVouch.TableName = "RetailVouch";
                    dtRetailVouchDetail.TableName = "RetailVouchDetail";

                    // Copies are added because a DataTable can belong to only one DataSet. The
                    // originals are added to dsSave further down.
                    session.bulkDataSet.Tables.Add(dtRetailVouch.Copy());
                    session.bulkDataSet.Tables.Add(dtRetailVouchDetail.Copy());

                    // Write-off relations are built from the retail vouchers, the session's
                    // TotalRealMoney and the new gathering voucher ID.
                    dtOweRelations = BusinessHelper.GetRelations(transaction, dtRetailVouch, Convert.ToDecimal(session.TotalRealMoney), session.gatheringVouchID, OweRelationMode.OweRelation);

                    dsReportData = new DataSet();
                    dsReportData.Tables.Add(dtOweRelations.Copy());

                    dtGatheringVouch.TableName = "GatheringVouch";
                    dtGatheringVouchDetail.TableName = "GatheringVouchDetail";

                    session.bulkDataSet.Tables.Add(dtGatheringVouch.Copy());
                    session.bulkDataSet.Tables.Add(dtGatheringVouchDetail.Copy());
                    session.bulkDataSet.Tables.Add(dtOweRelations.Copy());

                    // On a first save, only the relations table is bulk-inserted here, inside the
                    // transaction.
                    SqlAccess.ExecuteSqlBulkCopy(transaction, SysPara.ConnectionString, dsReportData);
                }
                #endregion
            }
            else
            {
                #region Repair
                // Replay path: the retail tables are taken from the stored session and then
                // removed from bulkDataSet. What remains, the gathering voucher, its details and
                // the relations, is bulk-copied back inside the transaction.
                dtRetailVouch = session.bulkDataSet.Tables["RetailVouch"].Copy();
                dtRetailVouchDetail = session.bulkDataSet.Tables["RetailVouchDetail"].Copy();

                dtOweRelations = dtOweRelations = BusinessHelper.GetRelations(transaction, dtRetailVouch, Convert.ToDecimal(session.TotalRealMoney), session.gatheringVouchID, OweRelationMode.OweRelation);

                session.bulkDataSet.Tables.Remove("RetailVouch");
                session.bulkDataSet.Tables.Remove("RetailVouchDetail");

                SqlAccess.ExecuteSqlBulkCopy(transaction, SysPara.ConnectionString, session.bulkDataSet);

                XmlDocument doc = new XmlDocument();
                // The AfterSave Execute script of Save_GatheringVouch.xml is run after declaring
                // @PrimaryKey as the stored voucher ID. The file must exist under the DataPath
                // parameter and contain that node, or this throws.
                doc.Load(SysPara.GetSysPara("DataPath") + "\\XML\\DataSource\\Save_GatheringVouch.xml");
                XmlNode node = doc.DocumentElement.SelectSingleNode("AfterSave/Execute");
                string SQL = "Set nocount off \n Declare @PrimaryKey as uniqueidentifier \n set @PrimaryKey='{0}' ";
                SQL = string.Format(SQL, EscapeSqlValue(session.gatheringVouchID));
                SQL = SQL + node.Attributes["Content"].Value;
                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, SQL);
                #endregion
            }

            #region 保存礼券
            if (!string.IsNullOrEmpty(session.gatheringVouchID))
            {
                GatheringDataHelper operater = new GatheringDataHelper();
                // The pay string "退" marks a sales return, and it is passed to gift-token saving
                // as the reject flag.
                bool isSaleReject = session.payString.Equals("退");
                bStatus = operater.SaveGiftToken(transaction, session.gatheringVouchID, session.dtGridView, isSaleReject, 0, ref isContinue, ref message);
                if (!bStatus)
                {
                    Logger.WriteLine("保存礼券 Err");
                    return bStatus;
                }
            }
            #endregion

            // Gift-token rows are read back after saving, so dsSave holds what was actually
            // written for this voucher.
            sql = string.Format("SELECT * FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID = '{0}'", EscapeSqlValue(session.gatheringVouchID));
            dtGatheringVouchGiftToken = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
            sql = string.Format("SELECT * FROM GatheringVouchGiftTokenDetail WITH(NOLOCK) WHERE fchrGatheringVouchGiftTokenID IN (SELECT fchrGatheringVouchGiftTokenID FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID = '{0}')", EscapeSqlValue(session.gatheringVouchID));
            dtGatheringVouchGiftTokenDetail = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);

            dtRetailVouch.TableName = "RetailVouch";
            dtRetailVouchDetail.TableName = "RetailVouchDetail";
            dtGatheringVouch.TableName = "GatheringVouch";
            dtGatheringVouchDetail.TableName = "GatheringVouchDetail";
            dtGatheringVouchGiftToken.TableName = "GatheringVouchGiftToken";
            dtGatheringVouchGiftTokenDetail.TableName = "GatheringVouchGiftTokenDetail";

            dsSave.Tables.Add(dtRetailVouch);
            dsSave.Tables.Add(dtRetailVouchDetail);
            dsSave.Tables.Add(dtGatheringVouch);
            dsSave.Tables.Add(dtGatheringVouchDetail);
            dsSave.Tables.Add(dtOweRelations);
            dsSave.Tables.Add(dtGatheringVouchGiftToken);
            dsSave.Tables.Add(dtGatheringVouchGiftTokenDetail);

            if (IsUploadOnline(session) && !this.isRepair)
            {
                session.onLineDataSet = dsSave;
                // Mode 1 is used here. SaveVouch and the replay later call DoUpdateOweRelations
                // with mode 2 on the same onLineDataSet.
                bStatus = this.agent.UpdateOweRelations(transaction, 1, ref message);
                if (!bStatus)
                {
                    Logger.WriteLine("更新核销关系 Err");
                    return bStatus;
                }
            }

            return bStatus;
        }

        public bool AfterSave(ISerializableData data, IDbTransaction transaction, ref bool isContinue, ref string message)
        {
            bool bStatus = false;
            // Sets fbitExport on the retail vouchers, then records saving-card settlement, and
            // then charges or refunds the saving cards (skipped on replay). A pending-card record
            // is written before the card update and deleted after it. If there are no saving
            // cards, the result keeps the value from the fbitExport update.
            OweGatheringSession session = data as OweGatheringSession;
            #region 更新销售单中的fbitExport
            bStatus = UpdateRetailVouchForExport(session.oweCustomer, session.retailVouchIDs, transaction, ref isContinue, ref message);
            if (!bStatus)
            {
                return bStatus;
            }
            #endregion

            bool isSaleReject = false;
            // A "退" pay string, an all-returned voucher or a model call counts as a return.
            // SaveGatheringVouch uses the same test to pick the template.
            if (session.payString == "退" || session.IsAllBackItem || session.IsModelCall)
            {
                isSaleReject = true;
            }

            SavingCardOperator operater = new SavingCardOperator();

            #region 保存储值卡结算信息
            if (session.savingCards != null)
            {
                bStatus = operater.InsertSavingCardConsumeNote(transaction, session.gatheringVouchID, session.savingCards, isSaleReject, ref isContinue, ref message);
            }
            if (!bStatus)
            {
                Logger.WriteLine("InsertSavingCardConsumeNote 保存储值卡结算信息 Err");
                return bStatus;
            }
            #endregion

            #region 新增 离线消费储值卡号记录
            string fchrGatheringVouchDetailID = "";
            string origin_barcode_numberS = "";

            // Before the card service is called, one OnLineFailedRecord row per card with a code
            // and an amount is written for the first stored-card detail row. Example: two cards
            // with codes give two INSERT statements joined into one batch, each with type 0 and
            // the current time.
            if (session.savingCards != null && session.savingCards.Count > 0 && session.bulkDataSet != null)
            {
                string gatheringVouchID = "";
                gatheringVouchID = session.gatheringVouchID;

                DataTable tblGatherDetail = session.bulkDataSet.Tables["GatheringVouchDetail"];
                if (tblGatherDetail != null)
                {
                    DataRow[] rsGatherDetails = tblGatherDetail.Select("fbitIsStoredCard=1");
                    if (rsGatherDetails != null && rsGatherDetails.Length > 0)
                    {
                        fchrGatheringVouchDetailID = rsGatherDetails[0]["fchrGatheringVouchDetailID"].ToString();
                        if (!string.IsNullOrEmpty(fchrGatheringVouchDetailID))
                        {
                            string _Sql_Format = @"INSERT INTO OnLineFailedRecord(fchrID,fchrMainID,fdtmDate,fchrCode,ftinType) VALUES('{0}','{1}','{2}','{3}',0);";
                            origin_barcode_numberS = "";
                            foreach (DictionaryEntry item in session.savingCards)
                            {
                                if (item.Value != null)
                                {
                                    tblGatherDetail = item.Value as DataTable;
                                    if (tblGatherDetail != null)
                                    {
                                        foreach (DataRow rowd in tblGatherDetail.Rows)
                                        {
                                            if (rowd["cardacode"] != null && rowd["cardacode"].ToString().Trim() != ""
                                                    && rowd["flaotMoney"] != null && rowd["flaotMoney"].ToString().Trim() != "")
                                            {

                                                origin_barcode_numberS += string.Format(_Sql_Format, new object[] { EscapeSqlValue(fchrGatheringVouchDetailID), EscapeSqlValue(gatheringVouchID), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), EscapeSqlValue(rowd["cardacode"].ToString().Trim()) });
                                            }
                                        }
                                    }
                                }
                            }
                            if (origin_barcode_numberS.Length > 0)
                            {
                                // This batch runs on the connection string, outside the
                                // transaction, so the records remain even if the transaction rolls
                                // back.
                                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, origin_barcode_numberS);
                            }
                        }

                    }
                }
            }
            #endregion

            #region 更新储值卡
            // Cards are charged, or refunded for a return, only on a first save. A replay leaves
            // card balances unchanged.
            if (session.savingCards != null && session.savingCards.Count > 0 && !this.isRepair)
            {
                if (isSaleReject)
                {
                    bStatus = operater.ConsumeOperator(SavingCardOperator.OperateType.退货, session.savingCards, session.gatheringVouchID, session.GatheringDetailID, ref message);
                }
                else
                {
                    bStatus = operater.ConsumeOperator(SavingCardOperator.OperateType.消费, session.savingCards, session.gatheringVouchID, session.GatheringDetailID, ref message);
                }
            }
            if (!bStatus)
            {
                return bStatus;
            }
            #endregion

            #region 删除 离线消费储值卡号记录
            // The pending-card records are removed inside the transaction once the card update has
            // succeeded. If the transaction rolls back, they remain.
            if (session.savingCards != null && session.savingCards.Count > 0)
            {
                if (!string.IsNullOrEmpty(fchrGatheringVouchDetailID))
                {
                    origin_barcode_numberS = string.Format("DELETE FROM OnLineFailedRecord WHERE fchrID='{0}'", EscapeSqlValue(fchrGatheringVouchDetailID));
                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, origin_barcode_numberS);
                }
            }

            #endregion

            return bStatus;
        }

        public bool SaveVouch(ISerializableData data, IDbTransaction transaction, ref bool isContinue, ref string message)
        {
            // Entry point for a normal save on the caller's transaction. It copies the
            // serial-number XML into onLineDataSet, runs BeforeSave, DoSave and AfterSave, and
            // then, when online, updates write-offs and clears the stored session. Finally it
            // flags the gathering voucher and its card notes as uploaded, whatever the status.
            bool status = false;
            OweGatheringSession session = data as OweGatheringSession;

            if (this.serializer == null)
            {
                this.serializer = new VouchSerializable();
            }

            // The handlers are attached only when the agent is first created. They close over the
            // session of that call.
            if (agent == null)
            {
                agent = new OweGatheringSessionAgent();
                agent.data = data;

                // When the voucher is online and not being replayed, the session is serialized and
                // inserted as a recovery copy. A failed insert fills messageX from the agent error
                // and returns false.
                agent.BeforeUpdateHandle = delegate(IDbTransaction transactionX, ref string messageX)
                    {
                        bool IsPosted = true;
                        if (IsUploadOnline(session))
                        {
                            if (!this.isRepair)
                            {
                                this.serializer = new VouchSerializable();
                                this.serializer.Serialize(session);
                                IsPosted = this.agent.InsertSession();

                                if (!IsPosted)
                                {
                                    messageX = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0005, this.agent.strErrorMsg);
                                }
                            }
                        }
                        return IsPosted;
                    };

                // Deletes the stored recovery copy once the online work has finished.
                agent.AfterUpdateHandle = delegate(IDbTransaction transactionX, ref string messageX)
                    {
                        bool IsPosted = true;
                        if (agent != null && IsUploadOnline(session))
                        {
                            IsPosted = this.agent.DeleteSession();

                            if (!IsPosted)
                            {
                                messageX = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0006, this.agent.strErrorMsg);
                            }
                        }

                        return IsPosted;
                    };
            }
            #region 序列号信息
            // When serial-number XML is present, session.onLineDataSet must already be non-null.
            // Existing keys are overwritten, so repeated calls do not throw.
            if (!string.IsNullOrEmpty(session.retailSerialNoXml))
            {
                if (session.onLineDataSet.ExtendedProperties.ContainsKey("retailSerialNoXml"))
                {
                    session.onLineDataSet.ExtendedProperties["retailSerialNoXml"] = session.retailSerialNoXml;
                }
                else
                {
                    session.onLineDataSet.ExtendedProperties.Add("retailSerialNoXml", session.retailSerialNoXml);
                }
            }
            if (!string.IsNullOrEmpty(session.gatheringSerialNoXml))
            {
                if (session.onLineDataSet.ExtendedProperties.ContainsKey("gatheringSerialNoXml"))
                {
                    session.onLineDataSet.ExtendedProperties["gatheringSerialNoXml"] = session.gatheringSerialNoXml;
                }
                else
                {
                    session.onLineDataSet.ExtendedProperties.Add("gatheringSerialNoXml", session.gatheringSerialNoXml);
                }            
            }
            #endregion

            status = BeforeSave(data, transaction, ref isContinue, ref message);

            if (status)
            {
                status = DoSave(data, transaction, ref isContinue, ref message);

                if (status)
                {
                    status = AfterSave(data, transaction, ref isContinue, ref message);
                }
            }

            if (IsUploadOnline(session))
            {
                #region 网络

                if (status)
                {
                    #region 更新核销关系
                    status = BusinessHelper.DoUpdateOweRelations(transaction, session.onLineDataSet, 2, OweRelationMode.OweRelation, ref message);
                    #endregion
                }

                // The stored session is deleted on success, or on failure when the message lacks
                // the network-error header marker. A network failure keeps the session, so
                // DealUnNormalVouch can replay it later.
                if (status || (!string.IsNullOrEmpty(message) && message.IndexOf("网络错误消息头\u0007") == -1))
                {
                    if (this.agent.AfterUpdateHandle != null && !this.agent.AfterUpdateHandle(transaction, ref message))
                    {
                        status = false;
                        return status;
                    }
                }

                if (!string.IsNullOrEmpty(message) && message.IndexOf("网络错误消息头\u0007") != -1) //Net层包含了一个二次消息
                {
                    message = message.Split('\u0007')[1];
                }
                #endregion
            }

            if (!string.IsNullOrEmpty(session.gatheringVouchID))
            {
                #region 标识该单据为上传单据
                string sql = "";
                // Offline flag 1 becomes 2 only for this voucher. Card consume notes are matched
                // with CHARINDEX, so any note whose fchrGatheringVouchID contains this ID is
                // updated.
                sql += "UPDATE GatheringVouch SET ftinOffLine = 2 WHERE ftinOffLine = 1 AND " + " fchrGatheringVouchID = '" + EscapeSqlValue(session.gatheringVouchID) + "'";
                sql += string.Format("UPDATE SavingCardConsumeNote SET ftinOffLine = 2 WHERE ftinOffLine = 1 AND " + " CHARINDEX('{0}',fchrGatheringVouchID,0) > 0", EscapeSqlValue(session.gatheringVouchID));
                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sql);
                #endregion
            }

            return status;
        }
        #endregion
        #region UpdateRetailVouchForExport


        /// <summary>
        /// 意思是已经收钱（現金、刷卡）
        /// </summary>
        /// <param name="oweCustomer"></param>
        /// <param name="retailVouchIDs"></param>
        /// <param name="objITransaction"></param>
        /// <param name="isContinue"></param>
        /// <param name="message"></param>
        /// <returns></returns>
        private bool UpdateRetailVouchForExport(OweCustomer oweCustomer, string retailVouchIDs, IDbTransaction objITransaction, ref bool isContinue, ref string message)
        {
            // Under credit management, a controlled customer or a set StoreCreditValue sets
            // fbitExport to 1; every other case sets it to 0. Each UPDATE only touches rows
            // holding the other value. oweCustomer is read only when IsCreditManage is on, and it
            // must then be non-null.
            string sql = string.Empty;
            string retailVouchIDList = EscapeSqlInList(retailVouchIDs);
            if (Tools.GetBoolSysPara("IsCreditManage"))
            {
                if (oweCustomer.IsControl || !string.IsNullOrEmpty(Tools.GetStringSysPara("StoreCreditValue")))
                {
                    sql = string.Format("UPDATE RetailVouch SET fbitExport = 1 WHERE fbitExport = 0 AND fchrRetailVouchID IN ('{0}') ", retailVouchIDList);
                }
                else
                {
                    sql = string.Format("UPDATE RetailVouch SET fbitExport = 0 WHERE fbitExport = 1 AND fchrRetailVouchID IN ('{0}') ", retailVouchIDList);
                }
            }
            else
            {
                sql = string.Format("UPDATE RetailVouch SET fbitExport = 0 WHERE fbitExport = 1 AND fchrRetailVouchID IN ('{0}') ", retailVouchIDList);
            }
            try
            {
                SqlAccess.ExecuteNonQuery(objITransaction, CommandType.Text, sql);
            }
            catch (Exception exp)
            {
                // A failed UPDATE is reported through message and the return value, and is not
                // thrown.
                message = exp.Message;
                Logger.WriteLine("OweGatheringDataHelper.UpdateRetailVouchForExport异常，错误：" + exp.ToString());
                return false;
            }
            return true;
        }
        #endregion

        #region GatheringVouch
        /// <summary>
        /// 创建详细的数据集
        /// </summary>
        /// <param name="dsMain"></param>
        /// <param name="session"></param>
        private void CreateDetailTable(DataSet dsMain, OweGatheringSession session)
        {
            // Builds the Detail table from the grid schema. Each non-zero flotMoney row is copied
            // with its absolute value, for example -50 becomes 50, and zero rows are dropped.
            DataTable dataTable = session.dtGridView;
            DataTable dtNew = dataTable.Clone();
            //正常退货的fatMoney为负
            for (int i = 0; i < dataTable.Rows.Count; i++)
            {
                DataRow dataRow = dataTable.Rows[i];
                double money = Math.Abs(Tools.GetDblColumnValue(dataRow["flotMoney"]));
                if (money != 0)
                {

                    DataRow newDataRow = dtNew.NewRow();
                    newDataRow.ItemArray = dataRow.ItemArray;
                    newDataRow["flotMoney"] = money;
                    dtNew.Rows.Add(newDataRow);
                }
            }
            double EffectMoeny = Tools.GetDblColumnValue(session.EffectMoney);
            // Change given is added as a negative cash-settlement row: an EffectMoney of 20 adds a
            // row of -20.
            if (EffectMoeny != 0)
            {

                DataRow newDataRow = dtNew.NewRow();
                newDataRow["fchrSettleID"] = session.cashSettleID;
                newDataRow["flotMoney"] = -1 * EffectMoeny;
                dtNew.Rows.Add(newDataRow);
            }

            // If no row survives and the session has no returned item, one zero-amount cash row is
            // added so the voucher still has a detail.
            if (dtNew.Rows.Count == 0 && !session.isExistBackItem)//退货状态默认给0的从表结算记录
            {
                DataRow newDataRow = dtNew.NewRow();
                newDataRow["fchrSettleID"] = session.cashSettleID;
                newDataRow["flotMoney"] = 0;
                dtNew.Rows.Add(newDataRow);
            }
            dtNew.TableName = "Detail";
            for (int i = 0; i < dtNew.Rows.Count; i++)
            {
                // Every detail row gets a fresh GUID key, and flotOverflowMoney is made
                // non-negative like flotMoney.
                dtNew.Rows[i]["fchrGatheringVouchDetailID"] = Guid.NewGuid().ToString();
                //正常退货的flotOverflowMoney为负
                dtNew.Rows[i]["flotOverflowMoney"] = Math.Abs(Tools.GetDblColumnValue(dtNew.Rows[i]["flotOverflowMoney"]));
            }
            dsMain.Tables.Add(dtNew);
        }

        /// <summary>
        /// 创建数据集（仅用于收款单）
        /// </summary>
        /// <returns>返回数据集</returns>
        private void CreateMainTable(DataSet dsMain, OweGatheringSession session)
        {
            // The condition 1=2 returns no rows, only the GatheringVouch schema, into a table
            // named Main on the SysConn connection. One row is then filled from the session.
            SqlAccess.FillDataset(Tools.GetStringSysPara("SysConn"), CommandType.Text, "Select * from GatheringVouch WITH(NOLOCK) where 1=2", dsMain, "Main");
            DataTable dtMain = dsMain.Tables["Main"];
            DataRow drMain = dtMain.NewRow();
            dtMain.Rows.Add(drMain);
            drMain["fchrGatheringVouchID"] = DBNull.Value;
            drMain["fchrCode"] = "";
            // Only the first retail voucher ID is stored, without its quotes: "'A1','B2'" gives
            // A1.
            drMain["fchrRetailVouchID"] = session.retailVouchIDs.Split(',')[0].Trim('\'');
            drMain["fdtmDate"] = session.billDate;
            drMain["ftinOffLine"] = session.iOffLine;//表示上传成功，先更新为上传的
            string fchrSquadID = Tools.GetStringSysPara("班次ID");
            if (fchrSquadID.Length != 0)
            {
                drMain["fchrSquadID"] = fchrSquadID;
            }
            drMain["fchrMaker"] = Tools.GetStringSysPara("操作员名称");
            // Collected money is |RealMoney| - |EffectMoney|: RealMoney -100 with EffectMoney 20
            // gives 80. The sign is kept separately in fbitNegative, taken from TotalRealMoney.
            drMain["flotGatheringMoney"] = Math.Abs(Tools.GetDblColumnValue(session.RealMoney)) - Math.Abs(Tools.GetDblColumnValue(session.EffectMoney));
            drMain["flotChangeMoney"] = session.EffectMoney;
            if (session.TotalRealMoney < 0)
            {
                drMain["fbitNegative"] = true;
            }
            else
            {
                drMain["fbitNegative"] = false;
            }
            // fbitIsOwe is set only when the session has an owed customer. A customer with an
            // empty OweCustID is stored with a null customer ID.
            if (session.oweCustomer != null)
            {
                if (!string.IsNullOrEmpty(session.oweCustomer.OweCustID))
                {
                    drMain["fchrOweCustID"] = session.oweCustomer.OweCustID;
                }
                else
                {
                    drMain["fchrOweCustID"] = DBNull.Value;
                }
                drMain["fbitIsOwe"] = 1;
            }
            drMain["fchrMemo"] = session.commentText;
        }

        /// <summary>
        /// 保存（涉及dll AfterSave、BeforeSave）
        /// </summary>
        /// <param name="session"></param>
        /// <param name="objITransaction"></param>
        /// <param name="isContinue"></param>
        /// <param name="message"></param>
        /// <returns></returns>
        private bool SaveGatheringVouch(OweGatheringSession session, IDbTransaction objITransaction, ref bool isContinue, ref string message)
        {
            #region 变量声明

            // Builds the Main and Detail tables, picks the save template, saves through the
            // data-access layer on the caller's transaction, and reads the new voucher ID and code
            // from the result XML into the session.
            string strResultXML = "";
            DataSet dsMain = new DataSet("Main");
            DataTable dtMain = new DataTable("Main");
            bool Result = false;
            #endregion
            #region 函数体

            CreateMainTable(dsMain, session);

            CreateDetailTable(dsMain, session);

            #region billData中,fbitIsStoredCard为1的时候对GatheringDetailID赋值
            // billData is a copy taken before the TemplateID is set. The first stored-card detail
            // row supplies GatheringDetailID, which AfterSave passes to the saving-card consume
            // call.
            session.billData = dsMain.Copy();
            if (dsMain.Tables["Detail"] != null)
            {
                DataRow[] rs = dsMain.Tables["Detail"].Select("fbitIsStoredCard=1");
                if (rs != null && rs.Length > 0)
                {
                    session.GatheringDetailID = rs[0]["fchrGatheringVouchDetailID"].ToString();
                }
            }
            #endregion
            bool isSaleReject = false;
            // Returns use the Save_OweBackGatheringVouch template and everything else uses
            // Save_OweGatheringVouch. The key is overwritten if present, so the Add call never
            // meets a duplicate.
            if (session.payString == "退" || session.IsAllBackItem || session.IsModelCall)
            {
                if (dsMain.ExtendedProperties.ContainsKey("TemplateID"))
                {
                    dsMain.ExtendedProperties["TemplateID"] = "Save_OweBackGatheringVouch";
                }
                else
                {
                    dsMain.ExtendedProperties.Add("TemplateID", "Save_OweBackGatheringVouch");
                }
            }
            else
            {
                if (dsMain.ExtendedProperties.ContainsKey("TemplateID"))
                {
                    dsMain.ExtendedProperties["TemplateID"] = "Save_OweGatheringVouch";
                }
                else
                {
                    dsMain.ExtendedProperties.Add("TemplateID", "Save_OweGatheringVouch");
                }
            }

            UFIDA.Retail.DataAccess.Data process = new UFIDA.Retail.DataAccess.Data();
            string strErrDesc = "";
            process.Transaction = objITransaction;

            process.Save("<Data/>", dsMain, ref strResultXML, ref strErrDesc);
            // Any error text from Save is treated as failure. isContinue is set to true and the
            // details are only logged, so message is left as it was.
            if (!strErrDesc.Equals(""))
            {
                Result = false;
                isContinue = true;
                Logger.WriteLine(string.Concat("保存", session.payString, "款单错误： process.Save(<Data/>, dsSave, ref OutXML, ref strErrDesc);原因为\n", strErrDesc));
            }
            else
            {
                Result = true;
            }
            if (!Result)
            {
                Logger.WriteLine("保存收款单 Err");
                return Result;
            }
            Result = GetPrimaryKeyAndNo(strResultXML, ref session.gatheringVouchID, ref session.gatheringVouchNo, ref message);
            #endregion
            return Result;
        }



        /// <summary>
        /// 保存完收款单后，获取收款单的主键和单据编码
        /// </summary>
        /// <param name="sResultXML"></param>
        /// <param name="fchrGatheringVouchID">收款单主键</param>
        /// <param name="fchrCode">收款单单据编码</param>
        /// <param name="message"></param>
        /// <returns></returns>
        private bool GetPrimaryKeyAndNo(string sResultXML, ref string fchrGatheringVouchID, ref string fchrCode, ref string message)
        {
            #region 变量声明

            string strNodeName = "";
            XmlDocument doc = new XmlDocument();
            XmlElement xmlElement;
            XmlNode node;

            #endregion

            #region 函数体
            try
            {
                // The ID and code come from the Value attribute of the child elements
                // fchrGatheringVouchID and fchrCode under the result's root element.
                doc.LoadXml(sResultXML);
                strNodeName = "fchrGatheringVouchID";
                node = doc.DocumentElement.SelectSingleNode(strNodeName);
                xmlElement = (XmlElement)node;
                fchrGatheringVouchID = Tools.GetStringAttribute(xmlElement, "Value");

                strNodeName = "fchrCode";
                node = doc.DocumentElement.SelectSingleNode(strNodeName);
                xmlElement = (XmlElement)node;
                fchrCode = Tools.GetStringAttribute(xmlElement, "Value");

                // A missing or empty ID is a failure. An empty code is accepted.
                if (string.IsNullOrEmpty(fchrGatheringVouchID))
                {
                    message = UFIDA_Retail_Business_Data.RES_STR_INFO_0014;
                    return false;
                }
            }
            catch (Exception ex)
            {
                // A parse or lookup failure is logged, and message receives the resource prefix
                // followed by the exception text.
                Logger.WriteLine("OweGatheringHelper.GetPrimaryKeyAndNo异常，错误：" + ex.ToString());
                message = UFIDA_Retail_Business_Data.RES_STR_INFO_0024 + ex.Message;
                return false;
            }
            #endregion
            return true;

        }

        private static string EscapeSqlValue(string value)
        {
            // Doubles each single quote so the value fits inside a quoted SQL literal: O'Neil
            // becomes O''Neil. Null stays null.
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Turns a comma-separated ID list into the inside of a quoted IN list. Each part is
        /// trimmed, stripped of outer quotes and escaped, and the parts are joined with "','":
        /// "'a', 'b'" gives a','b, which callers wrap as ('a','b').
        /// </summary>
        private static string EscapeSqlInList(string ids)
        {
            if (ids == null)
            {
                return null;
            }
            string[] parts = ids.Split(',');
            for (int i = 0; i < parts.Length; i++)
            {
                parts[i] = EscapeSqlValue(parts[i].Trim().Trim('\''));
            }
            return string.Join("','", parts);
        }
        #endregion
    }
}
