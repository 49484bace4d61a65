/*
 * Saves a payment within a database transaction passed in by the caller, in two ways. One is a
 * full refund that cancels a sale and reverses the whole bill. The other is a normal sale save,
 * which runs a fixed chain: gathering voucher, retail-voucher link, VIP point payment and accrual,
 * online point sync, stock, stored-value cards, gift tokens and credit-customer write-off. Each
 * step returns a bool; the chain logs and stops at the first false, and the ref IsSubsequent flag
 * is handed through every step. Form state such as m_sRetailVouchID, m_sGatheringVouchID,
 * gatheringData and the grid's DataTable extended properties "GiftTokenCodeData" and
 * "GatheringVouchChangeNo" is read throughout. The two public helpers use that grid data to query
 * serial-number status and to decide whether gift tokens may be taken offline.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Text;
using System.Windows.Forms;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Common;
using UFIDA.Retail.GatheringReceipt.business;
using UFIDA.Retail.Utility;
using UFIDA.Retail.VipDoWith;
using System.Data;

using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Data.Classes;

namespace UFIDA.Retail.GatheringReceipt
{
    public partial class FormPay : UFIDA.Retail.Components.UFormBaseNew, UFIDA.Retail.Interfaces.ICheckableForm//实现接口，以便允许其他模块调用
    {
        /// <summary>
        ///  客户退订/契约，退回商品，并全额退单
        /// </summary>
        /// <param name="IsSubsequent"></param>
        /// <param name="isUpdate"></param>
        /// <param name="objITransaction"></param>
        /// <returns></returns>
        private bool DoShimentBackForGTypeVouch(IDbTransaction objITransaction, ref bool IsSubsequent, bool isUpdate)
        {
            // Only the value 1 of this system parameter enables the refund step below; any other
            // value leaves strSql empty, and no gathering voucher is saved here.
            int intShipmentBalance = Tools.GetIntSysPara("ReceiveMethod");  //发货余额处理方式

            bool ret = true;
            StringBuilder strSql = new StringBuilder();
            string strDepartmentID = Tools.GetStringSysPara("部门ID");
            string strEmployeeID = Tools.GetStringSysPara("选择的营业员ID");
            string strSquadId = Tools.GetStringSysPara("班次ID");
            string strBackReasonId = Tools.GetStringSysPara("退订原因ID");
            // Each of the four parameters becomes a SQL literal: an empty value becomes the bare
            // word NULL, otherwise it is passed through EscapeSqlText and wrapped in quotes. For
            // example, a department ID D01 becomes 'D01'. This is why {1}..{3} in the format
            // string below have no quotes of their own.
            if (string.IsNullOrEmpty(strDepartmentID))
            {
                strDepartmentID = "NULL";
            }
            else
            {
                strDepartmentID = "'" + EscapeSqlText(strDepartmentID) + "'";
            }

            if (string.IsNullOrEmpty(strEmployeeID))
            {
                strEmployeeID = "NULL";
            }
            else
            {
                strEmployeeID = "'" + EscapeSqlText(strEmployeeID) + "'";
            }

            if (string.IsNullOrEmpty(strSquadId))
            {
                strSquadId = "NULL";
            }
            else
            {
                strSquadId = "'" + EscapeSqlText(strSquadId) + "'";
            }
            if (string.IsNullOrEmpty(strBackReasonId))
            {
                strBackReasonId = "NULL";
            }
            else
            {
                strBackReasonId = "'" + EscapeSqlText(strBackReasonId) + "'";
            }
            // The procedure call is composed only after SaveGatheringVouch succeeds, so it runs
            // after the gathering voucher rows exist in the same transaction.
            if (intShipmentBalance == 1)         //全部退款
            {
                ret = SaveGatheringVouch(objITransaction, ref IsSubsequent);
                if (ret)
                {
                    // Placeholders {0}, {4} and {5} are quoted in the format itself, while
                    // {1}..{3} take the ready-made literals built above, so a missing employee ID
                    // reaches the procedure as SQL NULL rather than the text 'NULL'.
                    strSql.AppendFormat("Exec procDoShipmentBackForRVouch " +
                                        "@fchrRetailVouchID='{0}'," +
                                        "@fchrDepartmentID={1}," +
                                        "@fchrEmployeeID={2}," +
                                        "@fchrSquadID={3}," +
                                        "@FCHRMAKER='{4}'," +
                                        "@THGatheringVouchID='{5}';",
                                        EscapeSqlText(m_sRetailVouchID),
                                        strDepartmentID,
                                        strEmployeeID,
                                        strSquadId, EscapeSqlText(Tools.GetStringSysPara("操作员名称")),
                                        EscapeSqlText(m_sGatheringVouchID));



                    //保存礼券

                    if (!string.IsNullOrEmpty(m_sGatheringVouchID))
                    {
                        // blnIsBack is true only when PayString is exactly "退". A failure here
                        // returns before the procedure statement is ever executed.
                        UFIDA.Retail.GatheringReceipt.business.BusinesOperate businesOperate = new BusinesOperate();
                        bool blnIsBack = PayString.Equals("退");
                        ret = businesOperate.SaveGiftToken(objITransaction, m_sGatheringVouchID, myGridView.DataSource as DataTable, blnIsBack, 0, ref IsSubsequent);
                        if (!ret)
                        {
                            Logger.WriteLine("保存礼券 Err");
                            return ret;
                        }
                    }
                }
            }

            try
            {
                DataSet data = null;
                try
                {
                    // This inner catch returns false without logging and without setting
                    // IsSubsequent, unlike the outer catch.
                    data = SqlAccess.ExecuteDataset(objITransaction, CommandType.Text, strSql.ToString());
                }
                catch (Exception)
                {
                    ret = false;
                    return ret;
                }
                // The first row of the procedure's first result set describes the refund
                // documents. Its refund gathering ID overwrites m_sGatheringVouchID, so the second
                // write-off query below uses the new refund voucher, not the one saved earlier. If
                // the table has no rows, indexing Rows[0] throws and the outer catch returns
                // false.
                if (data != null && data.Tables.Count > 0)
                {
                    DataTable dt = data.Tables[0];
                    IsVirtualPresellBack = true;//这是虚销退回
                    if (virtualPresellBackData == null)
                    {
                        // Created lazily so an instance already held by the form is reused and
                        // only its fields are replaced.
                        virtualPresellBackData = new VirtualPresellBackData();
                    }
                    virtualPresellBackData.RetailVouchID = Tools.GetStringColumnValue(dt.Rows[0]["零售单ID"]);
                    virtualPresellBackData.RetailVouchCode = Tools.GetStringColumnValue(dt.Rows[0]["零售单号"]);
                    virtualPresellBackData.RealGatheringBackCode = Tools.GetStringColumnValue(dt.Rows[0]["真实余额退款单号"]);
                    m_sGatheringReceiptNo = Tools.GetStringColumnValue(dt.Rows[0]["真实余额退款单号"]);
                    m_sGatheringVouchID = Tools.GetStringColumnValue(dt.Rows[0]["真实余额退款ID"]);
                }
                // Credit write-off runs only when both system switches are on and the customer has
                // an OweCustID. The inner condition also requires either the customer's IsControl
                // flag or a non-empty StoreCreditValue parameter.
                if (Tools.GetBoolSysPara("IsOweSale") && Tools.GetBoolSysPara("IsCreditManage") && oweCustomer != null && !string.IsNullOrEmpty(oweCustomer.OweCustID))//判断是不是欠款客户
                {
                    if (oweCustomer.IsControl || !string.IsNullOrEmpty(Tools.GetStringSysPara("StoreCreditValue")))
                    {
                        strSql = new StringBuilder();
                        if (!string.IsNullOrEmpty(m_sRetailVouchID))
                        {
                            // Loads the header and detail of the original retail voucher that is
                            // being returned.
                            strSql.AppendFormat(@"SELECT * FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';SELECT * FROM RetailVouchDetail WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';",
                                                EscapeSqlText(m_sRetailVouchID));
                        }

                        DataSet dsRVGV = new DataSet();

                        // FillDataset opens its own connection from SysPara.ConnectionString
                        // instead of using objITransaction. The NOLOCK hints let that separate
                        // connection read rows the open transaction has written but not yet
                        // committed.
                        SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text,
                                                  strSql.ToString(),
                                                  dsRVGV,
                                                  new string[] { "RetailVouch", "RetailVouchDetail" });
                        // Tables are renamed by position so UpdateOweRelations can find them by
                        // name whatever names the fill produced.
                        if (dsRVGV != null && dsRVGV.Tables.Count >= 2)
                        {
                            dsRVGV.Tables[0].TableName = "RetailVouch";
                            dsRVGV.Tables[1].TableName = "RetailVouchDetail";
                        }
                        // First write-off pass: the original retail voucher, in NewSalesBill mode,
                        // with TotalRealMoney converted to decimal.
                        ret = BusinessHelper.UpdateOweRelations(objITransaction, oweCustomer, dsRVGV, OweRelationMode.NewSalesBill, Convert.ToDecimal(TotalRealMoney));

                        //虚销退款
                        strSql = new StringBuilder();
                        // The second query is keyed by the refund retail voucher from the
                        // procedure result and the refund gathering voucher. It returns up to
                        // seven tables: retail header and detail, gathering header and detail,
                        // gift-token header and detail (detail found through a subquery on the
                        // header), and PaymentWrite rows linking the two vouchers.
                        if (!string.IsNullOrEmpty(virtualPresellBackData.RetailVouchID) && !string.IsNullOrEmpty(m_sGatheringVouchID))
                        {
                            strSql.AppendFormat(@"SELECT * FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';SELECT * FROM RetailVouchDetail WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';" +
													"SELECT * FROM GatheringVouch WITH(NOLOCK) WHERE fchrGatheringVouchID='{1}';SELECT * FROM GatheringVouchDetail WITH(NOLOCK) WHERE fchrGatheringVouchID='{1}';" +
                                                    "SELECT * FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID='{1}';SELECT * FROM GatheringVouchGiftTokenDetail WITH(NOLOCK) WHERE fchrGatheringVouchGiftTokenID IN (SELECT fchrGatheringVouchGiftTokenID FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID = '{1}');" +
													"SELECT * FROM PaymentWrite WITH(NOLOCK) WHERE fchrRetailVouchID='{0}' AND fchrGatheringVouchID='{1}';",
                                                    EscapeSqlText(virtualPresellBackData.RetailVouchID), EscapeSqlText(m_sGatheringVouchID));
                        }
                        
                        dsRVGV = new DataSet();

                        // Only four table names are mapped here; tables five to seven are named by
                        // the count checks that follow.
                        SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text,
                                                  strSql.ToString(),
                                                  dsRVGV,
                                                  new string[] { "RetailVouch", "RetailVouchDetail", "GatheringVouch", "GatheringVouchDetail" });
                        // Names are assigned by how many tables came back. For example, with 2
                        // tables only the retail names are set, and with 7 tables all seven are
                        // set, the last being PaymentWrite.
                        if (dsRVGV != null && dsRVGV.Tables.Count >= 2)
                        {
                            dsRVGV.Tables[0].TableName = "RetailVouch";
                            dsRVGV.Tables[1].TableName = "RetailVouchDetail";
                            if (dsRVGV.Tables.Count >= 4)
                            {
                                dsRVGV.Tables[2].TableName = "GatheringVouch";
                                dsRVGV.Tables[3].TableName = "GatheringVouchDetail";
                            }

                            if (dsRVGV.Tables.Count >= 6)
                            {
                                dsRVGV.Tables[4].TableName = "GatheringVouchGiftToken";
                                dsRVGV.Tables[5].TableName = "GatheringVouchGiftTokenDetail";
                            }

                            if (dsRVGV.Tables.Count >= 7)
                            {
                                dsRVGV.Tables[6].TableName = "PaymentWrite";
                            }
                        }
                        // The second pass's result becomes the method's return value.
                        ret = BusinessHelper.UpdateOweRelations(objITransaction, oweCustomer, dsRVGV, OweRelationMode.NewSalesBill, Convert.ToDecimal(TotalRealMoney));
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception in the write-off phase sets IsSubsequent to true and returns
                // false. For a SqlException, its ErrorCode is added to the logged message.
                ret = false;
                IsSubsequent = true;
                string message = ex.Message;
                if (ex is SqlException)
                {
                    message = message + "\n错误号码：" + (ex as SqlException).ErrorCode;
                }
                Logger.WriteLine(message);
            }
            return ret;
        }
        /// <summary>
        /// 保存销售单，执行销售单收款的过程。针对：销售、换货、退订(不退款)
        /// </summary>
        /// <param name="objITransaction">事务对象</param>
        /// <param name="retailVouchID">零售单ID</param>
        /// <returns>保存是否成功</returns>
        private bool SaveSellBill(IDbTransaction objITransaction, ref bool IsSubsequent, bool isUpdate)
        {
            // Steps run in a fixed order on the same transaction, and each failure logs and
            // returns false so later steps are not attempted. The gathering voucher must exist
            // first because gatheringData.gatheringVouchID links every later step.
            bool ret = false;

            //先保存收款单及其明细
            ret = SaveGatheringVouch(objITransaction, ref IsSubsequent);
            // A failed gathering save stops the chain before the retail voucher is touched.
            if (!ret)
            {
                Logger.WriteLine("SaveGatheringVouch 保存收款单 Err"); return ret;
            }

            // 3. 更新零售单主表上的收款ID           
            ret = UpdateRetailVouchForGatheringVouchID(gatheringData.gatheringVouchID, objITransaction, ref IsSubsequent);
            if (!ret)
            {
                Logger.WriteLine("UpdateRetailVouchForGatheringVouchID 三、修改零售单主表上的收款ID Err");
                return ret;
            }


            // Points the customer spent as payment are deducted online before PointDispose works
            // out the points earned on this voucher.
            ret = SaleByVIPPoint(objITransaction, gatheringData.retailVouchID);
            if (!ret)
            {
                Logger.WriteLine("FormPay.SaleByVIPPoint出错，收款人收款时积分抵款错误。");
                return ret;
            }

            // PointDispose fills CurrentPoint, VipConsumerID, GatheringMoney and the other fields
            // used by the online sync below. A non-zero CurrentPoint is also written locally
            // through SetVipPoint.
            VIPPointRule objVipDoWith = new VIPPointRule();
            ret = objVipDoWith.PointDispose(gatheringData.retailVouchID, objITransaction, gatheringData.PresellBillState, ref IsSubsequent);

            if (!ret)
            {
                Logger.WriteLine("objVipDoWith VIP积分 Err");
                return ret;
            }
            if (objVipDoWith.CurrentPoint != 0)
            {
                ret = BusinessHelper.SetVipPoint(objITransaction, objVipDoWith.VipConsumerID, objVipDoWith.CurrentPoint, "零售单保存后");
            }

            //积分抵款并更新本地零售单VIP积分标识
            if (ret == false)
            {
                return ret;
            }

            //积分兑换
            if (string.IsNullOrEmpty(objVipDoWith.VipConsumerID) == false)
            {
                if (VIPOnlineOperater.IsVIPOnline())
                {
                    if (VIPOnlineOperater.IsConnecttion())
                    {
                        string strSql = "";
                        // The sync record takes its id from m_sRetailVouchID and its amounts and
                        // card data from the PointDispose results.
                        List<UFIDA.Retail.Business.Common.VIPOnlineOperater.SaveData> savePointData = new List<UFIDA.Retail.Business.Common.VIPOnlineOperater.SaveData>();
                        UFIDA.Retail.Business.Common.VIPOnlineOperater.SaveData sData = new VIPOnlineOperater.SaveData();
                        sData.gatheringMoney = objVipDoWith.GatheringMoney.ToString();
                        sData.storeDefineID = UFIDA.Retail.Common.Tools.GetStringSysPara("StoreId");
                        sData.storeName = UFIDA.Retail.Common.Tools.GetStringSysPara("StoreName");
                        sData.vipConsumerID = objVipDoWith.VipConsumerID;
                        sData.vipCardCode = objVipDoWith.VipCardCode;
                        sData.isNegative = objVipDoWith.IsNegative;
                        sData.point = objVipDoWith.CurrentPoint.ToString();
                        sData.id = m_sRetailVouchID;
                        sData.code = objVipDoWith.RetailVouchCode;
                        sData.lastConsumerTime = objVipDoWith.LastConsumerTime;
                        savePointData.Add(sData);
                        int resultDB = 0;
                        // With SET NOCOUNT OFF, ExecuteNonQuery returns the number of affected
                        // rows. For negative points, fbitCalcVIP is set to 1. Otherwise the column
                        // is assigned to itself, which changes nothing but still counts the row.
                        // Either way, resultDB is 1 when the voucher row exists and 0 when it does
                        // not, and the sync below needs it to be above 0.
                        if (objVipDoWith.CurrentPoint < 0)
                        {
                            strSql = string.Format("SET NOCOUNT OFF;UPDATE RetailVouch SET fbitCalcVIP=1 WHERE fchrRetailVouchID ='{0}'",
                                                    EscapeSqlText(gatheringData.retailVouchID));
                            resultDB = SqlAccess.ExecuteNonQuery(objITransaction, CommandType.Text, strSql);
                        }
                        else
                        {
                            strSql = string.Format("SET NOCOUNT OFF;UPDATE RetailVouch SET fbitCalcVIP=fbitCalcVIP WHERE fchrRetailVouchID ='{0}'",
                                                    EscapeSqlText(gatheringData.retailVouchID));
                            resultDB = SqlAccess.ExecuteNonQuery(objITransaction, CommandType.Text, strSql);
                        }
                        if (resultDB > 0)
                        {
                            string msg = "";
                            // Negative point changes are sent with the blocking SavePoint; zero or
                            // positive changes go through SavePointAsync.
                            if (objVipDoWith.CurrentPoint < 0)
                            {
                                VIPOnlineOperater.SavePoint(savePointData, ref msg);
                            }
                            else
                            {
                                VIPOnlineOperater.SavePointAsync(savePointData, ref msg);
                            }

                            if (ret == false)
                            {
                                RetailMessageBox.ShowExclamation(msg);
                                return ret;
                            }


                            // After the sync, the local VIP point figure is refreshed within the
                            // transaction; any text returned in msg is shown and turns the result
                            // to false.
                            msg = "";
                            VIPOnlineOperater.RefreshVipPoint(objITransaction, objVipDoWith.VipConsumerID, ref msg);
                            if (msg.Length > 0)
                            {
                                RetailMessageBox.ShowInformation(msg);
                                ret = false;
                            }
                        }
                    }
                    else
                    {
                        // Online VIP mode without a connection fails the save with the disconnect
                        // message.
                        RetailMessageBox.ShowExclamation(WSOnlineAgent.DisConnectMsg);
                        ret = false;
                        if (ret == false)
                        {
                            return ret;
                        }

                    }
                }
            }

            //调整库存
            ret = AdjustStock(gatheringData.retailVouchID, objITransaction, ref IsSubsequent);
            // A stock adjustment failure stops the chain before stored-value cards, gift tokens or
            // write-off are processed.
            if (!ret)
            {
                Logger.WriteLine("AdjustStock 调整库存 Err");
                return ret;
            }

            // isBack is true for a "退" payment, an all-items return, PresellBillState 5 or 6, or a
            // call from another module (IsModelCall). It chooses the ShipmentBack card operation
            // instead of SaveRetailVouch.
            bool isBack = false;
            if (gatheringData.payString == "退" || gatheringData.IsAllBackItem || gatheringData.PresellBillState == 5 || gatheringData.PresellBillState == 6 || gatheringData.IsModelCall)
            {
                isBack = true;
            }

            // 4.储值卡收款及其处理
            if ((gatheringData.TotalRealMoney != 0 || gatheringData.oweCustomer == null || string.IsNullOrEmpty(gatheringData.oweCustomer.OweCustID)))
            {
                {
                    // This block is skipped only for a credit customer with an OweCustID and zero
                    // TotalRealMoney. Consume notes are inserted inside the transaction first,
                    // then ConsumeOperator handles the cards.
                    if (gatheringData.savingCards != null)
                    {
                        BusinesOperate objBusinesOperate = new BusinesOperate();
                        ret = objBusinesOperate.InsertSavingCardConsumeNote(objITransaction, gatheringData.gatheringVouchID, gatheringData.savingCards, isBack, ref IsSubsequent);
                    }
                    if (!ret)
                    {
                        Logger.WriteLine("FormPay.InsertSavingCardConsumeNote 保存储值卡结算信息 Err"); return ret;
                    }
                    string erroeMsg = "";
                    SavingCardOperator objSavingCardOperator = new SavingCardOperator();
                    // ConsumeOperator runs only when at least one card is present; with no cards,
                    // ret keeps the value from the insert step.
                    if (gatheringData.savingCards.Count > 0)
                    {
                        if (isBack)
                        {
                            ret = objSavingCardOperator.ConsumeOperator(SavingCardOperator.OperateType.ShipmentBack, gatheringData.savingCards,
                                gatheringData.gatheringVouchID, gatheringData.GatheringDetailID, ref erroeMsg);
                        }
                        else
                        {
                            ret = objSavingCardOperator.ConsumeOperator(SavingCardOperator.OperateType.SaveRetailVouch, gatheringData.savingCards,
                                gatheringData.gatheringVouchID, gatheringData.GatheringDetailID, ref erroeMsg);
                        }
                    }
                    if (!ret)
                    {
                        Logger.WriteLine("ConsumeOperator 储值卡收款处理  如过之前操作成功 和管理端进行交互  Err");
                        return ret;
                    }
                }

            }

            //保存礼券
            if (!string.IsNullOrEmpty(gatheringData.gatheringVouchID))
            {
                // Gift tokens come from the grid table captured in gatheringData.dtGridView.
                // blnIsBack here depends only on payString, not on the wider isBack rule above.
                BusinesOperate businesOperate = new BusinesOperate();

                bool blnIsBack = gatheringData.payString.Equals("退");
                ret = businesOperate.SaveGiftToken(objITransaction, gatheringData.gatheringVouchID, gatheringData.dtGridView, blnIsBack, 0, ref IsSubsequent);
                if (!ret)
                {
                    Logger.WriteLine("保存礼券 Err");
                    return ret;
                }
            }

            // 结算完欠款时，必须对欠款客户信息中的金额节点进行变更
            if (Tools.GetBoolSysPara("IsOweSale") && Tools.GetBoolSysPara("IsCreditManage") && gatheringData.oweCustomer != null && !string.IsNullOrEmpty(gatheringData.oweCustomer.OweCustID))//判断是不是欠款客户
            {
                // Same gate as in the refund path: both credit switches on, a customer with an
                // OweCustID, and either IsControl or a StoreCreditValue parameter.
                if (gatheringData.oweCustomer.IsControl || !string.IsNullOrEmpty(Tools.GetStringSysPara("StoreCreditValue")))
                {
                    // With a gathering voucher, six SELECTs are built; without one, only the
                    // retail header and detail. PaymentWrite is added as a seventh result only
                    // when both IDs are present. For example, with an empty gatheringVouchID the
                    // dataset holds 2 tables.
                    string s = "";
                    if (!string.IsNullOrEmpty(gatheringData.gatheringVouchID))
                    {
                        s = string.Format(@"SELECT * FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';SELECT * FROM RetailVouchDetail WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';" +
                            "SELECT * FROM GatheringVouch WITH(NOLOCK) WHERE fchrGatheringVouchID='{1}';SELECT * FROM GatheringVouchDetail WITH(NOLOCK) WHERE fchrGatheringVouchID='{1}';" +
                                          "SELECT * FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID='{1}';SELECT * FROM GatheringVouchGiftTokenDetail WITH(NOLOCK) WHERE fchrGatheringVouchGiftTokenID IN (SELECT fchrGatheringVouchGiftTokenID FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID = '{1}');",
                                          EscapeSqlText(gatheringData.retailVouchID), EscapeSqlText(gatheringData.gatheringVouchID));
                    }
                    else
                    {
                        s = string.Format(@"SELECT * FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';SELECT * FROM RetailVouchDetail WITH(NOLOCK) WHERE fchrRetailVouchID='{0}';",
                                          EscapeSqlText(gatheringData.retailVouchID));
                    }
                    if (!string.IsNullOrEmpty(gatheringData.gatheringVouchID) && !string.IsNullOrEmpty(gatheringData.retailVouchID))
                    {
                        s += string.Format("SELECT * FROM PaymentWrite WITH(NOLOCK) WHERE fchrRetailVouchID='{0}' AND fchrGatheringVouchID='{1}';",
                                        EscapeSqlText(gatheringData.retailVouchID), EscapeSqlText(gatheringData.gatheringVouchID));
                    }

                    DataSet dsRVGV = new DataSet();

                    // The fill runs on its own connection, reading with NOLOCK, as in the refund
                    // path; table names are then fixed by count.
                    SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text,
                                              s,
                                              dsRVGV,
                                              new string[] { "RetailVouch", "RetailVouchDetail", "GatheringVouch", "GatheringVouchDetail" });
                    if (dsRVGV != null && dsRVGV.Tables.Count >= 2)
                    {
                        dsRVGV.Tables[0].TableName = "RetailVouch";
                        dsRVGV.Tables[1].TableName = "RetailVouchDetail";
                        if (dsRVGV.Tables.Count >= 4)
                        {
                            dsRVGV.Tables[2].TableName = "GatheringVouch";
                            dsRVGV.Tables[3].TableName = "GatheringVouchDetail";
                        }

                        if (dsRVGV.Tables.Count >= 6)
                        {
                            dsRVGV.Tables[4].TableName = "GatheringVouchGiftToken";
                            dsRVGV.Tables[5].TableName = "GatheringVouchGiftTokenDetail";
                        }

                        if (dsRVGV.Tables.Count >= 7)
                        {
                            dsRVGV.Tables[6].TableName = "PaymentWrite";
                        }
                    }
                    // Write-off uses NewSalesBill mode with the bill's TotalRealMoney as a
                    // decimal.
                    ret = BusinessHelper.UpdateOweRelations(objITransaction, gatheringData.oweCustomer, dsRVGV, OweRelationMode.NewSalesBill, Convert.ToDecimal(gatheringData.TotalRealMoney));
                }
            }

            // Every earlier failure has already returned, so a false value here can only come from
            // UpdateOweRelations.
            if (!ret)
            {
                Logger.WriteLine("更新核销关系 Err");
                return ret;
            }

            return ret;
        
        }


        protected bool SaleByVIPPoint(IDbTransaction objITransaction, string retailVouchID)
        {
            // The voucher is read on a separate connection, not objITransaction; the transaction
            // is used only when the local point balance is refreshed.
            string strRetailVouchID = retailVouchID;
            string strVipConsumerID = "";
            string strVipCardCode = "";
            double pointPay, moneyPay;
            string retailVouchCode = "";
            string vipConsumerName;
            string strSql;
            DataTable dtVIPCashTrade;
            try
            {
                // The flotPointPay>0 filter means a voucher without a point payment returns no
                // row, and the method returns true with nothing to do. The LEFT JOIN keeps the row
                // even when no VipConsumer matches, and the name is then empty.
                strSql = "SELECT fchrCode,RetailVouch.fchrvipconsumerid,fnarvipcardcode,flotPointPay,flotPointPayMoney,VipConsumer.fnarconsumername FROM RetailVouch WITH(NOLOCK) LEFT JOIN VipConsumer WITH(NOLOCK) ON RetailVouch.fchrVipConsumerID = VipConsumer.fchrVipConsumerID WHERE fchrRetailVouchID='" + EscapeSqlText(retailVouchID) + "' AND flotPointPay>0";
                dtVIPCashTrade = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(UFIDA.Retail.Common.SysPara.ConnectionString, strSql);
                if (dtVIPCashTrade == null || dtVIPCashTrade.Rows.Count == 0)
                {
                    return true;
                }
                strVipConsumerID = dtVIPCashTrade.Rows[0]["fchrvipconsumerid"].ToString();
                strVipCardCode = dtVIPCashTrade.Rows[0]["fnarvipcardcode"].ToString();
                pointPay = Tools.GetDblColumnValue(dtVIPCashTrade.Rows[0]["flotPointPay"]);
                moneyPay = Tools.GetDblColumnValue(dtVIPCashTrade.Rows[0]["flotPointPayMoney"]);
                retailVouchCode = Tools.GetStringColumnValue(dtVIPCashTrade.Rows[0]["fchrCode"]);
                vipConsumerName = Tools.GetStringColumnValue(dtVIPCashTrade.Rows[0]["fnarconsumername"]);
            }
            catch (Exception ex)
            {
                // A query error is logged and reported as failure without contacting the online
                // service.
                Logger.WriteLine(ex.Message);
                return false;
            }

            List<UFIDA.Retail.Business.Common.VIPOnlineOperater.SaveData> savePointData = new List<UFIDA.Retail.Business.Common.VIPOnlineOperater.SaveData>();
            UFIDA.Retail.Business.Common.VIPOnlineOperater.SaveData sData = new VIPOnlineOperater.SaveData();
            // Points spent are always sent as a negative value whatever sign is stored. For
            // example, 120 or -120 both become "-120".
            sData.point = (0-Math.Abs(pointPay)).ToString();
            sData.code = retailVouchCode;
            sData.vipConsumerID = strVipConsumerID;
            sData.vipCardCode = strVipCardCode;
            sData.storeDefineID = UFIDA.Retail.Common.Tools.GetStringSysPara("StoreId");
            sData.storeName = UFIDA.Retail.Common.Tools.GetStringSysPara("StoreName");
            // The "R" round-trip format keeps the full double value, so 12.3 is sent as "12.3" and
            // not a rounded text.
            sData.pointPayMoney = moneyPay.ToString("R");
            sData.id = strRetailVouchID;
            savePointData.Add(sData);
            string msg = "";
            // On a failed online point payment, the consumer-name message plus the service's msg
            // is shown and false is returned, which stops SaveSellBill.
            bool result = VIPOnlineOperater.PointPay(savePointData, ref msg);
            if (result == false)
            {
                RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0198, vipConsumerName) + msg);//小店积分处理失败
            }
            else
            {

                // After success, the local point balance is refreshed in the transaction; any
                // message it returns is shown and the result becomes false.
                msg = "";
                VIPOnlineOperater.RefreshVipPoint(objITransaction, strVipConsumerID, ref msg);
                if (msg.Length > 0)
                {
                    RetailMessageBox.ShowInformation(msg);
                    result = false;
                }
            }
            return result;
        }
        /// <summary>
        /// By纪录号获取串号XML
        /// </summary>
        /// <returns></returns>
        public string GetSerialNoXml()
        {
            // Needs the grid's DataSource to be a DataTable carrying a "GiftTokenCodeData"
            // extended property; otherwise the empty string is returned.
            if (myGridView != null && myGridView.DataSource != null && (myGridView.DataSource as System.Data.DataTable).ExtendedProperties.ContainsKey("GiftTokenCodeData"))
            {
                System.Data.DataTable sn = (myGridView.DataSource as System.Data.DataTable).ExtendedProperties["GiftTokenCodeData"] as System.Data.DataTable;
                if (sn != null && sn.Rows.Count > 0)
                {
                    // A negative TotalOweMoney or a receipt type of "退货单" marks the codes as
                    // returned; every other case marks them as sold.
                    SNOperationType snType = this.TotalOweMoney < 0 || m_sReceiptType == "退货单" ? SNOperationType.Return : SNOperationType.Sold;

                    // The request table has all columns typed as string. Each token code is sent
                    // as fchrSN, with rate, discount and real amount set to 0 and fbitSN copied
                    // from the source row.
                    System.Data.DataTable dtSN = new System.Data.DataTable();
                    dtSN.Columns.Add("fchrItemID", typeof(string));
                    dtSN.Columns.Add("fchrSN", typeof(string));
                    dtSN.Columns.Add("flotRate", typeof(string));
                    dtSN.Columns.Add("flotDiscount", typeof(string));
                    dtSN.Columns.Add("flotRealAmount", typeof(string));
                    dtSN.Columns.Add("fbitSN", typeof(string));
                    for (int i = 0; i < sn.Rows.Count; i++)
                    {
                        DataRow row = dtSN.NewRow();
                        row["fchrItemID"] = sn.Rows[i]["fchrItemID"];
                        row["fchrSN"] = sn.Rows[i]["fchrGiftTokenCode"];
                        row["flotRate"] = 0;
                        row["flotDiscount"] = 0;
                        row["flotRealAmount"] = 0;
                        row["fbitSN"] = sn.Rows[i]["fbitSN"];
                        dtSN.Rows.Add(row);
                    }
                    dtSN.AcceptChanges();

                    if (dtSN.Rows.Count == 0) { return ""; }

                    string msg = "";
                    // The service result string is returned as is; the original code table sn is
                    // passed along with the request table.
                    return SNOnlineOperator.GetSetSNStatus(snType,
                                                    UFIDA.Retail.Common.Tools.GetStringSysPara("AccountId"),
                                                    UFIDA.Retail.Common.Tools.GetStringSysPara("StoreId"),
                                                    VipConsumerID,
                                                    BillDate,
                                                    dtSN,
                                                    ref msg, sn);
                }
            }
            // Reached when the grid has no token code data or the table has no rows.
            return "";
        }
        /// <summary>
        /// 获取脱机状态
        /// </summary>
        public bool GetOffLineState(ref int offLine)
        {
            // offLine is written only when the connection is down and there is token or
            // change-number data. In every other case it keeps the caller's value and the method
            // returns true.
            DataTable sn = null;
            DataTable changeNoData = null;
            if (myGridView != null && myGridView.DataSource != null)
            {
                if ((myGridView.DataSource as System.Data.DataTable).ExtendedProperties.ContainsKey("GiftTokenCodeData"))
                {
                    sn = (myGridView.DataSource as System.Data.DataTable).ExtendedProperties["GiftTokenCodeData"] as System.Data.DataTable;
                }
                if ((myGridView.DataSource as System.Data.DataTable).ExtendedProperties.ContainsKey("GatheringVouchChangeNo"))
                {
                    changeNoData = (myGridView.DataSource as System.Data.DataTable).ExtendedProperties["GatheringVouchChangeNo"] as System.Data.DataTable;
                }

                // The connection is checked only when the grid holds gift-token codes or
                // change-number rows.
                if ((sn != null && sn.Rows.Count > 0) || (changeNoData != null && changeNoData.Rows.Count > 0))
                {
                    if (!BusinessHelper.IsConnecttion())
                    {
                        if (sn != null && sn.Rows.Count > 0)
                        {
                            // Any electronic gift token (fbitElecGift = 1) forces failure while
                            // offline, whatever the GiftTokenOffLine setting says.
                            System.Data.DataRow[] rows = sn.Select("fbitElecGift = 1");
                            if (rows != null && rows.Length > 0)
                            {
                                offLine = 0;
                                RetailMessageBox.ShowExclamation(WSOnlineAgent.DisConnectMsg);
                                return false;
                            }
                            else
                            {
                                // Tokens without an electronic flag may be accepted offline only
                                // when GiftTokenOffLine is on; offLine is then set to 1.
                                if (Tools.GetBoolSysPara("GiftTokenOffLine"))
                                {
                                    offLine = 1;
                                    return true;
                                }
                                else
                                {
                                    offLine = 0;
                                    RetailMessageBox.ShowExclamation(WSOnlineAgent.DisConnectMsg);
                                    return false;
                                }
                            }
                        }
                        else if (changeNoData != null && changeNoData.Rows.Count > 0)
                        {
                            //代金券离线处理
                            if (Tools.GetBoolSysPara("GiftTokenOffLine"))
                            {
                                // Change-number rows are checked only when there are no token
                                // codes. For example, 0 token rows and 2 change-number rows while
                                // offline give offLine 1 when GiftTokenOffLine is on, and
                                // otherwise 0 with a warning.
                                offLine = 1;
                                return true;
                            }
                            else
                            {
                                offLine = 0;
                                RetailMessageBox.ShowExclamation(WSOnlineAgent.DisConnectMsg);
                                return false;
                            }
                        }
                    }
                }
            }

            // A connected terminal or a grid without data returns true here.
            return true;
        }
    }
}
