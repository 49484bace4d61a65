/*
 * Saves a gathering (payment) receipt for a retail voucher and keeps the related records in step
 * with it. InitGatheringData copies the form's labels, grid and fields into a new
 * GatheringSession. SaveGatheringVouch, UpdateRetailVouchForGatheringVouchID and GiftTokenSave
 * then read that gatheringData snapshot, so it must be filled before they run. The save methods
 * share the caller's IDbTransaction and the members m_sRetailVouchID, m_sGatheringVouchID and
 * m_sGatheringReceiptNo: the receipt is saved through a template chosen by return and presell
 * state, its number is assigned with retries, and the voucher link and gift-token usage are
 * written. Several properties query the retail voucher's lines for gift-token or stored-card
 * items, and the grid double-click handler uses those checks to gate reclaiming a gift token or
 * stored card.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Text;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Interfaces;

using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    ///收款单界面。
    /// </summary>
    public partial class FormPay : UFormBaseNew, ICheckableForm
    {
        /// <summary>
        /// 预售单的类型：5半款出货，6尾款结算，1为全部出货
        /// </summary>
        public int PresellBillState
        {
            // The getter and setter simply pass through to the presellBillState field.
            // InitGatheringData copies this value into the session, and GiftTokenSave reads it to
            // decide whether gift-token states are updated.
            get
            {
                return this.presellBillState;
            }
            set
            {
                this.presellBillState = value;
            }
        }

        /// <summary>
        /// 实发日期.
        /// </summary>
        public string ShipmentDate
        {
            // The value is read from the date control on every call, so it always reflects what is
            // currently entered.
            get
            {
                return this.txtShipmentDate.ControlValue;
            }
        }

        /// <summary>
        /// 计划出货日期.
        /// </summary>
        public string PlanShipmentDate
        {
            // Only a non-empty value is written, so setting an empty string leaves the control's
            // current planned date in place.
            set
            {
                if (!value.ToString().Equals(""))
                {
                    this.txtPlanShipmentDateTiem.ControlValue = value;
                }
            }
        }

        /// <summary>
        /// 初始化时，读取原数据，赋值到gatheringData对象
        /// </summary>
        protected void InitGatheringData()
        {
            // A new session replaces any earlier one, so values captured by a previous call are
            // discarded. Everything below is copied from the form at this moment, which means
            // later edits on the form are not seen until this method runs again.
            this.gatheringData = new GatheringSession();
            // The grid's DataSource is taken with "as". If it is not a DataTable, dtGridView is
            // null and the Compute on the SUM line throws; inside OpenBillCall that exception is
            // shown to the user by its catch.
            this.gatheringData.dtGridView = this.myGridView.DataSource as DataTable;

            // Both label amounts are parsed and made non-negative, so a label showing -120 is
            // stored as 120.
            this.gatheringData.RealMoney = Math.Abs(Tools.GetDblColumnValue(this.labRealMoneyValue.Text));
            this.gatheringData.EffectMoney = Math.Abs(Tools.GetDblColumnValue(this.labEffectMoneyValue.Text));


            // Unlike RealMoney, this total keeps its sign: it is the flotMoney sum over every grid
            // row, because the filter is empty. For example, rows of 50 and -20 give 30.
            this.gatheringData.TotalRealMoney = Tools.GetDblColumnValue(this.gatheringData.dtGridView.Compute("SUM(flotMoney)", ""));

            // This reads the GatheringMoney property, which recomputes the rounded absolute
            // difference from the two labels on each read.
            this.gatheringData.GatheringMoney = this.GatheringMoney;
            this.gatheringData.TotalOweMoney = this.TotalOweMoney;
            this.gatheringData.receiptType = this.m_sReceiptType;
            this.gatheringData.commentText = this.txtMemo.ControlValue;
            this.gatheringData.retailVouchID = this.m_sRetailVouchID;
            this.gatheringData.retailVouchNo = this.refRetailVouch.RefName;
            this.gatheringData.gatheringVouchID = this.m_sGatheringVouchID;
            this.gatheringData.cashSettleID = this.m_sCashID;
            this.gatheringData.isExistBackItem = this.IsExistBackItem;
            this.gatheringData.IsAllBackItem = this.IsAllBackItem;

            this.gatheringData.oweCustomer = oweCustomer;
            this.gatheringData.payString = this.PayString;
            this.gatheringData.PresellBillState = PresellBillState;//将预售单的状态带出（5半款出货，6尾款结算，1为全部出货
            this.gatheringData.isForOtherStore = this.IsForOtherStore;

            this.gatheringData.savingCards = this.ObjSavingCardForm;
            this.gatheringData.IsModelCall = IsModelCall;
            this.gatheringData.isSavingCardMath = IsSavingCardMath;

            this.gatheringData.billDate = BillDate;
            this.gatheringData.refRetailVouchRefName = refRetailVouch.RefName;

            this.gatheringData.iOffLine = iOffLine;

            this.gatheringData.PresellType = this.PresellType;

            this.gatheringData.DiscountCardNo = this.DiscountCardNo;
            this.gatheringData.DiscountCardCode = this.DiscountCardCode;

            this.gatheringData.iOfflinePointed = this.iOfflinePointed;

            this.gatheringData.isECOrder = this.isECOrder;
        }

        /// <summary>
        /// 分开设单前的保存操作
        /// </summary>
        private bool OpenBillCall()
        {
            // The estimation is saved first. Only after that succeeds is the session refreshed and
            // a Main dataset with main and detail tables built, and it is kept in billData. Note
            // that isSuccess here is the class member, not a local variable, so its value after
            // the call records how far the build got.
            try
            {
                bool blSaveResult = false;

                // Owe-sale bills go through SaveEstimationOweSale; all other bills use
                // SaveEstimation.
                if (!this.IsOweSale)
                {
                    blSaveResult = this.SaveEstimation();
                }
                else//欠款营业,结算欠款营业单
                {
                    blSaveResult = SaveEstimationOweSale();
                }

                if (!blSaveResult)
                {
                    // When the estimation save fails, the isSuccess member is returned unchanged,
                    // and no session or dataset is built.
                    return isSuccess;
                }

                DataSet dsMain = new DataSet("Main");
                DataTable dtMain = new DataTable("Main");

                // gatheringData is refreshed from the form only after the estimation save, and
                // before the dataset tables are created.
                InitGatheringData();

                CreateMainTable(dsMain);

                isSuccess = true;
                isSuccess = this.CreateDetailTable(dsMain);
                if (!isSuccess)
                {
                    return isSuccess;
                }

                // billData is replaced only when the detail table was created successfully. On a
                // failure it keeps whatever it held before.
                this.billData = dsMain;
                isSuccess = true;
            }
            catch (Exception exp)
            {
                // Any exception from the save or the table building is shown to the user as an
                // information message and is not rethrown.
                RetailMessageBox.ShowInformation(exp.Message);
            }
            return true;
        }

        /// <summary>
        /// 收款金额（实收与应收之差的绝对值）。
        /// </summary>
        public double GatheringMoney
        {
            // The amount is |real - effect|, rounded to the number of places in the
            // MoneyDecimalDigits system parameter. For example, real 100.456 and effect 80 with 2
            // digits give 20.46. Math.Round uses .NET's default to-even rounding at midpoints.
            get
            {
                double MoneyDecimalDigits = Math.Round((Math.Abs(Tools.GetDblColumnValue(this.labRealMoneyValue.Text)
                    - Tools.GetDblColumnValue(this.labEffectMoneyValue.Text))),
                    Tools.GetIntSysPara("MoneyDecimalDigits"));
                return MoneyDecimalDigits;
            }
        }

        /// <summary>
        /// 是否存在礼券商品
        /// </summary>
        public bool IsExistGiftTokeyItem
        {
            get
            {
                int intReceiveMethod = Tools.GetIntSysPara("ReceiveMethod");
                // The database is queried only when the voucher reference control's EnableControl
                // is "true" (compared case-insensitively) or IsOldBillOrNotOldBillBack holds.
                // Otherwise the cached fbitIsExistGiftTokeyItem is returned, that is, the last
                // query result or the last value set.
                if (this.refRetailVouch.EnableControl.ToLower() == "true" || IsOldBillOrNotOldBillBack)//销售置换或者欠款退货时候才根据零售单置换礼券
                {
                    try
                    {
                        StringBuilder strSql = new StringBuilder();
                        // The query counts lines of the current retail voucher whose item is
                        // flagged as a gift token, with a missing flag read as 0. A null voucher
                        // ID is sent as an empty string. NOLOCK hints let it read uncommitted
                        // rows.
                        strSql.Append(" SELECT count(*) FROM Item WITH(noLock) INNER JOIN  RetailVouchDetail WITH(noLock)  ON Item.fchrItemID = RetailVouchDetail.fchrItemID ");
                        strSql.Append(" WHERE ISNULL(Item.fbitIsGiftToken, 0) = 1 and RetailVouchDetail.fchrRetailVouchID =@fchrRetailVouchID");
                        object objResult = SqlAccess.ExecuteScalar(UFIDA.Retail.Common.SysPara.ConnectionString, CommandType.Text, strSql.ToString(),
                            new SqlParameter[] { new SqlParameter("@fchrRetailVouchID", this.m_sRetailVouchID ?? string.Empty) });
                        // A null scalar returns false directly and leaves the cached flag
                        // untouched.
                        if (objResult == null)
                        {
                            return false;
                        }

                        // Any count above zero sets the cache to true, and zero sets it to false.
                        // The cache is what the final return yields.
                        if (Tools.GetIntColumnValue(objResult) > 0)
                        {
                            this.fbitIsExistGiftTokeyItem = true;
                        }
                        else
                        {
                            this.fbitIsExistGiftTokeyItem = false;
                        }
                    }
                    catch (Exception exp)
                    {
                        // On a query error the message is logged and false is returned, and the
                        // cached flag keeps its previous value.
                        Logger.Write(exp.Message);
                        return false;
                    }
                }
                return this.fbitIsExistGiftTokeyItem;
            }
            set
            {
                fbitIsExistGiftTokeyItem = value;
            }
        }

        /// <summary>
        /// 是否存在礼券商品且存在金额，弹出礼券选择窗口做保护
        /// </summary>
        public bool IsExistGiftTokeyItemAddMoney
        {

            get
            {
                int intReceiveMethod = Tools.GetIntSysPara("ReceiveMethod");
                // A ReceiveMethod system parameter of 1 selects the database check. Any other
                // value uses the in-memory RetailItemData table.
                if (intReceiveMethod == 1)
                {
                    try
                    {
                        StringBuilder strSql = new StringBuilder();
                        strSql.Append(" SELECT count(*) FROM Item WITH(noLock) INNER JOIN  RetailVouchDetail WITH(noLock)  ON Item.fchrItemID = RetailVouchDetail.fchrItemID ");
                        // This is the same count as in IsExistGiftTokeyItem, limited to lines
                        // whose flotMoney is nonzero, so a gift-token line with zero money does
                        // not set the flag.
                        strSql.Append(" WHERE ISNULL(Item.fbitIsGiftToken, 0) = 1 and RetailVouchDetail.fchrRetailVouchID =@fchrRetailVouchID AND ISNULL(RetailVouchDetail.flotMoney,0) <> 0 ");
                        object objResult = SqlAccess.ExecuteScalar(UFIDA.Retail.Common.SysPara.ConnectionString, CommandType.Text, strSql.ToString(),
                            new SqlParameter[] { new SqlParameter("@fchrRetailVouchID", this.m_sRetailVouchID ?? string.Empty) });
                        if (objResult == null)
                        {
                            return false;
                        }

                        if (Tools.GetIntColumnValue(objResult) > 0)
                        {
                            this.fbitIsExistGiftTokeyItemAddMoney = true;
                        }
                        else
                        {
                            this.fbitIsExistGiftTokeyItemAddMoney = false;
                        }

                    }
                    catch (Exception exp)
                    {
                        Logger.Write(exp.Message);
                        return false;
                    }
                }
                else
                {
                    // On the in-memory path, a null or empty RetailItemData leaves the cached
                    // fbitIsExistGiftTokeyItemAddMoney unchanged, and that cached value is
                    // returned.
                    if (RetailItemData != null && RetailItemData.Rows.Count > 0)
                    {
                        DataRow[] rows = null;
                        // Without a fbitIsGiftToken column, rows stays null and the flag is set to
                        // false. With the column, any row that is a gift token with nonzero money
                        // sets it to true.
                        if (RetailItemData.Columns.Contains("fbitIsGiftToken"))
                        {
                            rows = RetailItemData.Select("fbitIsGiftToken=1 and flotMoney <> 0");
                        }
                        if (rows != null && rows.Length > 0)
                        {
                            this.fbitIsExistGiftTokeyItemAddMoney = true;
                        }
                        else
                        {
                            this.fbitIsExistGiftTokeyItemAddMoney = false;
                        }
                    }
                }
                return this.fbitIsExistGiftTokeyItemAddMoney;
            }
            set
            {
                fbitIsExistGiftTokeyItemAddMoney = value;
            }
        }

        /// <summary>
        /// 判断是否存在储值卡商品
        /// </summary>
        public bool IsExistCardCordItem
        {
            get
            {
                int intReceiveMethod = Tools.GetIntSysPara("ReceiveMethod");
                // This uses the same gating, caching and error handling as IsExistGiftTokeyItem,
                // but counts lines whose item has fbitIsStoredCard set.
                if (this.refRetailVouch.EnableControl.ToLower() == "true" || IsOldBillOrNotOldBillBack)
                {
                    try
                    {
                        StringBuilder strSql = new StringBuilder();
                        strSql.Append(" SELECT count(*) FROM Item WITH(noLock) INNER JOIN  RetailVouchDetail WITH(noLock) ON Item.fchrItemID = RetailVouchDetail.fchrItemID ");
                        strSql.Append(" WHERE ISNULL(Item.fbitIsStoredCard, 0) = 1 and RetailVouchDetail.fchrRetailVouchID =@fchrRetailVouchID");
                        object objResult = SqlAccess.ExecuteScalar(UFIDA.Retail.Common.SysPara.ConnectionString, CommandType.Text, strSql.ToString(),
                            new SqlParameter[] { new SqlParameter("@fchrRetailVouchID", this.m_sRetailVouchID ?? string.Empty) });
                        if (objResult == null)
                        {
                            return false;
                        }

                        if (Tools.GetIntColumnValue(objResult) > 0)
                        {
                            this.fbitIsExistCardCordItem = true;
                        }
                        else
                        {
                            this.fbitIsExistCardCordItem = false;
                        }
                    }
                    catch (Exception exp)
                    {
                        Logger.Write(exp.Message);
                        return false;
                    }
                }
                return this.fbitIsExistCardCordItem;
            }
            set
            {
                fbitIsExistCardCordItem = value;
            }
        }

        #region 记录当前的(实物商品和电子券商品)满足的促销方案
        /// <summary>
        /// The stored string is returned exactly as it was set, with no parsing or validation.
        /// </summary>
        public string PromotionPloyIDs
        {
            get
            {
                return fchrPromotionPloyIDs;
            }
            set
            {
                fchrPromotionPloyIDs = value;
            }
        }
        #endregion

        /// <summary>
        /// 设置应收金额
        /// </summary>
        public void GiftTokenMoney()
        {
            // When IsGiftToken is on, a ModelPayMoney is seeded with the owed-money label. The
            // grid's GiftToken method works on it with RetailItemData and dtDetailScopes, and the
            // resulting MoneyTotal becomes TotalRealMoney.
            Boolean boBoolean = SysPara.GetBoolean("IsGiftToken");
            if (boBoolean)
            {
                ModelPayMoney mdMoney = new ModelPayMoney();
                mdMoney.GatheringMoney = Tools.GetDblColumnValue(this.labOwnMoneyValue.Text);
                this.myGridView.GiftToken(this.RetailItemData, ref mdMoney, dtDetailScopes);
                this.TotalRealMoney = mdMoney.MoneyTotal;
            }

            // The stored-card block calls the same GiftToken method with a freshly seeded
            // ModelPayMoney. When both parameters are on, its MoneyTotal overwrites the one from
            // the gift-token block. When neither is on, TotalRealMoney is left unchanged.
            Boolean boBoolean2 = SysPara.GetBoolean("IsStoredCard");
            if (boBoolean2)
            {
                ModelPayMoney mdMoney = new ModelPayMoney();
                mdMoney.GatheringMoney = Tools.GetDblColumnValue(this.labOwnMoneyValue.Text);
                this.myGridView.GiftToken(this.RetailItemData, ref mdMoney, dtDetailScopes);
                this.TotalRealMoney = mdMoney.MoneyTotal;
            }

        }

        #region  表格事件
        /// <summary>
        /// 双击收回储值卡和礼券使用
        /// </summary>
        protected virtual void myGridView_CellDoubleClick(object sender,
            DataGridViewCellEventArgs e)
        {
            // Nothing is done until a retail voucher is chosen. The gift-token check and the
            // stored-card check are independent, so a row flagged as both runs both reclaim paths.
            // Any exception ends the handler without a message. This includes a double-click on
            // the header row, where RowIndex is -1 and the Rows indexer throws.
            try
            {
                if (string.IsNullOrEmpty(this.m_sRetailVouchID))
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0099);
                    return;
                }
                if (this.myGridView.Rows[e.RowIndex].Cells["fbitIsGiftToken"] != null
                    && this.myGridView.Rows[e.RowIndex].Cells["fbitIsGiftToken"].Value != null
                    && Tools.GetBoolColumnValue(this.myGridView.Rows[e.RowIndex].Cells["fbitIsGiftToken"].Value))
                {
                    // During a return, gift tokens may be reclaimed only when CheckAllItem finds
                    // that the current voucher returns the whole original bill.
                    if (!this.CheckAllItem(m_sRetailVouchID, CoRetailVouchID))
                    {
                        RetailMessageBox.ShowInformation("非原单整单退货操作，不允许使用礼券结算！");
                        return;
                    }
                    // Gift-token and stored-card reclaiming are both refused while
                    // IsSavingCardMath is set.
                    if (this.IsSavingCardMath)
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0104);
                        return;
                    }

                    // A value of 0 in isAllowGiftToken blocks gift-token reclaiming with its own
                    // message. The stored-card path uses isAllowStoreCard in the same way.
                    if (isAllowGiftToken == 0)
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0101);
                        return;
                    }

                    if (IsExistsUYLGiftToken())//收款单存在优惠劵，不允许修改礼券
                    {
                        return;
                    }

                    // The operator object receives this form and the clicked cell's row and column
                    // indexes, so the reclaim acts on this form's grid row.
                    GiftTokenOperate giftToken = new GiftTokenOperate();
                    giftToken.FormPay = this;
                    giftToken.ReclaimGiftToken(e.RowIndex, e.ColumnIndex);
                }

                if (this.myGridView.Rows[e.RowIndex].Cells["fbitIsStoredCard"] != null
                    && this.myGridView.Rows[e.RowIndex].Cells["fbitIsStoredCard"].Value != null
                    && Tools.GetBoolColumnValue(this.myGridView.Rows[e.RowIndex].Cells["fbitIsStoredCard"].Value))
                {
                    if (this.IsSavingCardMath)
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0104);
                        return;
                    }

                    if (isAllowStoreCard == 0)
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0103);
                        return;
                    }

                    // SellMoney is set from SetStordCardSellMoney before ReclaimSavingCard runs,
                    // so the reclaim works with the amount computed at the moment of the click.
                    SavingCardPayOperator savingCard = new SavingCardPayOperator();
                    savingCard.FormPay = this;
                    savingCard.SellMoney = this.SetStordCardSellMoney();
                    savingCard.ReclaimSavingCard(e.RowIndex, e.ColumnIndex);
                }
            }
            catch
            {
            }
        }
        #endregion



        #region 后续单据处理
        /// <summary>
        /// 保存收款信息.
        /// </summary>
        /// <param name="objITransaction">系统事务对象.</param>        
        /// <param name="IsSubsequent">是否执行后续操作.</param>
        /// <returns>成功与否.</returns>
        private bool SaveGatheringVouch(IDbTransaction objITransaction, ref bool IsSubsequent)
        {
            // When the total is zero and an owe customer with an ID is set, nothing is saved and
            // true is returned, so the caller carries on as if the save succeeded.
            if (this.gatheringData.TotalRealMoney == 0 && this.gatheringData.oweCustomer != null
                && !string.IsNullOrEmpty(this.gatheringData.oweCustomer.OweCustID))
            {
                return true;
            }

            string OutXML = "";
            DataSet dsSave = new DataSet("Main");
            DataTable dtMain = new DataTable("Main");
            this.CreateMainTable(dsSave);
            bool isSuccess = true;
            isSuccess = this.CreateDetailTable(dsSave);
            if (!isSuccess)
            {
                return false;
            }
            // Only the first stored-card detail row's ID is kept in GatheringDetailID. With
            // several stored-card rows, the rest are not recorded here.
            if (dsSave.Tables["Detail"] != null)
            {
                DataRow[] rows = dsSave.Tables["Detail"].Select("fbitIsStoredCard=1");
                if (rows != null && rows.Length > 0)
                {
                    this.gatheringData.GatheringDetailID = rows[0]["fchrGatheringVouchDetailID"].ToString();
                }
            }

            bool Success = false;
            // Back templates are used for returns ("退"), all-back bills, presell states 5 and 6,
            // or model calls, and the normal template is used otherwise. In either branch, a
            // reference name containing "_" anywhere switches to the PreSell variant. For example,
            // a return whose RefName contains "_" saves with Save_PreSellBackGatheringVouch.
            if (this.gatheringData.payString == "退" || this.gatheringData.IsAllBackItem
                || this.gatheringData.PresellBillState == 5 || this.gatheringData.PresellBillState == 6
                || this.gatheringData.IsModelCall)
            {
                // ExtendedProperties is a Hashtable-based collection, and its Add throws when the
                // key already exists. Checking ContainsKey first lets the template be overwritten
                // instead.
                if (dsSave.ExtendedProperties.ContainsKey("TemplateID"))
                {
                    dsSave.ExtendedProperties["TemplateID"] = "Save_BackGatheringVouch";
                }
                else
                {
                    dsSave.ExtendedProperties.Add("TemplateID", "Save_BackGatheringVouch");
                }
                //如果是从出货单查询过来的则更改模板Save_PreSellBackGatheringVouch
                if (this.refRetailVouch.RefName.IndexOf("_") != -1)//退货单编号第8位为“_”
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
                //如果是从出货单查询过来的则更改模板Save_PreSellGatheringVouch
                if (this.refRetailVouch.RefName.IndexOf("_") != -1)//退货单编号第8位为“_”
                {
                    dsSave.ExtendedProperties["TemplateID"] = "Save_PreSellGatheringVouch";
                }
            }

            Data process = new Data();
            string outString = "";
            process.Transaction = objITransaction;
            // Save reports failure through outString: any non-empty text counts as an error. In
            // that case IsSubsequent is set to true for the caller, and the reason is logged.
            process.Save("<Data/>", dsSave, ref OutXML, ref outString);
            if (!outString.Equals(""))
            {
                Success = false;
                IsSubsequent = true;
                Logger.WriteLine("保存" + this.gatheringData.payString + "款单错误： " +
                   "process.Save(<Data/>, dsSave, ref OutXML, ref strErrDesc);" +
                   "原因为\n" + outString);
            }
            else
            {
                Success = true;
            }

            if (!Success)
            {
                Logger.WriteLine("保存收款单 Err");
                return Success;
            }
            // GetPrimaryKeyAndNo reads the new receipt's ID and number from OutXML into the two
            // members by ref. They are copied into the session whether or not that parse reports
            // success, and its result becomes the method's result.
            Success = this.GetPrimaryKeyAndNo(OutXML, ref m_sGatheringVouchID, ref m_sGatheringReceiptNo);
            //当前收款单 fchrGatheringVouchID，fchrCode
            this.gatheringData.gatheringVouchID = m_sGatheringVouchID;
            this.gatheringData.gatheringVouchNo = m_sGatheringReceiptNo;

            return Success;
        }

        /// <summary>
        /// 更新零售单上的收款单fchrGatheringVouchID
        /// </summary>
        /// <param name="payBillType">收款单据类型.</param>
        /// <param name="fchrGatheringVouchID">收款单ID.</param>
        /// <param name="objITransaction">事务对象.</param>
        /// <returns>成功与否.</returns>
        private bool RetailSubsequent(string payBillType, string fchrGatheringVouchID, IDbTransaction objITransaction)
        {
            // The UPDATE links the receipt only when the voucher's fchrGatheringVouchID is still
            // null. The following SELECT then reads back whatever link the voucher holds. TABLOCKX
            // takes an exclusive lock on RetailVouch. The voucher ID comes from m_sRetailVouchID,
            // not from the session.
            StringBuilder strSql = new StringBuilder();
            //是否加并发控制视情况而定
            strSql.Append(" BEGIN TRAN ");
            strSql.Append(" UPDATE RetailVouch WITH(TabLockX) SET fchrGatheringVouchID=@fchrGatheringVouchID WHERE (fchrRetailVouchID=@fchrRetailVouchID)");
            strSql.Append(" AND ( EXISTS (select fchrGatheringVouchID from RetailVouch WITH(NOLOCK) where fchrRetailVouchID=@fchrRetailVouchID and fchrGatheringVouchID is null ));");
            strSql.Append(" SELECT fchrGatheringVouchID FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID=@fchrRetailVouchID;");
            strSql.Append(" COMMIT TRAN");
            SqlParameter[] parameters = {
                new SqlParameter("@fchrGatheringVouchID", fchrGatheringVouchID ?? string.Empty),
                new SqlParameter("@fchrRetailVouchID", m_sRetailVouchID ?? string.Empty)
            };
            bool isSuccee = false;
            try
            {
                DataSet ds = SqlAccess.ExecuteDataset(objITransaction, CommandType.Text, strSql.ToString(), parameters);
                // Success means the read-back equals the ID passed in. For example, a voucher with
                // no link is set to "B" and returns true. A voucher already linked to "A", when
                // "B" is passed, is left as "A" and fails with the 0115 warning. A voucher already
                // linked to the same ID also succeeds.
                if (ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0 && Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrGatheringVouchID"]).Equals(fchrGatheringVouchID))
                {
                    isSuccee = true;
                }
                if (!isSuccee)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0115);
                    return false;
                }
            }
            catch (Exception exp)
            {
                // A database error is shown as a warning and false is returned. No rollback is
                // done in this method.
                RetailMessageBox.ShowWarning(exp.Message);
                isSuccee = false;
            }
            return isSuccee;
        }

        /// <summary>
        /// 更新零售单上的收款单.
        /// </summary>
        /// <param name="fchrGatheringVouchID">收款单据编号.</param>
        /// <param name="objITransaction">事务对象.</param>
        /// <param name="IsSubsequent">是否执行后续操作(预留).</param>
        /// <returns>成功与否.</returns>
        private bool UpdateRetailVouchForGatheringVouchID(String fchrGatheringVouchID, IDbTransaction objITransaction,
               ref bool IsSubsequent)
        {
            // The whole job is built as one batch: a call to procGatheringRVouchCheck with named
            // arguments, followed, when a receipt ID is given, by a PaymentWrite insert. Sending
            // them together means a single round trip on the caller's transaction.
            bool Success = false;
            StringBuilder sqlStringBuilder = new StringBuilder();
            List<SqlParameter> parameters = new List<SqlParameter>();
            sqlStringBuilder.Append("Exec procGatheringRVouchCheck ");
            parameters.Add(new SqlParameter("@fchrRetailVouchID", gatheringData.retailVouchID ?? string.Empty));
            // With a null or empty receipt ID, the procedure is passed a literal NULL, and no
            // PaymentWrite row is added.
            if (!string.IsNullOrEmpty(fchrGatheringVouchID))
            {
                sqlStringBuilder.Append("@fchrRetailVouchID=@fchrRetailVouchID,@fchrGatheringVouchID=@fchrGatheringVouchID,");
                parameters.Add(new SqlParameter("@fchrGatheringVouchID", fchrGatheringVouchID));
            }
            else
            {
                sqlStringBuilder.Append("@fchrRetailVouchID=@fchrRetailVouchID,@fchrGatheringVouchID=NULL,");
            }

            sqlStringBuilder.Append("@GatheringMoney=@GatheringMoney,");
            parameters.Add(new SqlParameter("@GatheringMoney", this.gatheringData.GatheringMoney));
            sqlStringBuilder.Append("@fintPresellState=@fintPresellState,");
            parameters.Add(new SqlParameter("@fintPresellState", gatheringData.PresellBillState));
            sqlStringBuilder.Append("@fdtmShipmentDate=@fdtmShipmentDate");
            parameters.Add(new SqlParameter("@fdtmShipmentDate", gatheringData.billDate.ToString("yyyy-MM-dd HH:mm:ss")));
            // The PaymentWrite row gets a new GUID key and the current server time. The account is
            // written as NULL when the AccountId parameter is empty.
            if (!string.IsNullOrEmpty(fchrGatheringVouchID))
            {
                string sqlPaymentWrite = "INSERT INTO PaymentWrite(fchrPaymentWriteID, fchrAccountID, fchrGatheringVouchID, fchrRetailVouchID, flotAmount, fdtmWriteOff, ftinMode, ftinGathMode) VALUES(NEWID()";
                if (string.IsNullOrEmpty(SysPara.GetString("AccountId")))
                {
                    sqlPaymentWrite += ",NULL";
                }
                else
                {
                    sqlPaymentWrite += ",@fchrAccountID";
                    parameters.Add(new SqlParameter("@fchrAccountID", Convert.ToString(SysPara.GetSysPara("AccountId"))));
                }
                sqlPaymentWrite += ",@fchrGatheringVouchID";
                sqlPaymentWrite += ",@fchrRetailVouchID";
                sqlPaymentWrite += ",@flotAmount";
                // The written amount is TotalRealMoney, the signed sum of grid flotMoney, not the
                // rounded absolute GatheringMoney passed to the procedure.
                parameters.Add(new SqlParameter("@flotAmount", this.gatheringData.TotalRealMoney));
                sqlPaymentWrite += ",GETDATE()";
                sqlPaymentWrite += ",1";
                // ftinMode is always 1. ftinGathMode is 3 when TotalOweMoney is negative and 0
                // otherwise. For example, TotalOweMoney -15 writes 3, and 0 writes 0.
                if (this.gatheringData.TotalOweMoney < 0)
                {
                    sqlPaymentWrite += ",3";
                }
                else
                {
                    sqlPaymentWrite += ",0";
                }
                sqlPaymentWrite += ")";

                sqlStringBuilder.Append(";");
                sqlStringBuilder.Append(sqlPaymentWrite);
            }

            //将Sql拼接在一起提交执行，以简化与数据库通信
            try
            {
                DataSet ds = SqlAccess.ExecuteDataset(objITransaction, CommandType.Text, sqlStringBuilder.ToString(), parameters.ToArray());
                // Any result set with at least one row is treated as an error from the batch: its
                // first cell is shown to the user and false is returned. The INSERT produces no
                // result set, so such rows can only come from the procedure.
                for (int i = 0; i < ds.Tables.Count; i++)
                {
                    if (ds.Tables[i].Rows.Count > 0)
                    {
                        Success = false;
                        RetailMessageBox.ShowExclamation(ds.Tables[i].Rows[0][0].ToString());
                        return Success;
                    }
                }
                Success = true;
            }
            catch (Exception exp)
            {
                // An exception is logged without a message box, marks IsSubsequent for the caller,
                // and returns false.
                Success = false;
                Logger.WriteLine(exp.Message);
                IsSubsequent = true;
            }
            return Success;
        }

        /// <summary>
        /// 更新收款单上的收款单号.
        /// </summary>
        /// <param name="payBillType">收款单据类型.</param>
        /// <param name="fchrGatheringVouchID">收款单ID.</param>
        /// <param name="inCount">已尝试次数.</param>
        /// <param name="isSuccee">成功与否.</param>
        /// <param name="objITransaction">事务对象.</param>
        /// <returns>尝试次数.</returns>
        private int ReceiptNOSubsequent(string payBillType, string fchrGatheringVouchID, int inCount, ref bool isSuccee, IDbTransaction objITransaction)
        {
            // Each attempt takes a fresh number from ReceiptNoRule for payBillType and the bill
            // date, writes it to this receipt only if no receipt already has that code, then reads
            // back which receipt owns the code. A mismatch recurses with a new number until
            // inCount reaches 10. The return value is the number of attempts, and isSuccee carries
            // the outcome. For example, a taken first number followed by a free second one returns
            // 2 with isSuccee true.
            string outXML = "";
            isSuccee = false;
            String NONOO = "";
            // The date is read once per attempt and used both to generate the number and as
            // fdtmDate, so within an attempt the code and the stored date agree.
            // m_sGatheringReceiptNo is overwritten on every attempt, so after ten failures it
            // holds the last number tried.
            DateTime BillDate = this.BillDate;
            //单据日期为系统登录的单据日期
            this.m_sGatheringReceiptNo = ReceiptNoRule.SetNewReceiptNo(payBillType, BillDate, ref outXML);

            //使用Lock
            StringBuilder strSql = new StringBuilder();
            //是否加并发控制视情况而定
            strSql.Append(" BEGIN TRAN ");
            strSql.Append(" UPDATE GatheringVouch  WITH(TabLockX)  SET fchrCode=@fchrCode,fdtmDate=@fdtmDate WHERE fchrGatheringVouchID=@fchrGatheringVouchID ");
            // The NOT EXISTS guard skips the update whenever the code is already in use. If this
            // receipt already holds the code, the read-back still returns this receipt's ID and
            // the attempt counts as a success.
            strSql.Append(" AND (NOT EXISTS (SELECT fchrCode FROM GatheringVouch WITH(noLock) WHERE fchrCode=@fchrCode));");
            strSql.Append(" SELECT fchrGatheringVouchID FROM GatheringVouch WITH(NOLOCK) WHERE fchrCode=@fchrCode;");
            strSql.Append(" COMMIT TRAN");
            SqlParameter[] parameters = {
                new SqlParameter("@fchrCode", m_sGatheringReceiptNo ?? string.Empty),
                new SqlParameter("@fdtmDate", BillDate.ToString(SysPara.FormatDateTime())),
                new SqlParameter("@fchrGatheringVouchID", fchrGatheringVouchID ?? string.Empty)
            };
            // inCount is passed by value, so the running count travels through the return value of
            // each recursive call, not through the parameter.
            inCount = inCount + 1;
            DataSet ds = SqlAccess.ExecuteDataset(objITransaction, CommandType.Text, strSql.ToString(), parameters);
            // When no receipt holds the code, NONOO stays empty and does not match the ID, so the
            // attempt fails and is retried.
            if (ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
            {
                NONOO = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrGatheringVouchID"]);
            }
            if (!NONOO.Equals(fchrGatheringVouchID))
            {
                isSuccee = false;
            }
            else
            {
                isSuccee = true;
            }
            // The retry limit is checked against the already incremented count, so at most 10
            // updates are sent. When they all fail, 10 is returned with isSuccee false.
            if (!NONOO.Equals(fchrGatheringVouchID) && inCount < 10)
            {
                inCount = ReceiptNOSubsequent(payBillType, fchrGatheringVouchID, inCount, ref isSuccee, objITransaction);
            }
            return inCount;
        }

        /// <summary>
        /// 保存礼券使用的信息.
        /// </summary>
        /// <param name="objITransaction">事务对象.</param>
        /// <param name="fchrGatheringVouchID">收款单ID.</param>
        /// <param name="objTable">数据集.</param>
        private bool GiftTokenSave(IDbTransaction objITransaction, String fchrGatheringVouchID, DataTable objTable)
        {
            // The receipt's gift-token detail lines with non-negative overflow money are read
            // inside the transaction. Each line's fchrSettleID selects a group table stored in
            // objTable.ExtendedProperties, and every qualifying group row becomes a
            // GatheringVouchGiftToken insert. All statements are then run in one ExecuteNonQuery.
            bool boPanBoolean = false;
            try
            {
                double dblGiftTokenQty = 0;
                double dblSumvalue = 0;
                bool boBackRule = false;
                string strItemid = "";
                string strGatGiftTokenID = "";
                string strGiftTokenCode = "";
                string strSettleID = "";
                string strGatheringVouchDetailID = "";
                // The gift-token code table is taken from the grid table's ExtendedProperties. It
                // is read only for group rows with fintBackRule set.
                DataTable dtGiftTokenCode = (this.myGridView.DataSource as DataTable).ExtendedProperties["GiftTokenCodeData"] as DataTable;
                StringBuilder strSql = new StringBuilder();
                strSql.Append(" select * from  GatheringVouchDetail WITH(NOLOCK) where  flotOverflowMoney>=0 and fbitIsGiftToken=1 ");
                strSql.Append(" And fchrGatheringVouchID =@fchrGatheringVouchID");
                DataTable dt = SqlAccess.ExecuteDataset(objITransaction, CommandType.Text, strSql.ToString(),
                    new SqlParameter[] { new SqlParameter("@fchrGatheringVouchID", fchrGatheringVouchID ?? string.Empty) }).Tables[0];
                strSql = new StringBuilder();
                List<SqlParameter> parameters = new List<SqlParameter>();
                parameters.Add(new SqlParameter("@fchrGatheringVouchID", fchrGatheringVouchID ?? string.Empty));
                // intOrder numbers token rows and intOrders numbers code rows across the whole
                // batch. Both serve as parameter-name suffixes and as ftinOrder, which keeps every
                // name in the batch unique. For example, two token rows with 1 and 2 codes give
                // @GatGiftTokenID1 and @GatGiftTokenID2, and @GiftTokenID1 through @GiftTokenID3.
                int intOrder = 0;
                int intOrders = 0;
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    strSettleID = Tools.GetStringColumnValue(dt.Rows[i]["fchrSettleID"]);
                    strGatheringVouchDetailID = Tools.GetStringColumnValue(dt.Rows[i]["fchrGatheringVouchDetailID"]);

                    // A detail line whose settle ID has no entry in objTable, or whose entry is
                    // not a DataTable, adds nothing.
                    if (objTable.ExtendedProperties.Contains(strSettleID))
                    {
                        DataTable dtGroup = objTable.ExtendedProperties[strSettleID] as DataTable;
                        if (dtGroup != null)
                        {
                            for (int j = 0; j < dtGroup.Rows.Count; j++)
                            {
                                strGatGiftTokenID = System.Guid.NewGuid().ToString();
                                dblGiftTokenQty = Tools.GetDblColumnValue(dtGroup.Rows[j]["flotQuantity"]);
                                dblSumvalue = Tools.GetDblColumnValue(dtGroup.Rows[j]["flotMoney"]);
                                // Rows with zero or negative quantity or money are skipped and
                                // take no order number.
                                if (dblGiftTokenQty > 0 && dblSumvalue > 0)
                                {
                                    intOrder++;
                                    strItemid = Tools.GetStringColumnValue(dtGroup.Rows[j]["fchrItemID"]);
                                    boBackRule = Tools.GetBoolColumnValue(dtGroup.Rows[j]["fintBackRule"]);
                                    strSql.Append(" INSERT INTO [GatheringVouchGiftToken]([fchrGatheringVouchGiftTokenID], [fchrGatheringVouchDetailID],[fchrGatheringVouchID],");
                                    strSql.AppendFormat(" [fchrItemID], [flotMoney], [flotQuantity],[ftinOrder])VALUES(@GatGiftTokenID{0},@GatheringVouchDetailID{0},@fchrGatheringVouchID,", intOrder);
                                    strSql.AppendFormat("@ItemID{0},@Money{0},@Quantity{0},{0});", intOrder);
                                    parameters.Add(new SqlParameter("@GatGiftTokenID" + intOrder, strGatGiftTokenID));
                                    parameters.Add(new SqlParameter("@GatheringVouchDetailID" + intOrder, strGatheringVouchDetailID ?? string.Empty));
                                    parameters.Add(new SqlParameter("@ItemID" + intOrder, strItemid ?? string.Empty));
                                    parameters.Add(new SqlParameter("@Money" + intOrder, dblSumvalue));
                                    parameters.Add(new SqlParameter("@Quantity" + intOrder, dblGiftTokenQty));

                                    // With fintBackRule set, every code row whose settle ID and
                                    // item ID both match this row adds a
                                    // GatheringVouchGiftTokenDetail linked to this row's token ID.
                                    if (boBackRule)
                                    {
                                        for (int row = 0; row < dtGiftTokenCode.Rows.Count; row++)
                                        {
                                            string strTokenSettleID = dtGiftTokenCode.Rows[row]["fchrSettleID"].ToString();
                                            string strTokenItemID = dtGiftTokenCode.Rows[row]["fchrItemID"].ToString();
                                            string strGiftTokenID = dtGiftTokenCode.Rows[row]["fchrGiftTokenID"].ToString();
                                            strGiftTokenCode = dtGiftTokenCode.Rows[row]["fchrGiftTokenCode"].ToString();

                                            if (strTokenSettleID == strSettleID && strTokenItemID == strItemid)
                                            {
                                                intOrders++;
                                                strSql.Append("INSERT INTO [GatheringVouchGiftTokenDetail]([fchrGatheringVouchGiftTokenDetailID], [fchrGatheringVouchGiftTokenID],");
                                                strSql.Append("[fchrGiftTokenID], [fchrItemID],[fchrGiftTokenCode],[ftinOrder])VALUES(");
                                                // The detail row reuses the parent's @GatGiftTokenID
                                                // and @ItemID parameters by intOrder, so it points
                                                // to its parent row and shares the parent's item
                                                // without adding new parameters.
                                                strSql.AppendFormat("NewID(),@GatGiftTokenID{0},@GiftTokenID{1},@ItemID{0},@GiftTokenCode{1},{1});", intOrder, intOrders);
                                                parameters.Add(new SqlParameter("@GiftTokenID" + intOrders, strGiftTokenID));
                                                parameters.Add(new SqlParameter("@GiftTokenCode" + intOrders, strGiftTokenCode));

                                                // 非退货且非预售出货结算时更新礼券状态
                                                if (!this.PayString.Equals("退")
                                                    && this.PresellBillState != 5
                                                    && this.PresellBillState != 6)
                                                {
                                                    strSql.AppendFormat("Update GiftToken SET fintState=1 Where fchrGiftTokenID=@GiftTokenID{0};", intOrders);
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                // When no row qualifies, the batch is empty, the database call is skipped, and
                // true is still returned.
                if (!strSql.ToString().Equals(""))
                {
                    SqlAccess.ExecuteNonQuery(objITransaction, CommandType.Text, strSql.ToString(), parameters.ToArray());
                }
                boPanBoolean = true;
            }
            catch (Exception exp)
            {
                // Errors are shown to the user and false is returned. No rollback of
                // objITransaction is done in this method.
                RetailMessageBox.ShowInformation(exp.Message);
                boPanBoolean = false;
            }
            return boPanBoolean;
        }
        #endregion

        #region Odd
        private bool CheckAllItem(string strRetailVouchID, string strOrgRetailVouchID)
        {
            // A bill that is not a return passes at once. A bill is treated as a return when
            // TotalRealMoney is below zero or IsExistBackItem is set.
            bool blTrue = false;
            //整体退再使用礼券
            if (this.TotalRealMoney < 0 || this.IsExistBackItem)
            {
                // For a return, both voucher IDs are needed; with either one missing the result
                // stays false. The queries run on the system connection string, outside any
                // transaction.
                if (!string.IsNullOrEmpty(strOrgRetailVouchID) && !string.IsNullOrEmpty(strRetailVouchID))
                {
                    string strSql = "";
                    DataTable dtOrg = null;
                    //原单物品数量和
                    double dblOrg = 0;
                    //正单物品数量和
                    double dblCo = 0;
                    // The original voucher's lines that have no fchrCoRetailDetailID are summed,
                    // and compared with the current voucher's lines that do have one.
                    strSql = "select fchrItemID ,flotQuantity,fchrCoRetailDetailID "
                        + " from RetailVouchDetail where fchrRetailVouchID = @fchrRetailVouchID And fchrCoRetailDetailID is null";
                    dtOrg = SqlAccess.ExecuteDataset(UFIDA.Retail.Common.SysPara.ConnectionString, CommandType.Text, strSql,
                        new SqlParameter[] { new SqlParameter("@fchrRetailVouchID", strOrgRetailVouchID) }).Tables[0];
                    dblOrg = Tools.GetDblColumnValue(dtOrg.Compute("SUM(flotQuantity)", ""));
                    strSql = "";
                    strSql = "select fchrItemID ,flotQuantity,fchrCoRetailDetailID "
                        + " from RetailVouchDetail where fchrRetailVouchID = @fchrRetailVouchID And fchrCoRetailDetailID is not null";
                    DataTable dtCo = SqlAccess.ExecuteDataset(UFIDA.Retail.Common.SysPara.ConnectionString, CommandType.Text, strSql,
                        new SqlParameter[] { new SqlParameter("@fchrRetailVouchID", strRetailVouchID) }).Tables[0];
                    dblCo = Tools.GetDblColumnValue(dtCo.Compute("SUM(flotQuantity)", ""));
                    // Absolute sums are compared, so an original total of 5 (3+2) and a return of
                    // -5 give true, while a return of -3 gives false.
                    if (Math.Abs(dblOrg) == Math.Abs(dblCo))
                    {
                        blTrue = true;
                    }
                }
            }
            else
            {
                blTrue = true;
            }
            return blTrue;
        }
        #endregion
    }
}
