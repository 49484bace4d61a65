/*
 * Runs one row-level operation on the retail receipt grid, chosen by strCallName: a quantity or
 * unit price change, a VIP discount, a scene discount, a discount card, a promotion group or a
 * sales promotion. A chain of guards may show a message and return first. It then picks the model
 * item for the current row. For the four discount-style operations, negative-quantity rows and
 * rows already in DoneSale are moved into a side table, and the remaining rows go through
 * IDiscount.ItemDiscount. The moved rows are then put back at their recorded positions. Afterwards
 * it handles the scale and batch splitting for quantity changes, clears voucher fields flagged on
 * the discount info, refreshes totals and selection, and copies VIP results onto the voucher.
 */
using System;
using System.Collections.Generic;
using System.Text;
using UFIDA.Retail.Discount;
using System.Data;
using UFIDA.Retail.RetailReceipt;
using UFIDA.Retail.Common;
using System.Windows.Forms;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class RetailBillEvents
    {
        /// <summary>
        /// The three SalesPromotion_* names are folded into "SalesPromotion" before any check, so
        /// every later comparison sees only the folded name. The original name reaches the discount
        /// step through CallNameAction.
        /// </summary>
        public void ItemDiscount(string strCallName)
        {            
            // Reset on entry; later set to true when a point payment blocks the call or when the
            // discount step returns false.
            objFormRetail.CancelAllExecPromotion = false;
            string strPromotionCallName = string.Empty;
            bool isExecPromotion = false;
            // Example: "SalesPromotion_ExecAll" leaves strCallName as "SalesPromotion",
            // strPromotionCallName as "SalesPromotion_ExecAll" and isExecPromotion true; any other
            // name leaves strPromotionCallName empty.
            if (strCallName == "SalesPromotion_Exec" || strCallName == "SalesPromotion_ExecAll" || strCallName == "SalesPromotion_CancelAll")
            {
                strPromotionCallName = strCallName;
                strCallName = "SalesPromotion";
                isExecPromotion = true;
            }
            string failReason = "";
            // The wait cursor covers only the VIP cleanup call and is restored before any message
            // box can appear.
            CursorHelper.SetCursorWaiting();
            if (strCallName.Equals("VIPDiscount"))
            {
                //检查是否上次修改了但是失败的
                VIPOnlineOperater.CancelFailedRecord(ref failReason);
            }
            CursorHelper.RestoreCursor();
            //检查是否上次修改了但是失败的
            if (!string.IsNullOrEmpty(failReason))
            {
                // In this method failReason can only become non-empty through CancelFailedRecord,
                // so only a VIPDiscount call can stop here.
                RetailMessageBox.ShowError(failReason);
                return;  
            }

            
            // When a point payment has already been executed, every operation is refused and
            // promotion execution is marked as cancelled.
            if (IsPointPayExecuted())
            {
                 ItemData.MessageBox("积分抵款", "JFDK0009");
                 objFormRetail.CancelAllExecPromotion = true;
                if (strPromotionCallName == "SalesPromotion_Exec")
                {
                    // Only the single-execute promotion call rolls back the checkbox state;
                    // ExecAll and CancelAll just return.
                    UndoPromotionCheckBoxState();
                }                
             
                return ;
            }


            // A VIP discount is refused while the item data's ItemModel is 0.
            if (strCallName.Equals("VIPDiscount") && objFormRetail.ItemData.ItemModel == 0)
            {
                ItemData.MessageBox("VIP折扣", "VIP0031");
                return;
            }
            //自提商品不促销、不会员折扣
            if (!AllowToDoForPickUpSeft(strCallName))
            {
                return;
            }
            // Each AllowToDo guard shows its own outcome and returns false to stop the operation.
            if (!AllowToDoForChangeNo(strCallName))
            {
                return;
            }
            // A voucher with isReferVip set rejects a further VIP discount.
            if (strCallName.Equals("VIPDiscount") && objFormRetail.ModelRetailVouch.isReferVip)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0174);
                return;
            }
            IDiscount objIDiscount = objFormRetail.IDiscount;
            ModelItem objModelItem;
            // The row at RowIndex with an empty GUID is the blank input row, so the row above it
            // is used instead. That row is also selected, and the current cell moves to its first
            // visible column.
            if (!objFormRetail.ItemData[objFormRetail.RowIndex].GUID.ToString().Equals(""))
            {
                objModelItem = objFormRetail.ItemData[objFormRetail.RowIndex];
            }
            else
            {
                objModelItem = objFormRetail.ItemData[objFormRetail.RowIndex - 1];
                if (objFormRetail.RowIndex - 1 >= 0)
                {
                    objFormRetail.myGridView.Rows[objFormRetail.RowIndex - 1].Selected = true;
                    // The cell move uses CurrentRowIndex - 1 and only happens when the grid's
                    // current row is not the first.
                    if (objFormRetail.myGridView.CurrentRowIndex > 0)
                    {
                        for (int i = 0; i < objFormRetail.myGridView.Columns.Count; i++)
                        {
                            if (objFormRetail.myGridView.Columns[i].Visible)
                            {
                                objFormRetail.myGridView.CurrentCell = objFormRetail.myGridView[i, objFormRetail.myGridView.CurrentRowIndex - 1];
                                break;
                            }
                        }
                    }
                }
            }


            //对于修改数量的情况，在膨润土系统下，需要检查 配料信息里面是否有当前行的数据额，如果有，那么提供提示
            if (this.FormRetail.ItemData.DataSet != null && strCallName == "ModifyQuantity")
            {
                DataSet ds = this.FormRetail.ItemData.DataSet;

                if (!string.IsNullOrEmpty(objModelItem.RetailVouchDetailID) && ds.Tables.Contains(UFrmItemPicker.ingredientTableName))
                {
                    DataTable dtTemp = ds.Tables[UFrmItemPicker.ingredientTableName];
                    // Ingredient rows are linked to their main row by fchrRVDetailParentID; any
                    // match blocks the quantity change.
                    DataRow[] rows = dtTemp.Select(string.Format("fchrRVDetailParentID='{0}'", Tools.GetStringColumnValue(objModelItem.RetailVouchDetailID)));
                    if (rows != null && rows.Length > 0)
                    {
                        RetailMessageBox.ShowExclamation("主料商品行已经添加了配料，不可以修改数量！");
                        return;
                    }
                }
            }

            //---  买赠折扣，·促销活动·： 折扣状态， true =折扣中  ,false=为未折扣， 
            bool discountInfo = Tools.GetBoolColumnValue(objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
            // 如果修改数量且没有折扣且为赠不需要取消促销信息
            if (strCallName == "ModifyQuantity")
            {
                // Gift rows skip this block, so their quantity can change while a promotion is
                // active. For other rows, presell states 3/4 and 5/6 abort with their own
                // messages. Otherwise the promotion is cancelled and the call returns without
                // changing the quantity.
                if (discountInfo && !objModelItem.IsLargess)
                {
                    if (objModelItem.ItemData.PresellState == 4 || objModelItem.ItemData.PresellState == 3)
                    {
                        ItemData.MessageBox("预订", "YD0015");
                        return;
                    }
                    else if (objModelItem.ItemData.PresellState == 5 || objModelItem.ItemData.PresellState == 6)
                    {
                        ItemData.MessageBox("预订", "YD0016");
                        return;
                    }
                    AutoCancelSalePromotion();
                    return;
                }
            }
            if (strCallName == "ModifyUnitPrice")
            {

                // Unlike the quantity case, gift rows are not exempt. Both presell state pairs
                // show the same message.
                if (discountInfo)
                {
                    if (objModelItem.ItemData.PresellState == 4 || objModelItem.ItemData.PresellState == 3)
                    {
                        ItemData.MessageBox("预订", "YD0013");
                        return;
                    }
                    else if (objModelItem.ItemData.PresellState == 5 || objModelItem.ItemData.PresellState == 6)
                    {
                        ItemData.MessageBox("预订", "YD0013");
                        return;
                    }
                    AutoCancelSalePromotion();
                    return;
                }
            }

            if (strCallName == "VIPDiscount")
            {
                if (discountInfo)
                {
                    // The cancelled flag is forced to false first, so a true value afterwards can
                    // only come from AutoCancelSalePromotion. In that case the VIP discount is
                    // restarted by a recursive call. Either way this outer call stops here.
                    objFormRetail.ModelDisInfo.SetDisNodeAttributeValue("促销活动", "是否已取消", "false");
                    AutoCancelSalePromotion();//这里面重刷了销售行
                    bool bIsCanceled = Tools.GetBoolColumnValue(objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销活动", "是否已取消"));
                    if (bIsCanceled)
                    {
                        //取消完毕后用户选择了 继续，那么也进行促销
                        this.ItemDiscount("VIPDiscount");
                    }
                    return;
                }
            }

            if (strCallName.Equals("ModifyUnitPrice"))
            {
                // The GUID is put straight into the filter literal, so a GUID containing a quote
                // would break the Select.
                DataRow[] dr = objFormRetail.DoneSale.Select("GUID='" + objModelItem.GUID + "'");
                if (dr != null && dr.Length > 0)  //已返回的收银行不允许改价
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0296);
                    return;
                }
            }

            bool blnExecuted = false;
            if (strCallName == "ModifyQuantity")
            {
                // Changing the quantity of a row already in DoneSale undoes its cashier result.
                // blnExecuted makes setItemPrice run after the discount step.
                DataRow[] drs = objFormRetail.DoneSale.Select("GUID='" + objModelItem.GUID + "'");
                if (drs != null && drs.Length > 0)  //已返回的收银行不允许改数量
                {
                    blnExecuted = true;
                    // Only the first DoneBack row for the same item that has room is adjusted.
                    // Example: matching item-table flotQuantity -6, DoneBack Quantity -1, DoneSale
                    // Quantity 2: 6 >= 1 + 2 holds, so DoneBack Quantity becomes -1 - 2 = -3.
                    for (int i = 0; i < objFormRetail.DoneBack.Rows.Count; i++)
                    {
                        //商品相同
                        if (objFormRetail.DoneBack.Rows[i]["ItemID"].ToString().Equals(drs[0]["ItemID"].ToString()))
                        {
                            DataRow[] drBackM = ((DataTable)objFormRetail.ItemData).Select("GUID='" + objFormRetail.DoneBack.Rows[i]["GUID"].ToString() + "'");
                            //商品相同且商品数量大于已经退货的商品数量
                            if (System.Math.Abs(Convert.ToDecimal(drBackM[0]["flotQuantity"]))
                                >= System.Math.Abs(Convert.ToDecimal(objFormRetail.DoneBack.Rows[i]["Quantity"]))
                                + System.Math.Abs(Convert.ToDecimal(drs[0]["Quantity"]))
                                )
                            {
                                objFormRetail.DoneBack.Rows[i]["Quantity"] = Convert.ToDecimal(objFormRetail.DoneBack.Rows[i]["Quantity"]) - System.Math.Abs(Convert.ToDecimal(drs[0]["Quantity"]));
                                break;
                            }
                        }
                    }

                    // The row falls back to its quote price with no promotion. Example: quote 10,
                    // quantity 2 gives price 10, rate 100, money 20, discount 10*2 - 20 = 0,
                    // receivable 20. The "(促)" marker is also removed from the item name.
                    objFormRetail.DoneSale.Rows.Remove(drs[0]);
                    objModelItem.ItemRow["flotPrice"] = objModelItem.ItemRow["flotQuotePrice"];
                    objModelItem.ItemRow["flotPromotionPloyPrice"] = objModelItem.ItemRow["flotPrice"];
                    objModelItem.ItemRow["flotDiscountRate"] = 100;
                    objModelItem.ItemRow["flotMoney"] = Tools.GetDblColumnValue(objModelItem.ItemRow["flotPrice"]) * objModelItem.Quantity;
                    objModelItem.ItemRow["flotDiscount"] = Tools.GetDblColumnValue(objModelItem.ItemRow["flotQuotePrice"]) * objModelItem.Quantity - Tools.GetDblColumnValue(objModelItem.ItemRow["flotMoney"]);
                    objModelItem.FactSellMoney = Tools.GetDblColumnValue(objModelItem.ItemRow["flotPrice"]) * objModelItem.Quantity;
                    objModelItem.ItemRow["fchrPromotionID"] = "";
                    objModelItem.ItemRow["fchrPromotionPloyID"] = "";
                    objModelItem.ItemRow["flotAccountReceivable"] = Tools.GetDblColumnValue(objModelItem.ItemRow["flotQuotePrice"]) * objModelItem.Quantity;
                    objModelItem.ItemRow["fchrItemName"] = objModelItem.ItemRow["fchrItemName"].ToString().Replace("(促)", "");
                    // Single quotes in the item ID are doubled before it goes into the SQL text. A
                    // query that returns no row yields null, which Convert.ToBoolean turns into
                    // false, giving "否".
                    string strSql = string.Format("select fbitPriceCanBeModify from item where fchritemid='{0}'", objModelItem.ItemRow["fchrItemID"].ToString().Replace("'", "''"));
                    object objPriceCanBeModify = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text,strSql);
                    if (Convert.ToBoolean(objPriceCanBeModify))
                    {
                        objModelItem.ItemRow["PriceCanBeModify"] = "是";
                    }
                    else
                    {
                        objModelItem.ItemRow["PriceCanBeModify"] = "否";
                    }
                    strSql = string.Format("select dbo.f_SetSpecialLevels(IsNULL(fbitspecial,0)) from item where fchritemid='{0}'",objModelItem.ItemRow["fchrItemID"].ToString().Replace("'", "''"));
                    object objfbitSpecialShow =SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text,  strSql);
                    // fbitSpecialShow is only overwritten when the scalar query returns a value.
                    if (objfbitSpecialShow != null)
                    {
                        objModelItem.ItemRow["fbitSpecialShow"] = objfbitSpecialShow.ToString();
                    }
                }
            }

            // 解析输入的行的输入代号类型
            objModelItem.ItemData.GroupOrAddCode = objFormRetail.refItem.TextBox.TextBox.Text.Trim();
            // 拷贝上快捷输入的查询信息
            if (!string.IsNullOrEmpty(objModelItem.ItemData.GroupOrAddCode))
            {
                // Both branches copy the form's IsQueryStaticPG, so the result does not depend on
                // whether a code was typed.
                objModelItem.ItemData.IsQuikeQueryStaticPG = FormRetail.IsQueryStaticPG;
            }
            else
            {             
                
                objModelItem.ItemData.IsQuikeQueryStaticPG = FormRetail.IsQueryStaticPG;
            }

            objModelItem.ItemData.IsShowSettleMessage = IsNeedShowSettleMessage;
            
            objModelItem.ItemData.VipSearchValue = objFormRetail.VipSearchTxt.TextBox.TextBox.Text.Trim();
            objModelItem.ItemData.IsDeleteVipRestoreDiscount = this.FormRetail.deleteVipRestoreDiscount;
            // The delete-VIP flag is handed to the item data and then cleared on the form, so it
            // affects only this one call.
            if (this.FormRetail.deleteVipRestoreDiscount)
            {
                this.FormRetail.deleteVipRestoreDiscount = false;
            }

            // The same voucher object is shared by the model item and the form's item data, so
            // changes made during the discount step are seen on the voucher.
            objModelItem.modelRetailVouch = objFormRetail.ModelRetailVouch;
            objFormRetail.ItemData.mainRetailVouch = objFormRetail.ModelRetailVouch;

            objModelItem.modelRetailVouch = objFormRetail.ModelRetailVouch;
            objFormRetail.ItemData.mainRetailVouch = objFormRetail.ModelRetailVouch;
            ModelDiscountInfo objModelDisInfo = objFormRetail.ModelDisInfo;
            // objModelDisInfo is passed by ref to IDiscount.ItemDiscount below; these three fields
            // carry the folded name, the execute flag and the unfolded promotion name.
            objModelDisInfo.DiscountName = strCallName;//与strCallName含义相同            
            objModelDisInfo.IsExecPromotion = isExecPromotion;
            objModelDisInfo.CallNameAction = strPromotionCallName;

            string strEmployeeID;
            //检查是否需要录入营业员信息，零售单据上必须设置销售门店与实际发生门店，否则在服务器上不作营业员检查
            if (strCallName.Equals("SalesPromotionGroup"))
            {
                //门店相同才需要检查
                if (objFormRetail.ModelRetailVouch.PreSellType == 0 ||
                    (objFormRetail.ModelRetailVouch.PreSellType > 0 && objFormRetail.ModelRetailVouch.ProfitTo == 0
                    && !string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.PreSellStoreID) && objFormRetail.ModelRetailVouch.PreSellStoreID == Tools.GetStringSysPara("StoreId"))
                    || (objFormRetail.ModelRetailVouch.PreSellType > 0 && objFormRetail.ModelRetailVouch.ProfitTo == 1
                    && !string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.ShipmentStoreID) && objFormRetail.ModelRetailVouch.ShipmentStoreID == Tools.GetStringSysPara("StoreId")
                   || objFormRetail.ModelRetailVouch.CenterDelivery==1))
                {//如果当前为非预订单则必须录入
                    //检查当前会员不在当前单据中
                    if (objFormRetail.ItemData.EmployeeID.Equals(string.Empty))
                    {
                        // The employee comes from system parameters if one is set; otherwise the
                        // user is asked. If it is still empty afterwards, the operation is
                        // abandoned.
                        strEmployeeID = Tools.GetStringSysPara("营业员ID");
                        if (strEmployeeID.Equals(string.Empty))
                        {
                            InputEmployee();
                        }
                        else
                        {
                            objFormRetail.ItemData.EmployeeID = strEmployeeID;
                            objFormRetail.ItemData.EmployeeName = Tools.GetStringSysPara("营业员名称");
                            objFormRetail.ItemData.EmployeeCode = SysPara.GetString("EmployeeCode");
                        }
                        if (objFormRetail.ItemData.EmployeeID.Equals(string.Empty))
                        {
                            return;
                        }
                    }
                }
            }
            DataTable DtCurrent = new DataTable();
            DtCurrent.Columns.Add("GUID");
            // OldItemData holds the rows removed temporarily from the item table, plus ftinOrder
            // holding the position each had when removed.
            ItemData OldItemData = new ItemData();

            //整单折扣与场景折扣与会员折扣、折扣卡为筛选只有此种折扣算法中会删掉赠品
            //销售与所有折扣算法为筛选退货的行	            
            if (strCallName.Equals("SalesPromotion") || strCallName.Equals("SceneDiscount") || strCallName.Equals("DiscountCard") || strCallName.Equals("VIPDiscount"))
            {
                string strGUID = "";
                if (objModelItem.GUID != null)
                {
                    strGUID = objModelItem.GUID;
                }
                // IsSaleState is captured before XmlItemNode is assigned and written back
                // afterwards, so that assignment leaves it unchanged.
                bool localIsSaleState = ItemData.IsSaleState;
                OldItemData.XmlItemNode = objModelItem.ItemData.XmlItemNode;
                ItemData.IsSaleState = localIsSaleState;
                OldItemData.Columns.Add("ftinOrder");
                for (int i = 0; i < objModelItem.ItemData.Rows.Count; i++)
                {
                    if (!objModelItem.ItemData.Rows[i]["GUID"].ToString().Equals(""))
                    {
                        // 退货的行与促销不做任何处理
                        if (Tools.GetDblColumnValue(objModelItem.ItemData.Rows[i]["flotQuantity"]) < 0)
                        {
                            //从数据集中删除( 只删除了销售行, 退货行要过滤掉)
                            DataRow drOld = OldItemData.NewRow();
                            for (int iC = 0; iC < OldItemData.Columns.Count; iC++)
                            {
                                // Only columns present in both tables are copied; OldItemData
                                // takes its layout from XmlItemNode plus ftinOrder.
                                if (objModelItem.ItemData.Columns.Contains(OldItemData.Columns[iC].ColumnName)) drOld[OldItemData.Columns[iC].ColumnName] = objModelItem.ItemData.Rows[i][OldItemData.Columns[iC].ColumnName];
                            }
                            drOld["ftinOrder"] = i;
                            OldItemData.Rows.Add(drOld);

                            objModelItem.ItemData.Rows.RemoveAt(i);

                            // After RemoveAt the next row shifts into index i, so i is stepped
                            // back to avoid skipping it. The ftinOrder saved for each row is
                            // therefore its index in the already-shrunk table.
                            i--;
                        }
                        else
                        {
                            DataRow[] dr = objFormRetail.DoneSale.Select("GUID='" +objModelItem.ItemData.Rows[i]["GUID"] + "'");
                            if (dr != null && dr.Length > 0)  //已返回的收银行全部不折扣
                            {
                                DataRow drOld = OldItemData.NewRow();
                                for (int iC = 0; iC < OldItemData.Columns.Count; iC++)
                                {
                                    if (objModelItem.ItemData.Columns.Contains(OldItemData.Columns[iC].ColumnName)) drOld[OldItemData.Columns[iC].ColumnName] = objModelItem.ItemData.Rows[i][OldItemData.Columns[iC].ColumnName];
                                }
                                drOld["ftinOrder"] = i;
                                OldItemData.Rows.Add(drOld);

                                objModelItem.ItemData.Rows.RemoveAt(i);
                                i--;
                            }
                        }
                    }
                }               
                // One remaining row means only the blank input row is left. For SceneDiscount and
                // DiscountCard that shows a message, restores the rows and aborts; VIPDiscount and
                // SalesPromotion continue.
                if (objModelItem.ItemData.Rows.Count == 1&&!strCallName.Equals("VIPDiscount")&& !strCallName.Equals("SalesPromotion"))   //全是已返回的收银行
                {
                    RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0297);
                    objModelItem.ItemData.Rows.RemoveAt(objModelItem.ItemData.Rows.Count - 1);
                    // Rows are reinserted in reverse removal order, which puts each back at its
                    // saved index. Example: A and B removed from the front both saved with order
                    // 0; B goes in at 0, then A at 0, giving A, B, C. The blank row is removed
                    // first and added again last so it stays at the end.
                    for (int i = OldItemData.Rows.Count - 1; i >= 0; i--)
                    {
                        if (!OldItemData.Rows[i]["GUID"].ToString().Equals(""))
                        {
                            DataRow drNew = objModelItem.ItemData.NewRow();
                            for (int iC = 0; iC < objModelItem.ItemData.Columns.Count; iC++)
                            {
                                drNew[objModelItem.ItemData.Columns[iC].ColumnName] = OldItemData.Rows[i][OldItemData.Columns[iC].ColumnName];
                            }
                            int index = Convert.ToInt32(OldItemData.Rows[i]["ftinOrder"]);
                            objModelItem.ItemData.Rows.InsertAt(drNew, index);
                        }
                    }
                    objModelItem.ItemData.Rows.Add(objModelItem.ItemData.NewRow());
                    return;
                }
                // The model item is re-pointed at its row by GUID in the filtered table. If the
                // GUID is not found, it stays on the last (blank) row.
                objModelItem.RowIndex = objModelItem.ItemData.Rows.Count - 1;
                objModelItem.ItemRow = objModelItem.ItemData.Rows[objModelItem.ItemData.Rows.Count - 1];
                for (int i = 0; i < objModelItem.ItemData.Rows.Count; i++)
                {
                    if (objModelItem.ItemData.Rows[i]["GUID"].ToString().Equals(strGUID))
                    {
                        objModelItem.RowIndex = i;
                        objModelItem.ItemRow = objModelItem.ItemData.Rows[i];
                    }
                }
            }

            //修改数量添加可选中的 赠品行
            if (strCallName.ToString() == "ModifyQuantity")
            {
                //如果使用新的赠品选择方式，并且所修改数量的行是赠品行，需要添加赠品选择方式
                if (objFormRetail.ItemData.IsMutilLargessSelect == true && objModelItem.ItemRow["ftinPresentType"].ToString().Equals("2"))
                {
                    if (objFormRetail.myGridView.CurrentRowIndex == objFormRetail.myGridView.Rows.Count - 1)
                    {
                        // The gift dialog is refused when the grid's current row is its last row.
                        RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0366);
                        return;
                    }
                    else
                    {
                        frmLargessSelect frmLs = new frmLargessSelect();
                        frmLs.objFormRetail = objFormRetail;

                        //需要在参数中设置，目前使用第一个赠品的促销政策包规则
                        if (objFormRetail.ItemData.PromotionPloyDetailID.Equals(""))
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0365);
                            return;
                        }
                        double dblLargessquantity = 0;
                        // Compute returns DBNull when no gift rows exist, which prints as an empty
                        // string. The check keeps the sum at 0 in that case.
                        if (!((DataTable)objFormRetail.ItemData).Compute("sum(flotQuantity)", "ftinPresentType=2").ToString().Equals(""))
                        {
                            dblLargessquantity = Convert.ToDouble(((DataTable)objFormRetail.ItemData).Compute("sum(flotQuantity)", "ftinPresentType=2"));
                        }
                        frmLs.PromotionPloyDetailID = objFormRetail.ItemData.PromotionPloyDetailID;
                        frmLs.AllRealMoney = objFormRetail.ItemData.FactSellMoneyTotal;
                        // Example: QuantityTotal 10 with gift rows summing to 3 gives
                        // AllRealQuantity 7.
                        frmLs.AllRealQuantity = objFormRetail.ItemData.QuantityTotal - dblLargessquantity;
                        frmLs.drLargess = objFormRetail.LargessQuantityDt;
                        frmLs.IniForm();
                        if (frmLs.ShowDialog() == DialogResult.OK)
                        {
                            DeleteGridLine();
                            bool blnIsSecondPriceLargess = false;
                            // After OK the current grid line is deleted before the dialog result
                            // is checked. An empty result then returns without refilling.
                            if (frmLs.dtQuan == null || frmLs.dtQuan.Rows.Count == 0) { return;}
                            objFormRetail.LargessQuantityDt = frmLs.dtQuan;
                            objFormRetail.FillControl(frmLs.LargessItemSet, ref blnIsSecondPriceLargess, "", true);
                        }
                        return;
                    }
                }
                else
                {
                    // The scale is turned off during an ordinary quantity change and turned back
                    // on right after the discount step.
                    this.FormRetail.DeactiveDigitalScale();
                }
            }

            // Kept so the quantity can be restored if batch splitting fails below.
            double oldQuantity = objModelItem.Quantity;

            // A false result only marks promotion execution as cancelled; the rest of the method
            // still runs.
            if (!objIDiscount.ItemDiscount(ref objModelItem, ref objModelDisInfo))//执意销售依然销售运算
            {
                //销售单销售折扣取消掉
                objFormRetail.CancelAllExecPromotion = true;
            }

            //修改数量之后，如果使用的是电子秤，那么，重新激活电子秤，同时激活后面行的电子秤
            if (strCallName.ToString() == "ModifyQuantity")
            {
                this.FormRetail.ActiveDigitalScale();

                string useQuantity = string.Empty;

                // From the current row down, each positive-quantity row matches when fchrItemID
                // and fchrFree1 to fchrFree10 equal those of the current row. Its ftinItemModel
                // must be neither 0 nor 2, and the instant-sale stock check must not apply to it.
                // Matching rows pass the shared useQuantity string to GetUseQuantity one after
                // another; the current row is itself the first candidate.
                for (int i = this.FormRetail.RowIndex; i < this.FormRetail.ItemData.Count; i++)
                {
                    if (UFIDA.Retail.Common.Tools.GetDblColumnValue(this.FormRetail.ItemData.Rows[i]["ftinItemModel"]) != 0
                        &&UFIDA.Retail.Common.Tools.GetDblColumnValue(this.FormRetail.ItemData.Rows[i]["flotquantity"]) > 0
                        && UFIDA.Retail.Common.Tools.GetDblColumnValue(this.FormRetail.ItemData.Rows[i]["ftinItemModel"]) != 2)
                    {
                        if (!UFIDA.Retail.Common.Tools.GetBoolColumnValue(this.FormRetail.ItemData.Rows[i]["fbitInstantSale"]) || !UFIDA.Retail.Common.Tools.GetBoolSysPara("IsInstantSaleCheckStocks"))
                        {
                            if (UFIDA.Retail.Common.Tools.GetDblColumnValue(this.FormRetail.ItemData.Rows[i]["flotQuantity"]) > 0 &&
                            UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[i]["fchrItemID"]) == UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[this.FormRetail.RowIndex]["fchrItemID"]) &&
                            UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[i]["fchrFree1"]) == UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[this.FormRetail.RowIndex]["fchrFree1"]) &&
                            UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[i]["fchrFree2"]) == UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[this.FormRetail.RowIndex]["fchrFree2"]) &&
                            UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[i]["fchrFree3"]) == UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[this.FormRetail.RowIndex]["fchrFree3"]) &&
                            UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[i]["fchrFree4"]) == UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[this.FormRetail.RowIndex]["fchrFree4"]) &&
                            UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[i]["fchrFree5"]) == UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[this.FormRetail.RowIndex]["fchrFree5"]) &&
                            UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[i]["fchrFree6"]) == UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[this.FormRetail.RowIndex]["fchrFree6"]) &&
                            UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[i]["fchrFree7"]) == UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[this.FormRetail.RowIndex]["fchrFree7"]) &&
                            UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[i]["fchrFree8"]) == UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[this.FormRetail.RowIndex]["fchrFree8"]) &&
                            UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[i]["fchrFree9"]) == UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[this.FormRetail.RowIndex]["fchrFree9"]) &&
                            UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[i]["fchrFree10"]) == UFIDA.Retail.Common.Tools.GetStringColumnValue(this.FormRetail.ItemData.Rows[this.FormRetail.RowIndex]["fchrFree10"])
                                 )
                            {
                                DiscountData.GetUseQuantity(this.FormRetail.ItemData.Rows[i], ref useQuantity, this.FormRetail.ItemData, false, i);
                            }
                        }
                    }
                }
            }

            // Same restore as the early-abort path: drop the blank row, reinsert the saved rows at
            // their ftinOrder positions in reverse order, then append a new blank row.
            if (strCallName.Equals("SalesPromotion") || strCallName.Equals("SceneDiscount") || strCallName.Equals("DiscountCard") || strCallName.Equals("VIPDiscount"))
            {
                // 回填已返回的收银行
                objModelItem.ItemData.Rows.RemoveAt(objModelItem.ItemData.Rows.Count - 1);
                for (int i = OldItemData.Rows.Count - 1; i >= 0; i--)
                {
                    if (!OldItemData.Rows[i]["GUID"].ToString().Equals(""))
                    {
                        DataRow drNew = objModelItem.ItemData.NewRow();
                        for (int iC = 0; iC < objModelItem.ItemData.Columns.Count; iC++)
                        {
                            drNew[objModelItem.ItemData.Columns[iC].ColumnName] = OldItemData.Rows[i][OldItemData.Columns[iC].ColumnName];
                        }
                        int index = Convert.ToInt32(OldItemData.Rows[i]["ftinOrder"]);
                        objModelItem.ItemData.Rows.InsertAt(drNew, index);
                    }
                }
                objModelItem.ItemData.Rows.Add(objModelItem.ItemData.NewRow());
            }

            //修改数量之后价格没有变，但是需求中要求，修改数量后，对于批次销售需要考虑，对应的批次的进价（只针对门店批次启用，自动分货）
            if (strCallName == "ModifyQuantity")
            {
                //设置完数量后，要变价
                if (blnExecuted)
                {
                    objFormRetail.setItemPrice(objModelItem);
                }

                #region 批次的处理

                //如果上面调用出错，那么不再进行下面的运算
                if (SysPara.GetBoolean(("AutoSpiltByBatch")))
                {
                    bool bSplit = false;

                    // A false result from batch assignment undoes the quantity change on the model
                    // item.
                    bSplit = objFormRetail.setItemBatchProductDate(objModelItem, true);

                    if (!bSplit)
                    {
                        // Money is recomputed from the old quantity and rounded through the money
                        // format string. Example: DisUnitPrice 8, QuotePrice 10, quantity 3 gives
                        // FactSellMoney 24, AccountReceivable 30, DiscountMoney 6.
                        objModelItem.Quantity = oldQuantity;
                        objModelItem.FactSellMoney = Tools.GetDblColumnValue((objModelItem.DisUnitPrice * objModelItem.Quantity).ToString(SysPara.FormatMoney()));
                        objModelItem.AccountReceivable = Tools.GetDblColumnValue((objModelItem.QuotePrice * objModelItem.Quantity).ToString(SysPara.FormatMoney()));
                        objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                    }
                }
                #endregion
            }
            objFormRetail.ModelDisInfo.IsSaving = false;
            // The discount step can request that voucher-level promotion or discount-card fields
            // be cleared. Each flag is reset after use so the clearing happens once.
            if (objModelDisInfo.IsClearMainVouchPromotionID)
            {
                objFormRetail.ModelRetailVouch.PromotionPloyID = "";
                objFormRetail.ModelRetailVouch.PromotionPloyIDList = "";
                objModelDisInfo.IsClearMainVouchPromotionID = false;
            }
            if (objModelDisInfo.IsClearMainVouchDisCardCode)
            {
                objFormRetail.ModelRetailVouch.DiscountCardCode = "";
                objFormRetail.ModelRetailVouch.DiscountCardRate = 0;
				objFormRetail.ModelRetailVouch.DiscountCardNo = "";
                objModelDisInfo.IsClearMainVouchDisCardCode = false;
            }

            //重刷合计
            objFormRetail.DiplayTotal();

            try
            {
                // When the blank last row is current, the cursor moves to row isExistShow in the
                // same column. Any exception here, such as having no current row, is ignored.
                if (objFormRetail.myGridView.CurrentRow.Index.Equals(objFormRetail.myGridView.Rows.Count - 1))
                {
                    objFormRetail.myGridView.CurrentCell = objFormRetail.myGridView.Rows[objFormRetail.isExistShow].Cells[objFormRetail.myGridView.CurrentCell.ColumnIndex];
                    objFormRetail.ShowDisplay(0);
                    objFormRetail.myGridView.SelectLastRow();
                }
            }
            catch
            {

            }
            objFormRetail.ShowDisplay(0);
            // Only operations other than these four jump to the last row. Adding gifts or gift
            // tokens also forces that jump.
            if (!strCallName.Equals("SceneDiscount") && !strCallName.Equals("ModifyUnitPrice")&& !strCallName.Equals("SalesPromotion") && !strCallName.Equals("ModifyQuantity"))
            {
                objFormRetail.myGridView.SelectLastRow();
            }
            if (objFormRetail.ItemData.IsAddLargesses)
            {
                objFormRetail.myGridView.SelectLastRow();
            }
            if (objFormRetail.ItemData.IsAddGiftToken)
            {
                objFormRetail.myGridView.SelectLastRow();
            }
            //更新销售主表上面的会员积分数量
            //如果是当前会员在当前单据中 积分要回写数量
            if (strCallName.Equals("VIPDiscount"))
            {
                // A VipPoint of -1 leaves the voucher's point balance as it is.
                if (objModelDisInfo.VipPoint != -1)
                {
                    objFormRetail.ModelRetailVouch.PointBalance = objModelDisInfo.VipPoint;
                }
                objFormRetail.ModelRetailVouch.vipConsumerID = objModelDisInfo.VipConsumerID;
                objFormRetail.ModelRetailVouch.VIPCardClassID = objModelDisInfo.VIPCardClassID;
                objFormRetail.ModelRetailVouch.VipCardCode = Tools.GetStringColumnValue(objModelDisInfo.GetDisNodeAttributeValue("VIP折扣", "VIP卡号"));
             
                objFormRetail.ModelRetailVouch.WechatID = objModelDisInfo.WechatID;
                objFormRetail.ModelRetailVouch.OpenID = objModelDisInfo.OpenID;
                objFormRetail.ModelRetailVouch.VIPMobilePhone = objModelDisInfo.VIPMobilePhone;
                // A new VipOperate is built on each VIP discount. Init runs only after the card
                // code and cash code fields are on the voucher.
                objFormRetail.vipOperator = new VipOperate();
                objFormRetail.vipOperator.FormRetail = objFormRetail;
                objFormRetail.vipOperator.VipID = objModelDisInfo.VipConsumerID;
                objFormRetail.vipOperator.VipCode = objModelDisInfo.GetDisNodeAttributeValue("VIP折扣", "VIP卡号").ToString();
                objFormRetail.ModelRetailVouch.cashCode = objModelDisInfo.cashCode;
                objFormRetail.ModelRetailVouch.cashCodeMobilePhone = objModelDisInfo.cashCodeMobilePhone;
                objFormRetail.ModelRetailVouch.cashCodeTopGatheringMoney = objModelDisInfo.cashCodeTopGatheringMoney;
                objFormRetail.ModelRetailVouch.cashCodeBeforeMoney = objModelDisInfo.cashCodeBeforeMoney;
                objFormRetail.ModelRetailVouch.cashCodeBeforeDisMoney = objModelDisInfo.cashCodeBeforeDisMoney;

                objFormRetail.ModelRetailVouch.cashCodeMemo = objModelDisInfo.cashCodeMemo;
                
                objFormRetail.vipOperator.Init();
            }
            if (UFIDA.Retail.Common.Tools.GetBoolSysPara("IsTouchPanel"))
            {
                objFormRetail.UpdateItemPicker(true);
            }
            objFormRetail.ShowItemInfo(false);


            //剔除掉动态商品计量方式的时候重刷电子秤状态//

            if (!objFormRetail.ItemData.IsDynamic)
            {

                // Unless the item data is dynamic, every row whose name contains "促" has
                // fbitReadDigitalScale set to "1", provided that column exists.
                for (int i = 0; i < objFormRetail.ItemData.Rows.Count; i++)
                {
                    if (objFormRetail.ItemData.Columns.Contains("fbitReadDigitalScale")
                         && UFIDA.Retail.Common.Tools.GetStringColumnValue(objFormRetail.ItemData.Rows[i]["fchrItemName"]).Contains("促"))
                    {
                        objFormRetail.ItemData.Rows[i]["fbitReadDigitalScale"] = "1";
                    }
                }
            }
        }
    }
  
}
