/*
 * This partial class of the ItemData sales-line table does several jobs. It checks whether a line
 * ships from a store other than the current one. It passes qualifying gifts and gift tokens from
 * four hash tables to AddFilter. It builds an empty copy of the column layout and deletes every
 * line of a combination group. It also recalculates one line's prices from its quote price, VIP
 * rate and scene discount before writing the line back through Update. The gift and token methods
 * each start a reference at null and pass it by ref to every AddFilter call they make.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Security.Cryptography;
using UFIDA.Retail.Components;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;


namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 商品销售-行
    /// </summary>
    public partial class ItemData : DataTable
    {
        #region 发货店铺、是否为其他店铺

        /// <summary>
        /// 发货店铺是否为其他店铺
        /// </summary>
        public bool IsForOtherStore
        {
            get
            {
                // Returns true only when a shipment store ID is set and differs from the "StoreId"
                // system parameter, so an empty ID counts as the current store.
                if (String.IsNullOrEmpty(this.ShipementStoreDefineID) == false
                    && this.ShipementStoreDefineID != Tools.GetStringSysPara("StoreId"))
                {
                    return true;
                }
                return false;
            }
        }
        #endregion

        /// <summary>
        /// 门店名称
        /// </summary>
        public string StoreName
        {
            get { return this.strStoreName; }
            set { this.strStoreName = value; }
        }

        /// <summary>
        /// Static, so one value is shared by every ItemData instance.
        /// </summary>
        public static string backID = string.Empty;
        /// <summary>
        /// 初始化赠品区域
        /// 新增功能：满额赠的时候增加了对单到数量的判定，如果返回单据后修改的单据总表头的数量没有满足上线怎不会被重新计算
        /// </summary>
        public bool SetLargessArea()
        {
            // Starts null and is passed by ref to each AddFilter call, so anything AddFilter
            // assigns carries into later calls in both loops.
            URefControl refControl = null;//新建参照
            ModelLargess modelLargess = new ModelLargess();//新建赠品Model
            #region 添加无金额的赠品到赠品区域
            foreach (object key in this.hashLargessNoMoney.Keys)//添加无金额赠品
            {
                modelLargess = (ModelLargess)this.hashLargessNoMoney[key.ToString()];
                // Gifts without money that are already selected are skipped. Unselected ones are
                // added only when LargessQuantity equals LargessCount exactly, so quantity 2 with
                // count 3 is not added.
                if (!modelLargess.IsSelectLargess)
                {
                    if (modelLargess.LargessQuantity == modelLargess.LargessCount)
                    {
                        this.AddFilter(ref refControl, modelLargess.PreferentialQuomodoID, modelLargess.LargessQuantity, 0, 0, modelLargess.LargessQuantity);
                    }
                }
            }
            #endregion
            #region 添加有金额的赠品到赠区域
            foreach (object key in this.hashLargessAddMoney.Keys)
            {
                modelLargess = (ModelLargess)this.hashLargessAddMoney[key.ToString()];
                // Gifts with money have no IsSelectLargess check, only the same exact-equality
                // test.
                if (modelLargess.LargessQuantity == modelLargess.LargessCount)
                {
                    this.AddFilter(ref refControl, modelLargess.PreferentialQuomodoID, modelLargess.LargessQuantity, 0, 0, modelLargess.LargessQuantity);
                }
            }
            #endregion
            // Returns false whether or not any gift was added.
            return false;
        }

        /// <summary>
        /// 初始化代金券
        /// 新增功能：满额赠的时候增加了对单到数量的判定，如果返回单据后修改的单据总表头的数量没有满足上线怎不会被重新计算
        ///修改为支持多次满赠
        /// </summary>
        public void SetGiftTokenArea()
        {
            URefControl refControl = null;//新建参照
            ModelGiftToken modelGiftToken = new ModelGiftToken();//新建代金券Model
            #region 添加无金额的代金券到赠品区域
            foreach (object key in this.hashGiftTokenNoMoney.Keys)//添加无金额赠品
            {
                modelGiftToken = (ModelGiftToken)this.hashGiftTokenNoMoney[key.ToString()];
                // Tokens use <= instead of equality, so quantity 1 against count 2 is still added
                // with quantity 1.
                if (modelGiftToken.GiftTokenQuantity <= modelGiftToken.GiftTokenCount)
                {
                    this.AddFilter(ref refControl, modelGiftToken.PreferentialQuomodoID, modelGiftToken.GiftTokenQuantity, 0, 0, modelGiftToken.GiftTokenQuantity);
                }
            }
            #endregion
            #region 添加有金额的赠品到赠区域
            foreach (object key in this.hashGiftTokenAddMoney.Keys)
            {
                modelGiftToken = (ModelGiftToken)this.hashGiftTokenAddMoney[key.ToString()];
                if (modelGiftToken.GiftTokenQuantity <= modelGiftToken.GiftTokenCount)
                {
                    this.AddFilter(ref refControl, modelGiftToken.PreferentialQuomodoID, modelGiftToken.GiftTokenQuantity, 0, 0, modelGiftToken.GiftTokenQuantity);
                }
            }
            #endregion

        }
        /// <summary>
        /// 克隆ItemData
        /// </summary>
        /// <returns></returns>
        public ItemData CloneItemData()
        {
            ItemData newItemData = new ItemData();
            //先处理列
            for (int i = 0; i < this.Columns.Count; i++)
            {
                // Only the name and type of each column are copied and no rows are copied, so the
                // result is an empty table with the same column names.
                newItemData.Columns.Add(this.Columns[i].ColumnName, this.Columns[i].DataType);
            }
            return newItemData;
        }
        #region 当前行发生了变化
        /// <summary>
        /// 删除整个组合
        /// </summary>
        /// <param name="changeNo">一个组合类的编号</param>
        public bool DeleteChangeNoGroup(string changeNo)
        {
            if (string.IsNullOrEmpty(changeNo))
            {
                return false;
            }
            // Rows are scanned on a copy so that Delete calls on this table cannot change the row
            // set being iterated.
            DataTable tbDataTable = this.Copy();
            for (int i = 0; i < tbDataTable.Rows.Count; i++)
            {
                // Rows match on fchrChangeNo and are removed by the GUID value taken from the
                // copied row.
                if (tbDataTable.Rows[i]["fchrChangeNo"].ToString().Equals(changeNo))
                {
                    this.Delete(tbDataTable.Rows[i]["GUID"].ToString());
                }
            }
            // Returns true even when no row carried the given change number.
            return true;
        }

        /// <summary>
        /// 根据单据行改变设置零售单Model中的其他参数
        /// </summary>
        /// <returns></returns>
        public void ChangeModelItem(int rowIndex)
        {
            // Out-of-range indexes return silently without touching any line.
            if (rowIndex < 0 || rowIndex > this.Count - 1)
            {
                return;
            }
            ModelItem modelItem = this[rowIndex];
            #region 参照数据
            //可自由修改折扣
            if (modelItem.IsReferData && modelItem.Quantity != 0 && modelItem.FactSellMoney == 0)
            {
                // Referenced lines with a nonzero quantity and zero FactSellMoney keep their
                // freely set discount and are not recalculated.
                return;
            }
            #endregion
            //判断是否选赠
            if (modelItem.IsLargess)
            {
                return;
            }
            //判断是否代金
            if (modelItem.IsReferData && modelItem.IsGiftToken)
            {
                return;
            }

            #region 组合、电商订单
            if (!modelItem.IsPromotionGroup && !modelItem.IsECOrder)
            {
                // Example: QuotePrice 50 and Quantity 2 give DisUnitPrice 50 and FactSellMoney 100
                // before the VIP and scene steps.
                modelItem.FactSellMoney = modelItem.Quantity * modelItem.QuotePrice;
                modelItem.DisUnitPrice = modelItem.QuotePrice;
                //新增功能：计算会员应付以及优惠是添加参数
                modelItem.SalesPromotionPrice = modelItem.DisUnitPrice;
                modelItem.FactSellMoney = modelItem.Quantity * modelItem.DisUnitPrice;
                //如果是会员商品
                if (modelItem.ModelVIP.IsVIP)
                {
                    // With a VIP rate of 90 the price becomes 45, and FactSellMoney becomes 90.
                    modelItem.DisUnitPrice = modelItem.QuotePrice * modelItem.ModelVIP.VipDiscountRate / 100;
                    //新增功能：计算会员应付以及优惠是添加参数
                    modelItem.SalesPromotionPrice = modelItem.DisUnitPrice;
                    modelItem.FactSellMoney = modelItem.Quantity * modelItem.DisUnitPrice;
                    // The VIP discount is the gap between AccountReceivable and the newly computed
                    // FactSellMoney.
                    modelItem.ModelVIP.VipDiscountMoney = modelItem.AccountReceivable - modelItem.FactSellMoney;
                }

                if (modelItem.IsSceneDiscount)
                {
                    // The scene discount also starts from QuotePrice, not from the VIP price, so
                    // it replaces the VIP result instead of compounding it. A rate of 80 gives 40
                    // per unit and 80 in total.
                    modelItem.DisUnitPrice = modelItem.QuotePrice * modelItem.SceneDiscountRate / 100;
                    modelItem.SalesPromotionPrice = modelItem.DisUnitPrice;
                    modelItem.FactSellMoney = modelItem.Quantity * modelItem.DisUnitPrice;
                    modelItem.SceneDiscountMoney = modelItem.AccountReceivable - modelItem.FactSellMoney;
                }
            }
            #endregion
            // Combination-group and e-commerce order lines skip the price steps but are still
            // written back here.
            this.Update(modelItem, rowIndex);
        }
        #endregion



        /// <summary>
        /// 控制带负数销售
        /// </summary>
        private static bool blSaleState = true;
        #region  是否允许退货
        /// <summary>
        /// 控制是否可以退货
        /// </summary>
        private static string templateName = "";
        /// <summary>
        /// Static flag shared by all instances, starting false.
        /// </summary>
        private static bool isSetAllowReturn = false;


        /// <summary>
        /// Groups one full-amount gift rule: its amount, its total count, the count already given
        /// and its promotion detail ID.
        /// </summary>
        public class LargessCounter
        {
            public double dPrice;//满额赠的金额
            public double dTotalCount;//满额赠的总数
            public double dCount;//已赠送数量
            public string strPPDetailID;//满额赠的促销详细ID
        }

        /// <summary>
        /// Pairs an expression string with the price level it applies to.
        /// </summary>
        private class PriceCompare
        {
            public string strExpression;//表达式
            public double dPrice;//具体的价位
        }
        #endregion
    }
}
