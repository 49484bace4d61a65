/*
 * Applies on-the-spot discounts to the lines of a sale. The ModelItem entry point first honours a
 * cancel request, then runs the eligibility checks and opens a discount form loaded by reflection,
 * which returns its choices as XML. Those choices are stored on the "现场折扣" node of the discount
 * info, and every later step reads them from there. From there the work goes one of three ways: a
 * whole-receipt split in WholeDiscount (SelectType "3"), a discount of every line, or a discount
 * of the selected line through ItemSceneDiscount. Each path first adds a line's earlier
 * SceneDiscountMoney back to FactSellMoney so discounts never stack, and CancelDiscount undoes
 * them the same way.
 */
using System;
using System.Collections;
using System.Text;
using UFIDA.Retail.Discount;
using System.Xml;
using UFIDA.Retail.Promotion;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
  public class SceneDiscount: IDiscount 
  {
        public SceneDiscount()
        { }

        #region 接口方法
        /// <summary>
        /// 对商品进行折扣
        /// </summary>
        /// <param name="objMdlItem">购物车信息对象</param>
        /// <param name="objMdlDisInfo">折扣信息对象</param>
        /// <returns></returns>
        public bool ItemDiscount(ref ModelItem objMdlItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            //取得沽清的值
            //转化沽清管理对象属性值
            bool isSysSpecical = objMdlDisInfo.IsSysSpecicalCanBeDiscount;

            string strReturn = "";
            XmlDocument xlmDocument = new XmlDocument();
            XmlNode xlmNode;

            //撤消折扣
            bool isCancelDiscount = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "撤消折扣"));

            if (isCancelDiscount)
            {
                return CancelDiscount(ref objMdlItem, ref objMdlDisInfo);
            }

            // ExecuteDistinguish shows its own message or cancels promotions itself, so a failure
            // here simply ends the call.
            if (!ExecuteDistinguish(ref objMdlItem,ref objMdlDisInfo))
            {
                return false;
            }

            

            strReturn = GetSceneDiscountParameter(objMdlItem,objMdlDisInfo );

            // An empty reply from the form ends the call without changing any line.
            if (strReturn.Equals(""))
            {
                return false;
            }


            // The reply's root element must carry discountRate, OtherOperator, Money, Price,
            // SelectType and SelectAll, because each is read by name.
            xlmDocument.LoadXml(strReturn);
            xlmNode = xlmDocument.DocumentElement;

            //得到输入窗体信息
            objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "折扣率", xlmNode.Attributes["discountRate"].Value);
            objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "折扣授权人", xlmNode.Attributes["OtherOperator"].Value);
            objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "实销金额", xlmNode.Attributes["Money"].Value);
            objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "折扣单价", xlmNode.Attributes["Price"].Value);
            objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "选择方式", xlmNode.Attributes["SelectType"].Value);
            objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "是整单折扣",Tools.GetBoolColumnValue(xlmNode.Attributes["SelectAll"].Value).ToString() );

            ItemData itemData = objMdlItem.ItemData;

            // SelectType "3" is the whole-receipt split; a rate of 100 there means removing scene
            // discounts instead of splitting.
            if (xlmNode.Attributes["SelectType"].Value.Equals("3"))
            {
                if (Tools.GetDblColumnValue(xlmNode.Attributes["discountRate"].Value) == 100)
                {
                    //撤消折扣
                    return CancelDiscount(ref itemData, ref objMdlDisInfo);
                }
                else 
                {
                    //整单折扣
                    return WholeDiscount(ref itemData, ref objMdlDisInfo);
                }

                
            }
            else
            {
                // Any earlier whole-receipt split is undone first, so per-line discounts start
                // from the amounts before that split.
                itemData = UseWholeDiscount(itemData, objMdlDisInfo);

                //若整单折为100%，则取消之前的折扣
                //若改选其他的折扣方式，且要对全部商品进行折扣，则将所有的商品的折扣方式改为重新折扣方式
                if (Tools.GetBoolColumnValue(xlmNode.Attributes["SelectAll"].Value))
                {

                    if (Tools.GetDblColumnValue(xlmNode.Attributes["discountRate"].Value) == 100)
                    {
                       return CancelDiscount(ref itemData, ref objMdlDisInfo);
                    }
                    else
                    {
                        //是否所有商品在执行重新折扣之前都要进行取消终之前折扣的选择
                        CancelDiscount(ref itemData, ref objMdlDisInfo);
                        return ItemDiscount(ref itemData, ref objMdlDisInfo);

                    }
                }

                    //如果不是对全部商品进行折扣 
                else
                {
                    // Only the selected line is discounted here, and the scene state is switched
                    // on afterwards.
                    ItemSceneDiscount(ref objMdlItem,ref objMdlDisInfo);

                    objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "折扣状态", "True");

                    //判断是否应该取消现场折扣
                    if (Tools.GetDblColumnValue(xlmNode.Attributes["discountRate"].Value ) == 100 )
                    {
                        ModelItem objModelItem = new ModelItem();
                        bool blnHasSceneDiscount = false;
                        for (int i = 0; i < itemData.Count; i++)
                        {
                            objModelItem = itemData[i];

                            if (objModelItem.Quantity <= 0) { continue; }

                            if (objModelItem.IsSceneDiscount)
                            {

                                blnHasSceneDiscount = true;
                                break;
                            }
                        }
                        //如果没有执行过现场折扣的商品，则将折扣状态设置为"False"
                        if (!blnHasSceneDiscount)
                        {
                            objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "折扣状态", "False");
                            objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "撤消折扣", "False");
                        }
                    }
                    
                }
            }
            return true;
        }

        /// <summary>
        /// 整单现场折扣
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
        private bool WholeDiscount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {

            //转化折扣时对沽清值的设置
            bool isSysSpecical = objMdlDisInfo.IsSysSpecicalCanBeDiscount;

            

            ModelItem objModelItem = new ModelItem();
            double tatalSellPriceBeforeScene = 0;//现场折扣之前的商品的应收金额总和
            double accountReceivable = 0;//单个商品原来的成交价
            double actualSellPrice = 0;//单个商品的实际应收金额
            double disUnitPrice = 0;//折扣后的该商品的单位实际售价

            //先取消上次的折扣
            bool IsOpenPromotion = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));

            // First pass: each eligible line goes back to its amount before any scene discount by
            // adding back SceneDiscountMoney. These restored amounts are summed as the weights for
            // the split.
            for (int i = 0; i < objItemData.Count; i++)
            {
                objModelItem = objItemData[i];

                // Special lines are left alone unless the system allows special items to be
                // discounted; the same rule is used in every loop of this class.
                if (!isSysSpecical && objModelItem.IsSpecial)
                {
                    continue;
                }

                accountReceivable = objModelItem.AccountReceivable;

                //应该收的该商品的折扣
                double sceneDiscountMoney = objModelItem.SceneDiscountMoney;

                //之前执行的现场折扣的类型
                string sceneDiscountType = objModelItem.SceneDiscountType;

                double sceneUnitPrice = objModelItem.SceneDiscountPrice;

                double sceneRate = objModelItem.SceneDiscountRate;

                //获取损耗之前的实际应收价
                actualSellPrice = objModelItem.FactSellMoney;

                disUnitPrice = objModelItem.DisUnitPrice;
               
                //将之前损耗掉的金额加上去
                    actualSellPrice = actualSellPrice + sceneDiscountMoney;

                    objModelItem.FactSellMoney = actualSellPrice ;

                    objModelItem.DiscountMoney = accountReceivable - actualSellPrice;

                    // The rates and unit price are rebuilt from the restored amount, and all scene
                    // fields go back to their neutral values (quote price, 100, empty type, no
                    // operator).
                    objModelItem.DiscountRate = ItemData.Mod(actualSellPrice, accountReceivable) * 100;

                    objModelItem.DisUnitPrice = ItemData.Mod(actualSellPrice, objModelItem.Quantity);


                    objModelItem.SceneDiscountPrice = objModelItem.QuotePrice;

                    objModelItem.SceneDiscountRate = 100;

                    objModelItem.SceneDiscountType = "";

                    objModelItem.OtherOperator = "";

                    objModelItem.KeyIn = "";

                    //重整现场折扣金额
                    objModelItem.SceneDiscountMoney = 0;

                    objModelItem.IsSceneDiscount = false;
                    // The promotion price follows the line price only while no promotion is
                    // running, so an active promotion keeps its own price.
                    if (!IsOpenPromotion)
                    {
                        objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;
                    }



                //将该商品现场折扣之前的实际应收金额加上去
                tatalSellPriceBeforeScene = tatalSellPriceBeforeScene + actualSellPrice;
            }


            //实销应收总金额,已损耗（增加或者减少浮动额）
            double tatalSellPrice = Tools.GetDblColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "实销金额"));

            double dblDiscountRate = Tools.GetDblColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "折扣率")); 
            string strOperator = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "折扣授权人"));
            

            // A rate of 100 stops after the restoring pass, leaving every line undiscounted, and
            // both state flags are cleared.
            if (dblDiscountRate == 100)
            {
                //撤消折扣
                objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "折扣状态", "False");

                objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "撤消折扣", "False");
                
                return true;
            }
            // DataTotals is called so that FactSellMoneyTotal is read after the restoring pass.
            objItemData.DataTotals();

            // totalMoney is the whole amount to take off, which is the current total minus the
            // target total from the form, rounded to the system's money decimals.
            double totalMoney = System.Math.Round(objItemData.FactSellMoneyTotal - tatalSellPrice, Tools.GetIntSysPara("MoneyDecimalDigits"));

            double moneyeff = 0;
            double maxAmount = 0;//折扣额合计
            double itemAmount = 0;
            double itemDiscount = 0;//商品折扣额
            double itemFactSellMoney = 0;
            double itemQuantity = 0;
            Int32 maxPos = 0;

            // Second pass: each line takes a share of totalMoney in proportion to its restored
            // amount. With lines of 60 and 40 and a target of 90, totalMoney is 10, the shares are
            // 6 and 4, and the lines become 54 and 36.
            for (int i = 0; i < objItemData.Count; i++)
            {
                objModelItem = objItemData[i];

                if (!isSysSpecical && objModelItem.IsSpecial)
                {
                    continue;
                }
                itemFactSellMoney = objModelItem.FactSellMoney;
                // A line with zero amount gets no share and is not marked as discounted.
                if (itemFactSellMoney == 0)
                {
                    continue;
                }
                objModelItem.IsSceneDiscount = true;
                itemDiscount = itemFactSellMoney / tatalSellPriceBeforeScene * totalMoney;
                // Each share is rounded through the money format before use, which is why a
                // rounding remainder can be left over.
                itemDiscount = Tools.GetDblColumnValue(itemDiscount.ToString(SysPara.FormatMoney()));
                itemQuantity = objModelItem.Quantity;

                // The unit price is set first and the line amount and share are then rebuilt from
                // it, so the amount always equals unit price times quantity.
                itemAmount = (itemFactSellMoney - itemDiscount) / itemQuantity;
                objModelItem.DisUnitPrice = itemAmount;

                itemDiscount = itemFactSellMoney - itemAmount * itemQuantity;
                objModelItem.FactSellMoney = itemAmount * itemQuantity;

                objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                objModelItem.DiscountRate = ItemData.Mod(objModelItem.FactSellMoney, objModelItem.AccountReceivable) * 100; 
                objModelItem.OtherOperator = strOperator;
                objModelItem.KeyIn = "discount";
                objModelItem.SceneDiscountType = "3";
                objModelItem.SceneDiscountMoney = itemDiscount;
                objModelItem.SceneDiscountPrice = ItemData.Mod(objModelItem.FactSellMoney, objModelItem.Quantity);
                // This rate is measured against the line's restored amount, not its quoted amount.
                objModelItem.SceneDiscountRate = ItemData.Mod(objModelItem.FactSellMoney, itemFactSellMoney) * 100;
                if (!IsOpenPromotion)
                {
                    objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;
                }
                maxAmount += itemDiscount;


                // The position of the line with the largest new amount is tracked (the first one
                // on ties), because that line absorbs the rounding remainder.
                if (objModelItem.FactSellMoney > moneyeff)
                {
                    moneyeff = objModelItem.FactSellMoney;
                    maxPos = i;
                }
                objModelItem.IsSceneDiscount = true;

            }
            // Whatever the rounded shares did not cover is charged to the largest line. For
            // example, three lines of 10 with a discount of 10 round to 3.33 each at two decimals,
            // leaving 0.01 for that line.
            totalMoney -= System.Math.Round(maxAmount, Tools.GetIntSysPara("MoneyDecimalDigits"));
            if (totalMoney != 0)
            {
                objModelItem = objItemData[maxPos];
                objModelItem.IsSceneDiscount = true;
                objModelItem.FactSellMoney = objModelItem.FactSellMoney - totalMoney;
                objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                objModelItem.DisUnitPrice = ItemData.Mod(objModelItem.FactSellMoney, objModelItem.Quantity);
                objModelItem.DiscountRate = ItemData.Mod(objModelItem.FactSellMoney, objModelItem.AccountReceivable) * 100; 

                objModelItem.SceneDiscountType = "3";

                objModelItem.SceneDiscountMoney = objModelItem.SceneDiscountMoney + totalMoney;

                // After the adjustment, the scene price and rate of the largest line are rebuilt
                // from its receivable minus its enlarged scene discount.
                objModelItem.SceneDiscountPrice = ItemData.Mod(objModelItem.AccountReceivable - objModelItem.SceneDiscountMoney, objModelItem.Quantity);

                objModelItem.SceneDiscountRate = ItemData.Mod(objModelItem.AccountReceivable - objModelItem.SceneDiscountMoney , objModelItem.AccountReceivable ) * 100;

                if (!IsOpenPromotion)
                {
                    objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;
                }

            }

            objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "折扣状态", "True");

            EffaceMoney objEffaceMoney = new EffaceMoney();


            // After the split, every line is passed to EffaceMoney.ItemDiscountFor, including the
            // lines skipped above.
            for (int i = 0; i < objItemData.Count; i++)
            {
                objModelItem = objItemData[i];
                objEffaceMoney.ItemDiscountFor(ref objModelItem);
            }
            

            return true;

        }



        /// <summary>
        /// 若已执行过整单现场折扣，先撤销之前的现场折扣
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
        private ItemData UseWholeDiscount(ItemData objItemData, ModelDiscountInfo objMdlDisInfo)
        {
            bool IsWholeWithScene = false;
            // This only acts if at least one line still carries the whole-receipt type "3";
            // otherwise the lines come back untouched.
            for (int i = 0; i < objItemData.Count; i++)
            {
                ModelItem objModelItem = objItemData[i];
                if (objModelItem.SceneDiscountType.Equals("3"))
                {
                    IsWholeWithScene = true;
                    break;
                }
            }

            if (!IsWholeWithScene)
            {
                return objItemData;
            }
            //转化折扣时对沽清值的设置
            bool isSysSpecical = objMdlDisInfo.IsSysSpecicalCanBeDiscount;
            bool IsOpenPromotion = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
            // It restores every eligible line, not only the type "3" ones, using the same steps as
            // the first pass of WholeDiscount.
            for (int i = 0; i < objItemData.Count; i++)
            {
                ModelItem objModelItem = objItemData[i];

                if (!isSysSpecical && objModelItem.IsSpecial)
                {
                    continue;
                }
                double accountReceivable = objModelItem.AccountReceivable;

                //应该收的该商品的折扣
                double sceneDiscountMoney = objModelItem.SceneDiscountMoney;

                //之前执行的现场折扣的类型
                string sceneDiscountType = objModelItem.SceneDiscountType;

                double sceneUnitPrice = objModelItem.SceneDiscountPrice;

                double sceneRate = objModelItem.SceneDiscountRate;

                //获取损耗之前的实际应收价
                double actualSellPrice = objModelItem.FactSellMoney;

                double disUnitPrice = objModelItem.DisUnitPrice;

                //将之前损耗掉的金额加上去
                actualSellPrice = actualSellPrice + sceneDiscountMoney;

                objModelItem.FactSellMoney = actualSellPrice;

                objModelItem.DiscountMoney = accountReceivable - actualSellPrice;

                objModelItem.DiscountRate = ItemData.Mod(actualSellPrice, accountReceivable) * 100;

                objModelItem.DisUnitPrice = ItemData.Mod(actualSellPrice, objModelItem.Quantity);


                objModelItem.SceneDiscountPrice = objModelItem.QuotePrice;

                objModelItem.SceneDiscountRate = 100;

                objModelItem.SceneDiscountType = "";

                objModelItem.OtherOperator = "";

                objModelItem.KeyIn = "";

                //重整现场折扣金额
                objModelItem.SceneDiscountMoney = 0;

                objModelItem.IsSceneDiscount = false;



                if (!IsOpenPromotion)
                {
                    objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;
                }
            }
            return objItemData;
        }

        /// <summary>
        /// 全部商品的现场折扣
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
        public bool ItemDiscount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {
            ModelItem objModelItem = new ModelItem();

            // The per-line result is ignored, so lines that ItemSceneDiscount skips do not stop
            // the others, and the state is always set to True.
            for (int i = 0; i < objItemData.Count; i++)
            {
                objModelItem = objItemData[i];
                ItemSceneDiscount(ref objModelItem,ref objMdlDisInfo);
            }

            objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "折扣状态", "True");
            return true;
        }
        /// <summary>
        /// 单个商品的现场折扣
        /// </summary>
        /// <param name="objMdlItem"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
       private bool ItemSceneDiscount(ref ModelItem objMdlItem,ref ModelDiscountInfo objMdlDisInfo) 
       {
           double discountRate = 100;//折扣率
           //取得沽清的值
           //转化沽清管理对象属性值
           bool isSysSpecical = objMdlDisInfo.IsSysSpecicalCanBeDiscount;

           string strOperator = "";//操作员

           string strType = ""; //折扣类型

           double dblMoney = 0;
           double dblDisUnitPrice = 0;
           bool boolSelectAll = false;

           strOperator = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "折扣授权人"));
           strType = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "选择方式"));

           dblMoney =Tools.GetDblColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "实销金额"));
           dblDisUnitPrice = Tools.GetDblColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "折扣单价"));
           discountRate = Tools.GetDblColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "折扣率"));
           boolSelectAll = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "是整单折扣"));

           bool IsOpenPromotion = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
           // The first scene rate is recorded before the eligibility checks, so even lines that
           // are skipped get it.
           objMdlItem.FirstSceneDiscountRate = discountRate;

           // Lines with zero or negative quantity, lines in a promotion group, and special lines
           // that may not be discounted are left unchanged and report false.
           if (objMdlItem.Quantity <= 0)
           {
               return false;
           }

           if (objMdlItem.IsPromotionGroup)
           {
               return false;
           }

           if (!isSysSpecical && objMdlItem.IsSpecial)
           {
               return false;
           }

           objMdlItem.OtherOperator = strOperator;
           objMdlItem.SceneDiscountType = strType;
           objMdlItem.KeyIn = "discount";
          

           // The line is reset: the receivable is rebuilt from quantity and quote price, and the
           // earlier scene discount is added back. DiscountMoney then holds only the discounts
           // that are not scene discounts.
           objMdlItem.AccountReceivable = objMdlItem.Quantity * objMdlItem.QuotePrice;

           objMdlItem.FactSellMoney = objMdlItem.FactSellMoney + objMdlItem.SceneDiscountMoney;

           objMdlItem.DiscountMoney = objMdlItem.AccountReceivable - objMdlItem.FactSellMoney;

           objMdlItem.DiscountRate = ItemData.Mod(objMdlItem.FactSellMoney, objMdlItem.AccountReceivable) * 100;

           objMdlItem.DisUnitPrice = ItemData.Mod(objMdlItem.FactSellMoney, objMdlItem.Quantity);

           if (!IsOpenPromotion)
           {
               objMdlItem.SalesPromotionPrice = objMdlItem.DisUnitPrice;
           }

           objMdlItem.SceneDiscountPrice = objMdlItem.DisUnitPrice;

           objMdlItem.SceneDiscountRate = 100;

           objMdlItem.SceneDiscountType = "";

           objMdlItem.SceneDiscountMoney = 0;

           objMdlItem.IsSceneDiscount = false;

           // The flag depends only on the rate, even in the branch below where the entered money
           // sets the amount.
           if (discountRate != 100)
           {
               //执行现场折扣，保存数据
               objMdlItem.IsSceneDiscount = true;
           }

           EffaceMoney objEffaceMoney = new EffaceMoney();



           // When not discounting the whole order, the form's money value becomes this line's new
           // amount. For example, 2 at 50 gives a receivable of 100; with 10 of other discounts
           // and an entered 81, the scene discount is 100 - 81 - 10 = 9 and DiscountMoney ends at
           // 19.
           if (!boolSelectAll)
           {
               objMdlItem.FactSellMoney = dblMoney;

               objMdlItem.SceneDiscountMoney = objMdlItem.AccountReceivable - dblMoney - objMdlItem.DiscountMoney;

               objMdlItem.DisUnitPrice = ItemData.Mod(dblMoney, objMdlItem.Quantity);

               objMdlItem.SceneDiscountRate = ItemData.Mod((objMdlItem.DisUnitPrice * objMdlItem.Quantity), (objMdlItem.AccountReceivable - objMdlItem.DiscountMoney)) * 100;

               objMdlItem.SceneDiscountPrice = objMdlItem.DisUnitPrice;

               if (!IsOpenPromotion)
               {
                   objMdlItem.SalesPromotionPrice = objMdlItem.DisUnitPrice;
               }

               objMdlItem.DiscountMoney = objMdlItem.AccountReceivable - objMdlItem.FactSellMoney;

               // The changed line is written back at its own row before the money rounding runs on
               // it.
               objMdlItem.ItemData.Update(objMdlItem, objMdlItem.RowIndex);

               objEffaceMoney.ItemDiscountFor(ref objMdlItem);


               return true;

           }
            

           // When discounting all lines, the rate applies to the amount left after other
           // discounts: a receivable of 100, 10 off and a rate of 90 give 81, a scene discount of
           // 9 and a final DiscountMoney of 19.
           objMdlItem.FactSellMoney = (objMdlItem.AccountReceivable - objMdlItem.DiscountMoney) * (discountRate / 100);

           objMdlItem.SceneDiscountMoney = objMdlItem.AccountReceivable - objMdlItem.DiscountMoney - objMdlItem.FactSellMoney;


           // The unit price uses the DiscountRate set during the reset, before that rate is
           // recomputed below.
           objMdlItem.DisUnitPrice = objMdlItem.QuotePrice * (objMdlItem.DiscountRate/100) * (discountRate / 100);

           objMdlItem.SceneDiscountRate = ItemData.Mod((objMdlItem.DisUnitPrice * objMdlItem.Quantity), (objMdlItem.AccountReceivable - objMdlItem.DiscountMoney)) * 100; 

           objMdlItem.SceneDiscountPrice = objMdlItem.DisUnitPrice;

           objMdlItem.DiscountMoney = objMdlItem.AccountReceivable - objMdlItem.FactSellMoney;

           objMdlItem.DiscountRate = ItemData.Mod(objMdlItem.FactSellMoney, objMdlItem.AccountReceivable) * 100;

           if (!IsOpenPromotion)
           {
               objMdlItem.SalesPromotionPrice = objMdlItem.DisUnitPrice;
           }
           objMdlItem.ItemData.Update(objMdlItem, objMdlItem.RowIndex);

           objEffaceMoney.ItemDiscountFor(ref objMdlItem);
           return true;

       }




        /// <summary>
        /// 判断是否满足现场折扣的执行条件
        /// </summary>
        /// <returns></returns>
        public bool ExecuteDistinguish(ref ModelItem objModelItem,ref ModelDiscountInfo objMdlDisInfo)
        {
            bool isPromotion = false;
            bool isDisCard = false;
            bool isPromotionGroup = false;

            //取得沽清的值
            //转化沽清管理对象属性值
            bool isSysSpecical = objMdlDisInfo.IsSysSpecicalCanBeDiscount;

            //两者搜索相关值
            isPromotion = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
            isDisCard = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("折扣卡", "折扣状态"));
            isPromotionGroup = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "折扣状态"));

            //已经在执行预订的商品不能执行
            ItemData itemData = objModelItem.ItemData;

            // Presell states 3 and 4, and states 5 and 6, each block the discount with their own
            // message.
            if (itemData.PresellState == 4 || itemData.PresellState == 3)
            {

                ItemData.MessageBox("预订", "YD0021");

                return false;
            }
            if (itemData.PresellState == 5 || itemData.PresellState == 6)
            {
                ItemData.MessageBox("预订", "YD0022");

                return false;
            }

            // The sale state and an empty receipt are checked before any promotion work is done.
            if (!ItemData.IsSaleState)
            {
                ItemData.MessageBox("现场折", "XCZ0009");
                return false;
            }
            if (itemData.Count <= 0)
            {
                ItemData.MessageBox("现场折", "XCZ0001");
                return false;
            }
            //现场折扣是否可以在促销活动下执行
            bool isCanDiscountByPsale = SysPara.GetBoolean("PromotionAllowSceneDiscount");
            //只有在促销活动的状态下才检查赠品
            if (isPromotion)
            {
                if (isCanDiscountByPsale)
                {
                    if (!objModelItem.ItemData.CheckLargessesForSave)
                    {
                        return false;
                    }

                    //取得当前所有赠品数组
                    System.Collections.ArrayList alStr = itemData.AllLargessesID;
                    for (int i = 0; i < alStr.Count; i++)
                    {
                        if (!itemData.LargessesFree(alStr[i].ToString()))
                        {
                            return false;
                        }
                    }
                }
            }

            //默认是不允许在执行现场折扣的情况下商品执行促销活动的
            if (isPromotion && !isCanDiscountByPsale)
            {
                //取消之前执行的所有或者某个促销活动
                SalesPromotion.AutoCancelSalePromotion(ref itemData, ref objMdlDisInfo);
                return false;
            }



            if (isPromotionGroup)
            {

                string PromotionGroupID = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "促销组合ID"));
                // Because && binds tighter than ||, this blocks if the last line is in an
                // unfinished promotion group, or if any promotion group ID is recorded.
                if (!objModelItem.ItemData.IsEndPromotionGroup(objModelItem.ItemData.Count - 1) && objModelItem.ItemData[objModelItem.ItemData.Count - 1].IsPromotionGroup || !PromotionGroupID.Equals(""))
                {
                    ItemData.MessageBox("现场折", "XCZ0010");
                    return false;
                }

                if (objModelItem.IsPromotionGroup)
                {
                    RetailMessageBox.ShowExclamation("促销组合的商品行不允许进行现场折扣！");
                    return false;
                }
            }

            if (isDisCard)
            {
                ItemData.MessageBox("现场折", "XCZ0005");
                return false;
            }

            //最后一行也不行
            if (itemData.Count.Equals(objModelItem.RowIndex))
            {
                ItemData.MessageBox("现场折", "XCZ0002");
                return false;
            }

            // FactSellMoney plus SceneDiscountMoney is the line amount before any scene discount;
            // a zero there is refused.
            if (objModelItem.FactSellMoney + objModelItem.SceneDiscountMoney == 0)
            {
                ItemData.MessageBox("现场折", "XCZ0007");
                return false;
            }

            if (objModelItem.Quantity <= 0)
            {
                ItemData.MessageBox("现场折", "XCZ0006");
                return false;
            }

            if (objModelItem.FactSellMoney<0)
            {
                ItemData.MessageBox("现场折", "XCZ0011");
                return false;
            }

            if (!isSysSpecical && objModelItem.IsSpecial)
            {
                ItemData.MessageBox("现场折", "XCZ0008");
                return false;
            }


            // The POS parameter check runs last, and its message is shown only when it sets a
            // code.
            string errorMessage = "";
            //判断POS系统参数
            bool result = IsOpStoSceneDiscount(ref errorMessage);

            if (!result && !string.IsNullOrEmpty(errorMessage))
            {
                ItemData.MessageBox("现场折", errorMessage);
            }


            return result;
        }
        /// <summary>
        /// 是否受POS系统参数控制
        /// </summary>
        /// <param name="messageCode"></param>
        /// <returns></returns>
        private bool IsOpStoSceneDiscount(ref string messageCode)
        {
            //折扣方式
            int intDiscountType = Tools.GetIntSysPara("fintDiscountType");
            //现场折扣是否使用自动折扣规则
            bool blnUseDiscount = Tools.GetBoolSysPara("UseDiscount");

            // Type 0 is refused at once with its own code.
            if (intDiscountType == 0)
            {
                messageCode = "XCZ0012";
                return false;
            }

            //当类型为"按折扣率折扣"类型下，且不使用自动折扣规则，不能执行现场折扣
            if (intDiscountType == 1 && !blnUseDiscount)
            {
                messageCode = "XCZ0021";
                return false;
            }

            //当折扣类型为"按金额折扣"类型下，且使用自动折扣规则，不能执行现场折扣
            if (intDiscountType == 2 && blnUseDiscount)
            {
                messageCode = "XCZ0021";
                return false;
            }

            //折扣区间最小值
            double fintDiscountRatio = Tools.GetDblSysPara("fintDiscountRatio");

            //折扣区间最大值
            double fintDiscountRatioHighLimit = Tools.GetDblSysPara("fintDiscountRatioHighLimit");

            //单笔销售单金额折扣合计
            double fintDiscountSum = Tools.GetDblSysPara("fintDiscountSum");

            //折扣区间最小值
            double dblMinDiscountRate = SysPara.GetDouble("MinDiscountRate");
            //折扣区间最大值
            double dblMaxDiscountRate = SysPara.GetDouble("MaxDiscountRate");

            double dblMaxDiscount = Tools.GetDblSysPara("MaxDiscount");

            //返回值
            bool boolReturn = false;
            switch (intDiscountType)
            {
                case 1://按折扣率折扣
                    {
                        if (blnUseDiscount)
                        {
                            //POS系统参数值是否控制可以执行现场折扣
                            if (fintDiscountRatio >= dblMinDiscountRate && fintDiscountRatioHighLimit <= dblMaxDiscountRate)
                            {
                                boolReturn = true;
                            }
                            else
                            {
                                if (fintDiscountRatio < dblMinDiscountRate)
                                {
                                    messageCode = "XCZ0018";
                                }

                                if (fintDiscountRatioHighLimit > dblMaxDiscountRate)
                                {
                                    messageCode = "XCZ0017";
                                }

                                if (fintDiscountRatio < dblMinDiscountRate && fintDiscountRatioHighLimit > dblMaxDiscountRate)
                                {
                                    messageCode = "XCZ0019";
                                }

                            }
                        }


                        break;
                    }
                case 2://按金额折扣
                    {
                        // Type 2 passes only if the per-sale discount total does not exceed the
                        // allowed maximum.
                        if (!blnUseDiscount)
                        {
                            if (fintDiscountSum <= dblMaxDiscount)
                            {
                                boolReturn = true;
                            }
                            else
                            {
                                messageCode = "XCZ0020";
                            }
                        }

                        break;
                    }
                case 0://不需要折扣
                    {
                        boolReturn = true;
                        break;
                    }
            }
            // Any other type value matches no case, so it returns false with an empty code, and
            // the caller shows no message.
            return boolReturn;
        }
        /// <summary>
        /// 取得现场折扣参数
        /// </summary>
        /// <param name="objModelItem"></param>
        /// <returns></returns>
        private string GetSceneDiscountParameter(ModelItem objModelItem,ModelDiscountInfo objMdlDisInfo)
        {
            XmlDocument xmlDocumentDiscount = new XmlDocument();
            string strReturn = "";

            //动态调用窗体
            string strStartPath = System.Windows.Forms.Application.StartupPath;
            string strDll = "UFIDA.Retail.RetailReceipt.dll";

            string stfFrom = "UFIDA.Retail.RetailReceipt.frmInputDiscount";
            // The form is loaded from a named assembly in the startup folder and created by type
            // name; it must derive from Form for the cast below.
            System.Reflection.Assembly objA1 = System.Reflection.Assembly.LoadFile(strStartPath + "\\" + strDll);
            object objC1 = objA1.CreateInstance(stfFrom);

            
            decimal dVipPrice =(decimal)objModelItem.ModelVIP.VIPUnitPrice ;

            double dQuantity = objModelItem.Quantity;
            StringBuilder sb = new StringBuilder();

            string strPath = "";

            strPath = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "路径"));

            ItemData itemData = objModelItem.ItemData;
            // DataTotals is called before the totals are read. FactSellMoneyTotal plus
            // SceneDiscountMoneyTotal gives the receipt total before any scene discounts.
            itemData.DataTotals();

            double totalSceneDiscountce = itemData.SceneDiscountMoneyTotal;
            double factSellMoneyTotal = itemData.FactSellMoneyTotal;
            factSellMoneyTotal = factSellMoneyTotal + totalSceneDiscountce;

            
            int intDiscountType = Tools.GetIntSysPara("fintDiscountType");

            //促销活动和促销组合的执行状态
            bool IsOpenPromotion = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
            bool IsOpenPromotionGroup = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "折扣状态"));

            System.Windows.Forms.Form frmDiscount = (System.Windows.Forms.Form)objC1;

                // The form's input is one Data element whose attributes are built by string
                // joining. Money is the line amount before its scene discount, and the rate is
                // always offered as 100.
                sb.Append("<Data Money='" + (objModelItem.FactSellMoney + objModelItem.SceneDiscountMoney) + "' ");
                sb.Append(" DiscountType = '" + intDiscountType.ToString() + "' ");
                sb.Append(" discountRate='" + 100 + "' ");
                sb.Append(" IsSalesPromotion='" + IsOpenPromotion.ToString() + "' ");
                sb.Append("  Quantity ='" + objModelItem.Quantity.ToString() + "' ");
                sb.Append("  IsSalesPromotionGroupExecuteState ='" + IsOpenPromotionGroup.ToString() + "' ");

                //如果当前商品已经现场打折过，则价格设置为打折后的价格
                if (Convert.ToDouble(objModelItem.SceneDiscountMoney.ToString(SysPara.FormatMoney())) != 0)
                {
                    sb.Append("  Price = '" + ItemData.Mod((objModelItem.FactSellMoney + objModelItem.SceneDiscountMoney), objModelItem.Quantity) + "' ");
                }
                else
                {
                    sb.Append("  Price = '" + objModelItem.DisUnitPrice.ToString() + "' ");
                }

                //如果当前商品已经现场打折过，则价格设置为打折后的价格
                if (Convert.ToDouble(objModelItem.SceneDiscountMoney.ToString(SysPara.FormatMoney())) != 0)
                {
                    sb.Append(" QuotePrice = '" + ItemData.Mod((objModelItem.FactSellMoney + objModelItem.SceneDiscountMoney) , objModelItem.Quantity) + "' ");
                }
                else
                {
                    sb.Append(" QuotePrice = '" + objModelItem.DisUnitPrice.ToString() + "'");
                }

                sb.Append(" SceneTypePath = '" + strPath + "' ");
                //是否有以前返利的商品
                if (itemData.IsExistBackItem)
                {
                    sb.Append(" IsBackItem='True' ");
                }
                else
                {
                    sb.Append(" IsBackItem='False' ");
                }
                //增加实销总金额
                sb.Append(" FactSellMoneyTotal= '" + factSellMoneyTotal.ToString() + "'  ");

                sb.Append(" DiscountCardRate= '" + objMdlDisInfo.GetDisNodeAttributeValue("折扣卡", "折扣率") + "'></Data>");

            ArrayList objList = new ArrayList();
            objList.Add(objModelItem);
            objList.Add(objMdlDisInfo);
            objList.Add(sb.ToString());

            // The line, the discount info and the XML reach the form through its Tag; the reply is
            // read back from Tag after the modal dialog closes, so the form must leave a string
            // there.
            frmDiscount.Tag = objList;

            frmDiscount.ShowDialog();

            strReturn = (string)frmDiscount.Tag;
            

            objA1 = null;
            objC1 = null;

            return strReturn;
        }


        /// <summary>
        /// 取消折扣
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
        public bool CancelDiscount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo) {

            ModelItem objModelItem = new ModelItem();
            //促销活动是否已执行
            bool isPromotionState = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));

            EffaceMoney objEffaceMoney = new EffaceMoney();

            // Only lines with positive quantity that are flagged as discounted are undone. The
            // form's own cancel step runs first, and then the scene discount is added back to the
            // amount.
            for (int i = 0; i < objItemData.Count; i++)
            {
                objModelItem = objItemData[i];

                

                //若没有执行过现场折扣或者执行过但已被取消，或者此条记录项数量不大于零，则不需要取消现场折扣
                if (!objModelItem.IsSceneDiscount || objModelItem.Quantity<=0)
                {
                    continue;
                }

                //取消折扣
                objEffaceMoney.CancelDiscountFor(ref objModelItem);
                objModelItem.AccountReceivable = objModelItem.Quantity * objModelItem.QuotePrice;

                objModelItem.FactSellMoney = objModelItem.FactSellMoney + objModelItem.SceneDiscountMoney;



                objModelItem.DisUnitPrice = ItemData.Mod(objModelItem.FactSellMoney, objModelItem.Quantity);

                objModelItem.DiscountRate = ItemData.Mod(objModelItem.FactSellMoney, objModelItem.AccountReceivable) * 100;

                objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                // As in the other paths, the promotion price follows the line price only while no
                // promotion is running.
                if (!isPromotionState)
                {
                    objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;
                }
                objModelItem.KeyIn = "";

                //将计算会来的值给界面界面属性
                objModelItem.SceneDiscountMoney = 0;

                objModelItem.SceneDiscountPrice = objModelItem.QuotePrice;

                objModelItem.SceneDiscountType = "";

                objModelItem.SceneDiscountRate = 100;

                objModelItem.IsSceneDiscount = false;

                objModelItem.OtherOperator = "";

                //回填该商品的数据
                objModelItem.ItemData.Update(objModelItem, i);
            }

            //最后执行取消折扣完，更改取消折扣的标志
            objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "折扣状态", "False");
            objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "撤消折扣", "False");

            return true;
        }

        /// <summary>
        /// 取消某一项的现场折扣
        /// </summary>
        /// <param name="objModelItem"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
        public bool CancelDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {

            // This cancels every scene-discounted line on the item's receipt, not just this item.
            ItemData itemData = objModelItem.ItemData;
            return CancelDiscount(ref itemData, ref objMdlDisInfo);
             
        }
        #endregion


    }

}
