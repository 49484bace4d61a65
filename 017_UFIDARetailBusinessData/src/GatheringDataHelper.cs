using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Collections.Generic;
using System.Xml;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Data.Classes;
using UFIDA.Retail.Business.Session.VouchSession;
using UFIDA.Retail.VipDoWith;

namespace UFIDA.Retail.Business.Data
{
    /// <summary>
    /// One instance keeps its serializer, agent and repair flag across calls, so handlers bound on
    /// the first SaveVouch call, or on a DealUnNormalVouch that found a pending session, stay
    /// attached to the agent afterwards.
    /// </summary>
    public class GatheringDataHelper : IRepaireDataHelper
    {
        /// <summary>
        /// Created on first use. The update handlers replace it with a fresh instance before each
        /// Serialize, and DealUnNormalVouch uses it to turn stored session text back into a
        /// GatheringSession. DoShimentBackForGTypeVouch serializes through it when an upload stage
        /// fails.
        /// </summary>
        private VouchSerializable serializer = null;
        /// <summary>
        /// Created once per helper by SaveVouch or DealUnNormalVouch. Its BeforeUpdateHandle and
        /// AfterUpdateHandle are anonymous delegates that close over the session of the call that
        /// bound them. SaveVouch binds them only while agent is null, so a later SaveVouch on the
        /// same helper keeps the delegates and the session captured the first time.
        /// </summary>
        private GatheringSessionAgent agent = null;
        /// <summary>
        /// True only while DealUnNormalVouch runs agent.DoRepaire. While it is set,
        /// DoSaveNormalVouch and DoShimentBackForGTypeVouch bulk-copy tables saved in the session
        /// instead of creating new vouchers, and they skip re-uploads and point pushes. The
        /// BeforeUpdateHandle delegates also store no new session while it is set.
        /// </summary>
        private bool isRepair = false;
        
        #region IRepaireDataHelper 成员

        /// <summary>
        /// Reports the agent's last error text, or an empty string before SaveVouch or
        /// DealUnNormalVouch has created an agent.
        /// </summary>
        public string Message
        {
            get {
                if (agent == null)
                {
                    return string.Empty;
                }
                return agent.strErrorMsg;
            }
        }

        /// <summary>
        /// Saves one session inside the caller's transaction, and the order of steps matters. The
        /// voucher save comes first, apportionment runs only after it succeeds, and owe relations
        /// are updated only after apportionment succeeds. The electronic-order upload reads back
        /// rows written earlier in the same transaction. Returns false on the first failing step
        /// with message set; isContinue is passed through to the save paths that flag follow-up
        /// handling.
        /// </summary>
        public bool SaveVouch(ISerializableData data, IDbTransaction transaction, ref bool isContinue, ref string message)
        {
            bool ret = false;
            // A data object that is not a GatheringSession leaves session null, and the first
            // member access below then throws.
            GatheringSession session = data as GatheringSession;
            if (serializer == null)
            {
                serializer = new VouchSerializable();
            }
            // The handlers are bound only when the agent is first created; on later calls they
            // still refer to the session captured here.
            if (agent == null)
            {

                agent = new GatheringSessionAgent();
                agent.data = data;
                // Runs before an online step. When the owe upload or electronic-order path applies
                // and no repair is under way, the session is serialized and stored as a pending
                // session through agent.InsertSession, so an interrupted upload can be resumed by
                // DealUnNormalVouch. A failed insert returns false with the agent error formatted
                // into RES_STR_INFO_0005.
                agent.BeforeUpdateHandle =
                    delegate(IDbTransaction transactionX, ref string messageX)
                    {
                        bool val = true;
                        if (IsUploadOnline(session.oweCustomer) || session.isECOrder)
                        {
                            if (!isRepair)
                            {
                                serializer = new VouchSerializable();
                                serializer.Serialize(session);
                                val = agent.InsertSession();
                                if (!val)
                                {
                                    messageX = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0005, agent.strErrorMsg);
                                }
                            }
                        }
                        return val;
                    };
                // Runs after an online step in the same cases and deletes the pending session
                // again. A failed delete returns false with the agent error formatted into
                // RES_STR_INFO_0006. The agent field is read again at call time rather than
                // captured.
                agent.AfterUpdateHandle =
                    delegate(IDbTransaction transactionX, ref string messageX)
                    {
                        bool val = true;
                        if (agent != null)
                        {
                            if (IsUploadOnline(session.oweCustomer) || session.isECOrder)
                            {
                                val = agent.DeleteSession();
                                if (!val)
                                {
                                    messageX = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0006, agent.strErrorMsg);
                                }
                            }
                        }
                        return val;
                    };
            }
            // The serial-number XML strings travel to the online step as extended properties of
            // onLineDataSet. An existing key is overwritten, and an empty string leaves any
            // earlier value in place. onLineDataSet must exist whenever one of these strings is
            // non-empty.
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

            // A virtual presell return creates its refund and return vouchers through
            // DoShimentBackForGTypeVouch; every other session goes through DoSaveNormalVouch.
            if (session.isVirtualPresellBack)
            {
                ret = DoShimentBackForGTypeVouch(session, transaction, ref isContinue, ref message);
            }
            else
            {
                ret = DoSaveNormalVouch(session, transaction, ref isContinue, ref message);
            }
            //核算处理
            if (ret)
            {
                // Apportionment reads the vouchers just saved, so it must follow the save.
                // DoApport itself does nothing unless iOffLine is 0.
                ret = DoApport(session, transaction, ref message);
            }
            if (IsUploadOnline(session.oweCustomer))
            {
                // 接口交易单及账户库存操作
                if (ret)
                {
                    // Writes the owe relations for onLineDataSet in Add mode, with the value 2
                    // passed through to BusinessHelper. It is skipped when an earlier step failed.
                    ret = BusinessHelper.DoUpdateOweRelations(transaction, session.onLineDataSet, 2, OweRelationMode.Add, ref message);
                }
                if (ret || (!string.IsNullOrEmpty(message) && message.IndexOf("网络错误消息头\u0007") == -1))
                {
                    // If deleting the pending session fails, the method returns false at once with
                    // the handler's RES_STR_INFO_0006 text in message.
                    if (agent.AfterUpdateHandle != null && !agent.AfterUpdateHandle(transaction, ref message))
                    {
                        ret = false;
                        return ret;
                    }
                }
                if (!string.IsNullOrEmpty(message) && message.IndexOf("网络错误消息头\u0007") != -1)
                {
                    message = message.Split('\u0007')[1];
                }
            }

            #region 分销电商订单
            // Electronic orders are sent to the web service only after a successful save. The same
            // delete-or-keep rule for the pending session follows, whether or not the upload ran.
            if (session.isECOrder)
            {
                if (ret)
                {
                    //将新产生的交款单据、交易单据发送至WebService

                    string sql = string.Format(@"SELECT * FROM RetailVouch WHERE fchrRetailVouchID='{0}';
                                                      SELECT * FROM RetailVouchDetail WHERE fchrRetailVouchID='{0}';
                                                      SELECT * FROM RetailSerialNO WHERE fchrReceiptID='{0}';
                                                      SELECT * FROM GatheringVouch WHERE fchrGatheringVouchID='{1}';
                                                      SELECT * FROM GatheringVouchDetail WHERE fchrGatheringVouchID='{1}';",
                                                      session.retailVouchID, session.gatheringVouchID);
                    // The five SELECTs run inside the transaction, so they see the uncommitted
                    // rows saved above. Tables are renamed by position, so the order of statements
                    // and names must stay aligned. Serial numbers are matched on fchrReceiptID,
                    // which is given the retail voucher ID.
                    DataSet submitData = SqlAccess.ExecuteDataset(transaction, CommandType.Text, sql);
                    submitData.Tables[0].TableName = "RetailVouch";
                    submitData.Tables[1].TableName = "RetailVouchDetail";
                    submitData.Tables[2].TableName = "RetailSerialNo";
                    submitData.Tables[3].TableName = "GatheringVouch";
                    submitData.Tables[4].TableName = "GatheringVouchDetail";

                    // The pending session is stored before the upload, so a failed or interrupted
                    // call can be replayed. If storing fails, the upload is not attempted.
                    if (!agent.BeforeUpdateHandle(transaction, ref message))
                    {
                        ret = false;
                    }
                    else
                    {
                        // Its result decides ret, and its message goes through the same marker
                        // check below.
                        ret = O2OOnlineHelper.UploadECOrders(submitData, ref message);
                    }
                }

                if (ret || (!string.IsNullOrEmpty(message) && message.IndexOf("网络错误消息头\u0007") == -1))
                {
                    if (agent.AfterUpdateHandle != null && !agent.AfterUpdateHandle(transaction, ref message))
                    {
                        ret = false;
                        return ret;
                    }
                }
                if (!string.IsNullOrEmpty(message) && message.IndexOf("网络错误消息头\u0007") != -1)
                {
                    message = message.Split('\u0007')[1];
                }
            }
            #endregion
            return ret;
        }
        #endregion

        //核算
        private bool DoApport(GatheringSession session, IDbTransaction transaction, ref string message)
        {
            // Spreads the gathering money over the retail voucher lines. It loads six result sets
            // for the saved vouchers and hands them to ApportionDealHelper in mode 0. Two of the
            // outputs are kept on the session: PaymentWriteDetail rows in bulkDataSet and the
            // gift-token table in dtGiftToken. Any exception becomes false with its text in
            // message.
            bool ret = true;
            DataSet dstable = new DataSet();
            try
            {
                // Only sessions with iOffLine equal to 0 are apportioned; for any other value the
                // method returns true with nothing done.
                if (session.iOffLine == 0)
                {
                    // Builds one batch of six SELECTs: the gathering voucher, its details, the
                    // retail voucher, its priced lines, its gift tokens and its saving-card use
                    // records. The table names assigned below depend on that order.
                    StringBuilder stb = new StringBuilder();
                    DataSet apportion = null;
                    // 交款含补款单
                    stb.AppendFormat("select * from dbo.GatheringVouch where fchrGatheringVouchID = '{0}';", session.gatheringVouchID);
                    stb.AppendLine();
                    stb.AppendFormat("select * from dbo.GatheringVouchDetail where fchrGatheringVouchID = '{0}';", session.gatheringVouchID);
                    stb.AppendLine();
                    stb.AppendFormat("select * from dbo.RetailVouch where fchrRetailVouchID = '{0}';", session.retailVouchID);
                    // The line query that follows computes each line's money. With a dynamic
                    // promotion it is realPrice*quantity minus discount; otherwise a null or zero
                    // real price falls back to the stored flotMoney. Example: price 10, quantity 3
                    // and discount 5 give 25, while price 0 keeps the stored amount.
                    stb.AppendLine();
                    stb.AppendFormat(@"SELECT fchrRetailVouchID,fchrRetailVouchDetailID,fchrItemID,ftinOrder,
                                        (CASE WHEN Promotion.fbitIsDynamic = 1 THEN flotRealPrice*flotQuantity-ISNULL(flotDiscount,0)
                                         ELSE  (CASE ISNULL(flotRealPrice,0) WHEN 0 THEN  flotMoney ELSE  flotRealPrice*flotQuantity-ISNULL(flotDiscount,0) END)  
                                         END) AS flotMoney,flotApportion 
                                        FROM RetailVouchDetail 
                                        LEFT OUTER JOIN Promotion ON  RetailVouchDetail.fchrPromotionID = Promotion.fchrPromotionID
                                        WHERE fchrRetailVouchID = '{0}'", session.retailVouchID);
                    // The gift-token query that follows divides each token line's money by its
                    // quantity to get flotAmount (money 100 with quantity 4 gives 25). It orders
                    // rows by detail, token order and code, so they arrive in a stable sequence.
                    stb.AppendLine();
                    // 礼券
                    stb.AppendFormat(@"SELECT GTD.fchrGiftTokenID, GT.fchrGatheringVouchID, GT.fchrGatheringVouchDetailID , GT.fchrItemID,I.fbitSerialNo AS fbitSN,I.fbitElecGift, GTD.fchrGiftTokenCode ,GT.flotMoney,GT.flotQuantity,(GT.flotMoney / GT.flotQuantity) AS flotAmount FROM dbo.GatheringVouchGiftTokenDetail GTD INNER JOIN dbo.GatheringVouchGiftToken GT ON GTD.fchrGatheringVouchGiftTokenID = GT.fchrGatheringVouchGiftTokenID INNER JOIN dbo.Item I ON GT.fchrItemID = I.fchrItemID WHERE fchrGatheringVouchID = '{0}' ORDER BY GT.fchrGatheringVouchDetailID,GT.ftinOrder,GTD.ftinOrder,GTD.fchrGiftTokenCode ", session.gatheringVouchID);
                    stb.AppendLine();
                    // 储值卡使用记录
                    stb.AppendFormat("select * from dbo.SavingCardConsumeNote where fchrGatheringVouchID = '{0}'", session.gatheringVouchID);
                    stb.AppendLine();
                    // Runs on the caller's transaction, so the vouchers written earlier in this
                    // transaction are visible.
                    apportion = SqlAccess.ExecuteDataset(transaction, CommandType.Text, stb.ToString());
                    // Names are assigned by position. If the batch returned fewer than six tables,
                    // the indexing throws and the catch turns that into a false result.
                    if (apportion != null && apportion.Tables.Count > 0)
                    {
                        apportion.Tables[0].TableName = "GatheringVouch";
                        apportion.Tables[1].TableName = "GatheringVouchDetail";
                        apportion.Tables[2].TableName = "RetailVouch";
                        apportion.Tables[3].TableName = "RetailVouchDetail";
                        apportion.Tables[4].TableName = "GiftTokenTable";
                        apportion.Tables[5].TableName = "SavingCardConsumeNote";
                    }
                    ApportionDealHelper ad = new ApportionDealHelper(transaction, apportion, 0/*0交款 11退款*/);
                    // ApportionCalc fills dstable with its output tables. ret reflects its result,
                    // but the output tables below are copied even when it returns false.
                    ret = ad.ApportionCalc(ref dstable);
                    if (dstable.Tables.Contains("PaymentWriteDetail"))
                    {
                        if (session.bulkDataSet == null)
                        {
                            session.bulkDataSet = new DataSet();
                        }
                        // A copy is needed because a DataTable can belong to only one DataSet;
                        // bulkDataSet holds the copy.
                        session.bulkDataSet.Tables.Add(dstable.Tables["PaymentWriteDetail"].Copy());
                    }
                    if (dstable != null && dstable.Tables.Contains("GiftTokenTable"))
                    {
                        // The gift-token result is kept by reference, not copied, so it stays a
                        // member of dstable.
                        session.dtGiftToken = dstable.Tables["GiftTokenTable"];
                    }

                }
            }
            catch (Exception ex)
            {
                message = ex.Message;
                ret = false;
            }
            return ret;
        }

        #region 保存交易单据（补货单等属于交易单据）
        #region IsUploadOnline
        /// <summary>
        /// Online owe upload applies only when ReceiveMethod is 1, IsOweSale and IsCreditManage are
        /// on, and the customer exists with a non-empty OweCustID. On top of that, either the
        /// customer is controlled or StoreCreditValue is non-empty. Example: ReceiveMethod 1, both
        /// flags on and the customer ID set, but IsControl false and StoreCreditValue empty, gives
        /// false.
        /// </summary>
        public bool IsUploadOnline(OweCustomer oweCustomer)
        {
            int iReceiveMethod = Tools.GetIntSysPara("ReceiveMethod");
            if (iReceiveMethod == 1 &&
               Tools.GetBoolSysPara("IsOweSale") &&
               Tools.GetBoolSysPara("IsCreditManage") &&
                oweCustomer != null && !string.IsNullOrEmpty(oweCustomer.OweCustID))
            {
                if (oweCustomer.IsControl || !string.IsNullOrEmpty(Tools.GetStringSysPara("StoreCreditValue")))
                {
                    return true;
                }
            }
            return false;
        }
        #endregion
        #region SaveGiftToken
        /// <summary>
        /// Records the gift tokens used on a saved gathering voucher. For each gift-token detail
        /// row, the coupon table stored in objTable's extended properties under that row's settle
        /// ID yields one GatheringVouchGiftToken row per coupon line with positive quantity and
        /// money. When a line's back rule is set, each matching code row from GiftTokenCodeData
        /// adds a GatheringVouchGiftTokenDetail row. UpdateNotExistItem then flags the tokens, and
        /// exceptions set IsSubsequent and return false.
        /// </summary>
        public bool SaveGiftToken(IDbTransaction objITransaction, string fchrGatheringVouchID, DataTable objTable, bool isBackItem, int PresellBillState, ref bool IsSubsequent, ref string message)
        {
            bool ret = false;
            double dQty = 0, dMoney = 0;
            bool bRule = false;
            string fchrItemID = "", fchrSettleID = "", fchrGatheringVouchGiftTokenID = "", fchrGiftTokenCode = "", fchrGatheringVouchDetailID = "";
            try
            {
                // GiftTokenCodeData must be a DataTable whenever a coupon line has its back rule
                // set, because its rows are then scanned for codes; otherwise it is not read.
                DataTable dtgiftCode = objTable.ExtendedProperties["GiftTokenCodeData"] as DataTable;
                DataTable dtOverFlow = new DataTable();
                // Reads the voucher's gift-token details on the transaction's own connection, so
                // rows inserted earlier in the transaction are included. Only rows with
                // flotOverflowMoney of zero or more qualify.
                using (SqlCommand command = CreateCommand(objITransaction, " SELECT * FROM  GatheringVouchDetail WITH(NOLOCK) WHERE  flotOverflowMoney>=0 and fbitIsGiftToken=1  AND fchrGatheringVouchID = @fchrGatheringVouchID"))
                {
                    command.Parameters.AddWithValue("@fchrGatheringVouchID", (object)fchrGatheringVouchID ?? DBNull.Value);
                    using (SqlDataAdapter adapter = new SqlDataAdapter(command))
                    {
                        adapter.Fill(dtOverFlow);
                    }
                }
                // j numbers token rows and m numbers detail rows across the whole voucher, not per
                // settle row. For example, two settle rows with two valid coupon lines each give
                // token orders 1 to 4. The numbers go into ftinOrder, which DoApport's gift-token
                // query sorts on.
                int j = 0;
                int m = 0;
                for (int i = 0; i < dtOverFlow.Rows.Count; i++)
                {
                    fchrSettleID = Tools.GetStringColumnValue(dtOverFlow.Rows[i]["fchrSettleID"]);
                    fchrGatheringVouchDetailID = Tools.GetStringColumnValue(dtOverFlow.Rows[i]["fchrGatheringVouchDetailID"]);
                    // A settle ID with no entry in the extended properties, or whose entry is not
                    // a DataTable, contributes no token rows.
                    if (objTable.ExtendedProperties.Contains(fchrSettleID))
                    {
                        DataTable dtCouponCard = objTable.ExtendedProperties[fchrSettleID] as DataTable;
                        if (dtCouponCard != null)
                        {
                            for (int k = 0; k < dtCouponCard.Rows.Count; k++)
                            {
                                // A new token ID is drawn for every coupon line, but only lines
                                // with positive quantity and money are inserted and numbered.
                                fchrGatheringVouchGiftTokenID = Guid.NewGuid().ToString();
                                dQty = Tools.GetDblColumnValue(dtCouponCard.Rows[k]["flotQuantity"]);
                                dMoney = Tools.GetDblColumnValue(dtCouponCard.Rows[k]["flotMoney"]);
                                if (dQty > 0 && dMoney > 0)
                                {
                                    j = j + 1;
                                    fchrItemID = Tools.GetStringColumnValue(dtCouponCard.Rows[k]["fchrItemID"]);
                                    bRule = Tools.GetBoolColumnValue(dtCouponCard.Rows[k]["fintBackRule"]);
                                    int intIsnotExistitem = 0;//默认系统产生的数据都是存在的现实商品
                                    //Order字段用来关联GatheringVouchGiftTokenDetail
                                    using (SqlCommand command = CreateCommand(objITransaction,
                                        " INSERT INTO [GatheringVouchGiftToken]([fchrGatheringVouchGiftTokenID], [fchrGatheringVouchDetailID],[fchrGatheringVouchID]," +
                                        " [fchrItemID], [flotMoney], [flotQuantity],[fbitIsNotExistItem],[ftinOrder])VALUES(@fchrGatheringVouchGiftTokenID,@fchrGatheringVouchDetailID,@fchrGatheringVouchID," +
                                        "@fchrItemID,@flotMoney,@flotQuantity,@fbitIsNotExistItem,@ftinOrder);"))
                                    {
                                        command.Parameters.AddWithValue("@fchrGatheringVouchGiftTokenID", fchrGatheringVouchGiftTokenID);
                                        command.Parameters.AddWithValue("@fchrGatheringVouchDetailID", (object)fchrGatheringVouchDetailID ?? DBNull.Value);
                                        command.Parameters.AddWithValue("@fchrGatheringVouchID", (object)fchrGatheringVouchID ?? DBNull.Value);
                                        command.Parameters.AddWithValue("@fchrItemID", (object)fchrItemID ?? DBNull.Value);
                                        command.Parameters.AddWithValue("@flotMoney", dMoney);
                                        command.Parameters.AddWithValue("@flotQuantity", dQty);
                                        command.Parameters.AddWithValue("@fbitIsNotExistItem", intIsnotExistitem);
                                        command.Parameters.AddWithValue("@ftinOrder", j);
                                        command.ExecuteNonQuery();
                                    }
                                    // A back-rule line expands into one detail row per code row
                                    // whose settle ID and item ID both equal this line's; rows for
                                    // other settlements or items are skipped. Each detail row gets
                                    // a server-generated NewID key and the running order m.
                                    if (bRule)
                                    {
                                        for (int n = 0; n < dtgiftCode.Rows.Count; n++)
                                        {
                                            string fchrSettleIDTemp = dtgiftCode.Rows[n]["fchrSettleID"].ToString();
                                            string fchrItemIDTemp = dtgiftCode.Rows[n]["fchrItemID"].ToString();
                                            string fchrGiftTokenID = dtgiftCode.Rows[n]["fchrGiftTokenID"].ToString();
                                            fchrGiftTokenCode = dtgiftCode.Rows[n]["fchrGiftTokenCode"].ToString();
                                            if (fchrSettleIDTemp == fchrSettleID && fchrItemIDTemp == fchrItemID)
                                            {
                                                m = m + 1;
                                                using (SqlCommand command = CreateCommand(objITransaction,
                                                    "INSERT INTO [GatheringVouchGiftTokenDetail]([fchrGatheringVouchGiftTokenDetailID], [fchrGatheringVouchGiftTokenID]," +
                                                    "[fchrGiftTokenID], [fchrItemID],[fchrGiftTokenCode],[ftinOrder])VALUES(" +
                                                    "NewID(),@fchrGatheringVouchGiftTokenID,@fchrGiftTokenID,@fchrItemID,@fchrGiftTokenCode,@ftinOrder);"))
                                                {
                                                    command.Parameters.AddWithValue("@fchrGatheringVouchGiftTokenID", fchrGatheringVouchGiftTokenID);
                                                    // An empty token ID is stored as NULL, while the
                                                    // code is stored as given.
                                                    command.Parameters.AddWithValue("@fchrGiftTokenID", string.IsNullOrEmpty(fchrGiftTokenID) ? (object)DBNull.Value : fchrGiftTokenID);
                                                    command.Parameters.AddWithValue("@fchrItemID", (object)fchrItemID ?? DBNull.Value);
                                                    command.Parameters.AddWithValue("@fchrGiftTokenCode", fchrGiftTokenCode);
                                                    command.Parameters.AddWithValue("@ftinOrder", m);
                                                    command.ExecuteNonQuery();
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                // Runs once after all inserts. Its result becomes the method's result, so a failed
                // flag update fails the whole gift-token step.
                ret = UpdateNotExistItem(objITransaction, fchrGatheringVouchID, ref message);
            }
            catch (Exception ex)
            {
                ret = false;
                IsSubsequent = true;
                message = ex.Message;
                if (ex is SqlException)
                {
                    int errorNumber = (ex as SqlException).ErrorCode;
                    message = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0003, message, errorNumber.ToString());
                }
                Logger.WriteLine(ex.ToString());
            }
            return ret;
        }
        //更新礼券不存在的商品为1
        private bool UpdateNotExistItem(IDbTransaction objITransaction, string fchrGatheringVouchID, ref string message)
        {
            // Asks procIsExistItem about the voucher's tokens. When the first cell of its first
            // result is greater than zero, fbitIsNotExistItem is set to 1 on every token row of
            // the voucher. A first table with no rows throws on Rows[0]. Exceptions return false
            // with message set and, unlike in SaveGiftToken, do not touch IsSubsequent.
            bool ret = false;
            try
            {
                DataSet dsResult = new DataSet();
                using (SqlCommand command = CreateCommand(objITransaction, "procIsExistItem"))
                {
                    command.CommandType = CommandType.StoredProcedure;
                    command.Parameters.AddWithValue("@fchrGatheringVouchID", (object)fchrGatheringVouchID ?? DBNull.Value);
                    using (SqlDataAdapter adapter = new SqlDataAdapter(command))
                    {
                        adapter.Fill(dsResult);
                    }
                }
                if (dsResult != null && dsResult.Tables.Count > 0)
                {
                    int intIsExist = Tools.GetIntColumnValue(dsResult.Tables[0].Rows[0][0].ToString());
                    if (intIsExist > 0)
                    {
                        using (SqlCommand command = CreateCommand(objITransaction, "UPDATE dbo.GatheringVouchGiftToken SET fbitIsNotExistItem = 1 WHERE fchrGatheringVouchid=@fchrGatheringVouchID"))
                        {
                            command.Parameters.AddWithValue("@fchrGatheringVouchID", (object)fchrGatheringVouchID ?? DBNull.Value);
                            command.ExecuteNonQuery();
                        }
                    }
                }
                ret = true;
            }
            catch (Exception ex)
            {
                message = ex.Message;
                Logger.WriteLine(ex.ToString());
            }
            return ret;
        }

        /// <summary>
        /// Binds a SqlCommand to the transaction's connection and transaction so it runs inside the
        /// caller's unit of work. A transaction that is not a SqlTransaction makes the cast throw
        /// InvalidCastException.
        /// </summary>
        private static SqlCommand CreateCommand(IDbTransaction transaction, string sql)
        {
            SqlTransaction sqlTransaction = (SqlTransaction)transaction;
            return new SqlCommand(sql, sqlTransaction.Connection, sqlTransaction);
        }

        /// <summary>
        /// Adjusts item stock for the retail voucher through sp_ModifyItemStocks. The four
        /// return-type presell states skip the call and return true. A failure sets isContinue,
        /// logs the exception and returns false without writing a message.
        /// </summary>
        private bool AdjustStock(int presellBillState, string receiptID, IDbTransaction objITransaction, ref bool isContinue)
        {
            if (presellBillState == (int)PresellStatus.Back ||
                presellBillState == (int)PresellStatus.DeterminedBack ||
                presellBillState == (int)PresellStatus.BackVirtualStocks ||
                presellBillState == (int)PresellStatus.DeterminedBackVirtualStocks)
            {
                return true;
            }
            bool ret = false;
            try
            {
                string sql;
                sql = sql = string.Format("Exec [sp_ModifyItemStocks] @ReceiptID='{0}',@ReceiptType='RetailVouch'", receiptID);
                SqlAccess.ExecuteNonQuery(objITransaction, CommandType.Text, sql);
                ret = true;
            }
            catch (Exception ex)
            {
                ret = false;
                isContinue = true;
                Logger.WriteLine(ex.ToString());
            }
            return ret;
        }

        private void CreateDetailTable(DataSet dsMain, GatheringSession session)
        {
            // Builds the Detail table from the payment grid. The clone keeps the grid's schema
            // without rows, so the grid must carry fchrSettleID, flotMoney,
            // fchrGatheringVouchDetailID and flotOverflowMoney, and, for SaveGatheringVouch,
            // fbitIsStoredCard.
            DataTable dtGridView = session.dtGridView;
            DataTable dtMain = dtGridView.Clone();
            // TotalRealMoney is summed before any sign change. With saving-card math, rows of -30
            // and 20 give a total of -10 even though the detail rows become 30 and 20.
            session.TotalRealMoney = Tools.GetDblColumnValue(session.dtGridView.Compute("SUM(flotMoney)", ""));
            for (int i = 0; i < dtGridView.Rows.Count; i++)
            {
                DataRow row = dtGridView.Rows[i];
                double dMoney = Tools.GetDblColumnValue(row["flotMoney"]);
                // Saving-card math writes the absolute value back into the session's grid row as
                // well as into the copy.
                if (session.isSavingCardMath)
                {
                    dMoney = Math.Abs(dMoney);
                    row["flotMoney"] = dMoney;
                }
                // Zero-money rows are left out of the voucher.
                if (dMoney != 0)
                {
                    DataRow newRow = dtMain.NewRow();
                    newRow.ItemArray = row.ItemArray;
                    dtMain.Rows.Add(newRow);
                }
            }
            double dChange = Tools.GetDblColumnValue(session.EffectMoney);//找零钱
            // Change is recorded as an extra cash row with the negated amount: 5 of change adds a
            // cash row of -5.
            if (dChange != 0)
            {
                DataRow newRow = dtMain.NewRow();
                newRow["fchrSettleID"] = session.cashSettleID;
                newRow["flotMoney"] = -1 * dChange;
                dtMain.Rows.Add(newRow);
            }
            // A voucher with no rows left and no returned item still gets one cash row of 0, so it
            // has at least one detail row.
            if (dtMain.Rows.Count == 0 && !session.isExistBackItem)
            {
                DataRow newRow = dtMain.NewRow();
                newRow["fchrSettleID"] = session.cashSettleID;
                newRow["flotMoney"] = 0;
                dtMain.Rows.Add(newRow);
            }

            // Presell states 5 and 6 store every amount as positive, change row included;
            // CreateMainTable marks these vouchers negative instead.
            if (session.PresellBillState == 5 ||
                session.PresellBillState == 6)
            {
                for (int i = 0; i < dtMain.Rows.Count; i++)
                {
                    dtMain.Rows[i]["flotMoney"] = Math.Abs(Tools.GetDblColumnValue(dtMain.Rows[i]["flotMoney"]));
                }
            }
            dtMain.TableName = "Detail";
            // Each detail row gets a fresh GUID key here, and overflow money is stored as its
            // absolute value.
            for (int i = 0; i < dtMain.Rows.Count; i++)
            {
                dtMain.Rows[i]["fchrGatheringVouchDetailID"] = Guid.NewGuid().ToString();
                dtMain.Rows[i]["flotOverflowMoney"] = Math.Abs(Tools.GetDblColumnValue(
                         dtMain.Rows[i]["flotOverflowMoney"]));
            }

            dsMain.Tables.Add(dtMain);
        }

        private void CreateMainTable(DataSet dsMain, GatheringSession session)
        {
            // Gets an empty GatheringVouch schema through a query whose WHERE 1=2 matches no row.
            // It runs on the SysConn connection rather than the transaction, then one main row is
            // added for the session.
            SqlAccess.FillDataset(Tools.GetStringSysPara("SysConn"),
                                      CommandType.Text,
                                      "Select * from GatheringVouch WITH(NOLOCK) where 1=2",
                                      dsMain,
                                      "Main");
            DataTable dtMain = dsMain.Tables["Main"];
            DataRow rowMain = dtMain.NewRow();
            dtMain.Rows.Add(rowMain);
            // The ID is left null and the code empty; Save returns the assigned values, and
            // GetPrimaryKeyAndNo reads them back from the returned XML.
            rowMain["fchrGatheringVouchID"] = DBNull.Value;
            rowMain["fchrCode"] = "";
            rowMain["fchrRetailVouchID"] = session.retailVouchID;
            rowMain["fdtmDate"] = session.billDate;
            rowMain["ftinOffLine"] = session.iOffLine;
            string fchrSquadID = Tools.GetStringSysPara("班次ID");
            // The squad ID is written only when the system parameter is non-empty; otherwise the
            // column keeps its default.
            if (fchrSquadID.Length != 0)
            {
                rowMain["fchrSquadID"] = fchrSquadID;
            }
            rowMain["fchrMaker"] = Tools.GetStringSysPara("操作员名称");
            // Gathered money is the real money minus change: 100 received with 5 of change gives
            // 95.
            rowMain["flotGatheringMoney"] = session.RealMoney - session.EffectMoney;
            rowMain["flotChangeMoney"] = session.EffectMoney;
            // Return receipts and presell states 5 and 6 are marked negative.
            if (session.receiptType == "退货单" || session.PresellBillState == 5 || session.PresellBillState == 6)
            {
                rowMain["fbitNegative"] = true;
            }
            else
            {
                rowMain["fbitNegative"] = false;
            }
            // An owe customer with an ID marks the voucher as owed, and one without an ID clears
            // the column. With no customer at all, neither column is set.
            if (session.oweCustomer != null)
            {
                if (!string.IsNullOrEmpty(session.oweCustomer.OweCustID))
                {
                    rowMain["fchrOweCustID"] = session.oweCustomer.OweCustID;
                    rowMain["fbitIsOwe"] = 1;
                }
                else
                {
                    rowMain["fchrOweCustID"] = DBNull.Value;
                }
            }
            rowMain["ftinPresellEnum"] = session.PresellBillState;
            // Presell state 2 is stored as 0; every other state is stored unchanged.
            if (session.PresellBillState == 2)
            {
                rowMain["ftinPresellEnum"] = 0;
            }
            rowMain["ftinPresellTypeEnum"] = session.PresellType;
            rowMain["fchrMemo"] = session.commentText;
        }
        #endregion 保存交易单据（补货单等属于交易单据）
        #endregion

        #region 未完成单据处理
        /// <summary>
        /// Checks for a pending session left by an interrupted save and resolves it. Returns true
        /// when there is none, or when it was discarded. Returns false when reading it failed, when
        /// the check returned -99, and after a repair attempt, whichever way that attempt ended.
        /// </summary>
        public bool DealUnNormalVouch()
        {
            bool ret = true;
            if (serializer == null)
            {
                serializer = new VouchSerializable();
            }
            if (agent == null)
            {
                agent = new GatheringSessionAgent();
            }
            // The agent looks up sessions of the gathering-voucher type.
            agent.vouchType = VouchDataType.GatheringVouch;
            GatheringSession session = null;

            #region 未完成单据判断
            string sessionData = "";
            int iResult = -1;
            if (agent.IsSessionExisted())
            {
                #region 取得未完成单据数据，判断是否能完成
                // Any error text after reading the session stops the recovery with false.
                sessionData = agent.GetSessionData();
                if (!string.IsNullOrEmpty(agent.strErrorMsg))
                {
                    return false;
                }
                // The handlers are rebound to the deserialized session. Unlike the ones bound in
                // SaveVouch, they act only on the owe upload condition and not on electronic
                // orders.
                session = serializer.Deserialize(sessionData) as GatheringSession;
                agent.BeforeUpdateHandle =
                delegate(IDbTransaction transactionX, ref string messageX)
                {
                    bool val = true;
                    if (IsUploadOnline(session.oweCustomer) && !isRepair)
                    {
                        serializer = new VouchSerializable();
                        serializer.Serialize(session);
                        val = agent.InsertSession();
                        if (!val)
                        {
                            messageX = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0005, agent.strErrorMsg);
                        }
                    }
                    return val;
                };
                agent.AfterUpdateHandle =
                    delegate(IDbTransaction transactionX, ref string messageX)
                    {
                        bool val = true;
                        if (agent != null && IsUploadOnline(session.oweCustomer))
                        {
                            val = agent.DeleteSession();
                            if (!val)
                            {
                                messageX = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0006, agent.strErrorMsg);
                            }
                        }
                        return val;
                    };
                agent.data = session;
                // Electronic orders are checked by the order IDs in the first stored RetailVouch
                // row. When both IDs are empty, iResult stays -1 and the session is deleted below.
                if (session.isECOrder)
                {
                    O2OOrderQueryParams orderParam = new O2OOrderQueryParams();
                    orderParam.ecOrderID = Tools.GetStringColumnValue(session.bulkDataSet.Tables["RetailVouch"].Rows[0]["fchrECOrderID"]);
                    orderParam.drpECOrderID = Tools.GetStringColumnValue(session.bulkDataSet.Tables["RetailVouch"].Rows[0]["fchrDRPECOrderID"]);
                    if (!string.IsNullOrEmpty(orderParam.ecOrderID) || !string.IsNullOrEmpty(orderParam.drpECOrderID))
                    {
                        iResult = agent.CheckPickUpSession(orderParam);
                    }
                }
                else
                {
                    iResult = agent.CheckSession();
                }
                #endregion

                // 0 means the session can be finished, so it is replayed. -99 marks it as abnormal
                // through RepairSessionStatus and keeps it. Any other value deletes it.
                if (iResult == 0)
                {
                    #region 未完成单据保存
                    if (session.isECOrder)
                    {
                        // The replay handler is chosen by order type and assigned before DoRepaire
                        // is called with the session.
                        agent.RepaireHanle = DealUnNormalVouchForPickUp;
                    }
                    else
                    {
                        agent.RepaireHanle = DealUnNormalVouch;
                    }
                    // isRepair switches the save paths to replay mode for the duration of
                    // DoRepaire and is cleared afterwards.
                    isRepair = true;
                    ret = agent.DoRepaire(session,
                                     ref agent.strErrorMsg);
                    // A successful replay deletes the stored session; a failed one calls
                    // RepairSessionStatus.
                    if (ret)
                    {
                        ret = agent.DeleteSession(); 
                    }
                    else
                    {
                        agent.RepairSessionStatus();
                    }
                    isRepair = false;
                    #endregion
                    return false;
                }
                else if (iResult == -99)
                {
                    //当session为异常单据时
                    agent.RepairSessionStatus();
                    return false;
                }
                else
                {
                    ret = agent.DeleteSession();
                }
            }
            #endregion
            return ret;
        }

        private bool DealUnNormalVouch(ISerializableData data, ref string msgOut)
        {
            // Replay handler for ordinary sessions. It opens its own connection and transaction
            // from SysPara.ConnectionString, saves through the same path as SaveVouch with
            // isRepair set, then writes report data and the owe relations. It commits only when
            // every step succeeded and rolls back otherwise; on success msgOut is replaced by a
            // summary of the voucher codes.
            bool ret = false;
            bool isContinue = false;
            string msgBack = "";
            DataTable dtRetailVouch = null;
            DataTable dtGathVouch = null;
            bool isBack = false;
            string code;
            SqlConnection myConnection = new SqlConnection(SysPara.ConnectionString);
            SqlAccess.Open(myConnection);
            IDbTransaction transaction = SqlAccess.BeginTransaction(myConnection);
            GatheringSession session = (data as GatheringSession);


            if (session.isVirtualPresellBack)
            {
                // The virtual return path writes its error into agent.strErrorMsg, while the
                // normal path writes into msgOut.
                ret = DoShimentBackForGTypeVouch(session, transaction, ref isContinue, ref agent.strErrorMsg);
            }
            else
            {
                ret = DoSaveNormalVouch(session, transaction, ref isContinue, ref msgOut);
            }

            if (ret)
            {
                //写操作日志
                ret = agent.CreateReportData(transaction, ref msgOut);
                if (ret)
                {
                    ret = BusinessHelper.DoUpdateOweRelations(transaction, session.onLineDataSet, 2, OweRelationMode.Add, ref msgOut);
                }
            }
            if (ret)
            {
                transaction.Commit();
                isBack = false;
                // After the commit, the codes come from onLineDataSet's RetailVouch rows and
                // bulkDataSet's GatheringVouch rows; fbitNegative chooses the return or sale
                // wording for each.
                if (session.onLineDataSet.Tables.Contains("RetailVouch"))
                {
                    dtRetailVouch = session.onLineDataSet.Tables["RetailVouch"];
                }
                if (session.bulkDataSet.Tables.Contains("GatheringVouch"))
                {
                    dtGathVouch = session.bulkDataSet.Tables["GatheringVouch"];
                }
                if (dtRetailVouch != null)
                {
                    foreach (DataRow row in dtRetailVouch.Rows)
                    {
                        isBack = Tools.GetBoolColumnValue(row["fbitNegative"]);
                        code = Tools.GetStringColumnValue(row["fchrCode"]);
                        if (!string.IsNullOrEmpty(code))
                        {
                            // The line break is added only after the first code, because the
                            // length test reads msgBack before the append. Codes A and B yield
                            // label A, a line break, then label B with no separator.
                            msgBack += (isBack ? UFIDA_Retail_Business_Data.RES_STR_INFO_0007 : UFIDA_Retail_Business_Data.RES_STR_INFO_0008) + code + (msgBack.Length > 0 ? "" : "\r\n");
                        }
                    }
                }
                if (dtGathVouch != null)
                {
                    foreach (DataRow row in dtGathVouch.Rows)
                    {
                        isBack = Tools.GetBoolColumnValue(row["fbitNegative"]);
                        code = Tools.GetStringColumnValue(row["fchrCode"]);
                        if (!string.IsNullOrEmpty(code))
                        {
                            msgBack += (isBack ? UFIDA_Retail_Business_Data.RES_STR_INFO_0009 : UFIDA_Retail_Business_Data.RES_STR_INFO_0010) + code + (msgBack.Length > 0 ? "" : "\r\n");
                        }
                    }
                }
                // The summary names the owe customer through session.oweCustomer.OCTName, so this
                // path expects the session to carry an owe customer.
                msgOut = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0011, msgBack, session.oweCustomer.OCTName);
            }
            else
            {
                transaction.Rollback();
            }
            myConnection.Close();
            return ret;
        }

        private bool DealUnNormalVouchForPickUp(ISerializableData data, ref string msgOut)
        {
            // Replay handler for electronic-order sessions. It uses the same kind of
            // own-connection transaction, but only DoSaveNormalVouch runs, with no report-data or
            // owe-relation step. The success message lists the first stored gathering voucher code
            // and the order code from the first stored RetailVouch row.
            bool ret = false;
            bool isContinue = false;
            string msgBack = "";
            DataTable dtGathVouch = null;
            bool isBack = false;
            string code;
            SqlConnection myConnection = new SqlConnection(SysPara.ConnectionString);
            SqlAccess.Open(myConnection);
            IDbTransaction transaction = SqlAccess.BeginTransaction(myConnection);
            GatheringSession session = (data as GatheringSession);

            ret = DoSaveNormalVouch(session, transaction, ref isContinue, ref msgOut);
            if (ret)
            {
                transaction.Commit();
                isBack = false;
                if (session.bulkDataSet.Tables.Contains("GatheringVouch"))
                {
                    dtGathVouch = session.bulkDataSet.Tables["GatheringVouch"];
                }
                if (dtGathVouch != null && dtGathVouch.Rows.Count > 0)
                {
                    DataRow row = dtGathVouch.Rows[0];
                    isBack = Tools.GetBoolColumnValue(row["fbitNegative"]);
                    code = Tools.GetStringColumnValue(row["fchrCode"]);
                    if (!string.IsNullOrEmpty(code))
                    {
                        msgBack = msgBack + (isBack ? UFIDA_Retail_Business_Data.RES_STR_INFO_0009 : UFIDA_Retail_Business_Data.RES_STR_INFO_0010) + code + (msgBack.Length > 0 ? "" : "\r\n");
                    }
                }
                msgOut = string.Format("异常单据保存成功！\r\n{0}\r\n电商订单交易编号为{1}\r\n请查看，以避免重复录入单据！", msgBack, session.bulkDataSet.Tables["RetailVouch"].Rows[0]["fchrECOrderCode"]);
            }
            else
            {
                transaction.Rollback();
            }
            myConnection.Close();
            return ret;
        }

        #region 公用部分
        /// <summary>
        ///  保存正常不是通过异常单据保存过来处理
        /// </summary>
        /// <param name="isContinue">是否报警报</param>
        /// <param name="session">零售数据</param>
        /// <returns>保存是否成功</returns>
        private bool DoSaveNormalVouch(GatheringSession session, IDbTransaction transaction, ref bool isContinue, ref string message)
        {
            // Steps run in a fixed order, and the first failure returns false: save or replay the
            // voucher, link it to the retail voucher, reload upload data, send the discount-card
            // notice, handle VIP points, stock, saving cards, gift tokens and owe relations, then
            // set the offline flag. Several steps use separate connections, so their writes are
            // not undone when the caller rolls back the transaction.
            bool ret = false;
            // A fresh save goes through SaveGatheringVouch. A replay sets fbitExport to 1 on the
            // stored main rows, then bulk-copies the stored GatheringVouch and
            // GatheringVouchDetail tables; it succeeds without copying when no GatheringVouch
            // table was stored.
            if (!isRepair)
            {
                ret = SaveGatheringVouch(session, transaction, ref isContinue, ref message);
            }
            else
            {
                try
                {
                    if (isRepair && session.bulkDataSet.Tables.Contains("GatheringVouch"))
                    {
                        foreach (DataRow row in session.bulkDataSet.Tables["GatheringVouch"].Rows)
                        {
                            row["fbitExport"] = 1;
                        }
                        DataSet ds = new DataSet();
                        // Copies are added because the originals already belong to bulkDataSet.
                        ds.Tables.Add(session.bulkDataSet.Tables["GatheringVouch"].Copy());
                        ds.Tables.Add(session.bulkDataSet.Tables["GatheringVouchDetail"].Copy());
                        SqlAccess.ExecuteSqlBulkCopy(transaction, SysPara.ConnectionString, ds);
                    }
                    ret = true;
                }
                catch (Exception ex)
                {
                    message = ex.Message;
                    ret = false;
                }

            }
            if (!ret)
            {
                return ret;
            }
            // Runs in both modes and must follow the save, since it uses the gatheringVouchID the
            // save produced.
            ret = UpdateRetailVouchForGatheringVouchID(session, transaction, ref isContinue, ref message);
            if (!ret)
            {
                return ret;
            }
            // The owe and electronic-order paths re-read the saved rows into bulkDataSet for
            // upload; a replay skips this and keeps the tables stored with the session.
            if (IsUploadOnline(session.oweCustomer) || session.isECOrder)
            {

                #region 交易单据上传至WebService,先查询数据再上传
                //交款单、交款单明细、退单、退单明细
                if (!isRepair)
                {
                    string sql = "";
                    // The reload uses a separate connection, where WITH(NOLOCK) lets it see the
                    // rows still uncommitted in the transaction. With a gathering ID six tables
                    // are read; without one, only the two retail tables.
                    if (!string.IsNullOrEmpty(session.gatheringVouchID))
                    {
                        sql = string.Format(@"SELECT * FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';SELECT * FROM RetailVouchDetail WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';SELECT * FROM GatheringVouch WITH(NOLOCK) WHERE fchrGatheringVouchID='{1}';SELECT * FROM GatheringVouchDetail WITH(NOLOCK) WHERE fchrGatheringVouchID='{1}';SELECT * FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID='{1}';SELECT * FROM GatheringVouchGiftTokenDetail WITH(NOLOCK) WHERE fchrGatheringVouchGiftTokenID IN (SELECT fchrGatheringVouchGiftTokenID FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID = '{1}');", session.retailVouchID, session.gatheringVouchID);
                    }
                    else
                    {
                        sql = string.Format("SELECT * FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';SELECT * FROM RetailVouchDetail WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';", session.retailVouchID);
                    }

                    // PaymentWrite is added as the seventh result only when both IDs are known.
                    if (!string.IsNullOrEmpty(session.gatheringVouchID) && !string.IsNullOrEmpty(session.retailVouchID))
                    {
                        sql += string.Format("SELECT * FROM PaymentWrite WITH(NOLOCK) WHERE fchrRetailVouchID='{0}' AND fchrGatheringVouchID='{1}';", session.retailVouchID, session.gatheringVouchID);
                    }

                    #region 由于设计问题需要清理旧数据
                    // Clear removes the rows from every table but keeps the tables and their
                    // schemas, so the fill below starts from empty tables.
                    if (session.bulkDataSet == null)
                    {
                        session.bulkDataSet = new DataSet();
                    }
                    else
                    {
                        session.bulkDataSet.Clear();
                    }
                    #endregion

                    SqlAccess.FillDataset(SysPara.ConnectionString,
                        CommandType.Text,
                        sql,
                        session.bulkDataSet,
                        new string[] { "RetailVouch", "RetailVouchDetail", "GatheringVouch", "GatheringVouchDetail" });
                    // Result sets are renamed by position and count. Two tables name the retail
                    // pair, four or more add the gathering pair, six or more the gift-token pair,
                    // and seven add the PaymentWrite table.
                    if (session.bulkDataSet != null && session.bulkDataSet.Tables.Count >= 2)
                    {
                        session.bulkDataSet.Tables[0].TableName = "RetailVouch";
                        session.bulkDataSet.Tables[1].TableName = "RetailVouchDetail";
                        if (session.bulkDataSet.Tables.Count >= 4)
                        {
                            session.bulkDataSet.Tables[2].TableName = "GatheringVouch";
                            session.bulkDataSet.Tables[3].TableName = "GatheringVouchDetail";
                        }
                        if (session.bulkDataSet.Tables.Count >= 6)
                        {
                            session.bulkDataSet.Tables[4].TableName = "GatheringVouchGiftToken";
                            session.bulkDataSet.Tables[5].TableName = "GatheringVouchGiftTokenDetail";
                        }
                        if (session.bulkDataSet.Tables.Count >= 7)
                        {
                            session.bulkDataSet.Tables[6].TableName = "PaymentWrite";
                        }
                    }
                }
                #endregion
            }

            #region 折扣卡使用通知
            // Discount-card use is reported only when both a card number and a retail voucher ID
            // are present.
            if (!string.IsNullOrEmpty(session.DiscountCardNo)
                && !string.IsNullOrEmpty(session.retailVouchID))
            {
                if (BusinessHelper.IsConnecttion())
                {
                    #region insert记录表
                    // A type-2 OnLineFailedRecord row is written on a separate connection before
                    // the service call and deleted only after the call succeeds, so a failed call
                    // leaves the record behind. Quotes in the card number are doubled for the SQL
                    // literal.
                    string sql = "INSERT INTO OnLineFailedRecord(fchrID,fdtmDate,fchrCode,ftinType) VALUES('{0}','{1}','{2}',2);";
                    sql = string.Format(sql, session.retailVouchID, System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), session.DiscountCardNo.Replace("'", "''"));
                    SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
                    #endregion

                    DiscountCardOnLineHelper Card = new DiscountCardOnLineHelper();
                    ret = Card.DiscountCardUsed(session.DiscountCardCode, "",
                        session.DiscountCardNo,
                        session.billDate,
                        session.retailVouchID,
                        session.retailVouchNo, ref message);
                    if (!ret)
                    {
                        return ret;
                    }

                    #region 删除记录表
                    sql = string.Format("DELETE FROM OnLineFailedRecord WHERE fchrID='{0}' AND ftinType=2;", session.retailVouchID);
                    SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
                    #endregion
                }
                else
                {
                    // With no connection, the save fails with the shared disconnect message.
                    message = WSOnlineAgent.DisConnectMsg;
                    ret = false;
                    return ret;
                }
            }
            #endregion

            #region 会员积分操作
            // Point deduction for a point-paid voucher runs only on a fresh save; it is skipped
            // during a replay.
            if (!isRepair)
            {
                ret = SaleByVIPPoint(transaction, session.retailVouchID, ref message);
                if (!ret)
                {
                    return ret;
                }
            }

            #region 退回积分抵扣操作
            // The back-point flag uses the same condition that makes SaveGatheringVouch pick a
            // back template: the return pay string, all items returned, presell state 5 or 6, or a
            // model call. It later selects return handling for points and saving cards.
            bool IsPointPayBack = false;//是否为退积分抵扣
            if (session.payString == "退" ||
                session.IsAllBackItem ||
                session.PresellBillState == 5 ||
                session.PresellBillState == 6 ||
                session.IsModelCall)
            {
                IsPointPayBack = true;
            }
            #endregion

            SavingCardOperator savingCardOperator = new SavingCardOperator();
            // VIP point processing runs only when iOfflinePointed is 1. PointDispose works on the
            // retail voucher with the transaction, and SetVipPoint applies a non-zero point change
            // locally.
            if (session.iOfflinePointed == 1)
            {
                #region 会员积分
                VIPPointRule vipCard = new VIPPointRule();
                ret = vipCard.PointDispose(session.retailVouchID, transaction, session.PresellBillState, ref isContinue, -1);
                if (!ret)
                {
                    Logger.WriteLine("objVipDoWith VIP积分 Err");
                    return ret;
                }
                if (vipCard.CurrentPoint != 0)
                {
                    ret = BusinessHelper.SetVipPoint(transaction, vipCard.VipConsumerID, vipCard.CurrentPoint, "零售单保存后");
                }
                if (!ret)
                {
                    return ret;
                }

                // Online VIP handling needs a consumer ID and online mode. When connected, a fresh
                // save pushes the points. When offline but VipAllowSaleOffLineWhenPointOnLine is
                // on, only the local point-pay reversal runs. Otherwise the save fails with the
                // disconnect message.
                if (!string.IsNullOrEmpty(vipCard.VipConsumerID)
                    && VIPOnlineOperater.IsVIPOnline())
                {
                    string msgLog = "";
                    if (VIPOnlineOperater.IsConnecttion())
                    {
                        object pointPayForBackResult = 0;
                        object pointPayMoneyResult = 0;
                        if (!isRepair)
                        {
                            List<VIPOnlineOperater.SaveData> saveDatas = new List<VIPOnlineOperater.SaveData>();
                            VIPOnlineOperater.SaveData saveData = new VIPOnlineOperater.SaveData();

                            saveData.gatheringMoney = vipCard.GatheringMoney.ToString();
                            saveData.storeDefineID = Tools.GetStringSysPara("StoreId");
                            saveData.storeName = Tools.GetStringSysPara("StoreName");
                            saveData.vipConsumerID = vipCard.VipConsumerID;
                            saveData.vipCardCode = vipCard.VipCardCode;
                            saveData.isNegative = vipCard.IsNegative;
                            saveData.point = vipCard.CurrentPoint.ToString();
                            saveData.id = session.retailVouchID;
                            saveData.code = vipCard.RetailVouchCode;
                            saveData.lastConsumerTime = vipCard.LastConsumerTime;
                            saveData.vipCardClassID = vipCard.VIPCardClassID;
                            string strSQL = string.Format(@"SELECT TOP 1 fchrEmployeeName FROM Employee WITH(NOLOCK) 
                                                     INNER JOIN RetailVouchDetail WITH(NOLOCK)  ON Employee.fchrEmployeeID = RetailVouchDetail.fchrEmployeeID 
                                                     INNER JOIN Item WITH(NOLOCK) ON RetailVouchDetail.fchrItemID = Item.fchrItemID 
                                                     WHERE fchrRetailVouchID='{0}' ORDER BY Item.fchrItemCode ASC", session.retailVouchID);
                            object objOP = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);
                            saveData.employee = Tools.GetStringColumnValue(objOP);
                            saveDatas.Add(saveData);
                            // SET NOCOUNT OFF makes the UPDATE report its row count, and points
                            // are pushed only when the voucher row was found and flagged with
                            // fbitCalcVIP = 1.
                            strSQL = string.Format("SET NOCOUNT OFF;UPDATE RetailVouch SET fbitCalcVIP=1 WHERE fchrRetailVouchID ='{0}'", session.retailVouchID);
                            int affectedRows = SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSQL);
                            if (affectedRows > 0)
                            {
                                // The failed-record row is saved before the push and removed only
                                // after SavePoint succeeds, so it remains when the push fails.
                                VIPOnlineOperater.SaveFailedRecord(saveData);
                                ret = VIPOnlineOperater.SavePoint(saveDatas, ref message);
                                if (!ret)
                                {
                                    return ret;
                                }
                                VIPOnlineOperater.DeleteFailedRecord(saveData, transaction);
                                if (IsPointPayBack)
                                {
                                    try
                                    {
                                        // For back point pay, the point amount comes from
                                        // f_GetVipPointPayForBack. The money comes from the
                                        // original voucher named in fchrCoRetailVouchID, except
                                        // for presell states 5 and 6, where it is read from this
                                        // voucher.
                                        strSQL = string.Format("SELECT [dbo].[f_GetVipPointPayForBack] ('{0}')", session.retailVouchID);
                                        pointPayForBackResult = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);
                                        if (session.PresellBillState != 5 && session.PresellBillState != 6)
                                        {
                                            strSQL = string.Format("SELECT ISNULL(flotPointPayMoney,0) from retailvouch a WITH(NOLOCK) WHERE fchrRetailVouchID=(SELECT b.fchrCoRetailVouchID FROM retailvouch b WITH(NOLOCK) WHERE b.fchrRetailVouchID='{0}')", session.retailVouchID);
                                            pointPayMoneyResult = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);
                                        }
                                        else
                                        {
                                            strSQL = string.Format("SELECT ISNULL(flotPointPayMoney,0) from retailvouch a WITH(NOLOCK) WHERE fchrRetailVouchID='{0}'", session.retailVouchID);
                                            pointPayMoneyResult = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);
                                        }
                                        bool result = true;
                                        if ((pointPayForBackResult != null) && (Convert.ToDouble(pointPayForBackResult) != 0))
                                        {
                                            result = BusinessHelper.SetVipPointOfBackPointPay(transaction, vipCard.VipConsumerID,
                                                Convert.ToDouble(pointPayForBackResult), "零售单保存后");
                                        }
                                        if (!result)
                                        {
                                            RetailMessageBox.ShowInformation("计算退货单积分抵款出错！");
                                            return false;
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        Logger.WriteLine("计算退货单积分抵款出错！" + ex.Message);
                                        return false;
                                    }
                                    // A non-zero point amount is pushed with the money sent as
                                    // negative text: 12.5 becomes "-12.5". A failed push only
                                    // rewrites message and does not change ret.
                                    if (Convert.ToDouble(pointPayForBackResult) != 0)
                                    {
                                        saveDatas = new List<VIPOnlineOperater.SaveData>();
                                        saveData = new VIPOnlineOperater.SaveData();
                                        saveData.point = pointPayForBackResult.ToString();
                                        saveData.code = vipCard.RetailVouchCode;
                                        saveData.vipConsumerID = vipCard.VipConsumerID;
                                        saveData.vipCardCode = vipCard.VipCardCode;
                                        saveData.storeDefineID = Tools.GetStringSysPara("StoreId");
                                        saveData.storeName = Tools.GetStringSysPara("StoreName");
                                        saveData.pointPayMoney = "-" + pointPayMoneyResult.ToString();
                                        saveData.lastConsumerTime = vipCard.LastConsumerTime;
                                        saveData.id = session.retailVouchID;
                                        saveData.vipCardClassID = vipCard.VIPCardClassID;
                                        saveDatas.Add(saveData);
                                        msgLog = "";
                                        VIPOnlineOperater.SaveFailedRecord(saveData);
                                        bool isFinished = VIPOnlineOperater.PointPay(saveDatas, ref message);
                                        if (!isFinished)
                                        {
                                            message = string.Format("退回积分抵款积分出错！{0}", message);
                                        }
                                        else
                                        {
                                            VIPOnlineOperater.DeleteFailedRecord(saveData, transaction);
                                        }
                                    }
                                }
                                msgLog = "";
                                // Refreshes the local point balance. Any text it returns turns ret
                                // false, but the method carries on to the following steps.
                                VIPOnlineOperater.RefreshVipPoint(transaction, vipCard.VipConsumerID, ref msgLog);
                                if (msgLog.Length > 0)
                                {
                                    ret = false;
                                }
                            }
                        }
                    }
                    else if (SysPara.GetBoolean("VipAllowSaleOffLineWhenPointOnLine"))
                    {
                        #region 退回积分抵扣
                        if (IsPointPayBack)
                        {
                            try
                            {
                                // In the offline variant, the amounts are read on a separate
                                // connection. The back point amount and the negated money are then
                                // written into the retail voucher inside the transaction (money 8
                                // is stored as -8), and the points are applied locally.
                                string strSQL = string.Format("SELECT [dbo].[f_GetVipPointPayForBack] ('{0}')", session.retailVouchID);
                                object pointPayForBackResult = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);
                                object pointPayMoneyResult = null;
                                if (session.PresellBillState != 5 && session.PresellBillState != 6)
                                {
                                    strSQL = string.Format("SELECT ISNULL(flotPointPayMoney,0) from retailvouch a WITH(NOLOCK) WHERE fchrRetailVouchID=(SELECT b.fchrCoRetailVouchID FROM retailvouch b WITH(NOLOCK) WHERE b.fchrRetailVouchID='{0}')", session.retailVouchID);
                                    pointPayMoneyResult = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);
                                }
                                else
                                {
                                    strSQL = string.Format("SELECT ISNULL(flotPointPayMoney,0) from retailvouch a WITH(NOLOCK) WHERE fchrRetailVouchID='{0}'", session.retailVouchID);
                                    pointPayMoneyResult = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);
                                }
                                strSQL = string.Format("SET NOCOUNT OFF;UPDATE RetailVouch set flotPointPay={0},flotPointPayMoney={1} where fchrRetailVouchID='{2}'",
                                   Convert.ToDouble(pointPayForBackResult),
                                   (0 - Convert.ToDouble(pointPayMoneyResult)),
                                   session.retailVouchID);
                                try
                                {
                                    SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strSQL);
                                }
                                catch (Exception ex)
                                {
                                    Logger.WriteLine(ex.ToString());
                                    RetailMessageBox.ShowInformation(ex.ToString());
                                    return false;
                                }
                                bool result = true;
                                if ((pointPayForBackResult != null) && (Convert.ToDouble(pointPayForBackResult) != 0))
                                {
                                    result = BusinessHelper.SetVipPointOfBackPointPay(transaction, vipCard.VipConsumerID,
                                        Convert.ToDouble(pointPayForBackResult), "零售单保存后");
                                }
                                if (!result)
                                {
                                    RetailMessageBox.ShowInformation("计算退货单积分抵款出错！");
                                    return false;
                                }
                            }
                            catch (Exception ex)
                            {
                                Logger.WriteLine("计算退货单积分抵款出错！" + ex.Message);
                                return false;
                            }
                        }
                        #endregion
                    }
                    else
                    {
                        message = WSOnlineAgent.DisConnectMsg;
                        ret = false;
                        return ret;
                    }
                }
                #endregion
            }
            #endregion

            #region 库存调整
            // Stock changes come after the point steps and before the saving cards; presell return
            // states skip them inside AdjustStock.
            ret = AdjustStock(session.PresellBillState, session.retailVouchID, transaction, ref isContinue);

            if (!ret)
            {
                Logger.WriteLine("AdjustStock 调整库存 Err");
                return ret;
            }
            #endregion

            #region 储值卡充值消费
            /**************************************/
            /* 储值卡充值消费   ***/
            /**************************************/
            if (session.TotalRealMoney != 0 || session.oweCustomer == null || (session.oweCustomer != null && string.IsNullOrEmpty(session.oweCustomer.OweCustID)))
            {
                // Saving-card work runs unless the total is 0 and an owe customer with an ID
                // exists, the same case in which SaveGatheringVouch writes no voucher. With no
                // saving cards, ret keeps the value from the stock step.
                if (session.savingCards != null)
                {
                    // Writes consume notes for the cards against the gathering voucher, with the
                    // transaction passed in; IsPointPayBack switches it to return handling.
                    ret = savingCardOperator.InsertSavingCardConsumeNote(transaction, session.gatheringVouchID, session.savingCards, IsPointPayBack, ref isContinue, ref message);
                }
                if (!ret)
                {
                    return ret;
                }
                string GatheringDetailID = "";
                string sql = "";
                if (session.savingCards != null && session.savingCards.Count > 0)
                {
                    if (session.bulkDataSet != null)
                    {
                        // GatheringDetailID is the first stored-card detail row chosen by
                        // SaveGatheringVouch; without it, no upload records are written.
                        GatheringDetailID = session.GatheringDetailID;
                        if (!string.IsNullOrEmpty(GatheringDetailID))
                        {
                            #region 储值卡上传明细
                            // One type-0 OnLineFailedRecord row is written per card row with a
                            // non-blank code and money, all in one batch on a separate connection
                            // before ConsumeOperator runs. The column names cardacode and
                            // flaotMoney are read as they stand.
                            string str = "INSERT INTO OnLineFailedRecord(fchrID,fchrMainID,fdtmDate,fchrCode,ftinType) VALUES('{0}','{1}','{2}','{3}',0);";
                            sql = "";
                            foreach (DictionaryEntry entry in session.savingCards)
                            {
                                if (entry.Value != null)
                                {
                                    DataTable dt = entry.Value as DataTable;
                                    if (dt != null)
                                    {
                                        foreach (DataRow row in dt.Rows)
                                        {
                                            if (row["cardacode"] != null && row["cardacode"].ToString().Trim() != ""
                                                && row["flaotMoney"] != null && row["flaotMoney"].ToString().Trim() != "")
                                            {
                                                sql += string.Format(str, GatheringDetailID, session.gatheringVouchID, System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), row["cardacode"].ToString().Trim().Replace("'", "''"));
                                            }
                                        }
                                    }
                                }
                            }
                            if (sql.Length > 0)
                            {
                                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, sql);
                            }
                            #endregion
                        }
                    }
                    if (session.savingCards.Count > 0)
                    {
                        // ConsumeOperator runs in return or consume mode according to
                        // IsPointPayBack.
                        if (IsPointPayBack)
                        {
                            ret = savingCardOperator.ConsumeOperator(SavingCardOperator.OperateType.退货, session.savingCards, session.gatheringVouchID, session.GatheringDetailID, ref message);
                        }
                        else
                        {
                            ret = savingCardOperator.ConsumeOperator(SavingCardOperator.OperateType.消费, session.savingCards, session.gatheringVouchID, session.GatheringDetailID, ref message);
                        }
                    }
                }
                if (!ret)
                {
                    return ret;
                }
            }
            #endregion

            #region 礼券操作（更新是否为补款单）
            bool IsBack;
            //交款单保存完毕后,对礼券单据操作
            if (!string.IsNullOrEmpty(session.gatheringVouchID))
            {
                // Gift tokens are recorded only for a voucher that was actually saved, and the
                // presell state passed is 0.
                IsBack = session.payString.Equals("退");
                ret = SaveGiftToken(transaction, session.gatheringVouchID, session.dtGridView, IsBack, 0, ref isContinue, ref message);
                if (!ret)
                {
                    Logger.WriteLine("保存礼券 Err");
                    return ret;
                }
            }
            #endregion

            // Owe relations are uploaded on a fresh save only; in a replay, ret keeps its earlier
            // value.
            if (IsUploadOnline(session.oweCustomer))
            {
                #region 核销操作
                if (!isRepair)
                {
                    // 交易单据上传互联网
                    ret = agent.UpdateOweRelations(transaction, 1, false, ref message);
                }
                if (!ret)
                {
                    Logger.WriteLine("更新核销关系 Err");
                    return ret;
                }
                #endregion
            }
            //修改GatheringVouch是否已经上传联机数据库为 2
            if (!string.IsNullOrEmpty(session.gatheringVouchID))
            {
                // Moves the offline flag from 1 to 2 on the gathering voucher and on the consume
                // notes whose fchrGatheringVouchID contains this ID as a substring (CHARINDEX
                // greater than 0). Rows with any other flag value are unchanged.
                string sql = "";
                sql += "UPDATE GatheringVouch SET ftinOffLine = 2 WHERE ftinOffLine = 1 AND  fchrGatheringVouchID = '" + session.gatheringVouchID + "'";
                sql += String.Format("UPDATE SavingCardConsumeNote SET ftinOffLine = 2 WHERE ftinOffLine = 1 AND  CHARINDEX('{0}',fchrGatheringVouchID,0) > 0", session.gatheringVouchID);
                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, sql);
            }

            return ret;
        }
        //判断是否O2O或DRPO2O订单
        private bool IsECOrder(GatheringSession session)
        {
            // Reads fbitECOrder from the first stored RetailVouch row. No bulkDataSet, or no such
            // table, gives false, and an empty table throws on Rows[0].
            bool ecResult = false;
            if (session.bulkDataSet != null)
            {
                if (session.bulkDataSet.Tables["RetailVouch"] != null)
                {
                    ecResult = Tools.GetBoolColumnValue(session.bulkDataSet.Tables["RetailVouch"].Rows[0]["fbitECOrder"]);
                }
            }
            return ecResult;
        }

        private bool SaveGatheringVouch(GatheringSession session, IDbTransaction objITransaction, ref bool IsSubsequent, ref string message)
        {
            // With a zero total and an owe customer that has an ID, no voucher is written and true
            // is returned. gatheringVouchID then keeps its earlier value, and the later steps that
            // test for an empty ID skip their work when it is empty.
            if (session.TotalRealMoney == 0 && session.oweCustomer != null && !string.IsNullOrEmpty(session.oweCustomer.OweCustID))
            {
                return true;
            }
            string strXmlReturn = "";
            DataSet dsSave = new DataSet("Main");
            CreateMainTable(dsSave, session);
            CreateDetailTable(dsSave, session);
            // billData keeps a copy of the main and detail tables as built, before Save assigns
            // keys.
            session.billData = dsSave.Copy();
            DataRow[] rows;
            if (dsSave.Tables["Detail"] != null)
            {
                // The first detail row flagged as a stored card supplies GatheringDetailID for the
                // saving-card records.
                rows = dsSave.Tables["Detail"].Select("fbitIsStoredCard=1");
                if (rows != null && rows.Length > 0)
                {
                    session.GatheringDetailID = rows[0]["fchrGatheringVouchDetailID"].ToString();
                }
            }
            bool ret = false;
            // TemplateID selects the save template: return-type sessions use the back template and
            // others the normal one. A reference name containing an underscore switches either to
            // its presell variant. refRetailVouchRefName must not be null here.
            if (session.payString == "退" ||
                session.IsAllBackItem ||
                session.PresellBillState == 5 ||
                session.PresellBillState == 6 ||
                session.IsModelCall)
            {
                if (dsSave.ExtendedProperties.ContainsKey("TemplateID"))
                {
                    dsSave.ExtendedProperties["TemplateID"] = "Save_BackGatheringVouch";
                }
                else
                {
                    dsSave.ExtendedProperties.Add("TemplateID", "Save_BackGatheringVouch");
                }
                if(session.refRetailVouchRefName.IndexOf("_") != -1)
                {
                    dsSave.ExtendedProperties["TemplateID"] = "Save_PreSellBackGatheringVouch";
                }
            }
            else
            {
                if (dsSave.ExtendedProperties.ContainsKey("TemplateID"))
                {
                    dsSave.ExtendedProperties["TemplateID"] = "Save_GatheringVouch";
                }
                else
                {
                    dsSave.ExtendedProperties.Add("TemplateID", "Save_GatheringVouch");
                }
                
                if(session.refRetailVouchRefName.IndexOf("_") != -1)
                {
                    dsSave.ExtendedProperties["TemplateID"] = "Save_PreSellGatheringVouch";
                }
            }

            // Save runs on the caller's transaction and returns an XML result from which the new
            // key and code are read.
            UFIDA.Retail.DataAccess.Data process = new UFIDA.Retail.DataAccess.Data();
            string strErrDesc = "";
            process.Transaction = objITransaction;
            process.Save("<Data/>",
                dsSave,
                ref strXmlReturn,
                ref message);
            if (!strErrDesc.Equals(""))
            {
                ret = false;
                IsSubsequent = true;
                message = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0012, session.payString, message);
                Logger.WriteLine("保存" + session.payString + "款单错误： process.Save(<Data/>, dsSave, ref OutXML, ref strErrDesc);原因为" + "\n" + strErrDesc);
            }
            else
            {
                ret = true;
            }
            if (!ret)
            {
                return ret;
            }
            // Writes the new ID and code directly into the session through ref.
            ret = GetPrimaryKeyAndNo(strXmlReturn, ref session.gatheringVouchID, ref session.gatheringVouchNo, ref message);
            return ret;
        }

        //获取单据主键和单据编号
        private bool GetPrimaryKeyAndNo(string sResultXML, ref string fchrGatheringVouchID, ref string fchrCode, ref string message)
        {
            // Reads the Value attributes of the fchrGatheringVouchID and fchrCode children of the
            // result's root; for example, <R><fchrGatheringVouchID Value="abc"/><fchrCode
            // Value="001"/></R> gives abc and 001. The ID is assigned before the empty check, so
            // an empty ID still overwrites the caller's value and returns false with
            // RES_STR_INFO_0014. Unparsable XML returns RES_STR_INFO_0015.
            bool bRet = true;
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.LoadXml(sResultXML);
                XmlNode node = doc.DocumentElement.SelectSingleNode("fchrGatheringVouchID");
                fchrGatheringVouchID = Tools.GetStringAttribute((XmlElement)node, "Value");
                node = doc.DocumentElement.SelectSingleNode("fchrCode");
                fchrCode = Tools.GetStringAttribute((XmlElement)node, "Value");
                if (fchrGatheringVouchID == "")
                {
                    message = UFIDA_Retail_Business_Data.RES_STR_INFO_0014;
                    bRet = false;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine("GatheringDataHelper.GetPrimaryKeyAndNo" + ex.ToString());
                message = UFIDA_Retail_Business_Data.RES_STR_INFO_0015;
                bRet = false;
            }
            return bRet;
        }
        private bool UpdateRetailVouchForGatheringVouchID(GatheringSession session, IDbTransaction objITransaction, ref bool IsSubsequent, ref string message)
        {
            // Builds one batch: procGatheringRVouchCheck with the retail voucher, the gathering
            // voucher or NULL, the gathering money, the presell state and the shipment date. When
            // a gathering voucher exists, an INSERT into PaymentWrite follows. The procedure
            // reports problems as result rows.
            bool ret = false;
            StringBuilder stb = new StringBuilder();
            stb.Append("Exec procGatheringRVouchCheck ");
            if (!string.IsNullOrEmpty(session.gatheringVouchID))
            {
                stb.AppendFormat("@fchrRetailVouchID='{0}',@fchrGatheringVouchID='{1}',", session.retailVouchID, session.gatheringVouchID);
            }
            else
            {
                stb.AppendFormat("@fchrRetailVouchID='{0}',@fchrGatheringVouchID=NULL,", session.retailVouchID);
            }
            stb.AppendFormat("@GatheringMoney={0},", session.GatheringMoney);
            stb.AppendFormat("@fintPresellState={0},", session.PresellBillState);
            stb.AppendFormat("@fdtmShipmentDate='{0}'", session.billDate.ToString("yyyy-MM-dd HH:mm:ss"));

            if (!string.IsNullOrEmpty(session.gatheringVouchID))
            {
                // PaymentWrite links the two vouchers for TotalRealMoney, with fdtmWriteOff from
                // GETDATE() and ftinMode 1. ftinGathMode is 3 when TotalOweMoney is negative and 0
                // otherwise, and the account is the AccountId parameter or NULL.
                string strSQL = "INSERT INTO PaymentWrite(fchrPaymentWriteID, fchrAccountID, fchrGatheringVouchID, fchrRetailVouchID, flotAmount, fdtmWriteOff, ftinMode, ftinGathMode) VALUES(NEWID()";
                if (string.IsNullOrEmpty(SysPara.GetString("AccountId", null)))
                {
                    strSQL = strSQL + ",NULL";
                }
                else
                {
                    strSQL = strSQL + ",'" + SysPara.GetSysPara("AccountId") + "'";
                }
                strSQL = strSQL + ",'" + session.gatheringVouchID + "'";
                strSQL = strSQL + ",'" + session.retailVouchID + "'";
                strSQL = strSQL + "," + session.TotalRealMoney;
                strSQL = strSQL + ",GETDATE()";
                strSQL = strSQL + ",1";
                if (session.TotalOweMoney < 0)
                {
                    strSQL = strSQL + ",3";
                }
                else
                {
                    strSQL = strSQL + ",0";
                }
                strSQL = strSQL + ")";
                stb.Append(";");
                stb.Append(strSQL);
            }

            try
            {
                DataSet dsResult = SqlAccess.ExecuteDataset(objITransaction, CommandType.Text, stb.ToString());
                // Any result table with rows is treated as an error, and its first cell becomes
                // the message: a returned row whose first cell reads "X" makes the method return
                // false with message X.
                for (int i = 0; i < dsResult.Tables.Count; i++)
                {
                    if (dsResult.Tables[i].Rows.Count > 0)
                    {
                        ret = false;
                        message = dsResult.Tables[i].Rows[0][0].ToString();
                        return ret;
                    }
                }
                ret = true;
            }
            catch (Exception ex)
            {
                // A thrown error uses the fixed RES_STR_INFO_0016 text and sets IsSubsequent.
                ret = false;
                message = UFIDA_Retail_Business_Data.RES_STR_INFO_0016;
                Logger.WriteLine(ex.ToString());
                IsSubsequent = true;
            }
            return ret;
        }

        internal bool SaleByVIPPoint(IDbTransaction objITransaction, string retailVouchID, ref string message)
        {
            // Pushes the point deduction of a point-paid retail voucher to the online VIP service.
            // Only a voucher with flotPointPay above 0 is read, on a separate connection; without
            // one, the method returns true with nothing sent. Read errors are logged and return
            // false.
            string strRetailVouchID = retailVouchID;

            string fchrVipConsumerID = "";
            string fchrVIPCardCode = "";
            double flotPointPay = 0;
            double flotPointPayMoney = 0;
            string fchrCode = "";
            string fnarConsumerName = "";
            string fdtmDate = string.Empty;
            string fchrVipCardClassID = string.Empty;
            string strSQL;
            DataTable dtVIP;
            try
            {
                string sqlConn = SysPara.ConnectionString;
                strSQL = @"SELECT fchrCode,RetailVouch.fchrvipconsumerid,fnarvipcardcode,flotPointPay,flotPointPayMoney,VipConsumer.fnarconsumername,RetailVouch.fchrVipCardClassID,RetailVouch.fdtmDate FROM RetailVouch WITH(NOLOCK) LEFT JOIN VipConsumer WITH(NOLOCK) ON RetailVouch.fchrVipConsumerID = VipConsumer.fchrVipConsumerID WHERE fchrRetailVouchID='" + retailVouchID + "' AND flotPointPay>0";
                dtVIP = SqlAccess.ExecuteDataTable(sqlConn, strSQL);
                if (dtVIP == null || dtVIP.Rows.Count == 0)
                {
                    return true;
                }
                fchrVipConsumerID = dtVIP.Rows[0]["fchrvipconsumerid"].ToString();
                fchrVIPCardCode = dtVIP.Rows[0]["fnarvipcardcode"].ToString();
                flotPointPay = Tools.GetDblColumnValue(dtVIP.Rows[0]["flotPointPay"]);
                flotPointPayMoney = Tools.GetDblColumnValue(dtVIP.Rows[0]["flotPointPayMoney"]);
                fchrCode = Tools.GetStringColumnValue(dtVIP.Rows[0]["fchrCode"]);
                fnarConsumerName = Tools.GetStringColumnValue(dtVIP.Rows[0]["fnarconsumername"]);
                fdtmDate = Tools.GetStringColumnValue(dtVIP.Rows[0]["fdtmDate"]);
                fchrVipCardClassID = Tools.GetStringColumnValue(dtVIP.Rows[0]["fchrVipCardClassID"]);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.ToString());
                return false;
            }

            List<VIPOnlineOperater.SaveData> saveDatas = new List<VIPOnlineOperater.SaveData>();
            VIPOnlineOperater.SaveData data = new VIPOnlineOperater.SaveData();

            // Points are sent as a negative number whatever the stored sign, so 50 and -50 both
            // become -50. Money is formatted with "R" so it round-trips as a double.
            data.point = (0 - Math.Abs(flotPointPay)).ToString();
            data.code = fchrCode;
            data.vipConsumerID = fchrVipConsumerID;
            data.vipCardCode = fchrVIPCardCode;
            data.storeDefineID = Tools.GetStringSysPara("StoreId");
            data.storeName = Tools.GetStringSysPara("StoreName");
            data.pointPayMoney = flotPointPayMoney.ToString("R");
            data.id = strRetailVouchID;
            data.lastConsumerTime = fdtmDate;
            data.vipCardClassID = fchrVipCardClassID;
            saveDatas.Add(data);

            if (VIPOnlineOperater.IsConnecttion())
            {
                string retrunmesg = "";
                // The failed-record row is written before PointPay and deleted only after it
                // succeeds. On failure, message is wrapped with the consumer name in
                // RES_STR_INFO_0013.
                VIPOnlineOperater.SaveFailedRecord(data);
                bool IsPayFinished = VIPOnlineOperater.PointPay(saveDatas, ref message);
                if (!IsPayFinished)
                {
                    message = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0013, fnarConsumerName, message);
                    return false;
                }
                else
                {
                    VIPOnlineOperater.DeleteFailedRecord(data, objITransaction);

                    // RefreshVipPoint receives message by reference; the value returned is
                    // PointPay's result.
                    VIPOnlineOperater.RefreshVipPoint(objITransaction, fchrVipConsumerID, ref message);

                    if (retrunmesg.Length > 0)
                    {
                        return false;
                    }
                }
                return IsPayFinished;
            }
            else
            {
                // Without a connection, the user sees the disconnect message in a box and the
                // method returns false, leaving message unchanged.
                RetailMessageBox.ShowExclamation(WSOnlineAgent.DisConnectMsg);
                return false;
            }
        }

        /// <summary>
        /// 虚体预订单退货处理（真实退货及真实退款）
        /// </summary>
        /// <param name="session"></param>
        /// <param name="transaction"></param>
        /// <param name="IsSubsequent"></param>
        /// <param name="message"></param>
        /// <returns></returns>
        private bool DoShimentBackForGTypeVouch(GatheringSession session, IDbTransaction transaction, ref bool IsSubsequent, ref string message)
        {
            // Handles a virtual presell return. It saves or replays the refund gathering voucher,
            // queues procDoShipmentBackForRVouch to create the return documents, and reads their
            // IDs back into the session. For the owe upload it pushes the data in two stages. A
            // failed stage sets step1 or step2 to -2 and stores the session for DealUnNormalVouch,
            // and those step values steer what a replay redoes.
            int iReceiveMethod = Tools.GetIntSysPara("ReceiveMethod");
            string strOnLineRetailVouchIDS = "";
            string strOnLineGathVouchIDS = "";

            bool ret = true;
            StringBuilder stb = new StringBuilder();

            #region  单据处理
            string fchrDepartmentID = Tools.GetStringSysPara("部门ID");
            string fchrEmployeeID = Tools.GetStringSysPara("选择的营业员ID");
            string fchrSquadID = Tools.GetStringSysPara("班次ID");
            string fchrReasonID = Tools.GetStringSysPara("退订原因ID");
            
            // Each parameter becomes a quoted SQL literal or the bare word NULL for the procedure
            // call: "D01" becomes 'D01', and an empty value becomes NULL.
            if (string.IsNullOrEmpty(fchrDepartmentID))
            {
                fchrDepartmentID = "NULL";
            }
            else
            {
                fchrDepartmentID = "'" + fchrDepartmentID + "'";
            }
            if (string.IsNullOrEmpty(fchrEmployeeID))
            {
                fchrEmployeeID = "NULL";
            }
            else
            {
                fchrEmployeeID = "'" + fchrEmployeeID + "'";
            }
            if (string.IsNullOrEmpty(fchrSquadID))
            {
                fchrSquadID = "NULL";
            }
            else
            {
                fchrSquadID = "'" + fchrSquadID + "'";
            }
            //退订原因
            if (string.IsNullOrEmpty(fchrReasonID))
            {
                fchrReasonID = "NULL";
            }
            else
            {
                fchrReasonID = "'" + fchrReasonID + "'";
            }
            // Voucher processing runs only when ReceiveMethod is 1.
            if (iReceiveMethod == 1)//本地批发
            {
                // A fresh save, or a replay where step2 is not -2 and the presell state is not
                // Determined, saves the refund voucher anew. Other replays bulk-copy the stored
                // gathering tables and, when step2 is -2, also the stored retail and PaymentWrite
                // tables.
                if (!isRepair || (session.step2 != -2 && session.PresellBillState != (int)PresellStatus.Determined))
                {
                    //现金退款
                    ret = SaveGatheringVouch(session, transaction, ref IsSubsequent, ref message);
                }
                else
                {
                    if (session.bulkDataSet.Tables.Contains("GatheringVouch"))
                    {
                        DataSet ds = new DataSet();
                        ds.Tables.Add(session.bulkDataSet.Tables["GatheringVouch"].Copy());
                        ds.Tables.Add(session.bulkDataSet.Tables["GatheringVouchDetail"].Copy());
                        try
                        {
                            SqlAccess.ExecuteSqlBulkCopy(transaction, SysPara.ConnectionString, ds);
                            ret = true;
                        }
                        catch (Exception ex)
                        {
                            message = ex.Message;
                            ret = false;
                        }
                    }
                    if (session.step2 == -2)
                    {
                        DataSet ds = new DataSet();
                        if (session.bulkDataSet.Tables.Contains("RetailVouch"))
                        {
                            ds.Tables.Add(session.bulkDataSet.Tables["RetailVouch"].Copy());
                        }
                        if (session.bulkDataSet.Tables.Contains("RetailVouchDetail"))
                        {
                            ds.Tables.Add(session.bulkDataSet.Tables["RetailVouchDetail"].Copy());
                        }
                        if (session.bulkDataSet.Tables.Contains("PaymentWrite"))
                        {
                            ds.Tables.Add(session.bulkDataSet.Tables["PaymentWrite"].Copy());
                        }
                        try
                        {
                            SqlAccess.ExecuteSqlBulkCopy(transaction, SysPara.ConnectionString, ds);
                            ret = true;
                        }
                        catch (Exception ex)
                        {
                            message = ex.Message;
                            ret = false;
                        }
                    }
                }
                // The procedure call is only queued in stb here and runs below. isAddNew is 1 only
                // for a replay with step2 equal to -2, and the isRepair argument is 0 during a
                // replay and 1 on a fresh save.
                if (ret)
                {
                    //实体预订单退订金保存退货单,收款单(与联机功能共用相同存储过程名,保证联机部分业务处理与单机部分一致).
                    stb.AppendFormat("Exec procDoShipmentBackForRVouch @fchrRetailVouchID='{0}',@fchrDepartmentID={1},@fchrEmployeeID={2},@fchrSquadID={3},@FCHRMAKER='{4}',@THGatheringVouchID='{5}',@isAddNew={6},@isRepair={7};",
                        session.retailVouchID,
                        fchrDepartmentID,
                        fchrEmployeeID,
                        fchrSquadID,
                        Tools.GetStringSysPara("操作员名称"),
                        session.gatheringVouchID,
                        isRepair && session.step2 == -2 ? "1" : "0", 
                        isRepair ? "0" : "1");
                    // Gift tokens are recorded against the refund voucher before the queued
                    // procedure runs.
                    if (!string.IsNullOrEmpty(session.gatheringVouchID))
                    {
                        //退款，预订退订完成
                        bool IsBack = session.payString.Equals("退");
                        ret = SaveGiftToken(transaction, session.gatheringVouchID, session.dtGridView, IsBack, 0, ref IsSubsequent, ref message);
                        if (!ret)
                        {
                            Logger.WriteLine("保存礼券 Err");
                            return ret;
                        }
                    }
                }
            }
            #endregion

            #region 更新交款单及单据退货状态
            DataSet dstable;
            try
            {
                dstable = null;
                #region try dataset
                try
                {
                    // Executes the queued batch on the transaction; any error returns false
                    // without setting message or IsSubsequent.
                    dstable = SqlAccess.ExecuteDataset(transaction, CommandType.Text, stb.ToString());
                }
                catch (Exception)
                {
                    ret = false;
                    return ret;
                }
                #endregion
                if (dstable != null && dstable.Tables.Count > 0)
                {
                    DataTable dtTables;
                    // Except in a replay with step2 equal to -2, the first row of the procedure's
                    // first result supplies, by column name, the new retail voucher ID and code
                    // and the refund voucher code and ID. The refund ID replaces gatheringVouchID,
                    // and both IDs go into the print data.
                    if (!isRepair || session.step2 != -2)
                    {
                        dtTables = dstable.Tables[0];
                        session.isVirtualPresellBack = true;
                        session.virtualRetailVouchID = Tools.GetStringColumnValue(dtTables.Rows[0]["零售单ID"]);
                        session.virtualRetailVouchCode = Tools.GetStringColumnValue(dtTables.Rows[0]["零售单号"]);
                        session.virtualGatheringBackCode = Tools.GetStringColumnValue(dtTables.Rows[0]["真实余额退款单号"]);
                        session.gatheringVouchNo = Tools.GetStringColumnValue(dtTables.Rows[0]["真实余额退款单号"]);
                        session.gatheringVouchID = Tools.GetStringColumnValue(dtTables.Rows[0]["真实余额退款ID"]);

                        #region 打印款单数据
                        if (session.sellBill == null)
                        {
                            session.sellBill = new MDLSellBill();
                        }
                        if (session.sellBill.virtualPresellBackData == null)
                        {
                            session.sellBill.virtualPresellBackData = new VirtualPresellBackData();
                        }
                        session.sellBill.virtualPresellBackData.RetailVouchID = session.virtualRetailVouchID;
                        session.sellBill.virtualPresellBackData.GatheringVouchID = session.gatheringVouchID;
                        #endregion
                        
                    }
                }

                #region 联机上传
                if (IsUploadOnline(session.oweCustomer))
                {
                    DataSet ds = new DataSet();

                    //交易单据上传互联网
                    string strSQL = "";
                    // In a replay with the back-system flag set, onLineDataSet starts empty.
                    if (isRepair && SysPara.IsBackSystemU8SCM())
                    {
                        session.onLineDataSet = new DataSet();
                    }
                    // Stage 1 uploads the retail voucher rows and runs on a fresh save or when the
                    // back-system flag is set. The rows are read on a separate connection, where
                    // WITH(NOLOCK) lets them be seen before commit.
                    if (!isRepair || SysPara.IsBackSystemU8SCM())
                    {
                        if (!string.IsNullOrEmpty(session.retailVouchID))
                        {
                            strSQL = string.Format("SELECT * FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';SELECT * FROM RetailVouchDetail WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';", session.retailVouchID);
                        }
                        SqlAccess.FillDataset(SysPara.ConnectionString,
                            CommandType.Text,
                            strSQL,
                            ds,
                            new string[] { "RetailVouch", "RetailVouchDetail" });
                        if (ds != null && ds.Tables.Count >= 2)
                        {
                            ds.Tables[0].TableName = "RetailVouch";
                            ds.Tables[1].TableName = "RetailVouchDetail";
                        }
                        session.bulkDataSet = ds;

                        // On failure, step1 becomes -2 and the session is stored. The method
                        // returns false both when storing succeeds and when it fails; the message
                        // is replaced only in the latter case.
                        ret = agent.UpdateOweRelations(transaction, 1, false, ref message);
                        if (!ret)
                        {
                            session.step1 = -2;
                            serializer.Serialize(session);
                            ret = agent.InsertSession();
                            if (!ret)
                            {
                                message = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0005, agent.strErrorMsg);
                                return ret;
                            }
                            else
                            {
                                return false;//销售系统方式更新也不需要上传交款单数据 
                            }
                        }
                        else
                        {
                            session.step1 = 1;
                        }
                    }

                    strSQL = "";
                    // Stage 2 reads the new retail voucher and the refund gathering voucher with
                    // its tokens and PaymentWrite rows; without both IDs, the query text is empty.
                    if (!string.IsNullOrEmpty(session.virtualRetailVouchID) && !string.IsNullOrEmpty(session.gatheringVouchID))
                    {
                        strSQL = string.Format("SELECT * FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';SELECT * FROM RetailVouchDetail WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';SELECT * FROM GatheringVouch WITH(NOLOCK) WHERE fchrGatheringVouchID='{1}';SELECT * FROM GatheringVouchDetail WITH(NOLOCK) WHERE fchrGatheringVouchID='{1}';SELECT * FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID='{1}';SELECT * FROM GatheringVouchGiftTokenDetail WITH(NOLOCK) WHERE fchrGatheringVouchGiftTokenID IN (SELECT fchrGatheringVouchGiftTokenID FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID = '{1}');SELECT * FROM PaymentWrite WITH(NOLOCK) WHERE fchrRetailVouchID='{0}' AND fchrGatheringVouchID='{1}';", session.virtualRetailVouchID, session.gatheringVouchID);
                    }
                    ds = new DataSet();

                    SqlAccess.FillDataset(SysPara.ConnectionString,
                        CommandType.Text,
                        strSQL,
                        ds,
                        new string[] { "RetailVouch", "RetailVouchDetail", "GatheringVouch", "GatheringVouchDetail" });
                    if (ds != null && ds.Tables.Count >= 2)
                    {
                        ds.Tables[0].TableName = "RetailVouch";
                        ds.Tables[1].TableName = "RetailVouchDetail";
                        if (ds.Tables.Count >= 4)
                        {
                            ds.Tables[2].TableName = "GatheringVouch";
                            ds.Tables[3].TableName = "GatheringVouchDetail";
                        }
                        if (ds.Tables.Count >= 6)
                        {
                            ds.Tables[4].TableName = "GatheringVouchGiftToken";
                            ds.Tables[5].TableName = "GatheringVouchGiftTokenDetail";
                        }
                        if (ds.Tables.Count >= 7)
                        {
                            ds.Tables[6].TableName = "PaymentWrite";
                        }
                    }
                    session.bulkDataSet = ds;

                    // Stage 2 is skipped only in a replay with step2 equal to -2 and no
                    // back-system flag; ret then keeps its earlier value.
                    if (SysPara.IsBackSystemU8SCM() || !isRepair || session.step2 != -2)
                    {
                        ret = agent.UpdateOweRelations(transaction, 1, false, ref message);
                    }
                    // A failed stage 2 sets step2 to -2 and stores the session, returning false as
                    // in stage 1.
                    if (!ret)
                    {
                        session.step2 = -2;
                        serializer.Serialize(session);
                        ret = agent.InsertSession();
                        if (!ret)
                        {
                            message = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0005, agent.strErrorMsg);
                            return ret;
                        }
                        else
                        {
                            return false;//销售系统方式更新也不需要上传交款单数据  
                        }
                    }
                    else
                    {
                        // After a successful replay, every retail and gathering voucher listed in
                        // onLineDataSet is flagged fbitExport = 1. For example, IDs a and b give
                        // UPDATE RetailVouch SET fbitExport=1 WHERE fchrRetailVouchID IN
                        // ('a','b'); both statements run as one batch. onLineDataSet must hold
                        // RetailVouch and GatheringVouch tables here.
                        if (isRepair)
                        {
                            foreach (DataRow row in session.onLineDataSet.Tables["RetailVouch"].Rows)
                            {
                                if (strOnLineRetailVouchIDS.Length > 0)
                                {
                                    strOnLineRetailVouchIDS += ",'" + row["fchrRetailVouchID"] + "'";
                                }
                                else
                                {
                                    strOnLineRetailVouchIDS += "'" + row["fchrRetailVouchID"] + "'";
                                }
                            }
                            foreach (DataRow row in session.onLineDataSet.Tables["GatheringVouch"].Rows)
                            {
                                if (strOnLineGathVouchIDS.Length > 0)
                                {
                                    strOnLineGathVouchIDS += ",'" + row["fchrGatheringVouchID"] + "'";
                                }
                                else
                                {
                                    strOnLineGathVouchIDS += "'" + row["fchrGatheringVouchID"] + "'";
                                }
                            }
                            if (strOnLineRetailVouchIDS.Length > 0)
                            {
                                strOnLineRetailVouchIDS = string.Format("UPDATE RetailVouch SET fbitExport=1 WHERE fchrRetailVouchID IN ({0});", strOnLineRetailVouchIDS);
                            }
                            if (strOnLineGathVouchIDS.Length > 0)
                            {
                                strOnLineGathVouchIDS = string.Format("UPDATE GatheringVouch SET fbitExport=1 WHERE fchrGatheringVouchID IN ({0});", strOnLineGathVouchIDS);
                            }
                            strOnLineRetailVouchIDS += strOnLineGathVouchIDS;
                            if (strOnLineRetailVouchIDS.Length > 0)
                            {
                                SqlAccess.ExecuteNonQuery(transaction, CommandType.Text, strOnLineRetailVouchIDS);
                            }
                        }

                    }
                }
                #endregion
            }
            catch (Exception ex)
            {
                // Errors after the batch set IsSubsequent, and a SqlException's message is wrapped
                // with its ErrorCode in RES_STR_INFO_0003.
                ret = false;
                IsSubsequent = true;
                message = ex.Message;
                if (ex is SqlException)
                {
                    int errorNumber = (ex as SqlException).ErrorCode;
                    message = string.Format(UFIDA_Retail_Business_Data.RES_STR_INFO_0003, message, errorNumber.ToString());
                }
                Logger.WriteLine(ex.ToString());
            }
            return ret;
            #endregion
        }
        #endregion
        #endregion
    }
}
