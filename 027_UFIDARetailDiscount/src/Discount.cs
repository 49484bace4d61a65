/*
 * Routes discount requests by name to a concrete IDiscount and defines promotion-rule handlers
 * built on the same interfaces. Discount picks a handler from one of its eight factory fields
 * using the DiscountName carried in ModelDiscountInfo and stores it in the shared objIDiscount
 * field. It then forwards each call with the same ref arguments, returning false when no handler
 * has been picked. GiftMNLowerLimit and DisMoneyNLowerLimitAddN narrow the sale to the items a
 * promotion mode covers and fill a ModelPreferentialQuomodoDetail through
 * Utility.QuomodoDetailOperate; each then records a True/False judgement on the discount info or
 * posts gift tokens or a money discount. The two Create classes hand out one handler instance per
 * exact type from a list held by their base class, and the remaining interfaces declare the
 * operations these handlers implement.
 */
using System;
using UFIDA.Retail.Business.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 类名：	Discount
    /// 时间：	2011-04-1 
    /// 说明：   
    /// </summary>		
    public class Discount : IDiscount
    {
        /// <summary>
        /// Handler chosen by the most recent SetIDiscountByType call, shared by all public methods;
        /// each of them sets it immediately before reading it, and it stays null until a recognised
        /// name has been seen.
        /// </summary>
        private IDiscount objIDiscount = null;

        /// <summary>
        /// One factory per supported discount name; SetIDiscountByType asks the matching one for a
        /// handler on every call, not just the first.
        /// </summary>
        private IDiscountCreate objSalesPromotion = new SalesPromotionCreate();       //商场优惠
        private IDiscountCreate objSceneDiscount = new SceneDiscountCreate();         //场景优惠
        private IDiscountCreate objDiscountCard = new DiscountCardCreate();           //优惠卡
        private IDiscountCreate objVIPDiscount = new VIPDiscountCreate();             //VIP折扣
        private IDiscountCreate objSalesPromotionGroup = new SalesPromotionGroupCreate();             //商品组合促销
        private IDiscountCreate objModifyUnitPrice = new ModifyUnitPriceCreate();             //修改单价
        private IDiscountCreate objModifyQuantity = new ModifyQuantityCreate();             //修改数量
        private IDiscountCreate objEffaceMoney = new EffaceMoneyCreate();             //抹零

        public Discount()
        {
        }

        /// <summary>
        /// 根据优惠类型获取具体的优惠处理。
        /// DiscountName优惠类型
        /// </summary>
        /// <param name="DiscountName"></param>
        private void SetIDiscountByType(string DiscountName)
        {
            // Names must match exactly and case-sensitively. For a name with no case, the default
            // branch leaves objIDiscount unchanged: it is still null before any match, but after a
            // match it keeps the handler from the earlier call.
            switch (DiscountName)
            {
                #region 促销活动
                //促销活动
                case "SalesPromotion":
                    objIDiscount = objSalesPromotion.CreateDiscount();
                    break;
                #endregion

                #region 场景折扣
                case "SceneDiscount":
                    objIDiscount = objSceneDiscount.CreateDiscount();
                    break;
                #endregion

                #region 折扣卡
                case "DiscountCard":
                    objIDiscount = objDiscountCard.CreateDiscount();
                    break;
                #endregion

                #region VIP折扣
                case "VIPDiscount":
                    objIDiscount = objVIPDiscount.CreateDiscount();
                    break;
                #endregion

                #region 商品组合促销
                case "SalesPromotionGroup":
                    objIDiscount = objSalesPromotionGroup.CreateDiscount();
                    break;
                #endregion

                #region 修改单价
                //修改单价
                case "ModifyUnitPrice":
                    objIDiscount = objModifyUnitPrice.CreateDiscount();
                    break;
                #endregion

                #region 修改数量
                //修改数量
                case "ModifyQuantity":
                    objIDiscount = objModifyQuantity.CreateDiscount();
                    break;
                #endregion

                #region 添加抹零
                //抹零
                case "EffaceMoney":
                    objIDiscount = objEffaceMoney.CreateDiscount();
                    break;
                #endregion

                default:
                    break;
            }
        }
        #region IDiscount 成员

        /// <summary>
        /// 执行优惠（客户端模式使用）
        /// objItemData：商品信息对象
        /// objMdlDisInfo：优惠对象
        /// 返回 true-成功; false-失败
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
        public bool ItemDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            // DiscountName both selects the handler and, through the substring checks below,
            // decides whether the row shift applies.
            string everySecond = objMdlDisInfo.DiscountName;
            SetIDiscountByType(everySecond);
            if (objIDiscount == null)
            {
                return false;
            }
            else
            {
                bool bAddRowFun = false;
                bool bSelect = false;
                // Only quantity changes, unit-price changes and scene discounts get the row shift;
                // other names, such as DiscountCard, act on RowIndex as given.
                bool bSceneDistinct = everySecond.Contains("ModifyQuantity") || everySecond.Contains("ModifyUnitPrice") || everySecond.Contains("SceneDiscount");
                if (objModelItem.ItemData.Count > 0)
                {
                    // RowIndex equal to the row count means the cursor sits one past the last data
                    // row; for example, with 3 rows and RowIndex 3 the shift applies, while
                    // RowIndex 2 leaves it off.
                    if (objModelItem.RowIndex.Equals(objModelItem.ItemData.Count))
                    {
                        if (bSceneDistinct)     // 非优惠卡优惠操作添加数量
                        {
                            bAddRowFun = true;
                        }
                    }
                }
                if (bAddRowFun)
                {
                    // Before delegating, moves grid selection and the current cell to the last
                    // data row (index Count - 1, keeping the current column) and replaces
                    // objModelItem with that row's item, so the handler works on an existing row;
                    // with 3 rows that is row 2.
                    objModelItem.ItemData.ItemGridView.Rows[objModelItem.ItemData.Count - 1].Selected = true;
                    objModelItem.ItemData.ItemGridView.CurrentCell = objModelItem.ItemData.ItemGridView.Rows[objModelItem.ItemData.Count - 1].Cells[objModelItem.ItemData.ItemGridView.CurrentCell.ColumnIndex];
                    objModelItem = objModelItem.ItemData[objModelItem.ItemData.Count - 1];
                }
                // A row with a non-empty fchrCoRetailDetailID that also carries
                // fchrPromotionPloyID or fchrPromotionID marks the discount info as IsSaving
                // before the handler runs; this method never sets it back to false.
                if (objModelItem.ItemData.Rows[objModelItem.RowIndex]["fchrCoRetailDetailID"].ToString().Length > 0)
                {
                    if ((objModelItem.ItemData.Rows[objModelItem.RowIndex]["fchrPromotionPloyID"].ToString().Length > 0 || objModelItem.ItemData.Rows[objModelItem.RowIndex]["fchrPromotionID"].ToString().Length > 0))
                    {
                        objMdlDisInfo.IsSaving = true;
                    }
                }
                // Both arguments are passed by ref, so any object the handler assigns to them
                // replaces the caller's references as well.
                bSelect = objIDiscount.ItemDiscount(ref objModelItem, ref objMdlDisInfo);

                if (bAddRowFun)
                {
                    // After the handler, moves selection to the grid row at index ItemData.Count
                    // as counted at this point, keeps the current column, and points objModelItem
                    // at the matching item.
                    objModelItem.ItemData.ItemGridView.Rows[objModelItem.ItemData.Count].Selected = true;
                    objModelItem.ItemData.ItemGridView.CurrentCell = objModelItem.ItemData.ItemGridView.Rows[objModelItem.ItemData.Count].Cells[objModelItem.ItemData.ItemGridView.CurrentCell.ColumnIndex];
                    objModelItem = objModelItem.ItemData[objModelItem.ItemData.Count];
                }
                // The result is the handler's own return value; the row moves above do not change
                // it.
                return bSelect;
            }
        }

        /// <summary>
        /// 执行优惠（客户端模式使用计算商品应得优惠）
        /// objItemData：商品信息对象
        /// objMdlDisInfo：优惠对象
        /// 返回 true-成功; false-失败
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
        public bool ItemDiscount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {
            // Same dispatch as the ModelItem overload but with no row shift and no IsSaving
            // marking; the call goes straight to the handler.
            string everySecond = objMdlDisInfo.DiscountName;
            SetIDiscountByType(everySecond);
            if (objIDiscount == null)
            {
                return false;
            }
            else
            {
                return objIDiscount.ItemDiscount(ref objItemData, ref objMdlDisInfo);
            }
        }


        /// <summary>
        /// 取消优惠（小坐模式使用）
        /// objItemData：商品信息对象
        /// objMdlDisInfo：优惠对象
        /// 返回 true-成功; false-失败
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
        public bool CancelDiscount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {
            // Cancelling uses the same name-based dispatch, so DiscountName must name the discount
            // being removed for the right handler to run.
            string everySecond = objMdlDisInfo.DiscountName;
            SetIDiscountByType(everySecond);
            if (objIDiscount == null)
            {
                return false;
            }
            else
            {
                return objIDiscount.CancelDiscount(ref objItemData, ref objMdlDisInfo);
            }
        }

        /// <summary>
        /// 取消优惠（HHD+YJST模式使用）
        /// objItemData：商品信息对象
        /// objMdlDisInfo：优惠对象
        /// 返回 true-成功; false-失败
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
        public bool CancelDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            // Uses the same dispatch as the ItemData overload; only the argument type differs.
            string everySecond = objMdlDisInfo.DiscountName;
            SetIDiscountByType(everySecond);
            if (objIDiscount == null)
            {
                return false;
            }
            else
            {
                return objIDiscount.CancelDiscount(ref objModelItem, ref objMdlDisInfo);
            }
        }


        /// <summary>
        /// 执行优惠判断是否满足条件（HHD+YJST模式使用）
        /// objItemData：商品信息对象
        /// objMdlDisInfo：优惠对象
        /// 返回 true-成功; false-失败
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
        public bool ExecuteDistinguish(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            // Only forwards; any test of whether the discount applies is done by the selected
            // handler.
            string everySecond = objMdlDisInfo.DiscountName;
            SetIDiscountByType(everySecond);
            if (objIDiscount == null)
            {
                return false;
            }
            else
            {
                return objIDiscount.ExecuteDistinguish(ref objModelItem, ref objMdlDisInfo);
            }
        }

        #endregion
    }

    /// <summary>
    /// 类名：	GiftMNLowerLimit
    /// 时间：	2011-05-08 
    /// 说明：   超过数量，其于数量赠券
    /// </summary>		
    public class GiftMNLowerLimit : IGiftToken, IQuomodoDetail
    {
        #region IGiftToken 成员

        /// <summary>
        /// 账户操作
        /// </summary>
        /// <param name="objItemData">销售单数据</param>
        /// <param name="objModelDiscountInfo">优惠方式</param>
        /// <param name="objModelPreferentialQuomodo">优惠模式</param>
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {
            // When the 是执行判断 attribute of the 促销活动 node is true, the method only writes a
            // True/False 判断结果 and posts nothing.
            bool blnIsExeJudge = UFIDA.Retail.Common.Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动",
                "是执行判断"));
            ModelPreferentialQuomodoDetail objMdlQuomodoDetaill = new ModelPreferentialQuomodoDetail();
            #region 获取活动所设置的数量范围商品集
            ItemArea objItemArea = new ItemArea();
            ItemData objItemData_SelectItemArea = new ItemData();
            // The VIP participation rule from the same node is passed on so GetSelectItemArea can
            // decide which items of the sale fall within the promotion mode.
            string vipJoinOption = UFIDA.Retail.Common.Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            objItemData_SelectItemArea = objItemArea.GetSelectItemArea(objItemData, objMdlQuomodo, vipJoinOption);
            #endregion

            // VIP discount state comes from the 折扣状态 attribute of the VIP折扣 node and travels on
            // the detail to QuomodoDetailOperate.
            bool bVIPDiscount = UFIDA.Retail.Common.Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            objMdlQuomodoDetaill.IsVIPUser = bVIPDiscount;
            // Totals are taken over the selected items only; the money total is also stored on the
            // whole sale as AllMoneyForSelectItem.
            objMdlQuomodoDetaill.ItemAllMoney = Utility.FactSellMoneyTotal(objItemData_SelectItemArea, objMdlDisInfo);
            objMdlQuomodoDetaill.ItemAllQuantity = objItemData_SelectItemArea.QuantityTotal;
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal(objItemData_SelectItemArea, objMdlDisInfo);
            #region 高效数据->此处判断是像跳次循环
            // An empty selection writes False whether or not judgement mode is on, and stops
            // before any rule check.
            if (objItemData_SelectItemArea.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }
            #endregion

            double dbGiftToken = 0;
            // Passes the full sale, not the selection, together with the detail filled above; the
            // detail is passed by ref and GiftTokenQuantity is read from it afterwards.
            bool bFlag = QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objMdlQuomodoDetaill, objMdlDisInfo);
            if (!bFlag)
            {
                if (blnIsExeJudge)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
                return;
            }
            dbGiftToken = objMdlQuomodoDetaill.GiftTokenQuantity;
            // A token count of zero or below returns without writing any 判断结果, even in judgement
            // mode.
            if (dbGiftToken <= 0)
            {
                return;
            }

            // Judgement mode stops here with True, so tokens are posted only when it is off.
            if (blnIsExeJudge)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                return;
            }
            objMdlQuomodoDetaill.GiftTokenQuantity = dbGiftToken;
            // Posts the gift tokens to the sale through Utility, handing it both the full sale and
            // the selected items.
            Utility.AccountGiftToken(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objMdlQuomodoDetaill, objItemData_SelectItemArea);
        }
        #endregion

        #region IQuomodoDetail 成员
        /// <summary>
        /// Delegates entirely to Utility.QuomodoDetailOperate; GiftMNLowerLimit and
        /// DisMoneyNLowerLimitAddN share this same body.
        /// </summary>
        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill, ModelDiscountInfo objMdlDisInfo)
        {
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);
        }
        #endregion
    }

    /// <summary>
    /// 类名：	DisMoneyNLowerLimitAddN
    /// 时间：	2011-05-08 
    /// 说明：   过金额 不超倍
    /// </summary>		
    public class DisMoneyNLowerLimitAddN : IDiscounMoney, IQuomodoDetail
    {
        #region IDiscounMoney 成员

        /// <summary>
        /// 账户操作
        /// </summary>
        /// <param name="objItemData">销售单数据</param>
        /// <param name="objModelDiscountInfo">优惠方式</param>
        /// <param name="objModelPreferentialQuomodo">优惠模式</param>
        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo)
        {
            // Follows the same judgement-mode, selection and empty-check sequence as
            // GiftMNLowerLimit.AccountOperate, but ends in a money discount instead of gift
            // tokens.
            bool blnIsExeJudge = UFIDA.Retail.Common.Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动",
                "是执行判断"));
            ModelPreferentialQuomodoDetail objMdlQuomodoDetaill = new ModelPreferentialQuomodoDetail();
            #region 获取活动所设置的数量范围商品集
            ItemArea objItemArea = new ItemArea();
            ItemData objItemData_SelectItemArea = new ItemData();
            string vipJoinOption = UFIDA.Retail.Common.Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            objItemData_SelectItemArea = objItemArea.GetSelectItemArea(objItemData, objModelPreferentialQuomodo, vipJoinOption);
            #endregion

            bool bVIPDiscount = UFIDA.Retail.Common.Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            objMdlQuomodoDetaill.IsVIPUser = bVIPDiscount;
            objMdlQuomodoDetaill.ItemAllMoney = Utility.FactSellMoneyTotal(objItemData_SelectItemArea, objMdlDisInfo);
            objMdlQuomodoDetaill.ItemAllQuantity = objItemData_SelectItemArea.QuantityTotal;
            #region 高效数据->此处判断是像跳次循环
            if (objItemData_SelectItemArea.Count < 1)
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                return;
            }
            #endregion
            double dbDisCount = 0, dbNLowerLimit = 0, dbAddQuantity = 0;
            bool bFlag = QuomodoDetailOperate(objItemData, objModelPreferentialQuomodo, ref objMdlQuomodoDetaill, objMdlDisInfo);
            // A failed rule check writes False only in judgement mode; no path in this method
            // writes True.
            if (!bFlag)
            {
                if (blnIsExeJudge)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                }
                return;
            }
            // DiscMoney, NLowerLimit and AddQuantity are read from the detail as filled by
            // QuomodoDetailOperate.
            dbDisCount = objMdlQuomodoDetaill.DiscMoney;
            dbNLowerLimit = objMdlQuomodoDetaill.NLowerLimit;
            dbAddQuantity = objMdlQuomodoDetaill.AddQuantity;
            double ItemAllMoney = objItemData_SelectItemArea.QuantityTotal;
            double ItemAllQuantity = Utility.FactSellMoneyTotal(objItemData_SelectItemArea, objMdlDisInfo);
            // A zero AddQuantity returns before the division below, leaving the sale untouched.
            if (dbAddQuantity.Equals(0))
            {
                return;
            }
            // The amount is DiscMoney times Utility.INT of (ItemAllMoney minus NLowerLimit) over
            // AddQuantity; for example, DiscMoney 10, NLowerLimit 100, AddQuantity 50 and
            // ItemAllMoney 230 give 130 / 50 = 2.6, which goes through Utility.INT before being
            // multiplied by 10.
            double dbDiscount = dbDisCount * Utility.INT((ItemAllMoney - dbNLowerLimit) / dbAddQuantity);
            dbDisCount = dbDiscount;

            // An amount of zero or below posts nothing and writes no 判断结果.
            if (dbDisCount <= 0)
            {
                return;
            }

            // Applies the computed amount to the sale through Utility.AccountDiscounMoney, handing
            // it the selected items and the detail.
            Utility.AccountDiscounMoney(ref objItemData, objMdlDisInfo, objItemData_SelectItemArea,
                                    objModelPreferentialQuomodo, dbDisCount, objMdlQuomodoDetaill);
        }

        #endregion

        #region IQuomodoDetail 成员

        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill, ModelDiscountInfo objMdlDisInfo)
        {
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);

        }

        #endregion
    }

    /// <summary>
    /// 类名：	GiftMLowerLimitAddMCreate
    /// 时间：	2011-05-08 
    /// 说明：   超过数量，依其于倍数的标准，来判断赠券（多次）
    /// </summary>		
    public class GiftMLowerLimitAddMCreate : IGiftTokenCreate
    {
        #region IGiftTokenCreate 成员

        /// <summary>
        /// 创建赠品券操作类
        /// </summary>
        /// <returns></returns>
        public override IGiftToken CreateGiftToken()
        {
            // Reuses the first handler in the base-class list whose runtime type is exactly
            // GiftMLowerLimitAddM; an instance of a subclass would not match.
            foreach (IGiftToken itemGiftToken in this.GiftTokenes)
            {
                if (itemGiftToken.GetType().Equals(typeof(GiftMLowerLimitAddM)))
                {
                    return itemGiftToken;
                }
            }
            // Otherwise creates one and adds it to the list, so later calls on this factory return
            // the same instance.
            IGiftToken objIGiftToken = new GiftMLowerLimitAddM();
            GiftTokenes.Add(objIGiftToken);
            return objIGiftToken;
        }
        #endregion
    }

    /// <summary>
    /// 类名：	DisMoneyMLowerLimitCreate
    /// 时间：	2011-05-08 
    /// 说明：   不超过金额，依其于超过金额倍数的标准来折扣金额（多次）
    /// </summary>		
    public class DisMoneyMLowerLimitCreate : IDiscounMoneyCreate
    {
        #region IDiscounMoneyCreate 成员

        /// <summary>
        /// 创建赠品券操作类
        /// </summary>
        /// <returns></returns>
        public override IDiscounMoney CreateDiscounMoney()
        {
            // Reuses the first entry in discounMoneys whose runtime type is exactly
            // DisMoneyMLowerLimit; subclasses do not match.
            foreach (IDiscounMoney itemDiscounMoney in this.discounMoneys)
            {
                if (itemDiscounMoney.GetType().Equals(typeof(DisMoneyMLowerLimit)))
                {
                    return itemDiscounMoney;
                }
            }
            // Otherwise creates one and stores it, so later calls on this factory return that
            // instance.
            IDiscounMoney objIDiscounMoney = new DisMoneyMLowerLimit();
            discounMoneys.Add(objIDiscounMoney);
            return objIDiscounMoney;
        }
        #endregion

    }

    /// <summary>
    /// 类名：	IDiscount
    /// 时间：	2011-04-1 
    /// 说明：   折扣接口类
    /// </summary>
    public interface IDiscount
    {
        #region IDiscount 成员

        /// <summary>
        /// 执行优惠（客户端模式使用）
        /// objItemData：商品信息对象
        /// objMdlDisInfo：优惠对象
        /// 返回 true-成功; false-失败
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objModelDiscountInfo"></param>
        /// <returns></returns>
        bool ItemDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objModelDiscountInfo);

        /// <summary>
        /// 执行优惠（客户端模式使用计算商品应得优惠）
        /// objItemData：商品信息对象
        /// objMdlDisInfo：优惠对象
        /// 返回 true-成功; false-失败
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objModelDiscountInfo"></param>
        /// <returns></returns>
        bool ItemDiscount(ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo);


        /// <summary>
        /// 取消优惠（小坐模式使用）
        /// objItemData：商品信息对象
        /// objMdlDisInfo：优惠对象
        /// 返回 true-成功; false-失败
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objModelDiscountInfo"></param>
        /// <returns></returns>
        bool CancelDiscount(ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo);

        /// <summary>
        /// 取消优惠（HHD+YJST模式使用）
        /// objItemData：商品信息对象
        /// objMdlDisInfo：优惠对象
        /// 返回 true-成功; false-失败
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objModelDiscountInfo"></param>
        /// <returns></returns>
        bool CancelDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objModelDiscountInfo);


        /// <summary>
        /// 执行优惠判断是否满足条件（HHD+YJST模式使用）
        /// objItemData：商品信息对象
        /// objMdlDisInfo：优惠对象
        /// 返回 true-成功; false-失败
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objModelDiscountInfo"></param>
        /// <returns></returns>
        bool ExecuteDistinguish(ref ModelItem objModelItem, ref ModelDiscountInfo objModelDiscountInfo);
        #endregion
    }

    /// <summary>
    /// 类名：	IGiftToken
    /// 时间：	2011-05-08 
    /// 说明：   赠品券方式操作接口类
    /// </summary>		
    public interface IGiftToken
    {
        /// <summary>
        /// 账户操作
        /// </summary>
        /// <param name="objItemData">销售单数据</param>
        /// <param name="objModelDiscountInfo">优惠方式</param>
        /// <param name="objModelPreferentialQuomodo">优惠模式</param>
        void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo);
    }

    /// <summary>
    /// 类名：IDiscounMoney
    /// 时间：	2011-05-08 
    /// 说明：   金额折扣操作接口
    /// </summary>
    public interface IDiscounMoney
    {
        /// <summary>
        /// 账户操作
        /// </summary>
        /// <param name="objItemData">销售单数据</param>
        /// <param name="objModelDiscountInfo">优惠方式</param>
        /// <param name="objModelPreferentialQuomodo">优惠模式</param>
        void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo);

    }

    /// <summary>
    /// 类名：IDiscounRatio
    /// 时间：	2011-05-08 
    /// 说明：   比例折扣操作接口
    /// </summary>
    public interface IDiscounRatio
    {
        /// <summary>
        /// 账户操作
        /// </summary>
        /// <param name="objItemData">销售单数据</param>
        /// <param name="objModelDiscountInfo">优惠方式</param>
        /// <param name="objModelPreferentialQuomodo">优惠模式</param>
        void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo);
    }

    /// <summary>
    /// 类名：	IPreferentialQuomodo
    /// 时间：	2011-05-08 
    /// 说明：   优惠模式接口
    /// </summary>		
    public interface IPreferentialQuomodo
    {
        /// <summary>
        /// 以商品为单位计算优惠。
        /// </summary>
        /// <param name="objItemData">销售单数据</param>
        /// <param name="objModelDiscountInfo">优惠方式</param>
        /// <param name="objModelPreferentialQuomodo">优惠模式</param>
        void ItemAccount(ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo);
    }

    /// <summary>
    /// 类名：	IQuomodoDetail
    /// 时间：	2011-05-08 
    /// 说明：   优惠模式明细
    /// </summary>		
    public interface IQuomodoDetail
    {
        /// <summary>
        /// 按优惠模式赠券方式上的数据进行优惠判断
        /// </summary>
        /// <param name="itemData">商品信息项</param>
        /// <param name="objModelPreferentialQuomodo">优惠模式</param>
        /// <param name="objModelPreferentialQuomodoDetail">判断数据</param>
        bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail, ModelDiscountInfo objMdlDisInfo);
    }

    /// <summary>
    /// 类名：	ILargess
    /// 时间：	2011-05-08 
    /// 说明：   赠品操作接口
    /// </summary>		
    public interface ILargess
    {
        /// <summary>
        /// 账户操作
        /// </summary>
        /// <param name="objItemData">销售单数据</param>
        /// <param name="objModelDiscountInfo">优惠方式</param>
        /// <param name="objModelPreferentialQuomodo">优惠模式</param>
        void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo);
    }
}
