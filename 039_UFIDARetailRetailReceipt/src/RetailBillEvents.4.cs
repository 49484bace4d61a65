/*
 * Validates a retail bill before it is saved (saveType 1) or held (saveType 0), and clears the
 * form afterwards. SaveDistinguish is the main gate: it runs checks in a fixed order (e-commerce
 * order state, empty bill, store setup, presell restrictions, owed-goods mixing, promotion
 * re-pricing, negative totals or point-paid return matching, gift checks, stock, return quantity
 * limits, user-defined header fields, shipping details, employee assignment), and then records the
 * save type on the DataSet. SaveLargessGiftTokenDistinguish and CancelDiscount support the
 * promotion part of that chain. SavaeSysControl and SaveDistinguish can raise the operator's
 * return or negative-total flags in SysPara after an authorising dialog and set
 * ItemData.IsSetAllowReturn. DoClearReceipt sees that flag and reloads the flags from the Operator
 * table.
 */
using System;
using System.Windows.Forms;
using System.Collections;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Common;
using System.Data;
using UFIDA.Retail.BankPosInterface;
using System.Text;
using System.Reflection;
namespace UFIDA.Retail.RetailReceipt
{
    public partial class RetailBillEvents
    {
        #region 保存单据
        /// <summary>
        /// 其他数据库保存前辨别
        /// 退货、暂存、保存、多券保存检查、检查
        /// </summary>
        /// <returns></returns>
        private bool SaveDistinguish(ref ItemData objItemData, ref ModelRetailVouch modelRV, int saveType)
        {

            // Holds the outcome of the later, chained checks. The earlier checks return false
            // directly instead of using it.
            bool result = false;
            // Only a hold (0) marks the item data as suspended. Later steps compare against 1 to
            // run the save-only checks, so other values skip both.
            if (saveType == 0) //为挂单,标志为挂起
            {
                objItemData.isSupend = true;
            }
            string ecCode = string.Empty;
            string strSql = string.Empty;
            // Runs the e-commerce order check only when this parameter reads "2" and the return
            // mode is not MustRefer.
            if (Tools.GetStringSysPara("OrderControlCalcItem") == "2" && ItemData.CurReturnType != ReturnType.MustRefer)
            {
                // When an EC order id is present, the voucher is matched by its trade code,
                // otherwise by its order code. In both cases the query looks for a RetailVouch row
                // with fintECState 0 for that code.
                if (!string.IsNullOrEmpty(modelRV.ECOrderID))
                {
                    ecCode = modelRV.ECTradeCode;
                    strSql = @"SELECT 1 FROM RetailVouch WITH(NOLOCK) WHERE fintECState = 0 AND fchrECTradeCode = '" + EscapeSqlText(ecCode) + "'";
                }
                else
                {
                    ecCode = modelRV.ECOrderCode;
                    strSql = @"SELECT 1 FROM RetailVouch WITH(NOLOCK) WHERE fintECState = 0 AND fchrECOrderCode = '" + EscapeSqlText(ecCode) + "'";
                }
                // With an empty code no query runs, so bills without an EC code pass this check.
                if (!string.IsNullOrEmpty(ecCode))
                {
                    object objCheck = SqlAccess.ExecuteScalar(Common.SysPara.ConnectionString, CommandType.Text, strSql);
                    // A null, DBNull or false scalar means no matching row with fintECState 0. The
                    // code is shown in the message and saving stops.
                    if (objCheck == null || objCheck == DBNull.Value || !Tools.GetBoolColumnValue(objCheck))
                    {
                        ItemData.MessageBox("保存单据", "BCDJ0039", ecCode);
                        return false;
                    }
                }
            }
            // An empty bill is refused. The message key differs between save and hold.
            if (objItemData.Count <= 0)
            {
                if (saveType.Equals(1))
                {
                    ItemData.MessageBox("保存单据", "BCDJ0004");
                }
                else
                {
                    ItemData.MessageBox("挂单据", "GDJ0004");
                }
                return false;
            }
            // The store check fails only when the value read for the department id is empty and
            // the store type is one of the two listed values.
            string guid = Tools.GetStringColumnValue(SysPara.GetSysPara("部门ID"));
            string strStoreType = SysPara.GetString("StoreType");
            if ((guid.Equals("")))
            {
                if (strStoreType.Equals("直营店") || strStoreType.Equals("直营专柜"))
                {
                    if (saveType.Equals(1))
                    {
                        ItemData.MessageBox("保存单据", "BCDJ0023");
                    }
                    else
                    {
                        ItemData.MessageBox("挂单据", "GDJ0009");
                    }
                    return false;
                }
            }
            // Presell states 1 and 2 may not carry items for which ExistsCardGiftItem returns
            // true.
            if (objFormRetail.ItemData.PresellState == 1 || objFormRetail.ItemData.PresellState == 2)
            {
                if (ExistsCardGiftItem(objItemData))
                {
                    if (saveType.Equals(1))
                    {
                        ItemData.MessageBox("保存单据", "BCDJ0036");
                    }
                    else
                    {
                        ItemData.MessageBox("挂单据", "GDJ0012");
                    }
                    return false;
                }
            }
            if (modelRV.HasOweCustomer)
            {
                //增加了欠货单，如果有欠货客户商品，不允许有赠品/赠券和储值卡
                DataRow[] drltGiftToken = objItemData.Select("fbitIsGiftToken=1");
                DataRow[] drltStoredCard = objItemData.Select("fbitIsStoredCard=1");
                DataRow[] drlProduct = objItemData.Select("LEN(ISNULL(fchrItemID,'')) > 0 AND fbitIsStoredCard<>1 AND fbitIsGiftToken<>1");

                // The three selections split rows into gift tokens, stored-value cards and
                // ordinary products (a non-empty item id and neither flag). Together the three
                // blocks refuse any mix of two or more groups. For example, one product plus one
                // gift token fails in the first block. A bill made only of stored-value cards
                // passes.
                if (HasRows(drlProduct))
                {
                    if (HasRows(drltGiftToken) || HasRows(drltStoredCard))
                    {
                        ItemData.MessageBox("保存单据", "BCDJ0037");
                        return false;
                    }
                }
                if (HasRows(drltGiftToken))
                {
                    if (HasRows(drlProduct) || HasRows(drltStoredCard))
                    {
                        ItemData.MessageBox("保存单据", "BCDJ0037");
                        return false;
                    }
                }
                if (HasRows(drltStoredCard))
                {
                    if (HasRows(drltGiftToken) || HasRows(drlProduct))
                    {
                        ItemData.MessageBox("保存单据", "BCDJ0037");
                        return false;
                    }
                }

            }
            //促销组合存在
            string strSalePromotionGroup = Tools.GetStringColumnValue(
            objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销组合", "促销组合ID"));
            // When a promotion group id is set, the discount engine is run again under the
            // SalesPromotionGroup name, with IsSaving set to true. A failure resets IsSaving and
            // stops the save. On success IsSaving stays true and is later passed to
            // FormUHSetting.isOnlyPos.
            if (!strSalePromotionGroup.Equals(""))
            {
                // Uses the last row as the discount target. The empty-bill check above guarantees
                // that Count is at least 1 here.
                ModelItem cItem = objItemData[objItemData.Count - 1];
                objFormRetail.ModelDisInfo.DiscountName = "SalesPromotionGroup";
                ModelDiscountInfo modelDiscountInfo = objFormRetail.ModelDisInfo;
                modelDiscountInfo.IsSaving = true;
                bool disResult = objFormRetail.IDiscount.ItemDiscount(ref cItem,
                    ref modelDiscountInfo);
                if (!disResult)
                {
                    objFormRetail.ModelDisInfo.IsSaving = false;
                    return false;
                }
                objFormRetail.UpdateItemPicker(true);

            }
            // For a bill without return items, a negative actual total needs authorisation. On
            // save the user confirms, then an operator dialog must return OK. A hold is refused
            // outright, and the row count is shown.
            if (!objItemData.IsExistBackItem)
            {
                if (objItemData.FactSellMoneyTotal < 0)
                {
                    if (saveType.Equals(1))
                    {
                        if (DialogResult.Yes == ItemData.MessageBox("保存单据", "BCDJ0028"))
                        {
                            frmInputOperator frm = new frmInputOperator(UsingType.ForCanNegative);
                            if (DialogResult.OK != frm.ShowDialog(objFormRetail))
                            {
                                return false;
                            }
                            // Setting this flag makes DoClearReceipt reload the operator's
                            // permission flags from the database when the bill is cleared. The
                            // flag is written only if it is currently off, so an existing
                            // permission is never lowered here.
                            ItemData.IsSetAllowReturn = true;
                            if (!Tools.GetBoolSysPara("fbitAllowNegative"))
                            {
                                SysPara.SetSysPara("fbitAllowNegative", (frm.AllowNegative ? 1 : 0).ToString());
                            }
                        }
                        else
                        {
                            return false;
                        }
                    }
                    else
                    {
                        ItemData.MessageBox("挂单据", "GDJ0007", objItemData.Count.ToString());
                        return false;
                    }
                }
            }
            else
            {
                //原单使用积分抵现时，退货须与原单完全一致
                DataRow[] oReferedItemRow = ((DataTable)objItemData).Select("fchrCoRetailDetailId is not null and fchrCoRetailDetailId<>''");
                // For return rows that reference original detail lines, the first referenced row
                // is used to look up the original voucher's flotPointPay.
                if (oReferedItemRow.Length > 0)
                {
                    strSql = string.Format("select flotPointPay from retailvouch where fchrretailvouchid =(select fchrretailvouchid from retailvouchdetail where fchrretailvouchdetailid='{0}')", EscapeSqlText(oReferedItemRow[0]["fchrCoRetailDetailID"].ToString()));
                    object objflotPointPay = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql);
                    if (objflotPointPay != null && !objflotPointPay.ToString().Equals(""))
                    {
                        double curflotPointPay = Convert.ToDouble(objflotPointPay);
                        // When the original bill used points, the return must cover every original
                        // line. The row counts must be equal, and each matched line's quantity and
                        // money must equal the absolute value of the return row, rounded through
                        // the configured format. For example, if that format keeps two decimals, a
                        // return quantity of -2.004 becomes 2 and matches an original of 2.
                        if ((curflotPointPay != 0))
                        {
                            strSql = string.Format("select * from retailvouchDetail where fchrRetailvouchid=(select fchrretailvouchid from retailvouchdetail where fchrretailvouchdetailid='{0}')", EscapeSqlText(oReferedItemRow[0]["fchrCoRetailDetailID"].ToString()));
                            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                            if (dt.Rows.Count != oReferedItemRow.Length)
                            {
                                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0334);
                                return false;
                            }
                            else
                            {
                                for (int i = 0; i < dt.Rows.Count; i++)
                                {
                                    for (int k = 0; k < oReferedItemRow.Length; k++)
                                    {
                                        // string.Equals(object) is true only when the cell holds a
                                        // string with the same text, so the lines are paired by
                                        // detail id.
                                        if (dt.Rows[i]["fchrRetailVouchDetailID"].ToString().Equals(oReferedItemRow[k]["fchrCoRetailDetailID"]))
                                        {
                                            if (Convert.ToDouble(dt.Rows[i]["flotquantity"]) != Math.Abs(Convert.ToDouble(Convert.ToDouble(oReferedItemRow[k]["flotquantity"]).ToString(SysPara.FormatQuantity()))))
                                            {
                                                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0334);
                                                return false;
                                            }
                                            if (Convert.ToDouble(dt.Rows[i]["flotmoney"]) != Math.Abs(Convert.ToDouble(Convert.ToDouble(oReferedItemRow[k]["flotmoney"]).ToString(SysPara.FormatMoney()))))
                                            {
                                                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0334);
                                                return false;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // The gift and promotion checks run only when the form shows promotions and the
            // voucher is neither a change voucher (IsChangeNo 1) nor an EC order. Otherwise result
            // starts as true.
            if (this.objFormRetail.IsShowSalesPromotion && modelRV.IsChangeNo != 1 && modelRV.IsECOrder != 1)
            {
                bool isSalesPromotionExecuteState = Tools.GetBoolColumnValue(
                    objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
                result = SaveLargessGiftTokenDistinguish(ref  objItemData, isSalesPromotionExecuteState, saveType);
                if (!result)
                {
                    return result;
                }
            }
            else
            {
                result = true;
            }
            // For presell states 3 and 4 with these parameter values, each row's batch and
            // production date is set, and the first failure ends the save.
            if (objFormRetail.ItemData.PresellState == 3 || objFormRetail.ItemData.PresellState == 4)
            {
                if (Tools.GetStringSysPara("OrderControlCalcItem") != "2" && Tools.GetStringSysPara("PreRetailCalcBalance") == "1")
                {
                    for (int i = 0; i <= this.objFormRetail.ItemData.Count; i++)
                    {
                        ModelItem currentRow = this.objFormRetail.ItemData[i];
                        result = this.objFormRetail.setItemBatchProductDate(currentRow, true);
                        if (!result)
                        {
                            return result;
                        }
                    }
                }
            }
            int errorRowIndex = -1;
            // On save, CheckFreeSuccee fills errorRowIndex with the failing row. That row is
            // selected and the current cell moves to its first visible column, because WinForms
            // refuses to make a hidden cell current. InputFreeItems then opens gift entry.
            if (saveType.Equals(1))
            {
                if (result)
                {
                    //检查折扣赠品门店有券赠券数量是否足够
                    result = this.objFormRetail.ItemData.CheckFreeSuccee(false, ref errorRowIndex);
                    if (!result)
                    {
                        this.objFormRetail.myGridView.Rows[errorRowIndex].Selected = true;
                        foreach (DataGridViewColumn item in this.objFormRetail.myGridView.Columns)
                        {
                            if (item.Visible)
                            {
                                this.objFormRetail.myGridView.CurrentCell = this.objFormRetail.myGridView[item.Name, errorRowIndex];
                                break;
                            }
                        }
                        this.InputFreeItems();
                        return result;
                    }
                }
            }
            // The item existence check runs only on save and only if everything before it passed.
            if (saveType.Equals(1)) //保存
            {
                if (result) //单品信息有效
                {
                    result = objFormRetail.ItemData.IsItemExist;
                }
            }
            // The stock check runs only after the item existence check succeeded, so each
            // save-only check depends on the one before.
            if (saveType.Equals(1)) //保存单据
            {
                if (result)  //商品存在
                {
                    //检查商品库存！
                    result = DiscountData.CheckRowsStocks(objFormRetail.ItemData);
                }
            }
            // A failure recorded in result rolls back the sales promotion. Failures that returned
            // early above skip this rollback.
            if (!result)
            {
                CancelSalesPromotion(ref objItemData);
            }
            if (result)
            {
                // Rows with a DBNull reference are excluded here, and rows with an empty string
                // are skipped in the loop. All remaining referenced rows are checked in one T-SQL
                // batch sent in a single round trip.
                DataRow[] ous = ((DataTable)objFormRetail.ItemData).Select("fchrCoRetailDetailID IS NOT NULL");
                if (ous != null && ous.Length > 0)
                {
                    bool hasSearch = false;
                    StringBuilder sqlString = new StringBuilder();
                    sqlString.Append("DECLARE @count INT SET @count = 0");
                    sqlString.Append("DECLARE @itemname NVARCHAR(100) ");
                    sqlString.Append("DECLARE @itemSUM FLOAT ");
                    sqlString.Append("DECLARE @itemNewSUM FLOAT ");
                    sqlString.Append("DECLARE @itemOldSUM FLOAT ");
                    sqlString.Append("DECLARE @itemSUMed FLOAT ");
                    foreach (DataRow dr in ous)
                    {
                        if (!string.IsNullOrEmpty(dr["fchrCoRetailDetailID"].ToString()))
                        {
                            // hasSearch stops an empty batch from being sent when every reference
                            // was an empty string.
                            hasSearch = true;
                            sqlString.AppendFormat("SET @itemname='{0}';SET @itemSUM=0;SET @itemNewSUM={1};", EscapeSqlText(dr["fchrItemName"].ToString()),
                                Math.Abs(Tools.GetDblColumnValue(dr["flotQuantity"])));
                            // The remaining returnable quantity is |original qty| minus the summed
                            // |qty| already returned against that detail by other vouchers.
                            // Vouchers whose retail date equals their modify time (nulls count as
                            // 1900-01-01) are excluded, and so is the current voucher code when
                            // one is set. @count becomes 1 only when the remainder is below this
                            // row's quantity. Without earlier returns the join yields no row, so
                            // nothing is flagged.
                            sqlString.AppendFormat(@"SELECT @count=1,@itemSUM=ABS(A.flotquantity)-ABS(b.flotquantity),@itemOldSUM=ABS(A.flotquantity),@itemSUMed=ABS(b.flotquantity)
                                        FROM (SELECT (flotquantity) AS flotquantity,fchrretailvouchdetailid as id FROM RetailVouchDetail WITH(NOLOCK)
                                        where fchrretailvouchdetailid ='{0}' ) A,
                                        (SELECT sum(ABS(flotquantity)) as flotquantity,fchrCoRetailDetailID as id  FROM RetailVouchDetail WITH(NOLOCK) LEFT JOIN RetailVouch WITH(NOLOCK) ON RetailVouchDetail.fchrRetailVouchID = RetailVouch.fchrRetailVouchID
                                        where fchrcoretaildetailid ='{0}' and ISNULL(RetailVouch.fchrRetailDate,CONVERT(datetime, '19000101', 112)) <> ISNULL(RetailVouch.fdtmModifyTime,CONVERT(datetime, '19000101', 112))  {2}  group by fchrCoRetailDetailID)B
                                        WHERE A.id = B.id and ABS(A.flotquantity)-ABS(b.flotquantity) <ABS({1});", EscapeSqlText(dr["fchrCoRetailDetailID"].ToString()), dr["flotquantity"].ToString(), string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.Code) ? "" : (" AND RetailVouch.fchrCode!='" + EscapeSqlText(objFormRetail.ModelRetailVouch.Code) + "'"));
                            // Worked case: original 5, already returned 3, so the remainder is 2.
                            // A return of -3 gives 3 > 2, so the error row is selected with OldSum
                            // 5 and Sumed 3, and RETURN ends the batch at the first offending
                            // item.
                            sqlString.AppendFormat(@"IF(@count=1 AND @itemNewSUM>@itemSUM) BEGIN SELECT @itemname as ItemName,@itemSUM as LastQuantity,@itemOldSUM OldSum,@itemSUMed Sumed,'error' RETURN END;");
                        }
                    }
                    if (hasSearch)
                    {
                        DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlString.ToString());
                        // Any returned row means a quantity exceeds what is still returnable. The
                        // message shows the item name, the original quantity and the quantity
                        // already returned.
                        if (dt != null && dt.Rows.Count > 0)
                        {
                            ItemData.MessageBox("保存单据", "BCDJ0031", dt.Rows[0]["ItemName"].ToString(),dt.Rows[0]["OldSum"].ToString(),dt.Rows[0]["Sumed"].ToString());
                            return false;
                        }
                    }
                } 
            }

            // The remaining steps run only on a successful save. They make sure the required
            // header fields are filled in through the FormUHSetting dialog.
            if (saveType == 1)  //保存
            {
                if (result)
                {

                    #region 保存时用户自定义

                    FormUHSetting formUHSetting = new FormUHSetting();
                    formUHSetting.IsSavingCheck = true;
                    formUHSetting.formRetail = objFormRetail;
                    formUHSetting.isOnlyPos = objFormRetail.ModelDisInfo.IsSaving;
                    formUHSetting.itemData = objFormRetail.ItemData;
                    formUHSetting.PresellState = objFormRetail.ItemData.PresellState;
                    // The dialog receives the grid's current row as its parent row, so RowIndex
                    // must point to an existing row.
                    DataRow ParentRow = ((DataTable)objFormRetail.ItemData).Rows[objFormRetail.RowIndex];
                    formUHSetting.ParentRow = ParentRow;
                    DataTable UDBases = null;
                    // Required user-defined header fields are checked only for presell states
                    // below 3, and not when every row is a referenced return.
                    if (objItemData.PresellState < 3 && !objFormRetail.ItemData.IsAllReferBackItem)
                    {
                        string strSql1 = "select fbitInput,fchrItem,fchrDicDbName from RMUserDefBase where fchrClass='单据头' and fbitUsed=1 and fbitInput=1";
                        UDBases = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql1);

                        if (UDBases != null)
                        {
                            foreach (DataRow row in UDBases.Rows)
                            {
                                // The property name is built by removing the substrings fchr,
                                // flot, fdtm and fint anywhere in the column name and uppercasing
                                // the rest. For example, fchrAbc becomes ABC. GetProperty is
                                // case-sensitive, so only uppercase property names match, and
                                // fields without a matching property are skipped.
                                PropertyInfo propertyIn = objFormRetail.ModelRetailVouch.GetType().GetProperty(Tools.GetStringColumnValue(row["fchrDicDbName"]).Replace("fchr", "").Replace("flot", "").Replace("fdtm", "").Replace("fint", "").ToUpper());
                                if (propertyIn != null)
                                {
                                    object value1 = propertyIn.GetValue(objFormRetail.ModelRetailVouch, null);
                                    if (value1 == null || value1.ToString().Equals(""))
                                    {
                                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0063, Tools.GetStringColumnValue(row["fchrItem"])));
                                        // Each empty required field shows a message and opens the
                                        // dialog. Cancelling it, or InitForm returning false,
                                        // stops the save.
                                        if (!formUHSetting.InitForm() || DialogResult.Cancel == formUHSetting.ShowDialog(objFormRetail))
                                        {
                                            return false;
                                        }
                                    }
                                }
                            }

                        }
                    }
                    // When the InputSaleType parameter is on, the sale type is required for
                    // ordinary sales (presell below 3, not a MustRefer return). It is requested
                    // through a new dialog instance.
                    if (objItemData.PresellState < 3 && !((objFormRetail.CurReturnType)).ToString().Equals("MustRefer"))
                    {
                        bool isInputSaleType = Tools.GetBoolSysPara("InputSaleType");
                        if (objFormRetail.ModelRetailVouch.SaleTypeCode == null || objFormRetail.ModelRetailVouch.SaleTypeCode.Equals(""))
                        {
                            if (isInputSaleType)
                            {
                                if (result && objFormRetail.ItemData.PresellState != 3 && objFormRetail.ItemData.PresellState != 5 && !objFormRetail.ItemData.IsAllReferBackItem)
                                {
                                    formUHSetting = new FormUHSetting();
                                    formUHSetting.IsSavingCheck = true;
                                    formUHSetting.formRetail = objFormRetail;
                                    formUHSetting.isOnlyPos = objFormRetail.ModelDisInfo.IsSaving;
                                    formUHSetting.itemData = objFormRetail.ItemData;
                                    formUHSetting.PresellState = objFormRetail.ItemData.PresellState;
                                    ParentRow = ((DataTable)objFormRetail.ItemData).Rows[objFormRetail.RowIndex];
                                    formUHSetting.ParentRow = ParentRow;
                                    RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0294);
                                    if (!formUHSetting.InitForm() || DialogResult.Cancel == formUHSetting.ShowDialog(objFormRetail))
                                    {
                                        return false;
                                    }
                                }
                            }
                        }
                    }
                    //发货或快递方式为空
                    if (objFormRetail.CurReturnType != ReturnType.MustRefer)
                    {
                        // The shipping check is skipped under the DRP860 back system when the
                        // voucher has a DRP EC order id but no EC order id.
                        if (!(SysPara.IsBackSystemDRP860() && !string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.DRPECOrderID) && string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.ECOrderID)))
                        {
                            // Without a pickup code, the dialog opens when an EC order lacks the
                            // express name or code, or when exactly one of the two is filled. For
                            // example, a name with no code opens it, while both empty on a non-EC
                            // bill passes.
                            if (string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.PickupCode) &&
                                ((objFormRetail.ModelRetailVouch.IsECOrder == 1 && string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.EXPRESSNAME)) ||
                                (objFormRetail.ModelRetailVouch.IsECOrder == 1 && string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.EXPRESSCODE)) ||
                                string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.EXPRESSNAME) && !string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.EXPRESSCODE) ||
                                !string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.EXPRESSNAME) && string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.EXPRESSCODE)))
                            {
                                formUHSetting = new FormUHSetting();
                                formUHSetting.IsSavingCheck = true;
                                formUHSetting.formRetail = objFormRetail;
                                formUHSetting.isOnlyPos = objFormRetail.ModelDisInfo.IsSaving;
                                formUHSetting.itemData = objFormRetail.ItemData;
                                formUHSetting.PresellState = objFormRetail.ItemData.PresellState;
                                ParentRow = ((DataTable)objFormRetail.ItemData).Rows[objFormRetail.RowIndex];
                                formUHSetting.ParentRow = ParentRow;
                                RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0379);
                                if (!formUHSetting.InitForm() || DialogResult.Cancel == formUHSetting.ShowDialog(objFormRetail))
                                {
                                    return false;
                                }
                            }
                        }
                    }

                    #endregion
                }
            }
            // Presell state 3, or state 1 with an abnormal profit destination, needs an employee
            // on every row that has an item id.
            if (objFormRetail.ItemData.PresellState == 3 || (objFormRetail.ItemData.PresellState == 1 && objFormRetail.ModelRetailVouch.ProfitTo == (int)ProfitType.Abnormal))
            {
                //判断是否有导购员信息
                for (int i = 0; i < ((DataTable)objFormRetail.ItemData).Rows.Count; i++)
                {
                    if (!string.IsNullOrEmpty(((DataTable)objFormRetail.ItemData).Rows[i]["fchrItemID"].ToString()) &&
                    string.IsNullOrEmpty(((DataTable)objFormRetail.ItemData).Rows[i]["fchrEmployeeID"].ToString()))
                    {
                        // The first row without an employee is reported 1-based. The grid keeps
                        // the current column, moves to that row, and opens employee input, so a
                        // current cell must exist here.
                        ItemData.MessageBox("保存单据", "BCDJ0029", (i + 1).ToString());
                        //让单据定位到选定的导购员列
                        int currentColumnIndex = objFormRetail.myGridView.CurrentCell.ColumnIndex;
                        objFormRetail.myGridView.Rows[i].Selected = true;
                        objFormRetail.myGridView.CurrentCell = objFormRetail.myGridView.Rows[i].Cells[currentColumnIndex];
                        this.InputEmployee();
                        return false;
                    }
                }
            }
            //记录是保存还是挂单
            if (objItemData.DataSet != null)
            {
                // The save type is stored under TempSave so later code can tell a save from a
                // hold. PropertyCollection.Add throws on a duplicate key, so an existing entry is
                // overwritten instead.
                if (!objItemData.DataSet.ExtendedProperties.Contains("TempSave"))
                {
                    objItemData.DataSet.ExtendedProperties.Add("TempSave", saveType);
                }
                else
                {
                    objItemData.DataSet.ExtendedProperties["TempSave"] = saveType;
                }
            }
            //订货维修单保存项判断
            if (objFormRetail.ItemData.PresellState > 0)
            {
                // For presell state 1, a planned shipment date earlier than the repair bill date
                // sets result to false without returning early. TempSave has already been recorded
                // at this point.
                DateTime repairBillDate = this.objFormRetail.ItemData.RepairBillDate;
                if (this.objFormRetail.ItemData.PresellState == 1)
                {
                    if (Convert.ToDateTime(this.objFormRetail.ItemData.PlanShipmentDate).CompareTo(repairBillDate) < 0)
                    {
                        ItemData.MessageBox("预订", "YD0036", repairBillDate.ToString(SysPara.FormatDateTime()));
                        result = false;
                    }
                }
            }
            return result;
        }
        #region 判断行集是否有内容
        private bool HasRows(DataRow[] dr)
        {
            // Treats null and zero-length arrays the same, so callers can pass DataTable.Select
            // results without checking them first.
            if (dr != null && dr.Length > 0)
            {
                return true;
            }
            return false;
        }
        #endregion
        /// <summary>
        /// SQL字符串常量中的单引号转义
        /// </summary>
        private static string EscapeSqlText(string value)
        {
            // Doubles each single quote so the value can sit inside a T-SQL string literal, for
            // example a'b becomes a''b. Null stays null, and string concatenation then inserts
            // nothing.
            return value == null ? null : value.Replace("'", "''");
        }
        /// <summary>
        /// 试算优惠以后保存
        /// 保存前操作
        /// </summary>
        /// <returns></returns>
        private bool SaveLargessGiftTokenDistinguish(ref ItemData objItemData, bool isSalesPromotionExecuteState, int saveType)
        {
            // 如果是保存则对赠品赠券是否满足销售活动的要求进行检查
            if (saveType.Equals(1) && !CheckMustBeExecForSave(ref objItemData))
            {
                // On save, gift items and tokens must meet the promotion requirements first. A
                // hold skips this check.
                return false;
            }
            // On save, if the promotion has not run yet it is run once now. A failure cancels any
            // active discount and stops the save.
            if (!isSalesPromotionExecuteState && saveType.Equals(1))
            {
                // 如果没有执行销售活动，则先执行一次
                if (!SaveSalesPromotionOperateBefore(ref objItemData))
                {
                    CancelDiscount();
                    return false;
                }
                // The promotion state is read again after running it. If it is now executing and
                // gift or token selection is still pending, the save stops.
                isSalesPromotionExecuteState = Tools.GetBoolColumnValue(
                    objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
                bool isFreeState = Tools.GetBoolColumnValue(objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销活动", "赠品"));
                bool isFreeGiftTokenState = Tools.GetBoolColumnValue(objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销活动", "赠券"));
                // 执行完销售活动之后判断是否销售活动处于执行的状态
                if (isSalesPromotionExecuteState)
                {
                    // 如果处于执行状态则判断是否是等待执行以及赠品等待执行
                    if (isFreeState || isFreeGiftTokenState)
                    {
                        return false;
                    }
                }

            }
            // 对赠品赠券进行保存检查
            if (!objItemData.CheckLargessesForSave)
            {
                // The gift item and token validation on ItemData must pass for both save and hold.
                return false;
            }

            // 判断是不是只有一个赠券类型，如果多于一个赠券或赠品类型，则不允许保存
            if (objItemData.IsMutilLargessSelect
                && !objFormRetail.refItem.BackText.Equals("") && !objFormRetail.refItem.BackText.Equals("<--请输入赠券"))
            {
                // More than one gift type is refused while the reference item's back text holds an
                // actual entry, meaning neither an empty string nor the token prompt text.
                ItemData.MessageBox("保存单据", "BCDJ0006");
                return false;
            }

            // Each gift item id is validated in turn, and the first failure is returned. Token
            // quantities and then each token id are checked the same way.
            ArrayList LargessesIDs = objItemData.AllLargessesID;
            for (int i = 0; i < LargessesIDs.Count; i++)
            {
                bool result = objItemData.LargessesFree(LargessesIDs[i].ToString());
                if (!result)
                {
                    return result;
                }

            }
            if (!objItemData.IsGiftTokenQuantity)
            {
                return false;
            }
            ArrayList GiftTokenIDs = objItemData.AllGiftTokenID;
            for (int j = 0; j < GiftTokenIDs.Count; j++)
            {
                bool result = objItemData.GiftTokenFree(GiftTokenIDs[j].ToString());
                if (!result)
                {
                    return result;
                }

            }
            return true;
        }


        /// <summary>
        /// 撤消折扣数据
        /// </summary>
        /// <returns></returns>
        private bool CancelDiscount()
        {
            // The state of three discount kinds is read. When several are active, the last
            // assignment wins (card, then scene, then group). For example, if card and group
            // discounts are both active, the group discount is the one offered for reversal.
            bool isVIPCardSalesPromotionExecureState = Tools.GetBoolColumnValue(
                objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("折扣卡", "折扣状态"));
            bool isSceneSalesPromotionExecuteState = Tools.GetBoolColumnValue(
                objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("现场折扣", "折扣状态"));
            bool isGroupSalesPromotionExecureState = Tools.GetBoolColumnValue(
                objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销组合", "折扣状态"));
            string discountType = "";
            string discountName = "";
            bool result = true;
            if (isVIPCardSalesPromotionExecureState)
            {
                discountType = "DiscountCard";
                discountName = "折扣卡";
            }
            if (isSceneSalesPromotionExecuteState)
            {
                discountType = "SceneDiscount";
                discountName = "现场折扣";
            }
            if (isGroupSalesPromotionExecureState)
            {
                discountType = "SalesPromotionGroup";
                discountName = "促销组合";
            }
            // The result is false whenever a discount was active, whatever the user answers. It is
            // true only when none was active.
            if (isVIPCardSalesPromotionExecureState || isSceneSalesPromotionExecuteState ||
                isGroupSalesPromotionExecureState)
            {
                result = false;
                if (ItemData.MessageBox("保存单据", "BCDJ0015", discountName, discountName)
                    .Equals(DialogResult.Yes))
                {
                    // Answering Yes runs the discount engine with the reversal attribute set to
                    // True under the chosen discount name.
                    ModelItem modelItem = objFormRetail.ItemData[-1];

                    IDiscount iDiscount = objFormRetail.IDiscount;
                    ModelDiscountInfo modelDiscountInfo =
                     objFormRetail.ModelDisInfo;
                    modelDiscountInfo.DiscountName = discountType;
                    modelDiscountInfo.SetDisNodeAttributeValue(discountName, "撤消折扣", "True");
                    iDiscount.ItemDiscount(ref modelItem, ref modelDiscountInfo);
                }
            }
            // Saving is allowed again on the promotion node on every path, including when nothing
            // was cancelled.
            objFormRetail.ModelDisInfo.SetDisNodeAttributeValue("促销活动", "允许保存", "True");
            return result;
        }
        /// <summary>
        /// 保存下对相关设置项进行检查
        /// </summary>
        /// <param name="objItemData">录入数据行集</param>
        /// <returns></returns>
        private bool SavaeSysControl(ref ItemData objItemData)
        {
            // The flags are read once at the start. A return permission granted in the first block
            // therefore does not change the negative-total condition below, which still uses the
            // original isAllowReturn value.
            bool isAllowReturn = SysPara.GetBoolean("fbitAllowReturn");
            bool isReturnMustRefer = SysPara.GetBoolean("fbitReturnMustRefer");
            bool isAllowNegative = SysPara.GetBoolean("fbitAllowNegative");

            // 禁止退货且存在退货商品时，需要授权
            if (!isAllowReturn && objItemData.IsExistBackItem)
            {
                // Return items with returns disallowed need confirmation and an authorising
                // operator. The granted AllowReturn value is written to SysPara only if the flag
                // is currently off.
                if (DialogResult.Yes == ItemData.MessageBox("退换货", "THH0012"))
                {
                    frmInputOperator frm = new frmInputOperator(UsingType.ForCanNegative);
                    if (DialogResult.OK != frm.ShowDialog(objFormRetail))
                    {
                        return false;
                    }
                    ItemData.IsSetAllowReturn = true;
                    if (!Tools.GetBoolSysPara("fbitAllowReturn"))
                    {
                        SysPara.SetSysPara("fbitAllowReturn", (frm.AllowReturn ? 1 : 0).ToString());
                    }
                }
                else
                {
                    return false;
                }
            }
            // 如果禁止出现负数
            if (isAllowReturn && !isAllowNegative && objItemData.FactSellMoneyTotal < 0)
            {
                if (DialogResult.Yes == ItemData.MessageBox("保存单据", "BCDJ0028"))
                {
                    frmInputOperator frm = new frmInputOperator(UsingType.ForCanNegative);
                    if (DialogResult.OK != frm.ShowDialog(objFormRetail))
                    {
                        return false;
                    }
                    ItemData.IsSetAllowReturn = true;
                    if (!Tools.GetBoolSysPara("fbitAllowNegative"))
                    {
                        SysPara.SetSysPara("fbitAllowNegative", (frm.AllowNegative ? 1 : 0).ToString());
                    }
                }
                else
                {
                    return false;
                }
            }

            return true;
        }


        #endregion
        /// <summary>
        /// 清除前提示
        /// </summary>
        public void ClearReceipt()
        {
            // Clearing happens only after the user confirms.
            if (DialogResult.Yes == RetailMessageBox.ShowQuestion(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0173))
            {
                DoClearReceipt();
            }
        }

        /// <summary>
        /// 清除单据
        /// </summary>
        public void DoClearReceipt()
        {
            // A new bill is created first. Permission flags are then restored only if an
            // authorisation raised them during this bill.
            objFormRetail.CreateNewBill();

            if (ItemData.IsSetAllowReturn)
            {
                ItemData.IsSetAllowReturn = false;
                string strOperatorID = Tools.GetStringSysPara("操作员ID");
                // The current operator's stored flags are reloaded. fbitReturnMustRefer is
                // restored from the fbitAllowChange column, and nothing changes if no row is
                // found.
                string strSQL = string.Format("SELECT fbitAllowReturn,fbitAllowChange,fbitAllowNegative FROM Operator WHERE  fchrId='{0}'", EscapeSqlText(strOperatorID));
                IDataReader reader = SqlAccess.ExecuteReader(SysPara.ConnectionString, CommandType.Text, strSQL);
                if (null != reader && reader.Read())
                {
                    SysPara.SetSysPara("fbitAllowReturn", reader["fbitAllowReturn"].ToString());
                    SysPara.SetSysPara("fbitReturnMustRefer", reader["fbitAllowChange"].ToString());
                    SysPara.SetSysPara("fbitAllowNegative", reader["fbitAllowNegative"].ToString());
                    reader.Close();
                    reader = null;
                }
            }

            // On touch panels the item range filter is cleared so that the item picker shows all
            // items again.
            if (Tools.GetBoolSysPara("IsTouchPanel"))
            {
                objFormRetail.ItemData.ItemRangeSQL = "";
                objFormRetail.UpdateItemPicker();
            }

            // The VIP display, promotion group query flag, totals, cursor and resume or settle
            // flags are reset so that the next bill starts clean.
            this.FormRetail.VIPCustNameLab.Value = "";
            this.FormRetail.vipCardCodeLab.Value = "";
            this.FormRetail.VIPPoint.Value = "";
            this.FormRetail.vipOperator = null;
            SalesPromotionGroup.IsQueryData = false;
            this.FormRetail.SetStateDiplayTotal();
            this.FormRetail.ShowCursorLocation(false, true);
            IsResumeReceipt = false;
            IsNeedShowSettleMessage = true;
        }



    }
}
