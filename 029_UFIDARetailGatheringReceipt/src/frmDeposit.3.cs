/*
 * Carries out the save of a card recharge on the deposit form as one ordered chain of steps, each
 * of which can stop the chain by returning false with a message. The chain opens the retail
 * voucher data, then the payment, deducts stock when money was recharged, and runs member points.
 * It then writes the card, records consumption through ConsumNoteSave, books a PaymentWrite row
 * and runs the stored-value apportionment. The steps share form state such as fchrRetailVouchID,
 * dcmRechargeAmountTotal, lsRechargeDatas and the promotion flags. Consumption records are tracked
 * in OnLineFailedRecord rows, so a failed save leaves rows marked as failed.
 */
using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.GatheringReceipt.business;
using System.Linq;

namespace UFIDA.Retail.GatheringReceipt
{        
    public partial class frmDeposit : Form
    {
        #region 界面操作
        //提交保存

        /// <summary>
        /// 操作者对数据源进行操作
        /// </summary>
        /// <param name="oprerator"></param>
        /// <returns></returns>
        public bool OperatorProcess(BusinesOperate oprerator, ref string message)
        {
            bool bs = false;
            string postion = "";
            bool flag = false;
            try
            {
                #region 原生单据打印数据源
                // The first step; postion and flag are filled by reference but not read again in
                // this method.
                bs = OpenRetailReport(fchrRetailVouchID, oprerator, ref message, ref postion, ref flag);
                if (!bs)
                {
                    // A failure with no message returns false as it stands; a non-empty message is
                    // wrapped in the resource format string so the caller sees which step failed.
                    if (!string.IsNullOrEmpty(message))
                    {
                        message = string.Format(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0173, message);
                    }
                    return bs;
                }
                #endregion
                #region 支付打印处理
                string fchrGatheringVouchID = "";
                // fchrGatheringVouchID is filled by reference here and is the key for the
                // consumption records, the PaymentWrite row and the apportionment query later on.
                bs = OpenPayShow(fchrRetailVouchID, oprerator, ref fchrGatheringVouchID);
                if (!bs)
                {
                    return bs;
                }
                #endregion
                #region 库存扣减

                // The stock procedure runs only for a positive recharge total; with zero or less,
                // the stock account is left untouched.
                if (dcmRechargeAmountTotal > 0)
                {
                    string sqlUpdateInventory = string.Format("Exec [sp_ModifyItemStocks] @ReceiptID='{0}',@ReceiptType='RetailVouch'", fchrRetailVouchID);
                    //更新库存帐
                    bs = oprerator.DetailTableOpen(sqlUpdateInventory, ref message);

                    if (!bs)
                    {
                        message = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0174;
                        return bs;
                    }
                }
                #endregion

                #region 会员处理
                bool bResult = true;
                // Member point handling runs inside the operator's transaction; a failure is
                // logged here and stops the save just below.
                bs = VIPPoint(oprerator.Tran, ref bResult);
                if (!bs)
                {
                    Logger.WriteLine(" VIPPoint error");
                }
                #endregion
                if (!bs)
                {
                    return bs;
                }
                #region 储值写卡
                // Card writing is attempted only when a card device exists and the card was read
                // on this form.
                if (Icardcom != null &&isRead)
                {
                    if (Icardcom.CanWrite)
                    {

                        if (SysPara.GetBoolean("AllowUseStoredCardOffLine")==false)
                        {
                            // With offline stored-card use turned off, -1 is passed instead of a
                            // computed balance.
                            bs = WriteCard(-1, false);
                        }
                        else
                        {
                            // With offline use allowed, the new balance is the shown balance plus
                            // the recharge, e.g. 100 + 50 writes 150.
                            bs = WriteCard(Convert.ToDecimal(txtBalance.ControlValue) + dcmRechargeAmountTotal,false);

                        }

                    }
                    else
                    {
                        // A card that cannot be written fails the save only when offline use is
                        // allowed; otherwise bs keeps the value from the member step.
                        if (SysPara.GetBoolean("AllowUseStoredCardOffLine"))
                        {
                            bs = false;
                            message = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0138;
                        }
                    }
                }
                if (!bs)
                {
                    return bs;
                }
                #endregion

                //消费账处理
                string strSql = "";
                //生成消费账信息           
                try
                {
                    string relateID = "";

                    // A pending row (ftinState 0) is written before ConsumNoteSave, keyed to the
                    // first gathering detail line and the card number. It is written through
                    // SysPara.ConnectionString rather than oprerator.Tran.
                    if (!string.IsNullOrEmpty(fchrGatheringVouchID))
                    {
                        strSql = string.Format("Select top 1 fchrGatheringVouchDetailID from GatheringVouchDetail Where fchrGatheringVouchID='{0}'", fchrGatheringVouchID);
                        object objectValue = SqlAccess.ExecuteScalar(oprerator.Tran, CommandType.Text, strSql);
                        relateID = Tools.GetStringColumnValue(objectValue);
                        strSql = string.Format("INSERT INTO OnLineFailedRecord(fchrID,fchrMainID,fdtmDate,fchrCode,ftinType,ftinState) VALUES('{0}','{1}','{2}','{3}',0,0);", relateID, fchrGatheringVouchID, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), lab_cartnumber.Text.Trim().Replace("'", "''"));
                        SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
                    }
                    //----会员卡领用赠送 充值商品消费账记录单独保存
                    if (bHasSell)//20120220 领用时有赠送商品
                    {
                        strSql = "";
                        foreach (UFIDA.Retail.GatheringReceipt.Modle.CardRechargeInfo CRData in lsRechargeDatas)
                        {
                            if (CRData.IsSell)
                            {
                                strSql = strSql + string.Format("INSERT INTO OnLineFailedRecord(fchrID,fchrMainID,fdtmDate,fchrCode,ftinType,ftinState) VALUES('{0}','{1}','{2}','',0,0);", CRData.RetailVouchDetailID, fchrRetailVouchID, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                            }
                        }
                        if (strSql.Length > 0)
                        {
                            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
                        }
                    }
                    string saveMessage = "";
                    string UserName = Tools.GetStringSysPara("操作员名称");
                    string strLargeletemIDs = "";
                    string strLargeletemNames = "";
                    string strQuantity = "";
                    string strEnjoyPromo = "";

                    #region 共享信息
                    if (fchrRetailVouchID != null)
                    {
                        // Gift items (ftinPresentType 5) on the retail voucher are summed per item
                        // so they can be shared with the consumption record.
                        strSql = string.Format("SELECT sum(flotQuantity) as flotQuantity,rvd.fchrItemID,fchrItemName,fchrUnitName FROM RetailVouchDetail rvd with (NOLOCK) INNER JOIN Item WITH (NOLOCK) ON Item.fchrItemID = rvd.fchrItemID WHERE rvd.fchrRetailVouchID='{0}' AND rvd.flotQuantity<>0 and ftinPresentType=5 group by rvd.fchrItemID,fchrItemName,fchrUnitName", fchrRetailVouchID);
                        DataTable dtLargessItem = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                        if (dtLargessItem != null && dtLargessItem.Rows.Count > 0)
                        {
                            for (int i = 0; i < dtLargessItem.Rows.Count; i++)
                            {
                                // Quantities are rounded to the configured decimal digits. Two
                                // rows A qty 2 and B qty 1 build "A,2;B,1;" and
                                // "…(2unit)，…(1unit)，" before the final separator is cut off.
                                strQuantity = Convert.ToString(Math.Round(Convert.ToDecimal(dtLargessItem.Rows[i]["flotQuantity"]), Tools.GetIntSysPara("QuantityDecimalDigits")));
                                strLargeletemIDs = strLargeletemIDs + dtLargessItem.Rows[i]["fchrItemID"].ToString() + "," + strQuantity + ";";
                                strLargeletemNames = strLargeletemNames + dtLargessItem.Rows[i]["fchrItemName"].ToString() + "(" + strQuantity + dtLargessItem.Rows[i]["fchrUnitName"].ToString() + ")，";
                            }
                            strLargeletemIDs = strLargeletemIDs.Substring(0, strLargeletemIDs.Length - 1);
                            strLargeletemNames = strLargeletemNames.Substring(0, strLargeletemNames.Length - 1);
                        }
                    }

                    // Gift lists go only on the first recharge entry, so lsRechargeDatas must hold
                    // at least one entry at this point.
                    lsRechargeDatas[0].LargessItemIDs = strLargeletemIDs;
                    lsRechargeDatas[0].LargessItemNames = strLargeletemNames;

                    // A promotion counts as enjoyed when one exists and gift items were actually
                    // found; the promotion ID then comes from the first promotion row.
                    if (bHasPromo && !string.IsNullOrEmpty(strLargeletemIDs))
                    {
                        bEnjoyPromo = true;
                    }

                    if (bHasPromo && bEnjoyPromo)
                    {
                        strEnjoyPromo = dtPromo.Rows[0]["fchrRechargePloyID"].ToString();
                    }
                    #endregion

                    InTerfaceCartSavingOperater.ConsumNoteSave(business.OperateType.充值, lsRechargeDatas, fchrRetailVouchID, fchrGatheringVouchID, relateID
                            , UserName, strEnjoyPromo, ref saveMessage);
                    // A non-empty saveMessage means the consumption save failed. Pending rows for
                    // both the gathering and the retail voucher are marked ftinState 1, and the
                    // save stops with that message.
                    if (!string.IsNullOrEmpty(saveMessage))
                    {
                        message = saveMessage;
                        strSql = string.Format(" UPDATE OnLineFailedRecord SET ftinState=1 WHERE fchrMainID = '{0}' ", fchrGatheringVouchID);
                        strSql = strSql + string.Format(" UPDATE OnLineFailedRecord SET ftinState=1 WHERE fchrMainID = '{0}' ", fchrRetailVouchID);
                        SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
                        bs = false;
                        return bs;
                    }
                    else
                    {
                        bs = true;
                        // On success, the pending rows for the gathering voucher and then the
                        // retail voucher are deleted, and only rows still in state 0 are removed.
                        if (!string.IsNullOrEmpty(fchrGatheringVouchID))
                        {
                            strSql = string.Format("DELETE FROM OnLineFailedRecord WHERE fchrMainID='{0}' and ftinState=0", fchrGatheringVouchID);
                            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
                        }
                        else
                        {
                            strSql = string.Format("UPDATE OnLineFailedRecord SET ftinState=1 WHERE fchrMainID = '{0}' ", fchrGatheringVouchID);
                            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
                        }
                        strSql = string.Format("DELETE FROM OnLineFailedRecord WHERE fchrMainID = '{0}' and ftinState=0", fchrRetailVouchID);
                        SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
                    }
                }

                catch (Exception ex)
                {
                    // Any exception while recording marks both vouchers' rows as failed, then
                    // rethrows with the full text. The outer catch turns this into false, with the
                    // exception text as the message.
                    bs = false;
                    strSql = string.Format(" UPDATE OnLineFailedRecord SET ftinState=1 WHERE fchrMainID = '{0}' ", fchrGatheringVouchID);
                    strSql = strSql + string.Format(" UPDATE OnLineFailedRecord SET ftinState=1 WHERE fchrMainID = '{0}' ", fchrRetailVouchID);
                    SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
                    Logger.WriteLine("frmDeposit.OperatorProcess错误：" + ex.ToString());
                    throw new Exception("frmDeposit.OperatorProcess错误：" + ex.ToString());
                }

                #region 核销支付账

                // The write-off links the gathering and retail vouchers with the settlement total;
                // ftinMode and ftinGathMode are both written as 0.
                strSql = @"INSERT INTO [PaymentWrite]([fchrPaymentWriteID],[fchrAccountID],[fchrGatheringVouchID]
                ,[fchrRetailVouchID],[flotAmount],[fdtmWriteOff],[ftinMode],[ftinGathMode])VALUES('{0}','{1}','{2}','{3}',{4},'{5}',{6},{7})";
                strSql = string.Format(strSql, Guid.NewGuid().ToString()
                , SysPara.GetSysPara("AccountId"), fchrGatheringVouchID, fchrRetailVouchID, dcmSettlementAmountTotal
                , DateTime.Now.ToString(SysPara.FormatDateTime()), 0, 0);

                // bs from this insert is replaced by the apportionment result below, so only the
                // apportionment decides the final return.
                bs = oprerator.DetailTableOpen(strSql, ref message);

                //计算储值卡的分摊
                strSql = string.Format("Select * from GatheringVouch Where fchrGatheringVouchID='{0}';Select * from GatheringVouchDetail Where fchrGatheringVouchID = '{0}'", fchrGatheringVouchID);
                DataSet dsGathering = SqlAccess.ExecuteDataset(oprerator.Tran, CommandType.Text, strSql);
                if (dsGathering != null && dsGathering.Tables.Count > 0)
                {
                    dsGathering.Tables[0].TableName = "GatheringVouch";
                    dsGathering.Tables[1].TableName = "GatheringVouchDetail";
                }
                DataSet dsResult = new DataSet();
                ApportionDealHelper apportionDealHelper = new ApportionDealHelper(oprerator.Tran, dsGathering, 0);
                // The apportionment fills dsResult; a false result sets a fixed message and is
                // logged, and false is returned.
                bs = apportionDealHelper.ApportionCalc(ref dsResult);
                if (!bs)
                {
                    message = "分摊计算失败！";
                    Logger.WriteLine("frmDeposit.OperatorProcess错误：分摊计算失败！");
                }
                #endregion

            }
            catch (Exception ex)
            {
                // Exceptions from any step end up here, and the method returns false instead of
                // throwing to the caller.
                message = ex.Message;
                bs = false;
                Logger.WriteLine("frmDeposit.OperatorProcess错误：" + ex.ToString());
            }
            return bs;
        }

        //消息提示窗
        public DialogResult MessageClew(string message, string titile)
        {
            // Asks a yes/no question in the retail message box and returns the user's choice to
            // the caller.
            return RetailMessageBox.Show(message, titile, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
        }
        #endregion
    }
}
