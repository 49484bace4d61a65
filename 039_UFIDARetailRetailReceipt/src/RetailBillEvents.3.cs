/*
 * Finishes saving a retail receipt on the retail sales form and handles the discount and promotion
 * flags around that save. SaveSellBill runs the pre-save checks, writes the receipt through
 * SaveRetailReceipt, deletes a matching suspended bill and opens a new bill. When a check or the
 * save fails, it re-runs the rounding-off discount with state true.
 * objSaveRetailBill_SaveRetailBillHandler reacts to a SaveRetailBill event: it resets form state,
 * then either starts a new bill or rolls the presell state back. FullBatchProduceDate fills
 * produce dates for batch rows from the stock view. The rounding-off and promotion helpers write
 * attribute values into the form's shared ModelDiscountInfo, then call the form's
 * IDiscount.ItemDiscount on the item returned by indexer -1.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Report;
using UFIDA.Retail.Common;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.Utility;
using System.Windows.Forms;
namespace UFIDA.Retail.RetailReceipt
{
    //与零售小票处理相关的类


    public partial class RetailBillEvents
    {
        /// <summary>
        /// 保存单据时监听的事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void objSaveRetailBill_SaveRetailBillHandler(object sender, EventArgs e)
        {//
            // Every exception in this handler is only logged, so a failure part-way leaves the
            // form in whatever state the earlier steps set.
            try
            {
              // Re-initialises the reading equipment before any other step, whether or not the
              // save succeeded.
              this.FormRetail.InitReadEquipment();

                // A sender of another type gives null here; the property reads below then throw,
                // and the outer catch only logs it.
                SaveRetailBill objSaveRetailBill = sender as SaveRetailBill;

                ItemData objItem;

                // With isRefreshRetail set, the buttons are re-enabled and the grid is refreshed
                // before the save result is checked.
                if (objSaveRetailBill.isRefreshRetail)
                {
                    this.objFormRetail.SetButtonEnable(this.objFormRetail, true);
                    this.objFormRetail.ReflashMyGridView();
                    this.objFormRetail.isGathering = false;

                    objItem = objFormRetail.ItemData;

                    // The rounding-off discount is run with state true before its total on the
                    // same ItemData is cleared.
                    SaveEffaceMoneyDiscountOperate(ref objItem, true);

                    // The rounding-off amount is set to zero after the discount call.
                    objItem.EffaceMoneyTotal = 0.0;
                }


                //如果是自动刷卡需要检查是否收银成功如果成功才可以继续后面的操作
                int receiveMethod = Tools.GetIntSysPara("ReceiveMethod");

                // When the ReceiveMethod system parameter equals 2, both the payment form and the
                // save must report success before anything else runs.
                if (receiveMethod == 2)
                {
                    // An early return here also skips the IsSaving and isGathering resets and the
                    // final SetPrintCloss(true).
                    if (!FormPay.Instance.IsSuccess)
                    {
                        return;
                    }
                    //如果是刷卡，先检查是否成功
                    if (!objSaveRetailBill.IsSuceess)
                    {
                        return;
                    }
                    //进入POS之后，自动读取自动刷卡器。
                    this.objFormRetail.OpenCardScanner();

                }
                // These flags are cleared on both the success and failure paths so the form
                // accepts input again.
                this.objFormRetail.ModelDisInfo.IsSaving = false;
                this.objFormRetail.isGathering = false;
                // On success the form switches to the print model held in m_objModelPrint and
                // starts a fresh bill.
                if (objSaveRetailBill.IsSuceess)
                {
                    this.objFormRetail.ModelPrint = m_objModelPrint;
                    this.objFormRetail.CreateNewBill();
                    this.objFormRetail.SetStateDiplayTotal();
                    this.objFormRetail.ShowCursorLocation(false, true); 
                    // Clears fbitReadDigitalScale on every row of the new bill when that column
                    // exists.
                    for (int j = 0; j < this.objFormRetail.ItemData.Rows.Count; j++)
                    {
                       //连续输入码表数据标识取消
                        if (this.objFormRetail.ItemData.Columns.Contains("fbitReadDigitalScale"))
                            this.objFormRetail.ItemData.Rows[j]["fbitReadDigitalScale"] = "0";
                    }
                }
                else
                {
                    //备分数据给抹零使用
                    SaveEffaceMoneyDiscountOperate(ref m_objItemData, true);
                    //预售开单允许修改，保存单据失败，预售状态还原为1
                    if (this.objFormRetail.ItemData.PresellState == 2)
                    {
                        // A failed save reverses the state change: 2 goes back to 1.
                        this.objFormRetail.ItemData.PresellState = 1;
                    }

                    //选单操作，选择为真实修改允许修改，保存单据失败，预售状态还原为3
                    if (this.objFormRetail.ItemData.PresellState == 4)
                    {
                        // 4 goes back to 3, mirroring the step above.
                        this.objFormRetail.ItemData.PresellState = 3;
                    }

                    //受订单选单操作，选择为真实修改允许修改，保存单据失败，预售状态还原为5
                    if (this.objFormRetail.ItemData.PresellState == 6)
                    {
                        // 6 goes back to 5, the same rollback for the third selection mode.
                        this.objFormRetail.ItemData.PresellState = 5;
                    }
                }

                // Grid positioning can throw, for example when CurrentCell is null. This inner
                // catch keeps such an error from skipping SetPrintCloss(true).
                try
                {
                    // Positioning is done only when the bill has rows, so the index Count - 1 is
                    // never negative.
                    if (this.objFormRetail.ItemData.Count > 0)
                    {

                        // Moves the current cell to the last row and keeps the current column.
                        // With 3 rows it selects row index 2.
                        this.objFormRetail.myGridView.CurrentCell = this.objFormRetail.myGridView.Rows[this.objFormRetail.ItemData.Count - 1].Cells[this.objFormRetail.myGridView.CurrentCell.ColumnIndex];
                    }

                    // Refreshes the display with argument 0, then selects the last grid row.
                    this.objFormRetail.ShowDisplay(0);
                    this.objFormRetail.myGridView.SelectLastRow();
                    //单据保存成功后，关闭现金付款界面
                    if (FormPay.instance != null && FormPay.instance.Visible)
                    {
                        // Closes the payment form and clears the static reference together, so no
                        // code keeps using the closed instance.
                        FormPay.instance.Close();
                        FormPay.instance = null;
                    }
                }
                catch (Exception ex)
                {
                    // The log text names SaveSellBillTemp, although the error comes from this
                    // handler.
                    Logger.WriteLine("SaveSellBillTemp异常:" + ex);
                }
                // Always runs after either branch and pairs with the SetPrintCloss(false) call
                // made in SaveSellBill before it saves.
                SetPrintCloss(true);
            }
            catch (Exception ex)
            {
                // Catches failures from anywhere in the handler, including a null sender.
                Logger.WriteLine("objSaveRetailBill_SaveRetailBillHandler异常:" + ex);
            }

        }
        /// <summary>
        /// Runs the whole save sequence on the form's current ItemData, ModelRetailVouch and
        /// ModelPrint. Every check sets bSaveBefore, and each later step runs only while it stays
        /// true.
        /// </summary>
        public void SaveSellBill()
        {
            // Logs each entry to this method.
            Logger.WriteLine("调用RetailBillEvents.cs的SaveSellBill()函数了。");
            SaveRetailReceipt objReceipt = new SaveRetailReceipt();

            objReceipt.FormRetail = this.objFormRetail;
            ItemData objItemData = this.objFormRetail.ItemData;
            ModelRetailVouch objVouch = this.objFormRetail.ModelRetailVouch;
            ModelPrint objPrint = this.objFormRetail.ModelPrint;

            bool bSaveBefore = true;

            //保存前识别单据类型
            bSaveBefore = this.SaveDistinguish(ref objItemData, ref objVouch, 1);

            // Stops here before any discount state has changed, so this exit needs no rollback.
            if (bSaveBefore == false) return;

            // When InputSaleType is on, the user must confirm a sale type in a modal dialog before
            // saving.
            bool blnSaleType = Tools.GetBoolSysPara("InputSaleType");

            // Cancelling the dialog sets bSaveBefore to false, and the failure path below then
            // runs.
            if (blnSaleType == true)
            {
                if (bSaveBefore)
                {
                    frmSaleType objSelectSaleType = new frmSaleType();
                    objSelectSaleType.ShowDialog(this.FormRetail);
                    bSaveBefore = objSelectSaleType.SaleTypeOk;
                    if (bSaveBefore)
                    {
                        objVouch.SaleTypeCode = objSelectSaleType.SaleTypeCode;
                        objVouch.SaleTypeID = objSelectSaleType.SaleTypeID;
                    }
                }
            }
            // Runs the rounding-off discount with state false. Each later failure runs it again
            // with true.
            if (bSaveBefore)
                this.SaveEffaceMoneyDiscountOperate(ref objItemData, false);
            if (bSaveBefore)
            {
                // When the system-control check fails, the rounding-off step is re-run with true
                // at once, before the shared failure exit.
                bSaveBefore = this.SavaeSysControl(ref objItemData);
                if (!bSaveBefore)
                {
                    this.SaveEffaceMoneyDiscountOperate(ref objItemData, true);
                }
            }

            // Every failed check ends here. CancelSalesPromotion clears the promotion run flag
            // before returning.
            if (!bSaveBefore)
            {
                CancelSalesPromotion(ref objItemData);
                return;
            }

            // Totals are recalculated before SetModelRetailVouch, so that step sees current
            // amounts.
            this.objFormRetail.ItemData.DataTotals();

            this.objFormRetail.SetModelRetailVouch();

            // The print flag is cleared before the save. SaveReceipt receives objPrint by ref and
            // may change it.
            objPrint.IsPrint = false;

            // Paired with SetPrintCloss(true) at the end, which runs whether the save succeeds or
            // fails.
            SetPrintCloss(false);

            // A repair bill is saved under its own RepairBillDate instead of the date already on
            // the vouch.
            if (objItemData.IsRepairBill)
            {
                objVouch.Date = objItemData.RepairBillDate;
            }

            // Header, detail rows and print model are all passed by ref, so the receipt saver can
            // replace or change them.
            bool blnSaveReceipt = objReceipt.SaveReceipt(ref objVouch, ref objItemData, ref objPrint);

            if (blnSaveReceipt)
            {
                // Keeps the print model returned by the save on the form.
                this.objFormRetail.ModelPrint = objPrint;

                // An empty DealSuspendID means the bill was not resumed from a suspended one, so
                // nothing is deleted.
                string strSuspendID = this.objFormRetail.DealSuspendID;
                if (!strSuspendID.Equals(""))
                {
                    // Removes only the RetailVouch row with this ID whose fbitNegative equals 2.
                    // The ID is passed as a parameter, not joined into the SQL.
                    string strSelectSql = "DELETE RetailVouch WHERE fchrRetailVouchID=@RetailVouchID AND fbitNegative=2 ;";
                    SqlAccess.ExecuteNonQuery(Tools.GetStringSysPara("SysConn"), CommandType.Text, strSelectSql, new SqlParameter("@RetailVouchID", strSuspendID));
                }
                // A new bill starts only after a successful save.
                this.objFormRetail.CreateNewBill();
            }
            else
            {
                // A failed save re-runs the rounding-off discount with state true, as the earlier
                // failure paths do.
                SaveEffaceMoneyDiscountOperate(ref objItemData, true);
            }

            try
            {
                // Puts the cursor on the last row; see the matching block in the save handler.
                if (this.objFormRetail.ItemData.Count > 0)
                {
                    this.objFormRetail.myGridView.CurrentCell = this.objFormRetail.myGridView.Rows[this.objFormRetail.ItemData.Count - 1].Cells[this.objFormRetail.myGridView.CurrentCell.ColumnIndex];
                }

                this.objFormRetail.ShowDisplay(0);
                this.objFormRetail.myGridView.SelectLastRow();
            }
            catch (Exception ex)
            {
                Logger.WriteLine("SaveSellBill异常:" + ex);
            }
            // Runs on both the success and failure paths of the save.
            SetPrintCloss(true);
        }
        /// <summary>
        /// 全自动票表生产日期补全
        /// </summary>
        /// <param name="objDetailData"></param>
        public void FullBatchProduceDate(ItemData objDetailData)
        {
            // Does nothing unless BackSystem is U8SCM and ProductManageType is false.
            if (!Common.SysPara.GetString("BackSystem").Equals("U8SCM"))
                return;
            if (Common.SysPara.GetBoolean("ProductManageType") == true)
                return;

            bool isValidDay = false;
            string strItemID = "";
            string strBatchCode = "";
            string strProduceDate = "";

            DataSet BatchProduceDateData = new DataSet();

            DataTable Batch = new DataTable();

            // Works row by row and writes results straight into objDetailData.
            for (int i = 0; i < objDetailData.Count; i++)
            {
                strItemID = objDetailData.Rows[i]["fchrItemID"].ToString();
                //全自动老存货和无货产品时，则不需要进行条码识别时的有效期处理
                if (strItemID.Trim().Equals(""))
                {
                    // Rows with a blank item ID are skipped.
                    continue;
                }
                Tools.GetBoolColumnValue(objDetailData.Rows[i]["fbitBatch"]);
                // Only rows flagged fbitValidDay get a produce date; other rows are left
                // unchanged.
                isValidDay = Tools.GetBoolColumnValue(objDetailData.Rows[i]["fbitValidDay"]);
                strBatchCode = Tools.GetStringColumnValue(objDetailData.Rows[i]["fchrBatchCode"]);
                strProduceDate = Tools.GetStringColumnValue(objDetailData.Rows[i]["fdtmProduceDate"]);
                if (isValidDay)
                {
                    // With no batch code, the fixed date literal is written and no query runs.
                    if (strBatchCode.Equals(""))
                    {
                        objDetailData.Rows[i]["fdtmProduceDate"] = "2222-02-03";
                        continue;
                    }

                    // Returns one result table, or two when the row already has a produce date. A
                    // failed query returns a DataSet with no tables, and the row is then left
                    // unchanged.
                    BatchProduceDateData = GetBatchCodeProduceDate(strItemID, strBatchCode, strProduceDate);
                    if (BatchProduceDateData.Tables.Count >= 1)
                    {
                        Batch = BatchProduceDateData.Tables[0];
                        //如果没有批号资料赋与2222-02-03
                        if (Batch.Rows.Count < 1)
                        {
                            // No stock row for this item and batch means the fixed date literal is
                            // written.
                            objDetailData.Rows[i]["fdtmProduceDate"] = "2222-02-03";
                            continue;
                        }
                        //如果查出第一个表信息为空且条码为2为空则为无效期存货
                        if (strProduceDate.Equals(""))
                        {
                            if (Batch.Rows.Count < 1)
                            {
                                objDetailData.Rows[i]["fdtmProduceDate"] = "2222-02-03";

                            }
                            else
                            {
                                // Takes the date from the first row, which is the one the query's
                                // ORDER BY ranks first.
                                objDetailData.Rows[i]["fdtmProduceDate"] = Batch.Rows[0]["fdtmProduceDate"];
                            }
                        }
                        else
                        {
                            // The second table holds only rows that also match the row's current
                            // produce date. Example: batch B with date D. If stock has B with D,
                            // the table has rows and D is kept. If not, D is replaced below.
                            Batch = BatchProduceDateData.Tables[1];
                            //如果第二个查询没有数据则取第一查询中的数据，如果第一查询数据也没有则赋值2222-02-03，否则赋与生产日期
                            if (Batch.Rows.Count < 1)
                            {
                                Batch = BatchProduceDateData.Tables[0];
                                if (Batch.Rows.Count < 1)
                                {
                                    objDetailData.Rows[i]["fdtmProduceDate"] = "2222-02-03";
                                }
                                else
                                {
                                    // Falls back to the first-ranked row of the unfiltered query.
                                    objDetailData.Rows[i]["fdtmProduceDate"] = Batch.Rows[0]["fdtmProduceDate"];
                                }
                            }
                        }
                    }
                }

            }
        }
        /// <summary>
        /// 根据条码获取条码生产日期
        /// </summary>
        /// <param name="fchrItemID"></param>
        /// <param name="fchrBatchCode"></param>
        /// <param name="fdtmProduceDate"></param>
        /// <returns></returns>
        private DataSet GetBatchCodeProduceDate(string fchrItemID, string fchrBatchCode, string fdtmProduceDate)
        {
            // Builds one SELECT, or two when a produce date is given. The first result is filtered
            // by item and batch only; the second also requires the same produce date.
            DataSet dstBatchProduceData = new DataSet();
            try
            {
                StringBuilder strSql = new StringBuilder();
                // The Setting value IsCheckItemStocks controls the rows returned: 0 keeps only
                // rows with flotQuantity above zero, and 1 keeps all rows. Both cases require
                // ftinItemModel 1 and fbitNoUsed 0.
                strSql.Append("SELECT fdtmProduceDate ,flotQuantity,fchrBatchCode FROM viewItemStocks  WHERE ((((select ISNull(fchrValue,1) from Setting where ");
                strSql.Append(" fchrCode='IsCheckItemStocks') =0 and flotQuantity>0)Or ");
                strSql.Append(" (select ISNULL(fchrValue,0) from Setting where fchrCode='IsCheckItemStocks') =1) AND ftinItemModel='1' AND ");
                strSql.Append(" fbitNoUsed='0') AND (fchrItemID=@ItemID) AND fchrBatchCode=@BatchCode ");
                // Rows are ordered by fintIsNegative, then produce date, then largest quantity
                // first, so row 0 is the preferred stock row.
                strSql.Append(" ORDER BY fintIsNegative ,IsNull(fdtmProduceDate,'4444-04-04'),flotQuantity DESC ;");
                if (!fdtmProduceDate.Equals(""))
                {
                    strSql.Append("SELECT fdtmProduceDate ,flotQuantity,fchrBatchCode FROM viewItemStocks WHERE ((((select ISNull(fchrValue,1) from Setting where ");
                    strSql.Append(" fchrCode='IsCheckItemStocks') =0 and flotQuantity>0)Or ");
                    strSql.Append(" (select ISNULL(fchrValue,0) from Setting where fchrCode='IsCheckItemStocks') =1) AND ftinItemModel='1' AND ");
                    strSql.Append(" fbitNoUsed='0') AND (fchrItemID=@ItemID) AND fchrBatchCode=@BatchCode AND fdtmProduceDate=@ProduceDate ");
                    strSql.Append(" ORDER BY fintIsNegative ,IsNull(fdtmProduceDate,'4444-04-04'),flotQuantity DESC ;");
                }

                // @ProduceDate is always supplied, even when only the first SELECT uses it.
                dstBatchProduceData = SqlAccess.ExecuteDataset(Common.SysPara.ConnectionString, CommandType.Text, strSql.ToString(),
                    new SqlParameter("@ItemID", fchrItemID),
                    new SqlParameter("@BatchCode", fchrBatchCode),
                    new SqlParameter("@ProduceDate", fdtmProduceDate));
            }
            catch (Exception)
            {
                // Any query error gives an empty DataSet, which the caller treats as no data.
                dstBatchProduceData = new DataSet();
            }
            return dstBatchProduceData;
        }
        #region 抹零折扣

        //执行抹零折扣操作
        public bool SaveEffaceMoneyDiscountOperate(ref ItemData objItemData, bool isExecuteState)
        {
            // Leaves objItemData itself unchanged; the rounding-off discount runs on the item from
            // indexer -1.
            IDiscount objDiscountCore = objFormRetail.IDiscount;

            ModelItem objRow = objFormRetail.ItemData[objFormRetail.RowIndex];

            ModelDiscountInfo objDisInfo = objFormRetail.ModelDisInfo;

            ModelItem objModelItem = objItemData[-1];


            // Writes "True" or "False" from isExecuteState into the 折扣状态 attribute of the 抹零折扣
            // node before the engine runs.
            objDisInfo.SetDisNodeAttributeValue("抹零折扣", "折扣状态", isExecuteState.ToString());
            objDisInfo.DiscountName = "EffaceMoney";

            // Returns the discount engine's own result, which the save paths ignore.
            return objDiscountCore.ItemDiscount(ref objModelItem, ref objDisInfo);
        }

        /// <summary>
        /// 执行销售促销操作
        /// </summary>
        /// <param name="objItemData"></param>
        /// <returns></returns>
        public bool SaveSalesPromotionOperateBefore(ref ItemData objItemData)
        {

            // Runs the promotion engine in SaveBefore mode; the engine may clear the 允许保存 flag to
            // block the save.
            IDiscount objDiscountCore = objFormRetail.IDiscount;

            ModelItem objRow = objFormRetail.ItemData[objFormRetail.RowIndex];

            ModelDiscountInfo objDisInfo = objFormRetail.ModelDisInfo;

            ModelItem objModelItem = objItemData[-1];
            //标志位为真时，执行数据的放入

            objDisInfo.DiscountName = "SalesPromotion";
            // Saving is allowed by default; only the engine call below can turn it off.
            objDisInfo.SetDisNodeAttributeValue("促销活动", "允许保存", "True");
            objDisInfo.SetDisNodeAttributeValue("促销活动", "保存执行", "SaveBefore");

            // ExecuteScalar returns null when no promotion has fbitMustBeExec set to 1. In that
            // case the engine is skipped and the method returns true.
            string strSql = "SELECT top 1 * FROM PromotionPloy p WHERE p.fbitMustBeExec=1";

            object eMustExecState = SqlAccess.ExecuteScalar(Tools.GetStringSysPara("SysConn"), CommandType.Text, strSql);

            if (eMustExecState != null)
            {
                objDiscountCore.ItemDiscount(ref objModelItem, ref objDisInfo);
            }

            // The run-mode attribute is reset after the call.
            objDisInfo.SetDisNodeAttributeValue("促销活动", "保存执行", "False");

            // Reads back the flag the engine may have changed and turns it into the returned bool.
            return Tools.GetBoolColumnValue(objDisInfo.GetDisNodeAttributeValue("促销活动", "允许保存"));
        }
        /// <summary>
        /// 检查是否限制了销售促销必须执行
        /// </summary>
        /// <param name="objItemData"></param>
        /// <returns></returns>
        public bool CheckMustBeExecForSave(ref ItemData objItemData)
        {

            // Works like SaveSalesPromotionOperateBefore but passes the run mode CheckMustBeExec
            // to the engine.
            IDiscount objDiscountCore = objFormRetail.IDiscount;

            ModelItem objRow = objFormRetail.ItemData[objFormRetail.RowIndex];

            ModelDiscountInfo objDisInfo = objFormRetail.ModelDisInfo;

            ModelItem objModelItem = objItemData[-1];
            //标志位为真时，执行数据的放入

            objDisInfo.DiscountName = "SalesPromotion";
            objDisInfo.SetDisNodeAttributeValue("促销活动", "允许保存", "True");
            objDisInfo.SetDisNodeAttributeValue("促销活动", "保存执行", "CheckMustBeExec");

            // Only when at least one promotion has fbitMustBeExec set to 1 does the engine get to
            // reject the save.
            string strSql = "SELECT top 1 * FROM PromotionPloy p WHERE p.fbitMustBeExec=1";

            object eMustExecState = SqlAccess.ExecuteScalar(Tools.GetStringSysPara("SysConn"), CommandType.Text, strSql);

            if (eMustExecState != null)
            {
                objDiscountCore.ItemDiscount(ref objModelItem, ref objDisInfo);
            }
            // Resets the run mode, here with the lowercase text "false".
            objDisInfo.SetDisNodeAttributeValue("促销活动", "保存执行", "false");

            // Returns the 允许保存 flag as left by the engine, or true when the engine was skipped.
            return Tools.GetBoolColumnValue(objDisInfo.GetDisNodeAttributeValue("促销活动", "允许保存"));

        }
        /// <summary>
        /// 执行销售促销操作
        /// </summary>
        /// <param name="objItemData"></param>
        /// <returns></returns>
        public bool SaveSalesPromotionOperateAfter(ref ItemData objItemData)
        {


            ModelDiscountInfo objDisInfo = objFormRetail.ModelDisInfo;

            // Runs only when the current run mode is SaveBefore; any other mode returns true
            // without calling the engine.
            string strRunState = Tools.GetStringColumnValue(objDisInfo.GetDisNodeAttributeValue("促销活动", "保存执行"));
            if (!strRunState.Equals("SaveBefore"))
            {
                return true;
            }
            IDiscount objDiscountCore = objFormRetail.IDiscount;

            ModelItem objRow = objFormRetail.ItemData[objFormRetail.RowIndex];

            ModelItem objModelItem = objItemData[-1];

            // Sets the mode to SaveAfter for the engine call, then resets it to "False".
            objDisInfo.SetDisNodeAttributeValue("促销活动", "保存执行", "SaveAfter");
            objDisInfo.DiscountName = "SalesPromotion";

            bool bSuccess = objDiscountCore.ItemDiscount(ref objModelItem, ref objDisInfo);

            objDisInfo.SetDisNodeAttributeValue("促销活动", "保存执行", "False");

            return bSuccess;

        }
        //执行完成之后调用DoDiscount将标志位复位
        private bool CancelSalesPromotion(ref ItemData objItemData)
        {
            // Runs the after-save promotion step only when the promotion 折扣状态 attribute reads
            // true.
            bool bRunState = Tools.GetBoolColumnValue(objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
            if (bRunState)
            {
                SaveSalesPromotionOperateAfter(ref objItemData);
            }
            // Resets the run mode in every case, and the method always returns true.
            objFormRetail.ModelDisInfo.SetDisNodeAttributeValue("促销活动", "保存执行", "False");
            return true;
        }

        /// <summary>
        /// 是否存在赠品
        /// </summary>
        /// <returns></returns>
        private bool ExistsCardGiftItem(ItemData objItemData)
        {
            // Uses a DataTable.Select filter on ftinItemType. The result is true when any row has
            // one of the listed type values.
            return objItemData.Select("ftinItemType in (2,3,5,6)").Length > 0;

        }
        #endregion


    }
}
