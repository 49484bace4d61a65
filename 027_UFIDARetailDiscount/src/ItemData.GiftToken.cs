/*
 * Gift-token handling for the sale lines: tokens are kept in two Hashtables keyed by token ID, one
 * for tokens with an add-money amount above 0 and one for the rest. IsAddGiftToken and
 * SetGiftTokenInsert both look for the first token whose GiftTokenQuantity exceeds GiftTokenCount,
 * and SetGiftTokenRef then limits the reference control to that token's item-range SQL.
 * CheckLargessesForSave chains the gift and token quantity checks before saving. The stock methods
 * compare a row's stock with the quantity already taken by other rows, stored in the optional
 * flotUseQuantity column.
 */
using System;
using System.Collections;
using System.Data;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 零售明细：赠券管理器（与赠品管理器对应），以及整单的赠品、赠券保存检查和可用量计算
    /// </summary>
    public partial class ItemData : DataTable
    {
        #region 赠券管理器
        /// <summary>
        /// 写入一张赠券：加钱的放在加钱表，其余放在不加钱表
        /// </summary>
        public ModelGiftToken WriteGiftToken
        {
            set
            {
                // Only a positive GiftTokenAddMoney goes to the add-money table, so a zero or
                // negative amount is treated as a no-money token. Hashtable.Add throws when the ID
                // is already in that table. The two tables are checked separately, so one ID
                // written with different amounts can end up in both.
                if (value.GiftTokenAddMoney > 0)
                {
                    hashGiftTokenAddMoney.Add(value.GiftTokenID, value);
                }
                else
                {
                    hashGiftTokenNoMoney.Add(value.GiftTokenID, value);
                }
            }
        }

        /// <summary>
        /// 替换已记录的同一赠券
        /// </summary>
        public ModelGiftToken UpdateGiftToken
        {
            set
            {
                // The add-money table is checked first. An ID in neither table is ignored. A token
                // stays in its original table even if the new value's GiftTokenAddMoney would have
                // sorted it into the other one.
                if (hashGiftTokenAddMoney.Contains(value.GiftTokenID))
                {
                    hashGiftTokenAddMoney[value.GiftTokenID] = value;
                }
                else if (hashGiftTokenNoMoney.Contains(value.GiftTokenID))
                {
                    hashGiftTokenNoMoney[value.GiftTokenID] = value;
                }
            }
        }

        /// <summary>
        /// 所有赠券ID集合
        /// </summary>
        public ArrayList AllGiftTokenID
        {
            get
            {
                // Add-money IDs come before no-money IDs, but within each table the order follows
                // Hashtable enumeration and is not the insertion order.
                ArrayList strIDs = new ArrayList();
                foreach (string id in hashGiftTokenAddMoney.Keys)
                {
                    strIDs.Add(id);
                }
                foreach (string id in hashGiftTokenNoMoney.Keys)
                {
                    strIDs.Add(id);
                }
                return strIDs;
            }
        }

        /// <summary>
        /// 是否还需录入赠券商品
        /// </summary>
        public bool IsAddGiftToken
        {
            get
            {
                // The add-money tokens are checked before the no-money ones, which is the reverse
                // of the order SetGiftTokenInsert uses. On the first token still owing items,
                // SelecteGuidRow is called with Count before returning true.
                foreach (object objIndex in hashGiftTokenAddMoney.Values)
                {
                    ModelGiftToken objModelGiftToken = (ModelGiftToken)objIndex;
                    if (objModelGiftToken.GiftTokenQuantity > objModelGiftToken.GiftTokenCount)
                    {
                        SelecteGuidRow(Count);
                        return true;
                    }
                }
                foreach (object objIndex in hashGiftTokenNoMoney.Values)
                {
                    ModelGiftToken objModelGiftToken = (ModelGiftToken)objIndex;
                    if (objModelGiftToken.GiftTokenQuantity > objModelGiftToken.GiftTokenCount)
                    {
                        SelecteGuidRow(Count);
                        return true;
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// 设置赠券商品的录入：参照限定在下一张未录完的赠券范围内。不加钱的直接录入；
        /// 加钱的先询问收银员，拒绝时该赠券视为录完，再找下一张。没有未录完的赠券时恢复普通录入。
        /// </summary>
        public bool SetGiftTokenInsert()
        {
            // No-money tokens are served first and need no confirmation. Each call returns after
            // configuring at most one token.
            foreach (object objIndex in hashGiftTokenNoMoney.Keys)
            {
                ModelGiftToken objGiftToken = (ModelGiftToken)hashGiftTokenNoMoney[objIndex.ToString()];
                if (objGiftToken.GiftTokenQuantity > objGiftToken.GiftTokenCount)
                {
                    SetGiftTokenRef(objGiftToken);
                    return true;
                }
            }
            foreach (object objIndex in hashGiftTokenAddMoney.Keys)
            {
                ModelGiftToken objGiftToken = (ModelGiftToken)hashGiftTokenAddMoney[objIndex.ToString()];
                if (objGiftToken.GiftTokenQuantity > objGiftToken.GiftTokenCount)
                {
                    // A token with some items already entered (GiftTokenCount above 0) is not
                    // asked about again. Only an untouched token triggers the add-money question,
                    // shown with the amount and quantity formatted by the system money and
                    // quantity formats.
                    if (objGiftToken.GiftTokenCount > 0
                        || MessageBox("促销活动", "ZXHD0006",
                            objGiftToken.GiftTokenAddMoney.ToString(SysPara.FormatMoney()),
                            objGiftToken.GiftTokenQuantity.ToString(SysPara.FormatQuantity())).Equals(DialogResult.Yes))
                    {
                        SetGiftTokenRef(objGiftToken);
                        return true;
                    }
                    // 不要加钱换购：把剩余数量记为已录
                    objGiftToken.GiftTokenCount = objGiftToken.GiftTokenQuantity - objGiftToken.GiftTokenCount;
                    return SetGiftTokenInsert();
                }
            }
            // Reached when every token in both tables is fully entered or declined. The reference
            // control goes back to normal item entry and false tells the caller there is nothing
            // left to enter.
            ResetRefItem();
            return false;
        }

        private void SetGiftTokenRef(ModelGiftToken objGiftToken)
        {
            XmlDocument xmldocument = new XmlDocument();
            RefControl.RefName = "";
            RefControl.BackText = UFIDA_Retail_Discount.RES_STR_INFO_0024;
            // The template XML is loaded with an empty ParentCondition, which is then replaced by
            // the token's range SQL before InitControl reads the element. Setting it after
            // InitControl would have no effect on the control.
            xmldocument.LoadXml(@"<Data><ShowIcon Value='true'/><Template Value='Ref_BarCodeForSale'/><ParentCondition Value='' /></Data>");
            xmldocument.DocumentElement.SelectSingleNode("/Data/ParentCondition").Attributes["Value"].Value =
                objGiftToken.GiftTokenAreaSQL;
            RefControl.InitControl(xmldocument.DocumentElement);
            RefControl.ShowIcon = true;
            RefControl.ShowBtnClear = false;
            // The same range SQL is also kept in ItemRangeSQL, and the token ID is stored in
            // RefControl.Tag so the entered item can be tied to this token.
            ItemRangeSQL = objGiftToken.GiftTokenAreaSQL;
            RefControl.Tag = objGiftToken.GiftTokenID;
            RefControl.Focus();
        }
        #endregion

        #region 保存检查
        /// <summary>
        /// 保存前赠品、赠券都已按数录入：赠品数量不少于应赠（IsLargessesQuantity）、
        /// 赠券数量不超过应赠（IsGiftTokenQuantity），且没有还要录入的。
        /// </summary>
        public bool CheckLargessesForSave
        {
            get
            {
                // The checks run in order and stop at the first failure. Only the last check shows
                // its message here. The two quantity properties are expected to report their own
                // failures.
                if (!IsLargessesQuantity)
                {
                    return false;
                }
                if (!IsGiftTokenQuantity)
                {
                    return false;
                }
                if (SaveCheckAddLargesses)
                {
                    MessageBox("保存单据", "BCDJ0005");
                    return false;
                }
                return true;
            }
        }
        #endregion

        #region 可用量
        /// <summary>
        /// 主件数量判断（flotUseQuantity 为商品已销售未出库的占用量）。mode 0：返回现存量减去占用量与本行数量后的余量，
        /// 小于0表示不足；mode 1：同时把行的占用量刷新为数据库中的值。
        /// </summary>
        public double DoMainQuantityJudge(int mode, DataRow row, bool isNewItem, int rowIndex)
        {
            // Without the usage column, 0 is returned, which the caller reads as "not short",
            // since only a negative result means insufficient stock.
            if (!row.Table.Columns.Contains("flotUseQuantity"))
            {
                return 0;
            }
            double saleQuantity = 0;
            double quantity = 0;
            string rowNo = "";
            // RowsStocks returns the stock and fills quantity (this row's quantity) through the
            // ref parameters. saleQuantity and rowNo are filled but not used here.
            double stock = DiscountData.RowsStocks(row, ref saleQuantity, ref quantity, ref rowNo, false);
            double used = BusinessHelper.GetUseQuantity(row);
            if (mode == 1)
            {
                row["flotUseQuantity"] = used;
            }
            // Worked example: stock 10, used 3 and quantity 4 give 3 left. With quantity 12 the
            // result is -5, which means short. Any mode other than 1 only computes and never
            // writes the row.
            return stock - used - quantity;
        }

        /// <summary>
        /// 设置行的占用量：系统可用量加取整差额，减去同商品其它行已占用的数量（useQuantity），不小于0
        /// </summary>
        public void SetCanUsedDiscountQuantity(DataRow row, int excess, decimal serverAvailable, string useQuantity, int mode, bool isDelete)
        {
            if (!row.Table.Columns.Contains("flotUseQuantity"))
            {
                return;
            }
            // Worked example: serverAvailable 5, excess 1 and useQuantity "2" give 4. If
            // useQuantity is "8" the result is -2, which is stored as 0.
            decimal used = serverAvailable + excess - Tools.GetDecColumnValue(useQuantity);
            row["flotUseQuantity"] = used < 0 ? 0 : used;
        }
        #endregion
    }
}
