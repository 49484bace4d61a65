/*
 * Saves a retail sale together with its gathering voucher, its stored-value card numbers and their
 * side effects inside the caller's transaction, and can replay a save that stopped part-way.
 * SaveVouch builds session.bulkDataSet with CreateBulkData. For credit sales that must go online,
 * it records the session through VouchSessionAgent before WriteBulkData bulk-copies the tables,
 * adjusts stock and handles stored-value cards. Points, credit relations and e-commerce upload
 * follow, and the session record is deleted last. DealUnNormalVouch reads a leftover session and
 * has the agent repair it. The private overload then rewrites the data in its own transaction
 * while isRepair suppresses point, card and upload steps.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Utility;
using UFIDA.Retail.VipDoWith;
using VouchSession = UFIDA.Retail.Business.Session.VouchSession;

namespace UFIDA.Retail.Business.Data.Classes
{
    /// <summary>
    /// 零售单（销售与收款一起）的保存：把收银界面的零售单主表、商品行、收款单与储值卡商品卡号整理成
    /// RetailVouch、RetailVouchDetail、GatheringVouch、GatheringVouchDetail、ReceiptSavingCardNO（session.bulkDataSet），
    /// 在事务中写入并调整库存。挂账上传在线时先把单据记入会话，中断后由 DealUnNormalVouch 补存。
    /// </summary>
    public class RetailDataHelper : IRepaireDataHelper
    {
        /// <summary>
        /// Created on first use and kept between calls; Message reads its error text.
        /// </summary>
        private VouchSession.VouchSessionAgent agent = null;
        /// <summary>
        /// True only while a stored session is being replayed; WriteBulkData, SaveSavingCards and
        /// SaveVouch all check it.
        /// </summary>
        private bool isRepair = false;

        /// <summary>
        /// The same order is used to read table schemas and to bulk-copy, so the RetailVouch header
        /// is written before its details.
        /// </summary>
        private static readonly string[] BulkTables = { "RetailVouch", "RetailVouchDetail", "GatheringVouch", "GatheringVouchDetail", "ReceiptSavingCardNO" };

        #region IRepaireDataHelper 成员
        public string Message
        {
            get { return agent == null ? string.Empty : agent.strErrorMsg; }
        }

        /// <summary>
        /// 在事务中保存零售单；失败时 message 为原因，isContinue 表示已有部分写入
        /// </summary>
        public bool SaveVouch(ISerializableData data, IDbTransaction transaction, ref bool isContinue, ref string message)
        {
            // The cast is outside the try, so data of another type throws to the caller instead of
            // becoming a message.
            RetailSession session = (RetailSession)data;
            try
            {
                // Builds session.bulkDataSet; every later step, including a later repair, reads
                // from it.
                CreateBulkData(session, transaction);
                bool online = IsUploadOnline(session);
                if (online)
                {
                    if (agent == null)
                    {
                        // The agent is reused after the first credit sale, so only data changes
                        // between saves.
                        agent = new VouchSession.VouchSessionAgent();
                        agent.vouchType = VouchSession.VouchDataType.SaleRetail;
                    }
                    agent.data = session;
                    // The session is recorded before any write so that an interrupted save can
                    // later be replayed by DealUnNormalVouch.
                    if (!agent.InsertSession())
                    {
                        message = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0005, agent.strErrorMsg);
                        return false;
                    }
                }
                // When writing fails, isContinue tells the caller whether anything reached the
                // database.
                if (!WriteBulkData(session, transaction, ref isContinue, ref message))
                {
                    return false;
                }
                // 积分抵款：开收款单（ReceiveMethod 2）或全额赊销时随销售在总部扣减会员的积分，否则在收款时扣减
                bool payPoints = !isRepair && (Tools.GetIntSysPara("ReceiveMethod") == 2 || (session.sellBill != null && session.sellBill.IsAllOweSale));
                // CreateBulkData adds exactly one RetailVouch row, so the points payment runs once
                // per save.
                foreach (DataRow row in session.bulkDataSet.Tables["RetailVouch"].Rows)
                {
                    if (payPoints && !new GatheringDataHelper().SaleByVIPPoint(transaction, Tools.GetStringColumnValue(row["fchrRetailVouchID"]), ref message))
                    {
                        return false;
                    }
                }
                // During a replay, points were handled by the first attempt, so they are not
                // recomputed.
                if (!isRepair && !SaveVIPPoints(session, transaction, ref isContinue, ref message))
                {
                    return false;
                }
                if (online)
                {
                    // Credit relations are updated before the session record is removed, so a
                    // failure here still leaves the session to repair.
                    if (!BusinessHelper.DoUpdateOweRelations(transaction, session.bulkDataSet, 2, OweRelationMode.Retail, ref message))
                    {
                        return false;
                    }
                    // Deleting the session record last marks the online credit sale as fully
                    // saved.
                    if (!agent.DeleteSession())
                    {
                        message = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0006, agent.strErrorMsg);
                        return false;
                    }
                }
                // 电商订单随销售收款（开收款单）时由其收款上传，如收款处（GatheringDataHelper）：后台系统取走该订单
                if (!isRepair && session.sellBill != null && session.sellBill.IsECOrder && session.bulkDataSet.Tables["GatheringVouch"].Rows.Count > 0
                    && !O2OOnlineHelper.UploadECOrders(session.bulkDataSet, ref message))
                {
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                // Any exception is reported as a formatted message with isContinue true; the full
                // stack goes to the log.
                isContinue = true;
                message = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0019, ex.Message);
                Logger.WriteLine(ex.ToString());
                return false;
            }
        }

        /// <summary>
        /// 补存上次中断的零售单：本地没有该单时在新事务中写入会话中的单据
        /// </summary>
        public bool DealUnNormalVouch()
        {
            // The agent may not exist yet when this runs before any save.
            if (agent == null)
            {
                agent = new VouchSession.VouchSessionAgent();
            }
            agent.vouchType = VouchSession.VouchDataType.SaleRetail;
            if (!agent.IsSessionExisted())
            {
                // With no session, success depends only on whether the agent reported an error
                // while checking.
                return string.IsNullOrEmpty(agent.strErrorMsg);
            }
            string sessionData = agent.GetSessionData();
            // A read error returns false with the reason available through Message.
            if (!string.IsNullOrEmpty(agent.strErrorMsg))
            {
                return false;
            }
            RetailSession session;
            try
            {
                // A session that fails to deserialize is logged and passed on as null, leaving the
                // decision to CheckSession.
                session = new VouchSerializable().Deserialize(sessionData) as RetailSession;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.ToString());
                session = null;
            }
            agent.data = session;
            // A CheckSession result of 0 triggers a repair, -99 marks the session status and
            // reports, and any other value deletes the session.
            int result = agent.CheckSession();
            if (result == 0)
            {
                agent.RepaireHanle = DealUnNormalVouch;
                // isRepair makes WriteBulkData mark rows exported and skips points, card charges
                // and upload during the replay.
                isRepair = true;
                bool ret = agent.DoRepaire(session, ref agent.strErrorMsg);
                // The repair message is saved and restored around the follow-up agent call, so
                // Message reports the repair result.
                string repairMessage = agent.strErrorMsg;
                if (ret)
                {
                    agent.DeleteSession();
                }
                else
                {
                    agent.RepairSessionStatus();
                }
                agent.strErrorMsg = repairMessage;
                isRepair = false;
                // The method returns false after any repair attempt, so the caller shows Message
                // whether or not the repair succeeded.
                return false;
            }
            if (result == -99)
            {
                agent.RepairSessionStatus();
                agent.strErrorMsg = UFIDA_Retail_Business_Data.RES_STR_INFO_0020;
                return false;
            }
            // The session record is removed, and the result of that removal is returned.
            return agent.DeleteSession();
        }
        #endregion

        /// <summary>
        /// 挂账销售且需要上传在线核销关系
        /// </summary>
        public bool IsUploadOnline(RetailSession session)
        {
            OweCustomer oweCustomer = session.oweCustomer;
            // The online path needs ReceiveMethod 1, owe sales and credit management enabled, and
            // a credit customer with an ID.
            if (Tools.GetIntSysPara("ReceiveMethod") == 1
                && Tools.GetBoolSysPara("IsOweSale")
                && Tools.GetBoolSysPara("IsCreditManage")
                && oweCustomer != null && !string.IsNullOrEmpty(oweCustomer.OweCustID))
            {
                // Even then, it applies only to a controlled customer or when a store credit value
                // is set.
                return oweCustomer.IsControl || !string.IsNullOrEmpty(Tools.GetStringSysPara("StoreCreditValue"));
            }
            return false;
        }

        #region 补存
        private bool DealUnNormalVouch(ISerializableData data, ref string message)
        {
            // Replays a stored session in a connection and transaction of its own, and the
            // connection is closed in finally.
            RetailSession session = (RetailSession)data;
            bool isContinue = false;
            SqlConnection connection = new SqlConnection(SysPara.ConnectionString);
            SqlAccess.Open(connection);
            IDbTransaction transaction = SqlAccess.BeginTransaction(connection);
            try
            {
                // Report data is created only after the bulk write succeeds; either failure rolls
                // back everything.
                bool ret = WriteBulkData(session, transaction, ref isContinue, ref message)
                    && agent.CreateReportData(transaction, ref message);
                if (!ret)
                {
                    transaction.Rollback();
                    return false;
                }
                transaction.Commit();
                // Builds one line per saved voucher, labelled as sale or return and receipt or
                // refund by fbitNegative, for the success message.
                string codes = "";
                foreach (DataRow row in session.bulkDataSet.Tables["RetailVouch"].Rows)
                {
                    codes += (Tools.GetBoolColumnValue(row["fbitNegative"]) ? UFIDA_Retail_Business_Data.RES_STR_INFO_0007 : UFIDA_Retail_Business_Data.RES_STR_INFO_0008)
                        + Tools.GetStringColumnValue(row["fchrCode"]) + "\r\n";
                }
                foreach (DataRow row in session.bulkDataSet.Tables["GatheringVouch"].Rows)
                {
                    codes += (Tools.GetBoolColumnValue(row["fbitNegative"]) ? UFIDA_Retail_Business_Data.RES_STR_INFO_0009 : UFIDA_Retail_Business_Data.RES_STR_INFO_0010)
                        + Tools.GetStringColumnValue(row["fchrCode"]) + "\r\n";
                }
                // The credit customer's name is added when a customer exists; otherwise an empty
                // string is used.
                message = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0011, codes,
                    session.oweCustomer == null ? "" : session.oweCustomer.OCTName);
                return true;
            }
            catch (Exception ex)
            {
                // The exception text becomes the message after rollback.
                transaction.Rollback();
                message = ex.Message;
                return false;
            }
            finally
            {
                connection.Close();
            }
        }
        #endregion

        #region 保存
        /// <summary>
        /// 写入 bulkDataSet 的各表并调整库存（预订、退预订和待收款的不调整，预订单在发货时出库）
        /// </summary>
        private bool WriteBulkData(RetailSession session, IDbTransaction transaction, ref bool isContinue, ref string message)
        {
            // In a replay, both header tables are marked exported in memory before the copy.
            if (isRepair)
            {
                foreach (string name in new string[] { "RetailVouch", "GatheringVouch" })
                {
                    foreach (DataRow row in session.bulkDataSet.Tables[name].Rows)
                    {
                        row["fbitExport"] = true;
                    }
                }
            }
            // 由挂单调出的销售：挂起的单据（fbitNegative=2）随销售一并删除
            if (!string.IsNullOrEmpty(session.DealSuspendID))
            {
                // Only rows with fbitNegative 2 under that ID are deleted, details first, so an
                // ordinary voucher with the same ID is never touched.
                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text,
                    "DELETE RetailVouchDetail WHERE fchrRetailVouchID IN (SELECT fchrRetailVouchID FROM RetailVouch WHERE fchrRetailVouchID=@id AND fbitNegative=2); DELETE RetailVouch WHERE fchrRetailVouchID=@id AND fbitNegative=2",
                    new SqlParameter("@id", session.DealSuspendID));
            }
            // 预订发货、退订存在原预订单上（由预订单的处理过程改写），只写收款单
            bool shipment = session.sellBill != null && session.sellBill.PresellBillState > (int)PresellStatus.Determined;
            // Columns left empty on every row are not written, so the table's defaults apply.
            DataSet ds = new DataSet();
            // For a shipment, both RetailVouch and RetailVouchDetail are skipped by the prefix
            // test; GatheringVouch, GatheringVouchDetail and ReceiptSavingCardNO are still
            // written.
            foreach (string name in BulkTables)
            {
                if (shipment && name.StartsWith("RetailVouch"))
                {
                    continue;
                }
                // A copy is used so dropping columns leaves session.bulkDataSet whole for the
                // later steps and for repair.
                DataTable table = session.bulkDataSet.Tables[name].Copy();
                // Columns are walked backwards so RemoveAt does not shift indexes not yet checked;
                // a table with no rows loses every column.
                for (int i = table.Columns.Count - 1; i >= 0; i--)
                {
                    bool empty = true;
                    foreach (DataRow row in table.Rows)
                    {
                        if (row[i] != DBNull.Value)
                        {
                            empty = false;
                            break;
                        }
                    }
                    if (empty)
                    {
                        table.Columns.RemoveAt(i);
                    }
                }
                ds.Tables.Add(table);
            }
            // All tables go to the database in one bulk copy inside the caller's transaction.
            SqlAccess.ExecuteSqlBulkCopy(transaction, SysPara.ConnectionString, ds);
            // From here on, data has been written, so a later failure reports isContinue true.
            isContinue = true;
            if (shipment)
            {
                return SaveShipment(session, transaction, ref message) && SaveSavingCards(session, transaction, ref isContinue, ref message);
            }

            // 不开收款单（ReceiveMethod 1）时未收款、未挂账的单据在收款或退款时才调整库存
            bool gatheredLater = Tools.GetIntSysPara("ReceiveMethod") == 1 && session.bulkDataSet.Tables["GatheringVouch"].Rows.Count == 0
                && (session.oweCustomer == null || string.IsNullOrEmpty(session.oweCustomer.OweCustID));
            foreach (DataRow row in session.bulkDataSet.Tables["RetailVouch"].Rows)
            {
                int presellState = Tools.GetIntColumnValue(row["fintPresellState"]);
                // States 1, 2, 5, 6, 7 and 8 leave stock alone; normal sales (0) and the pick-up
                // states 3 and 4 run the stock procedure.
                if (gatheredLater || presellState == (int)PresellStatus.Presell || presellState == (int)PresellStatus.Determined || presellState == (int)PresellStatus.Back || presellState == (int)PresellStatus.DeterminedBack
                    || presellState == (int)PresellStatus.BackVirtualStocks || presellState == (int)PresellStatus.DeterminedBackVirtualStocks)
                {
                    continue;
                }
                // Stock is adjusted once per voucher by the stored procedure, keyed by the voucher
                // ID.
                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, "Exec [sp_ModifyItemStocks] @ReceiptID=@id, @ReceiptType='RetailVouch'",
                    new SqlParameter("@id", Tools.GetStringColumnValue(row["fchrRetailVouchID"])));
            }
            return SaveSavingCards(session, transaction, ref isContinue, ref message);
        }

        /// <summary>
        /// 预订单发货（收取余款、出库）或退订；过程返回的行是出错信息
        /// </summary>
        private static bool SaveShipment(RetailSession session, IDbTransaction transaction, ref string message)
        {
            MDLSellBill sellBill = session.sellBill;
            // States 5 to 8 are returns; WriteBulkData calls this only above state 2, so states 3
            // and 4 ship the goods.
            bool back = sellBill.PresellBillState > (int)PresellStatus.NotPickPartial;
            DataSet result = back
                ? SqlAccess.ExecuteDataset(transaction, CommandType.Text, "Exec procShipmentBackForRGVouch @fchrRetailVouchID=@id",
                    new SqlParameter("@id", sellBill.fchrRetailVouchID))
                : SqlAccess.ExecuteDataset(transaction, CommandType.Text, "Exec procShipmentForRGVouch @fchrRetailVouchID=@id, @GatheringMoney=@money, @shipmentdate=@date",
                    new SqlParameter("@id", sellBill.fchrRetailVouchID), new SqlParameter("@money", Math.Abs(sellBill.GatheringMoney)), new SqlParameter("@date", sellBill.BillDate));
            // Any row in any returned table counts as an error, and its first column becomes the
            // message.
            foreach (DataTable table in result.Tables)
            {
                if (table.Rows.Count > 0)
                {
                    message = Tools.GetStringColumnValue(table.Rows[0][0]);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// 付款用的储值卡：记入消费记录，并在总部扣款（退款时退回卡中）；全部挂账时不用卡
        /// </summary>
        private bool SaveSavingCards(RetailSession session, IDbTransaction transaction, ref bool isContinue, ref string message)
        {
            DataTable gathering = session.bulkDataSet.Tables["GatheringVouch"];
            // Cards are skipped when there are none, when there is no gathering voucher, or for a
            // fully credited sale with zero real money.
            if (session.savingCard == null || session.savingCard.Count == 0 || gathering.Rows.Count == 0
                || (session.totalRealMoney == 0 && session.oweCustomer != null && !string.IsNullOrEmpty(session.oweCustomer.OweCustID)))
            {
                return true;
            }
            // The first gathering row decides direction, and the first stored-card detail gives
            // the detail ID, or empty when there is none.
            string gatheringVouchID = Tools.GetStringColumnValue(gathering.Rows[0]["fchrGatheringVouchID"]);
            bool isBack = Tools.GetBoolColumnValue(gathering.Rows[0]["fbitNegative"]);
            DataRow[] cardRows = session.bulkDataSet.Tables["GatheringVouchDetail"].Select("fbitIsStoredCard=1");
            string gatheringDetailID = cardRows.Length > 0 ? Tools.GetStringColumnValue(cardRows[0]["fchrGatheringVouchDetailID"]) : "";
            SavingCardOperator savingCardOperator = new SavingCardOperator();
            // The consume note is always written; during a replay the head-office charge is
            // skipped because the first attempt already made it.
            return savingCardOperator.InsertSavingCardConsumeNote(transaction, gatheringVouchID, session.savingCard, isBack, ref isContinue, ref message)
                && (isRepair || savingCardOperator.ConsumeOperator(isBack ? SavingCardOperator.OperateType.退货 : SavingCardOperator.OperateType.消费,
                    session.savingCard, gatheringVouchID, gatheringDetailID, ref message));
        }

        /// <summary>
        /// 会员积分：按会员卡类的积分规则算出单据的积分（flotCurrentPoint）记入会员；积分在线时备好送总部的积分，
        /// 在事务提交后由保存处（VIPOnlineOperater.SavePointAsyncAfterSave）送出；连不上总部时不能保存，除非允许脱机销售
        /// </summary>
        private bool SaveVIPPoints(RetailSession session, IDbTransaction transaction, ref bool isContinue, ref string message)
        {
            // A sale flagged as not needing points skips both local and online points.
            if (session.sellBill != null && session.sellBill.NoNeedToComputeVipPoint)
            {
                return true;
            }
            foreach (DataRow row in session.bulkDataSet.Tables["RetailVouch"].Rows)
            {
                string id = Tools.GetStringColumnValue(row["fchrRetailVouchID"]);
                VIPPointRule points = new VIPPointRule();
                // Uses the presell state from the sell bill, or 0 without one; a PointDispose or
                // SetVipPoint failure stops the save.
                if (!points.PointDispose(id, transaction, session.sellBill == null ? 0 : session.sellBill.PresellBillState, ref isContinue, -1)
                    || !BusinessHelper.SetVipPoint(transaction, points.VipConsumerID, points.CurrentPoint, "零售单保存后"))
                {
                    return false;
                }
                // Online sending is prepared only for a member sale while VIP points are online.
                if (string.IsNullOrEmpty(points.VipConsumerID) || !VIPOnlineOperater.IsVIPOnline())
                {
                    continue;
                }
                VIPOnlineOperater.SaveData data = new VIPOnlineOperater.SaveData();
                data.gatheringMoney = points.GatheringMoney.ToString();
                data.storeDefineID = Tools.GetStringSysPara("StoreId");
                data.storeName = Tools.GetStringSysPara("StoreName");
                data.vipConsumerID = points.VipConsumerID;
                data.vipCardCode = points.VipCardCode;
                data.isNegative = points.IsNegative;
                data.point = points.CurrentPoint.ToString();
                data.id = id;
                data.code = points.RetailVouchCode;
                data.lastConsumerTime = points.LastConsumerTime;
                data.vipCardClassID = points.VIPCardClassID;
                // A failed send blocks the save only when VipAllowSaleOffLineWhenPointOnLine is
                // false; otherwise the message is set and saving continues.
                if (!VIPOnlineOperater.SavePointAsync(new List<VIPOnlineOperater.SaveData> { data }, ref message)
                    && !SysPara.GetBoolean("VipAllowSaleOffLineWhenPointOnLine"))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// 按数据库各表的列整理要写入的单据，补上主键、单号与相互的关联
        /// </summary>
        private void CreateBulkData(RetailSession session, IDbTransaction transaction)
        {
            DataSet bulk = new DataSet();
            foreach (string name in BulkTables)
            {
                // WHERE 1=2 returns no rows, so each table gets only the database columns and
                // types.
                SqlAccess.FillDataset(transaction, CommandType.Text, "SELECT * FROM " + name + " WHERE 1=2", bulk, name);
            }
            DataTable retailVouch = bulk.Tables["RetailVouch"];
            DataTable retailDetail = bulk.Tables["RetailVouchDetail"];
            DataTable gatheringVouch = bulk.Tables["GatheringVouch"];
            DataTable gatheringDetail = bulk.Tables["GatheringVouchDetail"];
            DataTable savingCardNO = bulk.Tables["ReceiptSavingCardNO"];
            MDLSellBill sellBill = session.sellBill;

            // 零售单
            DataRow main = CopyRow(session.mainData.Rows[0], retailVouch);
            // A missing date becomes now and is written back, so voucher codes and the gathering
            // voucher use the same date.
            DateTime billDate = main["fdtmDate"] == DBNull.Value ? DateTime.Now : Convert.ToDateTime(main["fdtmDate"]);
            main["fdtmDate"] = billDate;
            // 预订发货、退订的单据即原预订单：收款单记在预订单上
            if (sellBill != null && sellBill.PresellBillState > (int)PresellStatus.Determined)
            {
                // The ID and code are replaced by the original presell voucher's, so its gathering
                // voucher attaches to that voucher.
                main["fchrRetailVouchID"] = sellBill.fchrRetailVouchID;
                main["fchrCode"] = sellBill.fchrCode;
            }
            if (retailVouch.Columns.Contains("flotMoneySum"))
            {
                // flotMoneySum is set only when that column exists, and it holds the credited
                // amount.
                main["flotMoneySum"] = session.totalOweMoney;
            }
            // A blank ID gets a new GUID.
            if (Tools.GetStringColumnValue(main["fchrRetailVouchID"]).Length == 0)
            {
                main["fchrRetailVouchID"] = Guid.NewGuid().ToString();
            }
            string retailVouchID = Tools.GetStringColumnValue(main["fchrRetailVouchID"]);
            // 整单退货存为退货单（负单）
            bool isBack = Tools.GetBoolColumnValue(main["fbitNegative"]) || (sellBill != null && sellBill.IsAllBackItem);
            main["fbitNegative"] = isBack ? 1 : 0;
            if (Tools.GetStringColumnValue(main["fchrCode"]).Length == 0)
            {
                // A code already taken at the till is reused: the return code for returns, the
                // sale code otherwise.
                main["fchrCode"] = NewCode(transaction, sellBill == null ? "" : (isBack ? sellBill.fchrBreakCode : sellBill.fchrCode),
                    isBack ? "退货单" : "零售单", billDate);
            }
            // New vouchers start as not exported; a replay sets this to true in WriteBulkData.
            main["fbitExport"] = false;
            retailVouch.Rows.Add(main);
            // 保存后的处理（积分、打印、核销）按网售记录上的单据 ID 与单号进行
            if (sellBill != null)
            {
                // The sell bill receives the saved ID and code so later printing and processing
                // find the voucher.
                if (isBack)
                {
                    sellBill.fchrBreakRetailVouchID = retailVouchID;
                    sellBill.fchrBreakCode = Tools.GetStringColumnValue(main["fchrCode"]);
                }
                else
                {
                    sellBill.fchrRetailVouchID = retailVouchID;
                    sellBill.fchrCode = Tools.GetStringColumnValue(main["fchrCode"]);
                }
            }

            // 商品行
            ItemData itemData = session.detailData;
            for (int i = 0; i < itemData.Count; i++)
            {
                DataRow source = itemData.Rows[i];
                // Lines without a GUID are skipped.
                if (Tools.GetStringColumnValue(source["GUID"]).Length == 0)
                {
                    continue;
                }
                DataRow detail = CopyRow(source, retailDetail);
                if (Tools.GetStringColumnValue(detail["fchrRetailVouchDetailID"]).Length == 0)
                {
                    detail["fchrRetailVouchDetailID"] = source["GUID"];
                }
                detail["fchrRetailVouchID"] = retailVouchID;
                detail["ftinOrder"] = retailDetail.Rows.Count + 1;
                retailDetail.Rows.Add(detail);
            }

            // 收款单
            if (session.billData != null && session.billData.Tables.Contains("Main") && session.billData.Tables["Main"].Rows.Count > 0)
            {
                DataRow gathering = CopyRow(session.billData.Tables["Main"].Rows[0], gatheringVouch);
                if (Tools.GetStringColumnValue(gathering["fchrGatheringVouchID"]).Length == 0)
                {
                    gathering["fchrGatheringVouchID"] = Guid.NewGuid().ToString();
                }
                string gatheringVouchID = Tools.GetStringColumnValue(gathering["fchrGatheringVouchID"]);
                bool isGatheringBack = Tools.GetBoolColumnValue(gathering["fbitNegative"]);
                if (isGatheringBack)
                {
                    // 退款单的金额记正数（负单标志表示退款）
                    gathering["flotGatheringMoney"] = Math.Abs(Tools.GetDblColumnValue(gathering["flotGatheringMoney"]));
                    gathering["flotChangeMoney"] = Math.Abs(Tools.GetDblColumnValue(gathering["flotChangeMoney"]));
                }
                if (Tools.GetStringColumnValue(gathering["fchrCode"]).Length == 0)
                {
                    // As with the retail voucher, a code from the till is reused and a new one is
                    // issued only when it is blank.
                    gathering["fchrCode"] = NewCode(transaction, sellBill == null ? "" : (isGatheringBack ? sellBill.fchrBreakGathCode : sellBill.fchrGathCode),
                        isGatheringBack ? "退款单" : "收款单", billDate);
                }
                gathering["fchrRetailVouchID"] = retailVouchID;
                if (gathering["fdtmDate"] == DBNull.Value)
                {
                    // The bill date is used only when the gathering voucher has no date of its
                    // own.
                    gathering["fdtmDate"] = billDate;
                }
                gathering["fbitExport"] = false;
                gatheringVouch.Rows.Add(gathering);
                // 随收款保存的销售（非预订）即已完成（会员积分只算完成的单据），不赊账的即已收款（ftinPayment 2，
                // 不再列入收款、退款的单据参照）
                if (Tools.GetIntColumnValue(main["fintPresellState"]) == 0)
                {
                    main["ftinState"] = 1;
                    if (!Tools.GetBoolColumnValue(main["fbitIsOwe"]))
                    {
                        main["ftinPayment"] = 2;
                    }
                }
                if (sellBill != null)
                {
                    if (isGatheringBack)
                    {
                        sellBill.fchrBreakGatheringVouchID = gatheringVouchID;
                        sellBill.fchrBreakGathCode = Tools.GetStringColumnValue(gathering["fchrCode"]);
                    }
                    else
                    {
                        sellBill.fchrGatheringVouchID = gatheringVouchID;
                        sellBill.fchrGathCode = Tools.GetStringColumnValue(gathering["fchrCode"]);
                    }
                }
                // The gathering voucher ID is linked only when the column exists.
                if (retailVouch.Columns.Contains("fchrGatheringVouchID"))
                {
                    main["fchrGatheringVouchID"] = gatheringVouchID;
                }
                if (session.billData.Tables.Contains("Detail"))
                {
                    foreach (DataRow source in session.billData.Tables["Detail"].Rows)
                    {
                        DataRow detail = CopyRow(source, gatheringDetail);
                        if (Tools.GetStringColumnValue(detail["fchrGatheringVouchDetailID"]).Length == 0)
                        {
                            detail["fchrGatheringVouchDetailID"] = Guid.NewGuid().ToString();
                        }
                        detail["fchrGatheringVouchID"] = gatheringVouchID;
                        if (isGatheringBack)
                        {
                            // Refund detail amounts are made positive to match the header.
                            detail["flotMoney"] = Math.Abs(Tools.GetDblColumnValue(detail["flotMoney"]));
                        }
                        gatheringDetail.Rows.Add(detail);
                    }
                }
            }

            // 储值卡商品的卡号
            if (session.dtSavingCardNO != null)
            {
                foreach (DataRow source in session.dtSavingCardNO.Rows)
                {
                    // Deleted card-number rows are skipped because their values cannot be read.
                    if (source.RowState == DataRowState.Deleted)
                    {
                        continue;
                    }
                    DataRow card = CopyRow(source, savingCardNO);
                    // A key is generated only when the table has that column and the row left it
                    // blank.
                    if (savingCardNO.Columns.Contains("fchrReceiptSavingCardNOID") && Tools.GetStringColumnValue(card["fchrReceiptSavingCardNOID"]).Length == 0)
                    {
                        card["fchrReceiptSavingCardNOID"] = Guid.NewGuid().ToString();
                    }
                    card["fchrReceiptID"] = retailVouchID;
                    savingCardNO.Rows.Add(card);
                }
            }
            // Replaces the whole set, so data from an earlier save in the same session is dropped.
            session.bulkDataSet = bulk;
        }

        /// <summary>
        /// 按列名把行的值复制为目标表的新行（只取两表都有的列）
        /// </summary>
        private static DataRow CopyRow(DataRow source, DataTable target)
        {
            DataRow row = target.NewRow();
            foreach (DataColumn column in target.Columns)
            {
                if (source.Table.Columns.Contains(column.ColumnName))
                {
                    object value = source[column.ColumnName];
                    // Null, DBNull and empty strings are skipped, so the new row keeps the column
                    // default.
                    if (value == null || value == DBNull.Value || (value is string && ((string)value).Length == 0))
                    {
                        continue;
                    }
                    // 单据中的标志列是文字：参与折扣、VIP、OTC、可改价为“是”/“否”，读过电子秤为“1”
                    if (column.DataType == typeof(bool) && value is string)
                    {
                        // "是" gives true and "否" gives false; any other text goes through
                        // GetBoolColumnValue, so "1" gives true.
                        value = Equals(value, "是") || (!Equals(value, "否") && Tools.GetBoolColumnValue(value));
                    }
                    try
                    {
                        row[column] = Convert.ChangeType(value, column.DataType);
                    }
                    catch (Exception)
                    {
                        // If ChangeType fails, the raw value is assigned and the DataRow does its
                        // own conversion.
                        row[column] = value;
                    }
                }
            }
            return row;
        }

        /// <summary>
        /// 收银时已取得的单号，没有时按单据编号规则新取
        /// </summary>
        private static string NewCode(IDbTransaction transaction, string code, string receiptType, DateTime date)
        {
            if (!string.IsNullOrEmpty(code))
            {
                return code;
            }
            string err = "";
            // A new number comes from the receipt numbering rule for the type name and bill date,
            // within the same transaction.
            return ReceiptNoRule.SetNewReceiptNoWithTran(transaction, receiptType, date, ref err);
        }
        #endregion
    }
}
