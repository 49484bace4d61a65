/*
 * Saves a retail sale locally inside the caller's transaction, with all rows built first in one
 * scratch DataSet, tmpbill. SaveRetailReceiptData fills tmpbill, SplitRetailVouch may rework it,
 * header totals are summed from the details, and GatherOperator.SaveGatheringVouch completes it.
 * Receipt numbers then replace placeholder codes and PaymentWrite rows are added before the whole
 * DataSet is bulk-copied. After that come return-script, VIP point, saving-card, gift-token,
 * credit and stored-card steps, each of which ends the method with false when it fails. The
 * ReceiveMethod system parameter is read several times and decides whether gathering tables are
 * dropped (1) or gathering flags are set and stored cards are consumed (2).
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Xml;
using UFIDA.Retail.Utility;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.VipDoWith;
using UFIDA.Retail.NPos;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.GatheringReceipt.business;
using UFIDA.Retail.Business.Data.Classes;
using UFIDA.Retail.Business.Data;

namespace UFIDA.Retail.RetailReceipt
{
	public partial class SaveRetailBill
	{
        /// <summary>
        /// Returns true only when every step succeeds. Several ref arguments are changed:
        /// objMDLSellBill receives codes, IsOtherStore and OweCustomer; objMainData row 0 receives
        /// the first retail voucher's number; IsSubsequent is reset to false and may then be set by
        /// the called steps. A SqlException with number 2627 makes it return false with
        /// IsSubsequent true.
        /// </summary>
        private bool SaveStandardBillLocal(IDbTransaction ITransaction, ref DataTable objMainData, ref DataSet objBillData, ref ItemData objDetailData, ref MDLSellBill objMDLSellBill, ref UFIDA.Retail.GatheringReceipt.FormPay objFormPay, ref bool IsSubsequent)
        {
            // Bills whose PresellBillState is above 2 go straight to SaveStandardBill, so
            // everything below handles states of 2 or less.
            if (objMDLSellBill.PresellBillState > 2)
            {
                return SaveStandardBill(ITransaction, ref objMainData, ref objBillData, ref objDetailData, ref objMDLSellBill, ref objFormPay, ref IsSubsequent);
            }

            // tmpbill is read and extended by every later step, and it is passed whole to
            // SqlAccess.ExecuteSqlBulkCopy, so any table added to it before that call is written
            // with the bill.
            DataSet tmpbill = new DataSet();
            bool flag = false;

            IsSubsequent = false;
            // Fixed value passed as the VIP operate argument to the save routines.
            int RetailVipOperate = 1;

            if (objMDLSellBill.PresellBillState > 2)
            {
                SavePresellBill objSavePresellBill = new SavePresellBill();
                flag = objSavePresellBill.SavePresell(ITransaction, objDetailData, objMDLSellBill, RetailVipOperate, ref IsSubsequent);
                if (flag == false)
                {
                    UFIDA.Retail.Utility.Logger.WriteLine("预订发货和退订的单据保存处理 error");
                }
            }
            else
            {
                // Fills tmpbill from the main and detail data; a failure is logged and ends the
                // method.
                flag = this.SaveRetailReceiptData(tmpbill, objMainData, objDetailData, objMDLSellBill, RetailVipOperate, ref IsSubsequent);
                if (flag == false)
                {
                    UFIDA.Retail.Utility.Logger.WriteLine("非预订发货和退订的单据保存处理 error");
                }
            }
            if (flag == false)
            {
                return flag;
            }

             // The split runs before totals are summed, so the totals below are computed for each
             // voucher row that the split leaves in RetailVouch.
             if (objMDLSellBill.IsExistBackItem)
             {
                flag = this.SplitRetailVouch(tmpbill, objMDLSellBill);
                if (flag == false)
                {
                    Logger.WriteLine("[RetailReceipt.SaveRetailBill][SaveStandardBillLocal]拆分零售单失败");
                }
                if (flag == false)
                {
                    return flag;
                }

                // Reached only after a split, and only when a credit customer ID is set and the
                // RetailVouch table exists.
                if (objFormPay != null && objFormPay.oweCustomer != null
                    && !String.IsNullOrEmpty(objFormPay.oweCustomer.OweCustID)
                    && tmpbill.Tables["RetailVouch"] != null)
                {
                    foreach (DataRow r11 in tmpbill.Tables["RetailVouch"].Rows)
                    {
                        r11["ftinPayment"] = 2;//拆单的赊销单，付款状态设置为全额收款已付款
                    }
                }
            }

            // Both tables must exist; otherwise headers keep whatever totals SaveRetailReceiptData
            // gave them.
            if (tmpbill.Tables.Contains("RetailVouch") && tmpbill.Tables.Contains("RetailVouchDetail"))
            {
                // A copy takes the expression columns, so the RetailVouchDetail table that gets
                // saved gains no extra columns.
                DataTable dt = tmpbill.Tables["RetailVouchDetail"].Copy();
                dt.Columns.Add("flotSaleMoneySum", typeof(decimal));
                // Each expression treats null as 0; for example quote price 12.50 and quantity 2
                // give 25.00, and a null quantity gives 0.
                dt.Columns["flotSaleMoneySum"].Expression = "ISNULL(flotQuotePrice,0)*ISNULL(flotQuantity,0)";
                dt.Columns.Add("flotMoneySum", typeof(decimal));
                dt.Columns["flotMoneySum"].Expression = "ISNULL(flotPrice,0)*ISNULL(flotQuantity,0)";
                dt.Columns.Add("flotQuantitySum", typeof(decimal));
                dt.Columns["flotQuantitySum"].Expression = "ISNULL(flotQuantity,0)";
                dt.Columns.Add("flotDiscountSumSum", typeof(decimal));
                dt.Columns["flotDiscountSumSum"].Expression = "ISNULL(flotDiscount,0)";
                dt.Columns.Add("flotEffaceMoneySum", typeof(decimal));
                dt.Columns["flotEffaceMoneySum"].Expression = "ISNULL(flotEffaceMoney,0)";
                dt.Columns.Add("flotVipDiscountMoneySumSum", typeof(decimal));
                dt.Columns["flotVipDiscountMoneySumSum"].Expression = "ISNULL(flotVipDiscountMoney,0)";
                dt.Columns.Add("flotDiscountCardMoneySumSum",typeof(decimal));
                dt.Columns["flotDiscountCardMoneySumSum"].Expression = "ISNULL(flotDiscountCardMoney,0)";
                dt.Columns.Add("flotPromotionPloyMoneySumSum", typeof(decimal));
                dt.Columns["flotPromotionPloyMoneySumSum"].Expression = "ISNULL(flotPromotionPloyMoney,0)";
                dt.Columns.Add("flotLocaleDiscountSumSum", typeof(decimal));
                dt.Columns["flotLocaleDiscountSumSum"].Expression = "ISNULL(flotLocaleDiscount,0)";
                
                // For each header, its detail rows are summed through Compute with an ID filter;
                // for example lines of 10 × 3 and 5 × 2 give flotSaleMoney 40.
                foreach (DataRow r15 in tmpbill.Tables["RetailVouch"].Rows)
                {
                    // The ID is placed inside single quotes to form the row filter used by every
                    // Compute call for this header.
                    string ObjectMain = string.Format("fchrRetailVouchID='{0}'",r15["fchrRetailVouchID"].ToString());
                    r15["fbitExport"] = 0;
                    r15["flotSaleMoney"] = dt.Compute("SUM(flotSaleMoneySum)", ObjectMain);
                    // flotMoneySum comes from the payment form's TotalOweMoney, not from the
                    // detail lines.
                    r15["flotMoneySum"] = objFormPay.TotalOweMoney;
                    r15["flotQuantitySum"] = dt.Compute("SUM(flotQuantitySum)", ObjectMain);
                    r15["flotDiscountSum"] = dt.Compute("SUM(flotDiscountSumSum)", ObjectMain);
                    r15["flotEffaceMoney"] = dt.Compute("SUM(flotEffaceMoneySum)", ObjectMain);
                    r15["flotVipDiscountMoneySum"] = dt.Compute("SUM(flotVipDiscountMoneySumSum)", ObjectMain);
                    r15["flotDiscountCardMoneySum"] = dt.Compute("SUM(flotDiscountCardMoneySumSum)", ObjectMain);
                    r15["flotPromotionPloyMoneySum"] = dt.Compute("SUM(flotPromotionPloyMoneySumSum)", ObjectMain);
                    r15["flotLocaleDiscountSum"] = dt.Compute("SUM(flotLocaleDiscountSumSum)", ObjectMain);
                    // Only lines that carry an employee are considered when choosing the header's
                    // main employee.
                    string myExpression = string.Format("fchrRetailVouchID='{0}' And (fchrEmployeeID is not null)",r15["fchrRetailVouchID"].ToString());
                    // The filter stays on the detail table's default view after the loop; reading
                    // the table through Rows is not affected.
                    tmpbill.Tables["RetailVouchDetail"].DefaultView.RowFilter = myExpression;
                    // Distinct employee IDs; the header's main employee is set only when exactly
                    // one remains, for example two lines both by E1 give E1, while lines by E1 and
                    // E2 leave the header unchanged.
                    DataTable dtEmp = tmpbill.Tables["RetailVouchDetail"].DefaultView.ToTable(true, new string[] { "fchrEmployeeID" });
                    if (dtEmp != null && dtEmp.Rows.Count == 1)
                    {
                        r15["fchrMainEmployeeID"] = dtEmp.Rows[0][0];
                    }
                }
            
                // Marks the header edits as unchanged in the DataSet.
                tmpbill.Tables["RetailVouch"].AcceptChanges();
            }

            // Picks the gathering code placeholder: SKD when the presell state is not 0, 3 or 4
            // and a shipment store is set that differs from the local StoreId; otherwise SK, or TK
            // when every item is returned.
            if (objDetailData.PresellState != 0 && objDetailData.PresellState != 3 && objDetailData.PresellState != 4
                && !string.IsNullOrEmpty(objDetailData.ShipementStoreDefineID)
                && objDetailData.ShipementStoreDefineID != Common.Tools.GetStringSysPara("StoreId"))
            {
                objMDLSellBill.IsOtherStore = true;
                objMDLSellBill.fchrGathCode = "SKD";
            }
            else
            {
                objMDLSellBill.IsOtherStore = false;
                if (!objDetailData.IsAllBackItem)
                {
                    objMDLSellBill.fchrGathCode = "SK";
                }
                else
                {
                    objMDLSellBill.fchrGathCode = "TK";
                }
            }
            // The same GatherOperator is used again later for GiftTokenSave.
            GatherOperator objGatheringVouch = new GatherOperator();
            if (objFormPay != null)
            {
                // Copied onto the bill model before SaveGatheringVouch so the gathering voucher is
                // built with the credit customer.
                objMDLSellBill.OweCustomer = (OweCustomer)objFormPay.oweCustomer;
            }
            // SaveGatheringVouch receives tmpbill and the model by ref; later code expects
            // GatheringVouch and GatheringVouchDetail in tmpbill when ReceiveMethod is 2.
            flag = objGatheringVouch.SaveGatheringVouch(tmpbill, ITransaction, objBillData, ref objMDLSellBill, ref IsSubsequent);
            if (flag == false)
            {
                UFIDA.Retail.Utility.Logger.WriteLine("保存收款单 error");
            }
            if (flag == false)
            {
                return flag;
            }

            //赊销单状态修改
            if (IsOweSale)
            {
                // For credit sales each voucher's payment state comes from gathered money against
                // total, both rounded to 2 decimals, so 50.004 and 50.00 count as equal.
                int receiveMethod = Tools.GetIntSysPara("ReceiveMethod");
                foreach (DataRow r0 in tmpbill.Tables["RetailVouch"].Rows)
                {
                    // Equal amounts give ftinPayment 2 and ftinState 1 unless the presell state is
                    // 1 or 2; gathered money above the total matches neither branch and leaves the
                    // row unchanged.
                    if (Math.Round(Convert.ToDecimal(r0["flotGatheringMoney"]), 2) == Math.Round(Convert.ToDecimal(r0["flotMoneySum"]), 2) && objMDLSellBill.PresellBillState != 1 && objMDLSellBill.PresellBillState != 2)
                    {
                        r0["ftinPayment"] = 2;
                        r0["ftinState"] = 1;
                    }
                    else if (Math.Round(Convert.ToDecimal(r0["flotGatheringMoney"]), 2) < Math.Round(Convert.ToDecimal(r0["flotMoneySum"]), 2)) // 挂单再次赊销时，修改付款状态
                    {
                        // ftinPayment 0 only with ReceiveMethod 1 and a partial credit sale; every
                        // other shortfall gives 1.
                        if (Common.Tools.GetIntSysPara("ReceiveMethod") == 1 && !objMDLSellBill.IsAllOweSale)
                        {
                            r0["ftinPayment"] = 0;
                        }
                        else
                        {
                            r0["ftinPayment"] = 1;
                        }
                        if (objMDLSellBill.IsAllOweSale)
                        {
                            // For a full credit sale ftinState becomes 1 when the presell state is
                            // 0, or when it is 1 and ReceiveMethod is 2.
                            if (objMDLSellBill.PresellBillState == 0 || (objMDLSellBill.PresellBillState == 1 && receiveMethod == 2))
                            {
                                r0["ftinState"] = 1;
                            }
                        }
                    }
                }
            }

            // autocode is passed by ref to every SetNewReceiptNo call in the loop, so all of the
            // calls share it.
            string autocode = "";
            // Every table with an fchrCode column is scanned, and each row holding a placeholder
            // code gets a new number; rows with any other code are left as they are.
            foreach (DataTable dtbl in tmpbill.Tables)
            {
                if (dtbl.Columns.Contains("fchrCode"))
                {
                    foreach (DataRow r8 in dtbl.Rows)
                    {
                        switch (r8["fchrCode"].ToString())
                        {
                            // With a split bill holding LS and TH rows, the sale number ends up in
                            // fchrCode and the return number in fchrBreakCode.
                            case "LS":
                                objMDLSellBill.fchrCode = ReceiptNoRule.SetNewReceiptNo("零售单", objMDLSellBill.BillDate, ref autocode);
                                r8["fchrCode"] = objMDLSellBill.fchrCode;
                                break;
                            case "LSD":
                                objMDLSellBill.fchrCode = ReceiptNoRule.SetNewReceiptNo("跨店预订零售单", objMDLSellBill.BillDate, ref autocode);
                                r8["fchrCode"] = objMDLSellBill.fchrCode;
                                break;
                            case "TH":
                                objMDLSellBill.fchrBreakCode = ReceiptNoRule.SetNewReceiptNo("退货单", objMDLSellBill.BillDate, ref autocode);
                                r8["fchrCode"] = objMDLSellBill.fchrBreakCode;
                                break;
                            // The SK, SKD and TK cases overwrite the placeholder stored in
                            // fchrGathCode or fchrBreakGathCode with the real number.
                            case "SK":
                                objMDLSellBill.fchrGathCode = ReceiptNoRule.SetNewReceiptNo("收款单", objMDLSellBill.BillDate, ref autocode);
                                r8["fchrCode"] = objMDLSellBill.fchrGathCode;
                                break;
                            case "SKD":
                                objMDLSellBill.fchrGathCode = ReceiptNoRule.SetNewReceiptNo("跨店预订收款单", objMDLSellBill.BillDate, ref autocode);
                                r8["fchrCode"] = objMDLSellBill.fchrGathCode;
                                break;
                            case "TK":
                                objMDLSellBill.fchrBreakGathCode = ReceiptNoRule.SetNewReceiptNo("退款单", objMDLSellBill.BillDate, ref autocode);
                                r8["fchrCode"] = objMDLSellBill.fchrBreakGathCode;
                                break;
                        }
                    }
                }
            }

            //保存单据
            try
            {
                int receiveMethod = Tools.GetIntSysPara("ReceiveMethod");
                // With ReceiveMethod 1 no gathering voucher is saved: both gathering tables are
                // removed, the codes are cleared and every retail row is unlinked.
                if (receiveMethod == 1)
                {
                    objMDLSellBill.fchrGathCode = "";
                    objMDLSellBill.fchrBreakGathCode = "";

                    if (tmpbill.Tables.Contains("GatheringVouch"))
                    {
                        tmpbill.Tables.Remove("GatheringVouch");
                    }
                    if (tmpbill.Tables.Contains("GatheringVouchDetail"))
                    {
                        tmpbill.Tables.Remove("GatheringVouchDetail");
                    }

                    foreach (DataRow r in tmpbill.Tables["RetailVouch"].Rows)
                    {
                        r["fchrGatheringVouchID"] = DBNull.Value;
                    }
                    tmpbill.AcceptChanges();
                }

                // This branch reads row 0 of RetailVouch and GatheringVouch, so both tables must
                // exist and hold at least one row.
                if (receiveMethod == 2)
                {
                    string retailVouchID = tmpbill.Tables["RetailVouch"].Rows[0]["fchrRetailVouchID"].ToString();
                    //找到对应的GatheringVouchID
                    string gatheringVouchID = tmpbill.Tables["GatheringVouch"].Rows[0]["fchrGatheringVouchID"].ToString();
                    // Counts the gathering vouchers already stored for this retail voucher through
                    // a separate connection, where NOLOCK lets it read without waiting on locks;
                    // count adds the one being saved, so none stored gives 1 and one stored gives
                    // 2.
                    string tmpStr = "SELECT Count(*) FROM GatheringVouch WITH(NOLOCK) WHERE fchrRetailVouchID = '" + retailVouchID.Replace("'", "''") + "'";
                    object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, tmpStr);
                    int count = Convert.ToInt32(obj) + 1;

                    object objPresellState = tmpbill.Tables["RetailVouch"].Rows[0]["fintPresellState"];
                    bool isPresell = false;
                    // Null or DBNull presell state counts as not presell; only a value above 0
                    // marks presell.
                    if (objPresellState != null && objPresellState != DBNull.Value && Convert.ToInt32(objPresellState) > 0)
                    {
                        isPresell = true;
                    }
                    if (isPresell)
                    {
                        // A second or later gathering voucher for a presell bill sets state 1 and
                        // clears the report ID; the first one keeps state 0.
                        if (count > 1)
                        {
                            //此零售单对应的第二张收款单(退款单)
                            tmpbill.Tables["RetailVouch"].Rows[0]["ftinState"] = 1;
                            tmpbill.Tables["RetailVouch"].Rows[0]["fchrRetailReportID"] = DBNull.Value;
                        }
                        else
                        {
                            //第一张收款单(退款单)
                            tmpbill.Tables["RetailVouch"].Rows[0]["ftinState"] = 0;
                        }
                    }
                    else
                    {
                        // Non-presell bills get ftinSource 0 on the gathering voucher and state 1
                        // on the retail voucher.
                        tmpbill.Tables["GatheringVouch"].Rows[0]["ftinSource"] = 0;
                        tmpbill.Tables["RetailVouch"].Rows[0]["ftinState"] = 1;
                    }

                    // Counts detail lines flagged as gift tokens; one such line among three gives
                    // 1, which sets fbitHaveGiftToken to 1, and none sets it to 0.
                    object isGifttokenObj = tmpbill.Tables["GatheringVouchDetail"].Compute("COUNT(fbitIsGiftToken)", "fbitIsGiftToken IS NOT NULL AND fbitIsGiftToken=1");
                    if (isGifttokenObj != null && isGifttokenObj != DBNull.Value && Convert.ToInt32(isGifttokenObj) > 0)
                    {
                        tmpbill.Tables["GatheringVouch"].Rows[0]["fbitHaveGiftToken"] = 1;
                    }
                    else
                    {
                        tmpbill.Tables["GatheringVouch"].Rows[0]["fbitHaveGiftToken"] = 0;
                    }

                    // Same count for stored-card lines, setting fbitHaveStoredCard.
                    object isStoredCardObj = tmpbill.Tables["GatheringVouchDetail"].Compute("COUNT(fbitIsStoredCard)", "fbitIsStoredCard IS NOT NULL AND fbitIsStoredCard=1");
                    if (isStoredCardObj != null && isStoredCardObj != DBNull.Value && Convert.ToInt32(isStoredCardObj) > 0)
                    {
                        tmpbill.Tables["GatheringVouch"].Rows[0]["fbitHaveStoredCard"] = 1;
                    }
                    else
                    {
                        tmpbill.Tables["GatheringVouch"].Rows[0]["fbitHaveStoredCard"] = 0;
                    }
                }

                // A credit sale with nothing gathered drops its gathering tables the same way as
                // ReceiveMethod 1, but only when all items are returned or none are; a mixed sale
                // and return keeps them.
                if (IsOweSale && objMDLSellBill.GatheringMoney == 0)
                {
                    if ((objMDLSellBill.IsAllBackItem) || ((!objMDLSellBill.IsAllBackItem) && (!objMDLSellBill.IsExistBackItem)))
                    {
                        foreach (DataRow dr in tmpbill.Tables["RetailVouch"].Rows)
                        {
                            dr["fbitExport"] = 0;
                            dr["flotGatheringMoney"] = 0;
                        }
                        objMDLSellBill.fchrGathCode = "";
                        objMDLSellBill.fchrBreakGathCode = "";
                        if (tmpbill.Tables.Contains("GatheringVouch"))
                        {
                            tmpbill.Tables.Remove("GatheringVouch");
                        }
                        if (tmpbill.Tables.Contains("GatheringVouchDetail"))
                        {
                            tmpbill.Tables.Remove("GatheringVouchDetail");
                        }
                        foreach (DataRow r in tmpbill.Tables["RetailVouch"].Rows)
                        {
                            r["fchrGatheringVouchID"] = DBNull.Value;
                        }

                        tmpbill.AcceptChanges();
                    }
                }

                #region 商业购付款，开始

                DataTable bill = null;
                // WHERE 1=2 returns no rows, only the PaymentWrite columns, so bill starts empty
                // with the table's schema.
                bill = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, "SELECT * FROM PaymentWrite WITH(NOLOCK) WHERE 1=2");
                bill.TableName = "PaymentWrite";

                DataTable dtGatheringVouch, dtGatheringVouchDetail, dtRetailVouch;
                dtGatheringVouch = tmpbill.Tables["GatheringVouch"];
                dtGatheringVouchDetail = tmpbill.Tables["GatheringVouchDetail"];
                dtRetailVouch = tmpbill.Tables["RetailVouch"];
                // All three tables must be present; once gathering tables have been removed, no
                // PaymentWrite rows are built and the table is not added to tmpbill.
                if (dtGatheringVouch != null && dtRetailVouch != null && dtGatheringVouchDetail != null)
                {
                    foreach (DataRow gth in dtGatheringVouch.Rows)
                    {
                        // One PaymentWrite row is built for each retail voucher whose ID matches
                        // the gathering voucher's fchrRetailVouchID.
                        DataRow[] drRetails = dtRetailVouch.Select("fchrRetailVouchID='" + gth["fchrRetailVouchID"] + "'");
                        foreach (DataRow retail in drRetails)
                        {
                            DataRow newrow = bill.NewRow();
                            if (string.IsNullOrEmpty(SysPara.GetString("AccountId")))
                            {
                                newrow["fchrAccountID"] = DBNull.Value;
                            }
                            else
                            {
                                newrow["fchrAccountID"] = SysPara.GetSysPara("AccountId");
                            }

                            newrow["fchrGatheringVouchID"] = gth["fchrGatheringVouchID"];
                            newrow["fchrRetailVouchID"] = gth["fchrRetailVouchID"];
                            // ftinMode is 1 when a credit customer ID is set, else 0.
                            if (objFormPay != null && objFormPay.oweCustomer != null && !String.IsNullOrEmpty(objFormPay.oweCustomer.OweCustID))
                            {
                                newrow["ftinMode"] = 1;
                            }
                            else
                            {
                                newrow["ftinMode"] = 0;
                            }

                            // ftinGathMode depends on sign and real money paid: a negative voucher
                            // gives 1 when TotalRealMoney is above 0 and 3 otherwise; a positive
                            // one gives 0 or 2.
                            if (Tools.GetBoolColumnValue(retail["fbitNegative"]))
                            {
                                if (objFormPay != null && objFormPay.TotalRealMoney > 0)
                                {
                                    newrow["ftinGathMode"] = 1;//现金退款                                                               
                                }
                                else
                                {
                                    newrow["ftinGathMode"] = 3;//礼券退款
                                }
                            }
                            else
                            {
                                if (objFormPay != null && objFormPay.TotalRealMoney > 0)
                                {
                                    newrow["ftinGathMode"] = 0;
                                }
                                else
                                {
                                    newrow["ftinGathMode"] = 2;
                                }
                            }

                            newrow["fdtmWriteOff"] = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                            // flotAmount carries the voucher's sign, so a negative voucher with 30
                            // gathered gives -30 and a positive one gives 30.
                            if (Tools.GetBoolColumnValue(retail["fbitNegative"]))
                            {
                                newrow["flotAmount"] = 0 - Tools.GetDblColumnValue(retail["flotGatheringMoney"]);
                            }
                            else
                            {
                                newrow["flotAmount"] = Tools.GetDblColumnValue(retail["flotGatheringMoney"]);
                            }
                            // Each row gets a new GUID as its ID.
                            newrow["fchrPaymentWriteID"] = Guid.NewGuid().ToString();

                            bill.Rows.Add(newrow);
                        }
                    }

                    tmpbill.Tables.Add(bill);
                }

                #endregion 商业购付款，结束

                // Writes every table in tmpbill inside ITransaction, PaymentWrite included.
                SqlAccess.ExecuteSqlBulkCopy(ITransaction, SysPara.ConnectionString, tmpbill);

                // Every extended property whose key starts with SQL_ is run as a statement in the
                // same transaction; the property collection is a Hashtable, so these statements
                // run in no defined order.
                foreach (object obj1 in tmpbill.ExtendedProperties.Keys)
                {
                    if (obj1.ToString().StartsWith("SQL_"))
                    {
                        SqlAccess.ExecuteNonQuery(ITransaction, CommandType.Text, tmpbill.ExtendedProperties[obj1].ToString());
                    }
                }
            }
            catch (System.Data.SqlClient.SqlException ex)
            {
                // 2627 is SQL Server's unique or primary key violation; it returns false with
                // IsSubsequent set, while any other SqlException is rethrown as a plain Exception
                // carrying only the message.
                if (ex.Number == 2627)
                {
                    IsSubsequent = true;
                    return false;
                }
                else
                    throw new Exception(ex.Message);
            }

            //购物券的发行
            if (objDetailData != null && objDetailData.Rows.Count > 0)
            {
                // The first detail line with a non-empty fchrCoRetailDetailID triggers the
                // AfterSave script, then the loop breaks, so the script runs at most once per
                // bill.
                for (int i = 0; i < objDetailData.Rows.Count; i++)
                {
                    if (objDetailData.Rows[i]["fchrCoRetailDetailID"] != DBNull.Value
                        && objDetailData.Rows[i]["fchrCoRetailDetailID"].ToString().Length > 0)
                    {
                        //退货出售
                        XmlDocument xmlData = new XmlDocument();
                        // The XML path is built from the DataPath system parameter.
                        string xmlFile = SysPara.GetSysPara("DataPath") + "\\XML\\DataSource\\Save_RetailReturnVouch.xml";
                        xmlData = Tools.LoadXml(xmlFile, true);
                        XmlNode ExecList = xmlData.DocumentElement.SelectSingleNode("AfterSave/Execute");
                        // The script is prefixed with SET NOCOUNT OFF and a @PrimaryKey variable
                        // holding fchrBreakRetailVouchID, with an empty value when that is null
                        // and quotes doubled; the Content attribute is appended unchanged.
                        String strParams = string.Format("Set nocount off \n Declare @PrimaryKey as uniqueidentifier \n set @PrimaryKey='{0}' ",
                            (objMDLSellBill.fchrBreakRetailVouchID ?? "").Replace("'", "''"));
                        strParams += ExecList.Attributes["Content"].Value;
                        SqlAccess.ExecuteNonQuery(ITransaction, CommandType.Text, strParams);
                        break;
                    }
                }
            }

            if (tmpbill.Tables["RetailVouch"] != null && tmpbill.Tables["RetailVouch"].Rows.Count > 0)
            {
                // The first retail voucher's generated number is copied back to the caller's main
                // row.
                objMainData.Rows[0]["fchrcode"] = tmpbill.Tables["RetailVouch"].Rows[0]["fchrCode"];
            }

            int ReceiveMethod = Tools.GetIntSysPara("ReceiveMethod");
            // Deduction by VIP points runs only for ReceiveMethod 2 or a full credit sale;
            // VIPPoint below runs for every bill that gets this far.
            if (ReceiveMethod == 2 || objMDLSellBill.IsAllOweSale)
            {
                flag = this.SaleByVIPPoint(ITransaction, objMainData, ref IsSubsequent);
                if (flag != true)
                {
                    UFIDA.Retail.Utility.Logger.WriteLine(" VIP积分抵款错误");
                    return flag;
                }
            }

            flag = this.VIPPoint(ITransaction, objMDLSellBill, ref IsSubsequent);
            if (flag != true)
            {
                UFIDA.Retail.Utility.Logger.WriteLine(" VIPPoint error");
                return flag;
            }

            // bcommit later chooses between HangUp and Consume for stored cards, and it is also
            // passed to InsertSavingCardConsumeNote.
            bool bcommit = true;

            if (objFormPay != null && objFormPay.ObjSavingCardForm != null)
            {
                // Stays true for refunds marked "退" and for a sale total of 0 or less.
                if (objFormPay.PayString != "退" && objMDLSellBill.FactSellMoneyTotal > 0
                    &&objMDLSellBill.PresellBillState!=5&&objMDLSellBill.PresellBillState !=6)
                {
                    bcommit = false;
                }

                //消费处理
                string strGatherVouchID = "";
                // Builds a comma-separated list of gathering voucher IDs with the return voucher
                // first; for example R1 and G1 give "R1,G1", and when only one is set the list
                // holds just that one.
                if (!objMDLSellBill.fchrBreakGatheringVouchID.Equals(""))
                {
                    strGatherVouchID = objMDLSellBill.fchrBreakGatheringVouchID;
                }

                if (!objMDLSellBill.fchrGatheringVouchID.Equals(""))
                {
                    if (strGatherVouchID.Equals(""))
                    {
                        strGatherVouchID = objMDLSellBill.fchrGatheringVouchID;
                    }
                    else
                    {
                        strGatherVouchID = string.Format("{0},{1}", strGatherVouchID, objMDLSellBill.fchrGatheringVouchID);
                    }
                }

                BusinesOperate oper = new BusinesOperate();
                // A false result is logged here and ends the method at the check below.
                flag = oper.InsertSavingCardConsumeNote(ITransaction, strGatherVouchID, objFormPay.ObjSavingCardForm, bcommit, ref IsSubsequent);
                if (flag != true)
                {
                    UFIDA.Retail.Utility.Logger.WriteLine(" InsertSavingCardConsumeNote error");
                }
            }
            if (flag != true)
            {
                return flag;
            }

            // Gift tokens are saved only when the bill has a gathering voucher ID.
            if (!string.IsNullOrEmpty(objMDLSellBill.fchrGatheringVouchID))
            {
                flag = objGatheringVouch.GiftTokenSave(ITransaction, objMDLSellBill.fchrGatheringVouchID, objBillData.Tables["Detail"], objMDLSellBill, ref IsSubsequent);
                if (flag != true)
                {
                    return flag;
                }

                // The gift-token rows just written are read back on a separate connection; NOLOCK
                // lets it read rows from the uncommitted transaction. The rows are then added to
                // tmpbill, which UpdateOweRelations receives later.
                string strSql = string.Format("SELECT * FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID = '{0}'", objMDLSellBill.fchrGatheringVouchID.Replace("'", "''"));
                DataTable dt1 = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);

                strSql = string.Format("SELECT * FROM GatheringVouchGiftTokenDetail WITH(NOLOCK) WHERE fchrGatheringVouchGiftTokenID IN (SELECT fchrGatheringVouchGiftTokenID FROM GatheringVouchGiftToken WITH(NOLOCK) WHERE fchrGatheringVouchID = '{0}')", objMDLSellBill.fchrGatheringVouchID.Replace("'", "''"));
                DataTable dt2 = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);

                // Named so later code can find these tables in tmpbill by name.
                dt1.TableName = "GatheringVouchGiftToken";
                dt2.TableName = "GatheringVouchGiftTokenDetail";

                tmpbill.Tables.Add(dt1);
                tmpbill.Tables.Add(dt2);
            }


            //如果是挂单赊销、全部赊销的处理
            int receiveMethod2 = Tools.GetIntSysPara("ReceiveMethod");
            // The credit relation update needs ReceiveMethod 2 or a full credit sale, both
            // IsOweSale and IsCreditManage switched on, a credit customer, and either the
            // customer's IsControl or a StoreCreditValue setting.
            if (receiveMethod2 == 2 || objMDLSellBill.IsAllOweSale)
            {
                if (Tools.GetBoolSysPara("IsOweSale") && Tools.GetBoolSysPara("IsCreditManage"))
                {
                    if (objFormPay != null && objFormPay.oweCustomer != null && !String.IsNullOrEmpty(objFormPay.oweCustomer.OweCustID))
                    {
                        if (objFormPay.oweCustomer.IsControl || !String.IsNullOrEmpty(Tools.GetStringSysPara("StoreCreditValue")))
                        {
                            // Called with Cancel mode, tmpbill and the real money paid; a false
                            // result ends the method.
                            flag = BusinessHelper.UpdateOweRelations(ITransaction,
                                (OweCustomer)objFormPay.oweCustomer,
                                tmpbill,
                                OweRelationMode.Cancel,
                                Convert.ToDecimal(objFormPay.TotalRealMoney));
                            if (flag != true)
                            {
                                return flag;
                            }
                        }
                    }
                }
            }

            // 物卡的处理  
            ReceiveMethod = Tools.GetIntSysPara("ReceiveMethod");
            // Stored-card consumption happens only with ReceiveMethod 2; every other method
            // returns here with flag true.
            if (ReceiveMethod != 2)
            {
                return flag;
            }

            if (objFormPay != null)
            {
                SavingCardOperator objSavingCardLogic = new SavingCardOperator();

                if (objFormPay.ObjSavingCardForm.Count > 0)
                {
                    // The first gathering detail flagged as a stored card supplies
                    // GatheringDetailID, which keys the failure records and is passed to
                    // ConsumeOperator.
                    DataTable dtGatherDetail = tmpbill.Tables["GatheringVouchDetail"];
                    if (dtGatherDetail != null)
                    {
                        DataRow[] drGatherDetailID = dtGatherDetail.Select("fbitIsStoredCard=1");
                        if (drGatherDetailID != null && drGatherDetailID.Length > 0)
                        {
                            objFormPay.GatheringDetailID = drGatherDetailID[0]["fchrGatheringVouchDetailID"].ToString();
                            if (objFormPay != null && !string.IsNullOrEmpty(objFormPay.GatheringDetailID))
                            {
                                if (objFormPay.ObjSavingCardForm.Count > 0)
                                {
                                    // One INSERT per card row with a non-empty cardacode and
                                    // flaotMoney, all under the same detail ID, joined into one
                                    // batch.
                                    string str_online = "INSERT INTO OnLineFailedRecord(fchrID,fdtmDate,fchrCode,ftinType,ftinState) VALUES('{0}','{1}','{2}',0,0);";
                                    string strInsert = "";

                                    foreach (System.Collections.DictionaryEntry entry in objFormPay.ObjSavingCardForm)
                                    {
                                        if (entry.Value != null)
                                        {
                                            // The variable is reused for each card entry's table,
                                            // so after this loop it no longer refers to
                                            // GatheringVouchDetail.
                                            dtGatherDetail = entry.Value as DataTable;
                                            if (dtGatherDetail != null)
                                            {
                                                foreach (DataRow row in dtGatherDetail.Rows)
                                                {
                                                    if (row["cardacode"] != null && row["cardacode"].ToString().Trim() != "" && row["flaotMoney"] != null && row["flaotMoney"].ToString().Trim() != "")
                                                    {
                                                        strInsert += string.Format(str_online, objFormPay.GatheringDetailID.Replace("'", "''"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), row["cardacode"].ToString().Trim().Replace("'", "''"));
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    if (strInsert.Length > 0)
                                    {
                                        // Runs on the connection string rather than ITransaction,
                                        // so these rows are written outside the bill transaction.
                                        SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strInsert);
                                    }
                                }
                            }
                        }
                    }

                    string strok = "";

                    // HangUp when bcommit is false, otherwise Consume, both using the form's
                    // GatheringVouchID and GatheringDetailID.
                    if (!bcommit)
                    {
                        flag = objSavingCardLogic.ConsumeOperator(SavingCardOperator.OperateType.HangUp, objFormPay.ObjSavingCardForm, objFormPay.GatheringVouchID, objFormPay.GatheringDetailID, ref strok);
                    }
                    else
                    {
                        flag = objSavingCardLogic.ConsumeOperator(SavingCardOperator.OperateType.Consume, objFormPay.ObjSavingCardForm, objFormPay.GatheringVouchID, objFormPay.GatheringDetailID, ref strok);
                    }
                }
            }

            if (flag != true)
            {
                return flag;
            }

            // After success the failure records for the detail ID are deleted inside ITransaction;
            // if the caller rolls back, the delete is undone while the inserts above remain.
            if (objFormPay != null && !string.IsNullOrEmpty(objFormPay.GatheringDetailID))
            {
                if (objFormPay.ObjSavingCardForm.Count > 0)
                {
                    string strDel = string.Format("DELETE FROM OnLineFailedRecord WHERE fchrID='{0}'", objFormPay.GatheringDetailID.Replace("'", "''"));
                    SqlAccess.ExecuteNonQuery(ITransaction, CommandType.Text, strDel);
                }
            }
            // Any false result has already returned, so flag is true here.
            return flag;
        }
    }
}
