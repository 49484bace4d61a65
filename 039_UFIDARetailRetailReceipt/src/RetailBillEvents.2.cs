/*
 * Handles three cashier actions on the retail receipt form: resuming a suspended receipt,
 * suspending the current one, and saving it so payment can be taken. ConfirmResumeReceipt loads a
 * suspended bill into the form's ItemData and works out the return type from its negative-quantity
 * rows. SuspendReceipt refuses in pickup, change-number and repair states, checks required header
 * fields, asks through FormSuspend whether to save and print, then stores the bill and starts a
 * new one. SaveRetail blocks re-entry and calls SaveSellBillTemp, which clears the session,
 * validates every row, runs the consistency and system-control checks, and hands the bill to
 * SaveRetailBill. The methods share objFormRetail, its ItemData, ModelRetailVouch and
 * ModelDisInfo.IsSaving, as well as the static Discount.ItemData return type and sale-state flags.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Data.Classes;
using UFIDA.Retail.Business.Session.VouchSession;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Discount;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.NewComponents;
using UFIDA.Retail.NPos;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Busniness.LogicLayer;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 零售单据的处理(主框体事件和菜单事件使用)
    /// </summary>
    public partial class RetailBillEvents
    {
        /// <summary>
        ///  确认提取挂起的销售单
        /// </summary>
        public void ConfirmResumeReceipt()
        {
            FormerReceiptNoVip = true;
            // The operator must get the form before DealSuspendDetailReceipt runs, because it
            // loads the suspended receipt into this form's ItemData and ModelRetailVouch, which
            // the next line reads back.
            objDealSuspendBillOperate.FormRetail = objFormRetail;
            objDealSuspendBillOperate.DealSuspendDetailReceipt(ReceiptID);

            //挂起调出重卡的查询结果
            OweSearchValue = objDealSuspendBillOperate.FormRetail.ModelRetailVouch.oweCustomer.OCTName;

            //退货或者冲红
            int intReturn = -99;
            // Each row is flagged as read from a digital scale, but only when the loaded item
            // table has that column.
            for (int i = 0; i < objFormRetail.ItemData.Rows.Count - 1; i++)
            {
                if (objFormRetail.ItemData.Columns.Contains("fbitReadDigitalScale"))
                {
                    objFormRetail.ItemData.Rows[i]["fbitReadDigitalScale"] = "1";
                }
            }

            // The scan leaves intReturn at -99 when no row has a negative quantity. A negative row
            // with no linked original detail ID sets it to 0. A negative row that has an ID sets
            // it to 1 and ends the scan. Example: quantities 2, -1 (no ID), -1 (ID present) give
            // 0, then 1.
            for (int row = 0; row < objFormRetail.ItemData.Rows.Count; row++)
            {
                if (Tools.GetDblColumnValue(objFormRetail.ItemData.Rows[row]["flotQuantity"]) < 0)
                {
                    intReturn = 0;
                    if (objFormRetail.ItemData.Rows[row]["fchrCoRetailDetailID"] != DBNull.Value && objFormRetail.ItemData.Rows[row]["fchrCoRetailDetailID"].ToString().Length > 0)
                    {
                        intReturn = 1;
                        break;
                    }
                }
            }

            // The form and the static Discount.ItemData both get the same return type, so discount
            // logic treats the resumed bill in the same mode as the form.
            switch (intReturn)
            {
                case 0:
                    objFormRetail.CurReturnType = Discount.ReturnType.ReturnGoods;
                    Discount.ItemData.CurReturnType = Discount.ReturnType.ReturnGoods;
                    break;
                case 1:
                    objFormRetail.CurReturnType = Discount.ReturnType.SysReturn;
                    Discount.ItemData.CurReturnType = Discount.ReturnType.SysReturn;
                    break;
                default:
                    objFormRetail.CurReturnType = Discount.ReturnType.NoneBack;
                    Discount.ItemData.CurReturnType = Discount.ReturnType.NoneBack;
                    break;
            }

            // These run after the item data is replaced, so the last row is selected and the
            // largess gift tokens are rebuilt from the loaded rows.
            SelectEndRow(true);
            objFormRetail.ItemData.SetLargessGiftToken();
        }

        /// <summary>
        /// 挂起
        /// </summary>
        public void SuspendReceipt()
        {
            // Suspending is refused during a self-pickup. The message differs only by whether the
            // current return type is SendBack.
            if (objFormRetail.PickUpSelfDoing)
            {
                if (Discount.ItemData.CurReturnType==Discount.ReturnType.SendBack)
                {
                    Discount.ItemData.MessageBox("挂单据", "GDJ0013");
                }
                else
                {
                    Discount.ItemData.MessageBox("挂单据", "GDJ0010");
                }
              
                return;
            }
            // A bill in change-number mode can't be suspended.
            if (objFormRetail.ChangeNoDoing)
            {
                Discount.ItemData.MessageBox("挂单据", "GDJ0011");
                return;
            }

            SaveRetailReceipt objSaveRetailReceipt = new SaveRetailReceipt();
            //单据主窗口赋值
            objSaveRetailReceipt.FormRetail = objFormRetail;
            // The form's ItemData has to be a Discount.ItemData; any other type makes this cast
            // throw InvalidCastException.
            Discount.ItemData objItemData = (Discount.ItemData)this.objFormRetail.ItemData;
            // Repair bills are never suspended. One with items gets BD0004, and an empty one gets
            // BD0005 with its repair date formatted by the system date-time format.
            if (objItemData.IsRepairBill && objItemData.Count > 0)
            {
                Discount.ItemData.MessageBox("补单", "BD0004");
                return;
            }
            if (objItemData.IsRepairBill)
            {

                Discount.ItemData.MessageBox("补单", "BD0005", objItemData.RepairBillDate.ToString(SysPara.FormatDateTime()));
                return;
            }
            // The header settings dialog is set up in advance but is shown only when a required
            // header field below turns out to be empty.
            FormUHSetting objFormUHSetting = new FormUHSetting();
            objFormUHSetting.IsSavingCheck = true;
            objFormUHSetting.formRetail = objFormRetail;
            objFormUHSetting.isOnlyPos = this.objFormRetail.ModelDisInfo.IsSaving;
            objFormUHSetting.itemData = this.objFormRetail.ItemData;
            objFormUHSetting.PresellState = objFormRetail.ItemData.PresellState;//添加预售状态
            DataRow ParentRow = objFormRetail.ItemData.Rows[objFormRetail.RowIndex];
            objFormUHSetting.ParentRow = ParentRow;

            //单据主表的表头设置检测
            System.Data.DataTable dtIslahInputTable = null;
            // Fetches user-defined header fields that are enabled and must be filled in.
            string sqlIsInput = "select fbitInput,fchrItem,fchrDicDbName from RMUserDefBase where fchrClass='单据头' and fbitUsed=1 and fbitInput=1";
            dtIslahInputTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlIsInput);
            if (dtIslahInputTable != null)
            {
                foreach (DataRow row in dtIslahInputTable.Rows)
                {
                    // The property name comes from the stored column name with every "fchr",
                    // "flot", "fdtm" and "fint" removed and the rest uppercased, so "fchrRemark"
                    // becomes "REMARK". GetProperty is case-sensitive by default, so a field with
                    // no exactly matching property gets p == null and is skipped.
                    PropertyInfo p = objFormRetail.ModelRetailVouch.GetType().GetProperty
                        (Tools.GetStringColumnValue(row["fchrDicDbName"]).Replace("fchr", "").Replace("flot", "").Replace("fdtm", "").Replace("fint", "").ToUpper());
                    if (p != null)
                    {
                        object o = p.GetValue(objFormRetail.ModelRetailVouch, null);
                        // A null or empty value shows a notice and opens the header dialog. Cancel
                        // there aborts the suspend. Any other result goes on to the next field
                        // without checking this one again.
                        if (o == null || o.ToString().Equals(""))
                        {
                            RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0063, Tools.GetStringColumnValue(row["fchrItem"])));
                            if (objFormUHSetting.InitForm() && DialogResult.Cancel == objFormUHSetting.ShowDialog(this.objFormRetail))
                                return;
                        }
                    }
                }
            }


            ModelRetailVouch m_objModelRetailVouch = objFormRetail.ModelRetailVouch;
            // Mode 0 runs the consistency check for a suspend, where SaveSellBillTemp uses mode 1.
            // A false result stops the suspend.
            if (!SaveDistinguish(ref objItemData, ref m_objModelRetailVouch, 0)) return;

            #region 以上及自动生成挂单号

            // Cancel abandons the suspend. Yes saves and then prints. Any other result saves
            // without printing.
            DialogResult Res = new FormSuspend() { StartPosition = FormStartPosition.CenterScreen }.ShowDialog(objFormRetail);
            if (Res == DialogResult.Cancel)
            {
                return;
            }
            else
            {
                // The suspend ID is read before SetModelRetailVouch refreshes the model from the
                // form.
                m_objModelRetailVouch = objFormRetail.ModelRetailVouch;
                string DealSuspendID = objFormRetail.DealSuspendID;
                objFormRetail.SetModelRetailVouch();
                // Any positive presale state is stored as 1 on a suspended bill.
                if (m_objModelRetailVouch.PresellState > 0)
                    m_objModelRetailVouch.PresellState = 1;
                // A non-empty DealSuspendID means the bill came from an earlier suspend, so its
                // ID, code and date are kept on the new record.
                if (DealSuspendID != "")
                {
                    m_objModelRetailVouch.RetailVouchID = DealSuspendID;//挂单提取会生成不同ID挂单 挂单单号变更
                    m_objModelRetailVouch.Code = objFormRetail.DealSuspendCode;
                    m_objModelRetailVouch.Date = objFormRetail.DealSuspendDate;
                }
                // Read now because objItemData is passed by ref to SuspendReceipt and may be
                // changed by it.
                bool bIsAllBackItem = objItemData.IsAllBackItem;
                #region 处理在分次结算时挂单购买上一次的促销商品
                // In split settlement, rows whose GUID matches DoneSale get ftinPresentType 7. A
                // match in DoneBack overrides that with 7 plus the absolute returned quantity, so
                // a quantity of -2 gives 9. AcceptChanges then commits these edits in the table.
                if (objFormRetail.DoneSale != null && objFormRetail.DoneSale.Rows.Count > 0)
                {
                    for (int count = 0; count < objItemData.Rows.Count; count++)
                    {
                        DataRow[] rowSale = objFormRetail.DoneSale.Select("GUID='" + objItemData.Rows[count]["GUID"].ToString() + "'");
                        if (rowSale != null && rowSale.Length > 0)
                        {
                            objItemData.Rows[count]["ftinPresentType"] = 7;
                        }
                        DataRow[] rowBack = objFormRetail.DoneBack.Select("GUID='" + objItemData.Rows[count]["GUID"].ToString() + "'");
                        if (rowBack != null && rowBack.Length > 0)
                        {
                            objItemData.Rows[count]["ftinPresentType"] = Math.Abs(Convert.ToDecimal(rowBack[0]["Quantity"])) + 7;
                        }
                    }
                    objItemData.AcceptChanges();
                }
                #endregion

                // The snapshot is taken before saving and later drives printing per printer and
                // template.
                DataTable dt = objItemData.Copy() as DataTable;

                // Printing and starting a new bill happen only if the suspend record was stored.
                if (objSaveRetailReceipt.SuspendReceipt(ref m_objModelRetailVouch, ref objItemData, ref DealSuspendID))
                {
                    if (Res == DialogResult.Yes)
                    {
                        // The whole-bill receipt uses the back-item template when every item is a
                        // return, and the normal item template otherwise.
                        SetPrintTemplate(false);
                        if (bIsAllBackItem)
                        {
                            PrintReceipt.SaleBillPrint(objMdlPrintTemplate.BackItemReceiptTemplate, DealSuspendID);
                        }
                        else
                        {
                            PrintReceipt.SaleBillPrint(objMdlPrintTemplate.ItemReceiptTemplate, DealSuspendID);
                        }
                        //对商品打印进行分类整理并对分类后的两层Dictionary赋值
                        Dictionary<string, string> currentSaleTemplate = new Dictionary<string, string>();
                        DataRow dr = null;
                        string strPrinterName = string.Empty;
                        string strTemplateName = string.Empty;
                        string strRetailVouchDetailID = string.Empty;
                        bool isPrint = false;
                        string strPrintSql = string.Empty;

                        // Rows without a printer name or template name are skipped. Rows already
                        // marked printed are skipped too, after their own fbitIsPrint update runs
                        // straight away. Each remaining row adds an update to a batch and
                        // registers its printer and template pair.
                        for (int i = 0; i < dt.Rows.Count; i++)
                        {
                            dr = dt.Rows[i];
                            strPrinterName = Tools.GetStringColumnValue(dr["fchrPrinterName"]);
                            strTemplateName = Tools.GetStringColumnValue(dr["fchrTemplateName"]);
                            strRetailVouchDetailID = Tools.GetStringColumnValue(dr["fchrRetailVouchDetailID"]);
                            isPrint = Tools.GetBoolColumnValue(dr["fbitIsPrint"]);
                            if (string.IsNullOrEmpty(strPrinterName) || string.IsNullOrEmpty(strTemplateName) || isPrint)
                            {
                                if (isPrint)
                                {
                                    // Single quotes in the detail ID are doubled so it stays
                                    // inside the SQL string literal.
                                    string singlePrintSql = string.Format("update RetailVouchDetail SET fbitIsPrint = 1 WHERE fchrRetailVouchDetailID='{0}';", (strRetailVouchDetailID ?? string.Empty).Replace("'", "''"));
                                    SqlAccess.ExecuteNonQuery(Tools.GetStringSysPara("SysConn"), CommandType.Text, singlePrintSql);
                                }
                                continue;
                            }
                            //打印SQL赋值
                            strPrintSql += string.Format("update RetailVouchDetail SET fbitIsPrint = 1 WHERE fchrRetailVouchDetailID='{0}';", (strRetailVouchDetailID ?? string.Empty).Replace("'", "''"));
                            // The key joins printer and template with "\a". The same template on
                            // two printers therefore prints twice, while repeated pairs print
                            // once.
                            if (!currentSaleTemplate.ContainsKey(strPrinterName + "\a" + strTemplateName))
                            {
                                currentSaleTemplate.Add(strPrinterName + "\a" + strTemplateName, strTemplateName);
                            }
                        }

                        //调用打印，参考PrintReceipt.SaleBillPreview()
                        foreach (KeyValuePair<string, string> sTem in currentSaleTemplate)
                        {
                            try
                            {
                                // The printer name is recovered by removing "\a" plus the template
                                // from the key, so "P1\aT" yields "P1".
                                PrintReceipt.SaleBillPrint(sTem.Value, DealSuspendID, sTem.Key.Replace("\a" + sTem.Value, ""));
                            }
                            catch (Exception)
                            {
                                // After the first print failure the message is shown and the
                                // remaining templates are not printed. The batched fbitIsPrint
                                // update below still runs.
                                Discount.ItemData.MessageBox("小票打印", "XPDY0001");
                                break;
                            }
                        }
                        if (!string.IsNullOrEmpty(strPrintSql))
                        {
                            // Every routed row is marked printed in one batch on the SysConn
                            // connection.
                            SqlAccess.ExecuteNonQuery(Tools.GetStringSysPara("SysConn"), CommandType.Text, strPrintSql);
                        }
                        currentSaleTemplate.Clear();
                        dt = null;
                    }
                    // A new bill is started only after a successful suspend, whether or not
                    // printing took place.
                    objFormRetail.CreateNewBill();
                }
                // The model's ID is cleared whether or not the suspend succeeded.
                m_objModelRetailVouch.RetailVouchID = "";

            }
            #endregion
        }

        /// <summary>
        ///保存零售/预售单据
        /// </summary>
        public void SaveRetail()
        {
            //会员在线且不允许在线积分时离线销售，检查网络连接
            String VipCard = Tools.GetStringColumnValue(objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("VIP折扣", "VIP卡号"));
            // A VIP card with online VIP mode, where offline sales aren't allowed, needs a live
            // connection. Without one the save stops.
            if (!string.IsNullOrEmpty(VipCard) && VIPOnlineOperater.IsVIPOnline() && !SysPara.GetBoolean("VipAllowSaleOffLineWhenPointOnLine"))
            {
                if (!VIPOnlineOperater.IsConnecttion())
                {
                    RetailMessageBox.ShowExclamation(WSOnlineAgent.DisConnectMsg);
                    return;
                }
            }
            bool autoDeliver = false;

            // isChokeExec is a re-entry guard. A second call made while a save is running does
            // nothing.
            if (!isChokeExec)
            {
                try
                {
                    isChokeExec = true;
                    IsAutomaticClosePG = true;
                    FormRetail.CardReadClose();
                    //用于自动审核的后台开小票不快速收款快捷键开关
                    if (objFormRetail.ModelRetailVouch.IsChangeNo == 1 && Tools.GetIntSysPara("ReceiveMethod") == 1)
                    {
                        // For a change-number bill with ReceiveMethod 1, the parameter is switched
                        // to 2 while saving. It is set back to 1 after success or in the catch
                        // block.
                        autoDeliver = true;
                        SysPara.SetSysPara("ReceiveMethod", "2");
                    }
                    CursorHelper.SetCursorWaiting();
                    this.SaveSellBillTemp();
                    CursorHelper.RestoreCursor();
                    if (autoDeliver)
                    {
                        SysPara.SetSysPara("ReceiveMethod", "1");
                    }
                    isChokeExec = false;

                }
                catch (Exception ex)
                {
                    // The full exception is shown and logged, and the guard is cleared so the
                    // cashier can try again.
                    RetailMessageBox.ShowExclamation(ex.ToString());
                    Logger.WriteLine(ex.Message);
                    Logger.WriteLine(ex.ToString());
                    isChokeExec = false;
                    if (autoDeliver)
                    {
                        SysPara.SetSysPara("ReceiveMethod", "1");
                    }
                }
            }
        }

        /// <summary>
        /// 处理保存并生成临时表
        /// </summary>
        public void SaveSellBillTemp()
        {
            Logger.WriteLine("SaveSellBillTemp start:"+Tools.GetStringSysPara("StoreName"));
            string strError = "";
            CursorHelper.SetCursorWaiting();
            //存储在线散客的错误信息
            VIPOnlineOperater.CancelFailedRecord(ref strError);
            CursorHelper.RestoreCursor();
            // Any error text from cancelling failed online records aborts the save.
            if (!string.IsNullOrEmpty(strError))
            {
                RetailMessageBox.ShowError(strError);
                //取消提交
                return;
            }

            string strBackSystem = SysPara.GetString("BackSystem");
            BeforeSaveChecker checker = new BeforeSaveChecker();
            // A store ID must be configured before saving.
            if (string.IsNullOrEmpty(Tools.GetStringSysPara("StoreId")))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0172);
                return;
            }
            IRepaireDataHelper datahelper = DataHelperFactory.GetDataHelper();

            // A false result from DealUnNormalVouch stops the save. Its message is shown only when
            // there is one.
            if (!datahelper.DealUnNormalVouch())
            {
                if (!string.IsNullOrEmpty(datahelper.Message))
                {
                    RetailMessageBox.ShowExclamation(datahelper.Message);
                }
                return;
            }
            //清除会话数据
            VouchSessionAgent vouch = new VouchSessionAgent();
            // If a retail-code session exists, its code is read and the session is deleted in a
            // transaction of its own. A read error, a failed delete or an exception stops the
            // save.
            if(vouch.IsUYLSessionExisted(VouchDataType.RetailCode)==true)
            {
                //清除会话
                string strVouchCode=string.Empty;
                string strVouchType=string.Empty;
                string strMsg=string.Empty;

                vouch.GetUYLSessionData(VouchDataType.RetailCode,ref strVouchCode,ref strVouchType);
                if(string.IsNullOrEmpty(vouch.strErrorMsg)==false)
                {
                    RetailMessageBox.ShowExclamation(vouch.strErrorMsg);
                    return;
                }

                System.Data.SqlClient.SqlConnection conn = null;
                IDbTransaction transaction = null;

                try
                {
                    conn = new System.Data.SqlClient.SqlConnection(SqlAccess.GetConnectionString());
                    if (conn == null)
                    {
                        return;
                    }
                    if (conn.State != ConnectionState.Open)
                    {
                        SqlAccess.Open(conn);
                    }
                    transaction = SqlAccess.BeginTransaction(conn);

                    if (!vouch.DeleteUYLSession(transaction, strVouchCode, VouchDataType.RetailCode, ref strMsg))
                    {
                        // Rollback runs only while the transaction still has a connection.
                        if (transaction != null && transaction.Connection != null)
                            transaction.Rollback();
                        RetailMessageBox.ShowExclamation(strMsg);
                        return;
                    }
                    else
                        transaction.Commit();
                }
                catch
                {
                    if (transaction != null && transaction.Connection != null)
                        transaction.Rollback();

                    RetailMessageBox.ShowExclamation(strMsg);
                    return;
                }
            }

            SaveRetailReceipt objSaveRetailReceipt = new SaveRetailReceipt();
            //单据主窗口赋值   
            objSaveRetailReceipt.FormRetail = objFormRetail;
            Discount.ItemData objItemData = (Discount.ItemData)objFormRetail.ItemData;
            // saving records whether the loop flipped the sale state, so it can be flipped back
            // after the loop. isFrist and isSecond make each prompt appear only once.
            bool saving = false, isFrist = false, isSecond = false;

            DataTable table = null;
            // Required body fields are loaded only when the presale state is below 3 and not all
            // items are referred returns. Otherwise table stays null and that check is skipped.
            if (objItemData.PresellState < 3 && !objFormRetail.ItemData.IsAllReferBackItem)
            {
                string sql = "select fbitInput,fchrItem,fchrDicDbName from RMUserDefBase where fchrClass='单据体' and fbitUsed=1 and fbitInput=1";
                table = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
            }
            for (int i = 0; i < objItemData.Count; i++)
            {
                Discount.DiscountData.FillItemFree(objItemData.Rows[i]);
                // When a row fails the required return-note check, the first such row switches to
                // the modify-quantity state and shows XGSL0013. Every failing row then goes
                // through ItemDiscount with IsSaving set, and a failure clears IsSaving and ends
                // the save.
                if (Tools.GetBoolSysPara("BackNotesMustInput") && !checker.DoCheckBackID(objItemData.Rows[i]))
                {
                    //进入修改数量状态
                    if (Discount.ItemData.IsSaleState && !saving)
                    { //进入修改数量状态
                        saving = true;
                        Discount.ItemData.IsSaleState = !Discount.ItemData.IsSaleState;
                        objFormRetail.SetState();
                    }
                    if (!isFrist)
                    {
                        Discount.ItemData.MessageBox("修改数量", "XGSL0013");
                        isFrist = true;
                    }
                    objFormRetail.ModelDisInfo.DiscountName = "ModifyQuantity";
                    Discount.ModelItem modelItem = objItemData[i];
                    Discount.ModelDiscountInfo modelDisInfo = objFormRetail.ModelDisInfo;
                    modelDisInfo.IsSaving = true;
                    bool isSucessChange = objFormRetail.IDiscount.ItemDiscount(ref modelItem, ref modelDisInfo);
                    if (!isSucessChange)
                    {
                        objFormRetail.ModelDisInfo.IsSaving = false;
                        return;
                    }
                }

                // The POS check applies to presale states 0, 3 and 4, and to state 1 when
                // PreRetailPreposition is on.
                if (objItemData.PresellState == 3 || objItemData.PresellState == 4 || objItemData.PresellState == 0 || (objItemData.PresellState == 1 && Tools.GetBoolSysPara("PreRetailPreposition")))
                {
                    if (Tools.GetBoolSysPara("IsPosManage") && Tools.GetDblColumnValue(objItemData.Rows[i]["ftinItemModel"]) != 0 && Tools.GetBoolSysPara("PosMustInputOnVoucherRow") && !checker.DoCheckPosID(objItemData.Rows[i]))
                    {
                        //进入修改POS机状态
                        if (!isSecond)
                        {
                            Discount.ItemData.MessageBox("修改商品", "XGSP0015");
                            isSecond = true;
                        }
                        bool isReturn = Tools.GetDblColumnValue(objItemData.Rows[i]["flotQuantity"]) < 0;
                        // The flip happens when IsSaleState equals isReturn, so afterwards it is
                        // true for a positive row and false for a return row. Example: in sale
                        // state with quantity -1 the condition is true and the state switches.
                        if (!Discount.ItemData.IsSaleState ^ isReturn)//修改pos判断
                        {
                            Discount.ItemData.IsSaleState = !Discount.ItemData.IsSaleState;
                            objFormRetail.SetState();
                        }
                        objFormRetail.ModelDisInfo.IsSaving = true;
                        // The row is selected and focus moved to its price cell before
                        // InputFreeItems opens. Cancelling there clears IsSaving and stops the
                        // save.
                        objFormRetail.myGridView.Rows[i].Selected = true;
                        objFormRetail.myGridView.CurrentCell = objFormRetail.myGridView["flotPrice", i];
                        if (DialogResult.Cancel == this.InputFreeItems())
                        {
                            objFormRetail.ModelDisInfo.IsSaving = false;
                            return;
                        }
                    }
                }
                //批量效期检测
                if (Tools.GetStringSysPara("BackSystem") != "DRP860" && Tools.GetBoolColumnValue(objItemData.Rows[i]["fbitBatch"]) && Tools.GetBoolColumnValue(objItemData.Rows[i]["fbitValidDay"]) && Tools.GetIntColumnValue(objItemData.Rows[i]["flotQuantity"]) < 0 && (!checker.CheckBatchCode(objItemData.Rows[i])))
                {
                    // Outside DRP860, return rows of items tracked by batch and valid days must
                    // pass CheckBatchCode. An empty batch code gets a general warning, otherwise
                    // the message names the item code and name, and the save stops in both cases.
                    if (objItemData.Rows[i]["fchrBatchCode"].ToString().Equals(""))
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0353);
                    }
                    else
                    {
                        Discount.ItemData.MessageBox("保存单据", "BCDJ0032", objItemData.Rows[i]["fchrItemCode"].ToString(), objItemData.Rows[i]["fchrItemName"].ToString());
                    }
                    return;
                }
                // When the back system doesn't start with DRP or NC, presale rows processed in the
                // shop (fintProcess "1") must have a processing mode.
                if (!strBackSystem.StartsWith("DRP") && !strBackSystem.StartsWith("NC") && objItemData.PresellState > 0 && Tools.GetBoolSysPara("IsPreSale") && Tools.GetBoolSysPara("IsProcessInShop") && Tools.GetStringColumnValue(objItemData.Rows[i]["fintProcess"]) == "1"
                    && string.IsNullOrEmpty(Tools.GetStringColumnValue(objItemData.Rows[i]["fchrProMode"])))
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0331);
                    return;
                }
                #region 商品档案扩展内容的判断，必录项必填
                // For each required body field, the column named by fchrDicDbName must be
                // non-empty unless the row was referred from an original sale. The message numbers
                // rows from 1.
                if (table != null)
                {
                    string strbh = "";
                    foreach (DataRow dr in table.Rows)
                    {
                        strbh = Tools.GetStringColumnValue(dr["fchrDicDbName"]);
                        //以下判断：参照退货的商品行项，则用户在收银界面输入的扩展项不参与最终的退货单据
                        //IsReferData用于判断是否是参照退还的商品行项
                        if (!objItemData[i].IsReferData && objItemData.Rows[i][strbh].ToString().Equals(""))
                        {
                            //单据体的表体项
                            //物理名，启用取描述
                            RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0290, i + 1, Tools.GetStringColumnValue(Tools.GetStringColumnValue(dr["fchrItem"]))));
                            return;
                        }
                    }
                }
                #endregion
            }
            // After every row has passed, IsSaving is cleared and a sale state flipped by the loop
            // is put back.
            objFormRetail.ModelDisInfo.IsSaving = false;
            if (saving)
            {//退出修改数量状态
                saving = false;
                Discount.ItemData.IsSaleState = !Discount.ItemData.IsSaleState;
                objFormRetail.SetState();
            }

            ModelRetailVouch m_objModelRetailVouch = objFormRetail.ModelRetailVouch;
            // The print model is created lazily so SaveBill always gets one.
            if (objFormRetail.ModelPrint == null)
                objFormRetail.ModelPrint = new ModelPrint();
            ModelPrint m_objModelPrint = objFormRetail.ModelPrint;


            bool bValue = true;
            //销售单身数据完成

            FullBatchProduceDate(objItemData);
            //一致性判断 (该判断必须在最前面执行，因为之前的判断可能修改商品在数据集中的数量，从而导致下面计算不等，从而误报)
            bValue = SaveDistinguish(ref objItemData, ref m_objModelRetailVouch, 1);     //增加一致性判断
            // A failed consistency check in mode 1 stops the save before any discount is applied.
            if (!bValue) return;                                                       //一致属性判断

            // The erase-money discount is applied only to bills that are neither EC orders nor
            // change-number bills.
            if (bValue && m_objModelRetailVouch.IsECOrder != 1
                && m_objModelRetailVouch.IsChangeNo != 1)
            {
                //因为分段打印时，用到ledger中的促销信息，所以消除和抹掉动作往后调整
                SaveEffaceMoneyDiscountOperate(ref objItemData, false);
                //电子称重时自动匹配客显数据
                this.objFormRetail.ShowDisplay(0);
            }

            //系统控制
            if (bValue)
            {
                // When system control fails, the erase-money discount is reversed and the customer
                // display is refreshed.
                bValue = SavaeSysControl(ref objItemData);
                if (!bValue)
                {
                    //若没审核则擦除
                    SaveEffaceMoneyDiscountOperate(ref objItemData, true);
                    //电子称重时自动匹配客显数据
                    this.objFormRetail.ShowDisplay(0);
                }
            }
            if (bValue == false)
            {
                // Any failure so far cancels the applied promotions before returning.
                this.CancelSalesPromotion(ref objItemData);
                return;
            }

            //在保存之前重新合计/计算总价
            objFormRetail.ItemData.DataTotals();
            // The bill date is logged with the system time before and after SetModelRetailVouch,
            // which rebuilds the voucher model from the form.
            Logger.WriteLine("SaveSellBillTemp SetModelRetailVouch 前" + objFormRetail.ModelRetailVouch.Date.ToString("yyyy-MM-dd HH:mm:ss"));
            Logger.WriteLine("SaveSellBillTemp SetModelRetailVouch 前 系统时间" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
            objFormRetail.SetModelRetailVouch();
            Logger.WriteLine("SaveSellBillTemp SetModelRetailVouch 后" + objFormRetail.ModelRetailVouch.Date.ToString("yyyy-MM-dd HH:mm:ss"));
            Logger.WriteLine("SaveSellBillTemp SetModelRetailVouch 后 系统时间" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
            m_objModelPrint.IsPrint = false;//打印关闭
            SetPrintCloss(false);

            // A repair bill keeps its own repair date in place of the one set by
            // SetModelRetailVouch.
            if (objItemData.IsRepairBill)
            {
                m_objModelRetailVouch.Date = objItemData.RepairBillDate;
            }

            //实例化生成销售单类             
            SaveRetailBill objSaveBill = new SaveRetailBill();
            objSaveBill.IsOweSale = objFormRetail.ModelRetailVouch.HasOweCustomer;
            objFormRetail.isGathering = true;
            // The handler is attached before SaveBill so that events raised during saving reach
            // objSaveRetailBill_SaveRetailBillHandler.
            objSaveBill.SaveRetailBillHandler += new SaveRetailBill.SaveRetailBillDelegate(objSaveRetailBill_SaveRetailBillHandler);            
            //调用销售单生成类进行生成销售单主表,明细表
            bValue = objSaveBill.SaveBill(ref m_objModelRetailVouch, ref objItemData, ref m_objModelPrint, objFormRetail.DealSuspendID);
            // The saved items and print model are kept in fields for use after this method
            // returns.
            this.m_objItemData = objItemData;
            this.m_objModelPrint = m_objModelPrint;
            objFormRetail.CloseIngedirentPanel();

            //如果生成成功则进入收款状态
            int gatheringMethod = Tools.GetIntSysPara("ReceiveMethod");
            // With ReceiveMethod 2, form buttons and the card scanner are disabled.
            if (gatheringMethod == 2)
            {
                objFormRetail.SetButtonEnable(objFormRetail, false);
                objFormRetail.CloseCardScanner();
            }
            // For direct gathering the method returns here. IsSaving and isGathering stay true and
            // none of the cleanup below runs.
            if (objSaveBill.IsDirectGather)
            {
                return;
            }
            objFormRetail.ModelDisInfo.IsSaving = false;
            objFormRetail.isGathering = false;

            // On success the print settings go to the form for the receipt printed at payment, and
            // a new bill starts. On failure the erase-money discount is reversed and the presale
            // state goes back one step: 2 to 1, 4 to 3, 6 to 5.
            if (bValue)
            {
                objFormRetail.ModelPrint = m_objModelPrint;//在收款界面时将零售的打印参数传到收款界面打印收银小票
                objFormRetail.CreateNewBill();
            }
            else
            {
                //若销售单生成失败 就要擦除数据
                SaveEffaceMoneyDiscountOperate(ref objItemData, true);

                //销售单生成失败还原状态
                if (this.objFormRetail.ItemData.PresellState == 2) this.objFormRetail.ItemData.PresellState = 1;
                if (this.objFormRetail.ItemData.PresellState == 4) this.objFormRetail.ItemData.PresellState = 3;
                if (this.objFormRetail.ItemData.PresellState == 6) this.objFormRetail.ItemData.PresellState = 5;
            }
            // With ReceiveMethod 1, the totals display and cursor are refreshed.
            if (gatheringMethod == 1)
            {
                objFormRetail.SetStateDiplayTotal();
                objFormRetail.ShowCursorLocation(false, true);
            }
            objFormRetail.SetButtonEnable(objFormRetail, true);

            this.objFormRetail.ReflashMyGridView();
            // The cursor moves to the last row in the same column and the display is refreshed.
            // Any exception here is only logged so the save still completes.
            try
            {
                //保存单据后,光标停在保存前选中的位置
                if (objFormRetail.ItemData.Count > 0)
                    objFormRetail.myGridView.CurrentCell = objFormRetail.myGridView.Rows[objFormRetail.ItemData.Count - 1].Cells[objFormRetail.myGridView.CurrentCell.ColumnIndex];
                objFormRetail.ShowDisplay(0);
                objFormRetail.myGridView.SelectLastRow();
            }
            catch (Exception expSaveInfo)
            {
                Logger.WriteLine("SaveSellBillTemp异常:" + expSaveInfo);
            }
            //销售单生成不成功时不用打印小票,改为在收款键盘上打印
            SetPrintCloss(true);
            // Closing log line for the save, matching the one written at the start.
            Logger.WriteLine("SaveSellBillTemp end:" + Tools.GetStringSysPara("StoreName"));
        }

    }
}
