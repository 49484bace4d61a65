/*
 * Handles the retail receipt screen's hot-key and menu actions, all working on the shared
 * objFormRetail state: its ItemData line table, the DoneBack/DoneSale promotion tables, its print
 * switches and its bill head. DeleteExistReferData and ExistNormalData inspect the lines to tell
 * apart return lines copied from an earlier sale and lines keyed in by hand. PrintLastReceipt,
 * CallPrintRetail, SetPrintCloss and SetPrintTemplate form one printing path: the print-after-save
 * system parameter is temporarily overwritten, templates are chosen lazily, and receipts plus
 * per-printer detail slips are sent out, with printed details flagged in the database. The
 * presell, shipment, repair, drawer, external-plugin and stock-lookup actions each run a chain of
 * guard checks before opening a dialog or delegating, and most finish by refreshing the bill head.
 */
using System;
using System.Collections.Generic;
using System.Text;
using UFIDA.Retail.Discount;
using System.Data;
using System.Xml;
using System.Reflection;
using System.Diagnostics;
using System.IO;
using UFIDA.Retail.NPos;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using System.Runtime.Remoting;
using UFIDA.Retail.GatheringReceipt;
using System.Data.SqlClient;
namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// Retail票据的触发事件
    /// </summary>
    public partial class RetailBillEvents
    {
        /// <summary>
        /// 删除当前单据中的退货原数据
        /// 返回值为0 表示取消操作
        /// 返回值为1 表示删除原流水账单
        /// 返回值为2 表示不删除原流水账单
        /// </summary>
        /// <returns></returns>
        private int DeleteExistReferData()
        {
            // Scans for a line that is a return copied from an earlier sale: negative quantity
            // plus a non-empty fchrCoRetailDetailID.
            bool isExist = false;
            foreach (DataRow dr in objFormRetail.ItemData.Rows)
            {
                if (Tools.GetDblColumnValue(dr["flotQuantity"]) < 0
                      && dr["fchrCoRetailDetailID"] != System.DBNull.Value
                      && dr["fchrCoRetailDetailID"].ToString().Length > 0)
                {
                    isExist = true;
                    break;
                }
            }

            // Without such lines nothing is asked and the method falls through to return 2.
            if (isExist)
            {
                //销售产生原单退货的退货单，在未保存时进行“清除“或“单据作废”操作时
                //（考虑不让 进行整单退货操作，目前系统没有该限制），执行该操作，提示系统是否删除原来的流水账单记录
                DialogResult result = RetailMessageBox.Show(
                    null, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0224, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0225,
                    MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question,
                    MessageBoxDefaultButton.Button1);

                // No returns 1 and Cancel returns 0, both leaving the lines untouched and skipping
                // the isReferVip reset at the end; only Yes deletes the copied return lines and
                // returns 2.
                if (result == DialogResult.No)
                {
                    return 1;
                }
                else if (result == DialogResult.Cancel)
                {
                    return 0;
                }
                else
                {
                    //选择是时，将当前单据中已经录入的退货原数据删除。
                    for (int i = 0; i < objFormRetail.ItemData.Rows.Count; i++)
                    {
                        //已经录入的
                        if (Tools.GetDblColumnValue(objFormRetail.ItemData.Rows[i]["flotQuantity"]) < 0
                            && objFormRetail.ItemData.Rows[i]["fchrCoRetailDetailID"] != System.DBNull.Value
                            && objFormRetail.ItemData.Rows[i]["fchrCoRetailDetailID"].ToString().Length > 0)
                        {
                            // A row still in Added state would be removed from the collection at
                            // once by Delete(), shifting the indexes and letting the loop skip the
                            // next row; accepting it first turns it Unchanged, so Delete() only
                            // marks it until the AcceptChanges after the loop.
                            if (objFormRetail.ItemData.Rows[i].RowState == DataRowState.Added)
                            {
                                objFormRetail.ItemData.Rows[i].AcceptChanges();
                            }

                            //如果为原序列号返回，则需要删除dtSerialNo表中的对应记录
                            if (objFormRetail.ItemData.DataSet != null && objFormRetail.ItemData.DataSet.Tables["DTSerialNo"] != null)
                            {
                                // Same reason as for the line rows: accepting first makes the
                                // Delete() calls below mark the serial rows instead of removing
                                // them while the array is walked.
                                objFormRetail.ItemData.DataSet.Tables["DTSerialNo"].AcceptChanges();

                                // Serial rows are linked to the line through fchrReceiptDetailID,
                                // which holds the line's fchrRetailVouchDetailID.
                                DataRow[] drs = objFormRetail.ItemData.DataSet.Tables["DTSerialNo"].Select("fchrReceiptDetailID='"
                                    + objFormRetail.ItemData.Rows[i]["fchrRetailVouchDetailID"] + "'");
                                if (drs != null)
                                {
                                    for (int j = 0; j < drs.Length; j++)
                                    {
                                        drs[j].Delete();
                                    }
                                }
                            }

                            //如果为原优惠卡返回，则需要删除dtSavingCardNO表中的对应记录
                            if (objFormRetail.ItemData.DataSet != null && objFormRetail.ItemData.DataSet.Tables["DTSavingCardNO"] != null)
                            {
                                // Saving-card rows follow the same accept, select by detail ID,
                                // then mark-deleted steps as the serial rows.
                                objFormRetail.ItemData.DataSet.Tables["DTSavingCardNO"].AcceptChanges();

                                DataRow[] drs = objFormRetail.ItemData.DataSet.Tables["DTSavingCardNO"].Select("fchrReceiptDetailID='"
                                    + objFormRetail.ItemData.Rows[i]["fchrRetailVouchDetailID"] + "'");
                                if (drs != null)
                                {
                                    for (int j = 0; j < drs.Length; j++)
                                    {
                                        drs[j].Delete();
                                    }
                                }
                            }


                            //如果为原优惠券返回，则需要删除dtGiftTokenNO表中的对应记录
                            if (objFormRetail.ItemData.DataSet != null && objFormRetail.ItemData.DataSet.Tables["DTGiftTokenNO"] != null)
                            {
                                // Gift-token rows follow the same accept, select by detail ID,
                                // then mark-deleted steps.
                                objFormRetail.ItemData.DataSet.Tables["DTGiftTokenNO"].AcceptChanges();

                                DataRow[] drs = objFormRetail.ItemData.DataSet.Tables["DTGiftTokenNO"].Select("fchrReceiptDetailID='"
                                    + objFormRetail.ItemData.Rows[i]["fchrRetailVouchDetailID"] + "'");
                                if (drs != null)
                                {
                                    for (int j = 0; j < drs.Length; j++)
                                    {
                                        drs[j].Delete();
                                    }
                                }
                            }



                            #region 如果原单中有搭配促销商品，在删除原单将其恢复为普通商品
                            // A DoneBack row with this line's GUID means the returned line took
                            // part in a combination promotion, so its partner lines may need to
                            // lose their promotion price.
                            DataRow[] drDone = objFormRetail.DoneBack.Select("GUID='" + objFormRetail.ItemData.Rows[i]["GUID"].ToString() + "'");
                            if (drDone != null && drDone.Length > 0)
                            {
                                DataRow[] drItem = objFormRetail.ItemData.Select(string.Format("GUID='{0}'", drDone[0]["GUID"].ToString()));
                                if (drItem.Length > 0)
                                {
                                    StringBuilder sb = new StringBuilder();
                                    // Candidate partners are other lines with the same item, the
                                    // same price and a money equal to the returned line's money
                                    // without its sign; e.g. a return line of -2 at 10 has money
                                    // -20, so partners must have price 10 and money 20.
                                    sb.Append(string.Format("GUID<>'{0}' and fchrItemID='{1}'", drItem[0]["GUID"].ToString(), drItem[0]["fchritemid"].ToString()));
                                    sb.Append(string.Format("and flotPrice={0} and flotMoney={1} ", drItem[0]["flotPrice"], Math.Abs(Tools.GetDblColumnValue(drItem[0]["flotMoney"]))));
                                    //根据原单的数据判断是否买搭送的行转换而来，
                                    //如果条件满足才能更改，不满足则为正常行退货不完全同样行退完的，则不更改
                                    DataRow[] drsData = objFormRetail.ItemData.Select(sb.ToString());
                                    if (drsData.Length > 0)
                                    {
                                        foreach (DataRow dr in drsData)
                                        {
                                            // Only candidates also recorded in DoneSale are reset;
                                            // a line of the same item that simply matches in price
                                            // and money is left as it is.
                                            DataRow[] drsDone = objFormRetail.DoneSale.Select("GUID='" + dr["GUID"].ToString() + "'");
                                            if (drsDone != null && drsDone.Length > 0)
                                            {
                                                // Resets the line to list price with no discount:
                                                // quote price 10 and quantity 2 give price 10, money
                                                // 20, discount 10*2-20 = 0 and receivable 20.
                                                dr["flotPrice"] = dr["flotQuotePrice"];
                                                dr["flotPromotionPloyPrice"] = dr["flotPrice"];
                                                dr["flotDiscountRate"] = 100;
                                                // The money is computed after flotPrice was set from
                                                // the quote price, so it uses the new price.
                                                dr["flotMoney"] = Tools.GetDblColumnValue(dr["flotPrice"]) * Tools.GetDblColumnValue(dr["flotQuantity"]);
                                                dr["flotDiscount"] = Tools.GetDblColumnValue(dr["flotQuotePrice"]) * Tools.GetDblColumnValue(dr["flotQuantity"])
                                                            - Tools.GetDblColumnValue(dr["flotMoney"]);
                                                dr["fchrPromotionID"] = "";
                                                dr["fchrPromotionPloyID"] = "";

                                                dr["flotAccountReceivable"] = Tools.GetDblColumnValue(dr["flotQuotePrice"]) * Tools.GetDblColumnValue(dr["flotQuantity"]);
                                                // Removes the promotion marker text from the
                                                // displayed name.
                                                dr["fchrItemName"] = dr["fchrItemName"].ToString().Replace("(促)", "");
                                                //更改商品行时 相应的单据中的还原原来的状态
                                                dr["PriceCanBeModify"] = "否";
                                                dr["fbitSpecialShow"] = "否";//原状态 非特价
                                            }
                                        }
                                    }
                                }
                                // The DoneBack entry is removed after its partners have been
                                // reset, so the same promotion is not undone twice.
                                objFormRetail.DoneBack.Rows.Remove(drDone[0]);
                            }
                            #endregion

                            //删除数据
                            objFormRetail.ItemData.Rows[i].Delete();
                        }
                    }

                    // Commits the rows marked Deleted in the loop, which only now leave ItemData.
                    objFormRetail.ItemData.AcceptChanges();

                    if (objFormRetail.ItemData.DataSet != null && objFormRetail.ItemData.DataSet.Tables["DTSerialNo"] != null)
                    {
                        // Commits the serial rows marked Deleted above; the saving-card and
                        // gift-token tables are handled the same way below.
                        objFormRetail.ItemData.DataSet.Tables["DTSerialNo"].AcceptChanges();
                    }

                    // The old serial number table kept on frmFreeItems is cleared at the same
                    // point the serial rows are committed.
                    frmFreeItems.dtOldSerialNo = null;

                    if (objFormRetail.ItemData.DataSet != null && objFormRetail.ItemData.DataSet.Tables["DTSavingCardNO"] != null)
                    {
                        objFormRetail.ItemData.DataSet.Tables["DTSavingCardNO"].AcceptChanges();
                    }

                    // Clears the old saving-card table kept on frmFreeItems.
                    frmFreeItems.dtOldSavingCardNO = null;

                    if (objFormRetail.ItemData.DataSet!=null&&objFormRetail.ItemData.DataSet.Tables["DTGiftTokenNO"]!=null)
                    {
                        objFormRetail.ItemData.DataSet.Tables["DTGiftTokenNO"].AcceptChanges();
                    }

                    // Clears the old gift-token table kept on frmFreeItems.
                    frmFreeItems.dtOldGiftToKenNO = null;

                    #region 删除单品标识
                    isExist = false;
                    // After the returns are removed the whole bill is started anew and the VIP
                    // shown on it is cleared.
                    objFormRetail.CreateNewBill();
                    #endregion
                    this.FormRetail.ClearVipInfo();
                }
            }
            // Reached only when there were no copied return lines or the user chose Yes.
            objFormRetail.ModelRetailVouch.isReferVip = false;
            return 2;
        }

        /// <summary>
        /// 判断当前单据是否存在录入的数据
        /// </summary>
        /// <returns></returns>
        private bool ExistNormalData()
        {
            // Returns true when some line has no source detail ID, a non-empty item ID and a
            // negative quantity, i.e. a return keyed in by hand rather than copied from an earlier
            // sale.
            bool isExist = false;

            for (int i = 0; i < objFormRetail.ItemData.Rows.Count; i++)
            {
                DataRow dr = objFormRetail.ItemData.Rows[i];

                // Lines that do carry fchrCoRetailDetailID are skipped, so copied returns never
                // count here.
                if (dr["fchrCoRetailDetailID"] == System.DBNull.Value ||
                    dr["fchrCoRetailDetailID"].ToString().Length == 0)
                {
                    //已经录入的
                    if (Tools.GetStringColumnValue(dr["fchrItemID"]).Length > 0
                        && Tools.GetDblColumnValue(dr["flotQuantity"]) < 0)
                    {
                        isExist = true;
                        break;
                    }
                }
            }
            return isExist;
        }

        /// <summary>
        /// 重庆退出收银界面
        /// </summary>
        public void Exit()
        {
            // While the VIP display form is open, this call only closes that form; the retail
            // screen stays open and a second call is needed to leave it.
            if (objFormRetail.ModelDisInfo.FrmVIPDisplay != null && !objFormRetail.ModelDisInfo.FrmVIPDisplay.IsDisposed)
            {
                objFormRetail.ModelDisInfo.FrmVIPDisplay.Close();
                return;
            }

            //根据参数动态替换模板缓存
            objFormRetail.CopyTemplate();
            //替换方式记忆
            objFormRetail.SaveConsumStyle();
            // The template copy and the consumption-style memory are stored before the form
            // closes, so both survive the exit.
            objFormRetail.Close();
        }

        /// <summary>
        /// 用户Ctrl+B+D快捷键设置打印开关的事件。
        /// </summary>
        private void PrintOnOff()
        {
            // Flips the form's print switch: true becomes false and false becomes true.
            bool bl = false;
            if (objFormRetail.PrintOnOff == true)
            {
                bl = false;
            }
            else
            {
                bl = true;
            }
            objFormRetail.PrintOnOff = bl;
            //重新显示打印按钮状态
            if (bl)
            {
                // The status label shows the on text (resource 0175) when printing is now enabled
                // and the off text (0176) otherwise.
                objFormRetail.staPrintlab.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0175;
            }
            else
            {
                objFormRetail.staPrintlab.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0176;
            }
        }

        /// <summary>
        /// 用户Ctrl+L+O快捷键锁定屏幕
        /// </summary>
        public void LockedScreen()
        {
            // The lock window is shown modeless with the retail form as owner; dropping the local
            // reference does not close it.
            frmLockPic f = new frmLockPic();
            f.Show(this.FormRetail);
            f = null;
        }

        /// <summary>
        /// 用户Ctrl+P快捷键，重打小票
        /// </summary>
        public void PrintLastReceipt()
        {
            //退出界面后的缺省打印开关状态设置为当前打印开关状态
            SetPrintCloss(false);
            // SetPrintCloss(false) has just written the form's current PrintOnOff into the
            // print-after-save parameter, so the checks below read the switch as currently set on
            // screen.
            ModelPrint objMdlPrint = objFormRetail.ModelPrint;
            // 当前未打印过任何单据或当前屏蔽打印
            bool isPrint = false;
            // Each early exit restores the parameter to SystemPrintOnOff through
            // SetPrintCloss(true) before returning.
            if (objMdlPrint == null)
            {
                ItemData.MessageBox("重打小票", "CDXP0001");
                SetPrintCloss(true);
                return;
            }
            if (!objMdlPrint.IsPrint)
            {
                ItemData.MessageBox("重打小票", "CDXP0001");
                SetPrintCloss(true);
                return;
            }
            int printer = Tools.GetIntSysPara("PrinterType"); // 打印机单证联次
            int receiveMethod = Tools.GetIntSysPara("ReceiveMethod");
            // ReceiveMethod 1 reads the retail-voucher parameter, any other value reads the
            // gathering-voucher parameter.
            if (receiveMethod == 1)
            {
                isPrint = Tools.GetBoolSysPara("RetailVouchPrintAfterSave");
            }
            else
            {
                isPrint = Tools.GetBoolSysPara("GatheringVouchPrintAfterSave");
            }
            if (!isPrint)
            {
                ItemData.MessageBox("重打小票", "CDXP0001");
                SetPrintCloss(true);
                return;
            }
            //在任意窗口下，采用REF05键，实现重打上一次小票功能，
            //如果参数设置预览，则重打上张时应二次提醒，
            //ReceiveMethod=1时，根据参数RetailVouchPrintAfterSave进行重打
            //ReceiveMethod=2时，根据参数GatheringVouchPrintAfterSave进行重打
            StringBuilder sbValue = new StringBuilder();
            // The question names both last receipt numbers, only the sale one or only the return
            // one; when both are empty the question is shown with empty text.
            if (objMdlPrint.LastReceiptNo != string.Empty && objMdlPrint.LastBackReceiptNo != string.Empty)
            {
                sbValue.Append(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0226, objMdlPrint.LastReceiptNo, objMdlPrint.LastBackReceiptNo));
            }
            else if (objMdlPrint.LastReceiptNo != string.Empty)
            {
                sbValue.Append(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0227, objMdlPrint.LastReceiptNo));
            }
            else if (objMdlPrint.LastBackReceiptNo != string.Empty)
            {
                sbValue.Append(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0228, objMdlPrint.LastBackReceiptNo));
            }

            string strMessages = sbValue.ToString();
            //弹出二次重打提示
            DialogResult isOk = RetailMessageBox.ShowQuestion(strMessages);
            if (isOk == DialogResult.Yes)
            {
                // IsPrintLast stays true only during this call, so CallPrintRetail skips its
                // per-printer detail section for a reprint.
                objMdlPrint.IsPrintLast = true;
                this.CallPrintRetail(objMdlPrint,false);
                objMdlPrint.IsPrintLast = false;
            }
            // Restores the parameter to the system default whatever the user answered.
            SetPrintCloss(true);
            return;
        }

        /// <summary>
        /// 设置打印开关状态参数
        /// </summary>
        /// <param name="blDefault"></param>
        private void SetPrintCloss(bool blDefault)
        {
            // true selects the system default switch, false the switch currently set on the form.
            bool bl = false;
            if (blDefault)
            {
                bl = objFormRetail.SystemPrintOnOff;
            }
            else
            {
                bl = objFormRetail.PrintOnOff;
            }
            //退出界面后的缺省打印开关状态设置为当前打印开关状态
            if (Tools.GetIntSysPara("ReceiveMethod").Equals(2))
            {
                SysPara.SetSysPara("GatheringVouchPrintAfterSave", bl.ToString());
            }
            else
            {
                SysPara.SetSysPara("RetailVouchPrintAfterSave", bl.ToString());
            }
        }

        /// <summary>
        /// 调用小票打印
        /// </summary>
        /// <param name="objMdlPrint">打印数据</param>
        public void CallPrintRetail(ModelPrint objMdlPrint, bool isFirstPrint)
        {
            // Printing stops silently unless the matching print-after-save parameter is on, a
            // print model exists and that model is marked for printing.
            int receiveMethod = Tools.GetIntSysPara("ReceiveMethod");
            bool isPrint = false;

            if (receiveMethod == 1)
            {
                isPrint = Tools.GetBoolSysPara("RetailVouchPrintAfterSave");
            }
            else
            {
                isPrint = Tools.GetBoolSysPara("GatheringVouchPrintAfterSave");
            }
            if (!isPrint)
            {
                return;
            }
            if (objMdlPrint == null)
            {
                return;
            }
            //如果参数设置保存后不打印，在销售窗口中重庆打上次小票，这个动作需要控制为不处理
            if (!objMdlPrint.IsPrint)
            {
                return;
            }

            // Templates are built on first use; if either name is still empty both are
            // regenerated.
            if (string.IsNullOrEmpty(objMdlPrintTemplate.ItemReceiptTemplate) || string.IsNullOrEmpty(objMdlPrintTemplate.BackItemReceiptTemplate))
            {
                SetPrintTemplate(true);
            }

            int lsdPrintDesignVersion = SysPara.GetInteger("PosPrintDesignVersion");
            // With print design version 2 and both a sale and a return receipt ID present, only
            // the sale template is printed and the separate return print below is skipped.
            bool blPrintBackBill = true;
            if (!objMdlPrint.LastReceiptId.Equals("") && !objMdlPrint.LastBackReceiptId.Equals("")
                && lsdPrintDesignVersion == 2)
            {
                blPrintBackBill = false;
            }
            if (objMdlPrint.LastReceiptId != string.Empty)
            {
                //打印正单表头，如果出错打印表头时，需要取消打印订金单
                try
                {
                    // Each print runs in its own try block, so a failed sale print is logged and
                    // reported but the return print is still attempted.
                    PrintReceipt.SaleBillPrint(objMdlPrintTemplate.ItemReceiptTemplate, objMdlPrint.LastReceiptId, isFirstPrint);
                }
                catch (Exception ex)
                {
                    Logger.WriteLine("[小票打印]出错原因：" + ex.Message);
                    ItemData.MessageBox("小票打印", "XPDY0001");
                }
            }

            if (objMdlPrint.LastBackReceiptId != string.Empty)
            {
                //打印负单表头
                if (blPrintBackBill)
                {
                    //打印负单表头，如果出错打印表头时，需要取消打印退货单据
                    try
                    {
                         // Prints the return receipt with the return template.
                         PrintReceipt.SaleBillPrint(objMdlPrintTemplate.BackItemReceiptTemplate, objMdlPrint.LastBackReceiptId, isFirstPrint);
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteLine("[小票打印]出错原因：" + ex.Message);
                        ItemData.MessageBox("小票打印", "XPDY0001");
                    }
                }
            }

            //将标记为未打印的数据进行打印，DoneSale中的前N行数据，是不存储到DoneSale，这些数据需要在该处
            //进行重打小票判断，对于在打印表格中不存在fbitIsPrint字段的（fbitIsPrint为，标记是否打印的字段），根据以下逻辑进行处理：
            //如果是"重打小票，仅对里面的未打印商品进行打印"，如果是采用预留单打印的方式打印的，默认都打印。

            //重打小票仅当不是保存时打印且非订单单据打印时进行处理 订单打印为以前的自动打印
            if (!objMdlPrint.IsPrintLast && objMdlPrint.ItemDataToPrint != null && objMdlPrint.ItemDataToPrint.PresellState == 0)
            {
                //只有在非销售订单的情况下才执行打印，否则算作已经调用了SaleBillPrint。

                if (objMdlPrint.ItemDataToPrint != null)
                {
                    Dictionary<string, string> dicPrinter = new Dictionary<string, string>();
                    DataRow dr = null;
                    string strPrinterName = string.Empty;
                    string strTemplateName = string.Empty;
                    string strRetailVouchDetailID=string.Empty;
                    string strSQL = string.Empty;
                    List<SqlParameter> lstParams = new List<SqlParameter>();
                    bool isDetailPrint = false;
                    // Sorts each detail row: rows without printer or template, or already printed,
                    // are skipped; the rest are queued for printing and for an update of their
                    // print flag.
                    for (int i= 0; i < objMdlPrint.ItemDataToPrint.Rows.Count; i++)
                    {
                        dr = objMdlPrint.ItemDataToPrint.Rows[i];
                        strPrinterName = Tools.GetStringColumnValue(dr["fchrPrinterName"]);
                        strTemplateName = Tools.GetStringColumnValue(dr["fchrTemplateName"]);
                        strRetailVouchDetailID = Tools.GetStringColumnValue(dr["fchrRetailVouchDetailID"]);
                        isDetailPrint = Tools.GetBoolColumnValue(dr["fbitIsPrint"]);
                        if (string.IsNullOrEmpty(strPrinterName) || string.IsNullOrEmpty(strTemplateName) || isDetailPrint)
                        {
                            //如果已打印的商品已经保存则设置打印
                            if (isDetailPrint)
                            {
                                // An already printed detail is flagged in the database at once
                                // with its own statement.
                                string strUpdate = "update RetailVouchDetail SET fbitIsPrint = 1 WHERE fchrRetailVouchDetailID=@fchrRetailVouchDetailID;";
                                SqlAccess.ExecuteNonQuery(Tools.GetStringSysPara("SysConn"), System.Data.CommandType.Text, strUpdate,
                                    new SqlParameter("@fchrRetailVouchDetailID", strRetailVouchDetailID));
                            }
                            continue;
                        }
                        else
                        {
                            // Builds one batch of updates with numbered parameters; the first row
                            // uses @fchrRetailVouchDetailID0, the second
                            // @fchrRetailVouchDetailID1, since the count grows by one per added
                            // parameter.
                            strSQL += string.Format("update RetailVouchDetail SET fbitIsPrint = 1 WHERE fchrRetailVouchDetailID=@fchrRetailVouchDetailID{0};", lstParams.Count);
                            lstParams.Add(new SqlParameter("@fchrRetailVouchDetailID" + lstParams.Count, strRetailVouchDetailID));
                            //判断模板和打印机组合加入字典
                            if (!dicPrinter.ContainsKey(strPrinterName + "\u0007" + strTemplateName))
                            {
                                dicPrinter.Add(strPrinterName + "\u0007" + strTemplateName, strTemplateName); 
                            }
                        }
                    }
                    foreach ( KeyValuePair<string, string> kvp in dicPrinter)
                    {
                        try
                        {
                            if (objMdlPrint.LastReceiptId != string.Empty)
                            {
                                PrintReceipt.SaleBillPrint(kvp.Value, objMdlPrint.LastReceiptId, kvp.Key.Replace("\u0007" + kvp.Value, ""));
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.WriteLine("[小票打印]出错原因：" + ex.Message);
                            ItemData.MessageBox("小票打印", "XPDY0001");
                            // After the first failed printer the remaining pairs are not printed.
                            break;
                        }
                    }
                    if (!string.IsNullOrEmpty(strSQL))
                    {
                        // The batched flag updates run after the printing loop, including after a
                        // print failure ended it.
                        SqlAccess.ExecuteNonQuery(Tools.GetStringSysPara("SysConn"), System.Data.CommandType.Text, strSQL, lstParams.ToArray());
                    }
                    dicPrinter.Clear();
                }
                
            }
        }

        /// <summary>
        /// 用户Ctrl+F+5快捷键补单
        /// </summary>
        public void RepairReceipt()
        {
            // Repair (back-dated) entry is refused when the bill is already a repair bill, already
            // has lines, has VIP discount or a promotion combination switched on, or the system
            // does not allow it.
            bool isRepairBill = objFormRetail.ItemData.IsRepairBill;
            if (isRepairBill)
            {
                ItemData.MessageBox("补单", "BD0003", objFormRetail.ItemData.RepairBillDate.ToString(SysPara.FormatDateTime()));
                return;
            }

            if (objFormRetail.ItemData.Count != 0)
            {
                ItemData.MessageBox("补单", "BD0002");
                return;
            }
            bool vipEable = Tools.GetBoolColumnValue((objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态")));
            if (vipEable)
            {
                ItemData.MessageBox("补单", "BD0008");
                return;
            }
            bool psnbEable = Tools.GetBoolColumnValue((objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销组合", "折扣状态")));
            if (psnbEable)
            {
                ItemData.MessageBox("补单", "BD0009");
                return;
            }

            if (!SysPara.GetBoolean("fbitAllowRemedy"))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0177);
                return;
            }

            frmRepairDate f = new frmRepairDate();
            DialogResult rst = f.ShowDialog(objFormRetail);
            // Only OK marks the bill as a repair bill with IsRestore 1 and the chosen date; on
            // cancel nothing is set.
            if (rst == DialogResult.OK)
            {
                DateTime rb = f.RepairBillDate;
                //订单单据
                objFormRetail.ItemData.IsRepairBill = true;
                objFormRetail.ModelRetailVouch.IsRestore = 1;//销售补单类型为1
                objFormRetail.ItemData.RepairBillDate = f.RepairBillDate;
            }
            // The bill head is refreshed in both cases.
            objFormRetail.SetBillHead(false);
        }

        /// <summary>
        /// 用户Ctrl+F+3快捷键 预订
        /// </summary>
        public void PresellBill()
        {
            // While a self-pickup is in progress presell is refused, with a separate message when
            // the current return type is BuyMoreReturn.
            if (objFormRetail.PickUpSelfDoing)
            {
                if(UFIDA.Retail.Discount.ItemData.CurReturnType == ReturnType.BuyMoreReturn)
                {
                    ItemData.MessageBox("预订", "YD0063");
                    return;
                }
                ItemData.MessageBox("预订", "YD0057");
                return;
            }

            if (objFormRetail.ChangeNoDoing)
            {
                ItemData.MessageBox("预订", "YD0060");
                return;
            }

            // Presell needs fbitRetailPre; when RetailCanEditAfterSave is also on, the voucher is
            // marked modifiable with CanModify 1.
            if (!SysPara.GetBoolean("fbitRetailPre"))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0178);
                return;
            }
            else
            {
                if (Tools.GetBoolSysPara("RetailCanEditAfterSave"))
                {
                    //格式限定为0 不可改变 1 可以改成0 2 1可以改变
                    objFormRetail.ModelRetailVouch.CanModify = 1;
                }
            }

            {
                // The operation object needs the form reference before PresellBill is called on
                // it.
                PresellBillOperate po = new PresellBillOperate();
                //设置窗体的引用。
                po.FormRetail = objFormRetail;
                po.PresellBill();
                //根据业务类型标记改变界面票头显示内容。并需要保存预订参数状态为1
            }
            // The bill head is refreshed with true after the presell operation, whatever that
            // operation did.
            objFormRetail.SetBillHead(true);
        }

        /// <summary>
        /// 用户Ctrl+F+6快捷键 发货
        /// </summary>
        public void Shipment()
        {

            // Uses the same guard chain as PresellBill with its own message codes and the
            // fbitRetailDeliver parameter, but never touches CanModify.
            if (objFormRetail.PickUpSelfDoing)
            {
                if (UFIDA.Retail.Discount.ItemData.CurReturnType == ReturnType.BuyMoreReturn)
                {
                    ItemData.MessageBox("预订", "YD0064");
                    return;
                }
                ItemData.MessageBox("预订", "YD0058");
                return;
            }

            if (objFormRetail.ChangeNoDoing)
            {
                ItemData.MessageBox("预订", "YD0061");
                return;
            }

            if (!SysPara.GetBoolean("fbitRetailDeliver"))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0179);
                return;
            }

            {
                // FormRetail is set on the operation object before Shipment is called.
                PresellBillOperate po = new PresellBillOperate();
                //设置窗体的引用。
                po.FormRetail = objFormRetail;
                po.Shipment();
                //根据业务类型标记改变界面票头显示内容。需要保存预订参数为可以转零售和是否可以修改2个参数所以格式限定为
                //格式限定为0 不可改变 1 可以改成0 2 1可以改变
            }
            objFormRetail.SetBillHead(true);
        }

        /// <summary>
        /// 用户Ctrl+F+7快捷键 预订退货
        /// </summary>
        public void PresellBack()
        {
            // Uses the same guard chain with return-specific message codes and the
            // fbitRetailReturn parameter.
            if (objFormRetail.PickUpSelfDoing)
            {
                if (UFIDA.Retail.Discount.ItemData.CurReturnType == ReturnType.BuyMoreReturn)
                {
                    ItemData.MessageBox("预订", "YD0065");
                    return;
                }
                ItemData.MessageBox("预订", "YD0059");
                return;
            }
            if (objFormRetail.ChangeNoDoing)
            {
                ItemData.MessageBox("预订", "YD0062");
                return;
            }
            if (!SysPara.GetBoolean("fbitRetailReturn"))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0180);
                return;
            }

            {
                // FormRetail is set on the operation object before PresellBack is called.
                PresellBillOperate po = new PresellBillOperate();
                //设置窗体的引用。
                po.FormRetail = objFormRetail;
                po.PresellBack();
                //根据业务类型标记改变界面票头显示内容。需要保存预订参数为可以转零售和是否可以修改2个参数所以格式限定为
                //格式限定为0 不可改变 1 可以改成0 2 1可以改变
            }
            objFormRetail.SetBillHead(true);
        }

        /// <summary>
        /// 周边店存
        /// </summary>
        public void HereaboutStocks()
        {
            // Needs at least one line, and the cursor must not stand on the trailing blank row,
            // whose index equals the line count.
            if (objFormRetail.ItemData.Count == 0)
            {
                ItemData.MessageBox("周边店存", "ZBDC0001");
                return;
            }
            if (objFormRetail.RowIndex == objFormRetail.ItemData.Count)//空行
            {
                ItemData.MessageBox("周边店存", "ZBDC0002");
                return;
            }
            try
            {
                // The store lookup form gets the retail form reference, runs modal and is disposed
                // after it closes; any exception is only logged.
                frmHereaboutStore frmHere = new frmHereaboutStore();
                frmHere.ShowIcon = false;
                frmHere.FormRetail = objFormRetail;
                frmHere.ShowInTaskbar = false;
                frmHere.ShowDialog(objFormRetail);
                frmHere.Dispose();
            }
            catch (Exception ex)
            {
                UFIDA.Retail.Utility.Logger.WriteLine(ex.ToString());
            }
        }

        public void OpenDrawer()
        {
            try
            {
                // An OpenCashBox.exe in the start-up folder takes precedence; only when it is
                // absent is the drawer device from DeviceManager used.
                string suppath = Application.StartupPath;
                string appPath = System.IO.Path.Combine(suppath, "OpenCashBox.exe");
                if (File.Exists(appPath))
                {

                    Process p = new Process();
                    p.StartInfo.FileName = appPath;
                    p.Start();
                }
                else
                {
                    //执行键鼠钱箱
                    UFIDA.Retail.NPos.ICashDrawerControl cashDrawer = DeviceManager.getCashDrawer();
                    // With no drawer device configured nothing happens.
                    if (cashDrawer != null)
                    {
                        cashDrawer.openDrawer();
                    }
                }
            }
            catch
            {
            }
        }
        /// <summary>
        /// 开启钱箱
        /// </summary>
        public void OpenCashDrawer()
        {

            // The drawer opens only after the operator dialog, started in its cash-drawer mode,
            // returns OK.
            frmInputOperator frmInput = new frmInputOperator(UsingType.ForOpenCashDrawer);
            frmInput.ShowIcon = false;
            frmInput.ShowInTaskbar = false;
            if (frmInput.ShowDialog(objFormRetail) == DialogResult.OK)
            {
                OpenDrawer();
            }
        }

        /// <summary>
        /// 调用外部程序
        /// </summary>
        /// <param name="funNode"></param>
        public void ExternalMethod(XmlElement funNode, ModelItem objNewMdlItem)
        {
            try
            {
                //定义路径
                string strAppPath = Application.StartupPath;
                //菜单名
                string strMenuName = Tools.GetStringAttribute(funNode, "名称");
                //组件名称
                string strModuleName = Tools.GetStringAttribute(funNode, "组件名称");
                // The node's name attribute doubles as the method to call; component name and
                // class name pick the assembly and type.
                string strClassName = Tools.GetStringAttribute(funNode, "类名称");
                // An empty name does nothing; with no component name the name is started as a
                // process instead of being invoked.
                if (strMenuName.Equals(""))
                {
                    return;
                }
                else
                {
                    if (strModuleName.Equals(""))
                    {
                        ProcessStartInfo processInfo = new ProcessStartInfo(strMenuName);
                        Process.Start(processInfo);
                    }
                    else
                    {
                        // The assembly is loaded from the start-up folder and the class is created
                        // by its full name; when the class is not found the instance is null and
                        // the GetType call below throws into the catch.
                        Assembly assMyProcess = Assembly.LoadFile(strAppPath + "\\" + strModuleName);
                        object objMyProcess = assMyProcess.CreateInstance(strClassName);

                        // Plugins implementing IRetailReceipt receive the line table, the given
                        // item or else the current row's item, and the form before their method
                        // runs.
                        if (objMyProcess is IRetailReceipt)
                        {
                            IRetailReceipt objInterface = objMyProcess as IRetailReceipt;
                            objInterface.ItemData = objFormRetail.ItemData;
                            if ((objNewMdlItem != null))
                            {
                                objInterface.ModelItem = objNewMdlItem;
                            }
                            else
                            {
                                objInterface.ModelItem = objFormRetail.ItemData[objFormRetail.RowIndex];
                            }
                            objInterface.FormRetail = objFormRetail;
                        }
                        // Both public and non-public instance methods are found; the call passes
                        // no arguments, so a method with parameters throws into the catch.
                        MethodInfo objMethodRetailAndReturn = objMyProcess.GetType().GetMethod(strMenuName, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);

                        if (objMethodRetailAndReturn == null)
                        {
                            // A missing method is reported with its name through resource 0181.
                            RetailMessageBox.ShowWarning(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0181, strMenuName));
                            return;
                        }

                        objMethodRetailAndReturn.Invoke(objMyProcess, null);
                    }
                }
            }
            catch (Exception e)
            {
                // Any load, creation or invocation error is shown to the user as a warning.
                RetailMessageBox.ShowWarning(e.Message);
            }
        }

        /// <summary>
        /// 调用外部程序
        /// </summary>
        /// <param name="funNode"></param>
        public void ExternalMethod(XmlElement funNode)
        {
            // Same call with no item given, so the plugin receives the current row's item.
            ExternalMethod(funNode, null);
        }
        //生成需要打印的模板
        private void SetPrintTemplate(bool isCheckPara)
        {
            int printer = Tools.GetIntSysPara("PrinterType"); // 打印机单证联次  0 单联  1 双联
            int receiveMethod = Tools.GetIntSysPara("ReceiveMethod"); //模式
            bool isPrint = false;

            // With isCheckPara true the templates are set only while the matching print-after-save
            // parameter is on; false skips that check.
            if (isCheckPara)
            {
                if (receiveMethod == 1) // 销售模式
                {
                    isPrint = Tools.GetBoolSysPara("RetailVouchPrintAfterSave");
                }
                else
                {
                    isPrint = Tools.GetBoolSysPara("GatheringVouchPrintAfterSave");
                }
                if (!isPrint)
                {
                    return;
                }
            }

            string strPrintSys = string.Empty;

            // Whatever the design version, the sale template depends only on receiveMethod and
            // printer: e.g. receiveMethod 1 with printer 0 gives LSDPrintReceiptWithoutPayment and
            // printer 1 adds the _C suffix.
            int lsdPrintDesignVersion = SysPara.GetInteger("PosPrintDesignVersion");//打印设计版本
            //打印表头
            if (lsdPrintDesignVersion == 1)
            {
                if (receiveMethod == 1)
                {
                    strPrintSys = printer == 0 ? "LSDPrintReceiptWithoutPayment" : "LSDPrintReceiptWithoutPayment_C";
                }
                else
                {
                    strPrintSys = printer == 0 ? "LSDPrintReceipt" : "LSDPrintReceipt_C";
                }
            }
            else
            {
                if (receiveMethod == 1)
                {
                    strPrintSys = printer == 0 ? "LSDPrintReceiptWithoutPayment" : "LSDPrintReceiptWithoutPayment_C";
                }
                else
                {
                    strPrintSys = printer == 0 ? "LSDPrintReceipt" : "LSDPrintReceipt_C";
                }
            }
            objMdlPrintTemplate.ItemReceiptTemplate = strPrintSys;

            //打印表尾
            if (receiveMethod == 1)
            {
                // The return template is chosen the same way from the LSDBack names.
                strPrintSys = printer == 0 ? "LSDBackPrintReceiptWithoutPayment" : "LSDBackPrintReceiptWithoutPayment_C"; ;
            }
            else
            {
                strPrintSys = printer == 0 ? "LSDBackPrintReceipt" : "LSDBackPrintReceipt_C";
            }
            objMdlPrintTemplate.BackItemReceiptTemplate = strPrintSys;
        }

        /// <summary>
        /// 检查退换货的单据是否可以退换货
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool RetailVouchDTCheck(object sender, ExternalMethodCallArgs args)
        {
            // Returns true unless a repair bill is open and the user declines the prompt for a
            // selected voucher dated after the repair date.
            bool rtn = true;

            ExUltraGrid objGrid = args.HandleEvent.GetDataGrid();
            DataSet objDs = objGrid.DataSource as DataSet;
            Control ctrl = sender as Control;
            Form frm = ctrl.FindForm();
            // The check applies only when the grid's form is owned by a frmList whose main form is
            // the retail screen; otherwise true is returned.
            Object oo = frm.Owner as frmList;

            try
            {
                if (oo != null)
                {
                    FormRetail formRetail = (oo as frmList).MainForm as FormRetail;
                    DataTable dtMaster = objDs.Tables[0];
                    // The date is parsed from the current row of the first table of the grid's
                    // data source.
                    DateTime dtCurVouchDate = DateTime.Parse(dtMaster.Rows[objGrid.CurrentRowIndex]["单据日期"].ToString());
                    bool blRestore = formRetail.ItemData.IsRepairBill;

                    #region 如有补单 则退货单据较补单时间大时进行提示

                    if (blRestore)
                    {
                        if (dtCurVouchDate > formRetail.ItemData.RepairBillDate)
                        {
                            if (DialogResult.No == ItemData.MessageBox("退换货", "THH0018"))
                            {
                                rtn = false;
                            }
                        }
                    }
                    #endregion
                }
            }
            catch (Exception ex)
            {
                // A parse or lookup error is logged and the result stays true.
                Logger.WriteLine(ex.ToString());
            }

            return rtn;
        }
    }
}
