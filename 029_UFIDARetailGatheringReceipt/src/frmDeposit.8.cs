/*
 * Part of the stored-value card payment form, handling recharge gift promotions and VIP points.
 * CheckGiveNumber is an external grid check that rejects a gift quantity when the grid total would
 * exceed intGiveNumber. checkzp re-evaluates the recharge promotion and drops the gift form when
 * the matched promotion detail changes. VIPPoint writes the member's points inside the caller's
 * transaction and, for online VIP, pushes them to the online service. The methods share form
 * fields such as bHasPromo, intGiveNumber, formLargess, strZPRechargePloyDetailID, dtPromo,
 * vipGivePoint and fchrRetailVouchID.
 */
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using UFIDA.Retail.VipDoWith;
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 储值卡收款
    /// </summary>
    public partial class frmDeposit : System.Windows.Forms.Form
    {
        /// <summary>
        /// 判断充值赠送数量工具
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public bool CheckGiveNumber(object sender, UFIDA.Retail.Components.ExternalMethodCallArgs args)
        {
            // With no promotion active the check never blocks. A result of false means the entered
            // quantity is accepted, and true means it is rejected.
            if (!bHasPromo)
                return false;
            bool blRee = true;
            UFIDA.Retail.Components.ExUltraGrid grid = args.HandleEvent.GetDataGrid();
            DataSet ds = grid.DataSource as DataSet;
            Control ctrl = sender as Control;
            Form parentForm = ctrl.FindForm();
            // Finds the flotQuantity editor on the owning form by name. Its value counts as the
            // current row's new quantity, and a missing editor counts as 0.
            Control ctrlQuantity = UFIDA.Retail.Components.HandleEventHelper.FindControl("flotQuantity", parentForm);
            UFIDA.Retail.Components.IValueControl condQuantity = ctrlQuantity as UFIDA.Retail.Components.IValueControl;
            double sumQuantity = 0.0;
            double curRowQuantity = 0.0;

            try
            {
                System.Data.DataTable tableMain = ds.Tables[0];
                // Any exception in this block, such as an empty table or a null data set, falls to
                // the catch and rejects the quantity.
                curRowQuantity = Tools.GetDblColumnValue(tableMain.Rows[grid.CurrentRowIndex]["flotQuantity"]);
                if (tableMain.Rows.Count > 0)
                {
                    for (int cnt = 0; cnt < tableMain.Rows.Count; cnt++)
                        sumQuantity = sumQuantity + Tools.GetDblColumnValue(tableMain.Rows[cnt]["flotQuantity"]);
                }
                double valueControl = 0;
                if (condQuantity != null)
                    valueControl = Tools.GetDblColumnValue(condQuantity.ControlValue);

                // The current row's stored quantity is replaced by the entered one. With
                // intGiveNumber 10, a grid total of 7 of which the current row holds 3, and 5
                // entered, 5+7-3=9 fits. Entering 7 gives 11, so the message reports 10-(7-3)=6
                // remaining.
                if (intGiveNumber >= valueControl + sumQuantity - curRowQuantity)
                {
                    blRee = false;
                }
                else
                {
                    double dbRight = intGiveNumber - (sumQuantity - curRowQuantity);
                    RetailMessageBox.ShowExclamation("数量超出可赠品数量！剩余可赠送数量为：" + dbRight.ToString());
                    blRee = true;
                }
            }
            catch
            {
                blRee = true;
            }

            return blRee;
        }
        /// <summary>
        /// 检查是否可以满返
        /// </summary>
        private void checkzp()
        {
            String retailVouchID = "";
            String strZPRechargePloyDetailID_New = "";
            int formLargessRes;

            // The promotion lookup works from the full recharge amount, and GetDepositPromo fills
            // in the newly matched promotion detail ID.
            dcmPromoAmountTotal = dcmRechargeAmountTotal;
            GetDepositPromo(ref retailVouchID, ref strZPRechargePloyDetailID_New);

            // Counts the gift rows already on the gift form's detail grid. A missing form, data
            // set or detail table counts as zero.
            if (formLargess != null)
            {
                DataSet dsaleVouchDetail = formLargess.init.DGrid.DataSource as DataSet;

                if (dsaleVouchDetail != null)
                {
                    if (dsaleVouchDetail.Tables[ApplicationConstraints.DetailTableName] != null)
                    {
                        formLargessRes = dsaleVouchDetail.Tables[ApplicationConstraints.DetailTableName].Rows.Count;
                    }
                    else
                    {
                        formLargessRes = 0;
                    }
                }
                else
                {
                    formLargessRes = 0;
                }
            }
            else
            {
                formLargessRes = 0;
            }


            // Compares the previously matched promotion detail with the new one, ignoring case. A
            // change discards the gift form, with a warning only when it held gifts.
            if (!string.IsNullOrEmpty(strZPRechargePloyDetailID) && strZPRechargePloyDetailID.ToUpper() != strZPRechargePloyDetailID_New.ToUpper() )
            {
                if (formLargessRes > 0)
                {
                    RetailMessageBox.ShowExclamation("储值卡充值金额发生变化，赠品将清除，请重新添加赠品。");
                }
                formLargess = null;
            }
            else if (string.IsNullOrEmpty(strZPRechargePloyDetailID))
            {
                formLargess = null;
            }
            // Stores the new ID so the next call compares against it.
            strZPRechargePloyDetailID = strZPRechargePloyDetailID_New;
        }

        #region VIP消费积分
        /// <summary>
        /// 保存积分
        /// </summary>
        /// <param name="ITransaction"></param>
        /// <param name="IsSubsequent"></param>
        /// <returns>true:存储积分成功   false:出现错误</returns>
        private bool VIPPoint(IDbTransaction ITransaction, ref bool IsSubsequent)
        {
            // Collects at most one record, for fchrRetailVouchID, to send to the online VIP
            // service.
            List<VIPOnlineOperater.SaveData> saveDataList = new List<VIPOnlineOperater.SaveData>();
            VIPOnlineOperater.SaveData saveData = null;
            VIPPointRule vipPointRule = new VIPPointRule();
            bool blSucceed = false;

            // Computes points for the voucher within the caller's transaction, passing
            // vipGivePoint as bonus points. A failure returns false before anything is written.
            blSucceed = vipPointRule.CardPointDispose(fchrRetailVouchID, ITransaction, 0, ref IsSubsequent, -1d, true, (double)vipGivePoint);
            if (!blSucceed)
            {
                return blSucceed;
            }
            // Writes current plus bonus points to the member only when the sum is nonzero.
            // Otherwise blSucceed keeps the CardPointDispose result.
            if (vipPointRule.CurrentPoint + (double)vipGivePoint != 0)
            {
                blSucceed = BusinessHelper.SetVipPoint(ITransaction, vipPointRule.VipConsumerID, vipPointRule.CurrentPoint + (double)vipGivePoint, "零售单保存后");
            }

            if (!string.IsNullOrEmpty(fchrRetailVouchID))
            {
                saveData = new VIPOnlineOperater.SaveData();
                saveData.lastConsumerTime = vipPointRule.LastConsumerTime;
                saveData.gatheringMoney = vipPointRule.GatheringMoney.ToString();
                saveData.storeDefineID = Tools.GetStringSysPara("StoreId");
                saveData.storeName = Tools.GetStringSysPara("StoreName");
                saveData.vipConsumerID = vipPointRule.VipConsumerID;
                saveData.vipCardCode = vipPointRule.VipCardCode;
                // The sign flag follows CurrentPoint alone, not the bonus.
                if (vipPointRule.CurrentPoint >= 0)
                {
                    saveData.isNegative = false;
                }
                else
                {
                    saveData.isNegative = true;
                }
                saveData.point = vipPointRule.CurrentPoint.ToString();
                saveData.GivePoint = vipGivePoint.ToString();
                // The description is the first promotion row's recharge name, set only when bonus
                // points were given.
                if (vipGivePoint != 0 && dtPromo.Rows.Count > 0)
                {
                    saveData.desc = dtPromo.Rows[0]["fchrRechargeName"].ToString();
                }
                saveData.id = fchrRetailVouchID;
                saveData.code = fchrCode;

                saveDataList.Add(saveData);
            }

            // Stops here if the local point write failed, before touching online state.
            if (!blSucceed)
            {
                return blSucceed;
            }

            /*线上保存积分*/
            if (VIPOnlineOperater.IsVIPOnline() && !string.IsNullOrEmpty(vipPointRule.VipConsumerID))
            {
                string retailVouchIDListStr = "";

                if (!string.IsNullOrEmpty(fchrRetailVouchID))
                {
                    // Quotes are doubled because the ID is spliced into SQL text.
                    retailVouchIDListStr += "'" + fchrRetailVouchID.Replace("'", "''") + "'";
                }

                if (!string.IsNullOrEmpty(retailVouchIDListStr))
                {
                    retailVouchIDListStr = string.Format("SET NOCOUNT OFF;UPDATE RetailVouch SET fbitCalcVIP=1 WHERE fchrRetailVouchID IN({0})"
                        , retailVouchIDListStr);
                    // Flags the voucher as VIP-calculated within the transaction. The online push
                    // only happens when that update reports affected rows.
                    int resultInt = SqlAccess.ExecuteNonQuery(ITransaction, CommandType.Text, retailVouchIDListStr);

                    if (resultInt > 0)
                    {
                        string msg = "";

                        if (saveDataList != null && saveDataList.Count > 0)
                        {
                            // SavePoint's result becomes the method's result. On failure the
                            // member name is read on a separate connection for the message, and
                            // the records are passed to SaveFailedRecord.
                            blSucceed = VIPOnlineOperater.SavePoint(saveDataList, ref msg);
                            if (!blSucceed)
                            {
                                object vipConsumName = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text
                                    , "SELECT fnarconsumername FROM VipConsumer WITH(NOLOCK) WHERE fchrVipConsumerID='" + vipPointRule.VipConsumerID.Replace("'", "''") + "'");

                                RetailMessageBox.ShowExclamation(string.Format("会员[{0}]在线保存积分出错！", vipConsumName.ToString()) + msg);

                                VIPOnlineOperater.SaveFailedRecord(saveDataList);
                            }
                            else
                            {
                                msg = "";
                                // After a successful push, any message from refreshing the
                                // member's points turns the result to false.
                                VIPOnlineOperater.RefreshVipPoint(ITransaction, vipPointRule.VipConsumerID, ref msg);
                                if (msg.Length > 0)
                                {
                                    object vipConsumName = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text
                                        , "SELECT fnarconsumername FROM VipConsumer WITH(NOLOCK) WHERE fchrVipConsumerID='" + vipPointRule.VipConsumerID.Replace("'", "''") + "'");

                                    RetailMessageBox.ShowExclamation(string.Format("会员[{0}]在线保存积分出错！", vipConsumName.ToString()) + msg);

                                    blSucceed = false;
                                }
                            }
                        }
                    }
                }
            }

            return blSucceed;
        }
        #endregion

        private void dgDetail_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
        }
    }
}
