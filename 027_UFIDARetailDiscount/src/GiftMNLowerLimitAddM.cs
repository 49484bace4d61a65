/*
 * Grants cumulative gift tokens from a promotion scheme. It finds the sale lines the scheme covers
 * and totals their real selling money. It then counts how many AddMoney steps that total lies
 * above MLowerLimit (through Utility.INT) and multiplies the scheme's per-step token quantity and
 * value by that count. The 是执行判断 attribute picks the mode: judging only sets 判断结果 on the 促销活动
 * node, while executing posts the scaled detail through Utility.AccountGiftToken. The detail's
 * limit and step fields are filled by QuomodoDetailOperate, so they must not be read before it
 * succeeds.
 */
using System;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 赠品存取分支: 满N元半倍(N起不包括)可赠Z元,可积累。
    /// </summary>
    public class GiftMNLowerLimitAddM : IGiftToken, IQuomodoDetail
    {		
        public GiftMNLowerLimitAddM()
        {
        }

        #region IGiftToken 成员

        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {			
            #region 当前计算方法：1.获取传入_ItemData里满足条件的商品行；2.以现场折扣给的最终价格判断；3.如果大于等于N元，则满足条件，并得到最终赠券面值
			// Decides the behaviour of every exit below. When true, nothing is posted and only the
			// verdict is written.
			bool blOnlyForJudge = Tools.GetBoolColumnValue( objMdlDisInfo.GetDisNodeAttributeValue("促销活动","是执行判断" ) );//是判断还是执行

			ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail = new ModelPreferentialQuomodoDetail();
			
			//1.1 获取满足条件的商品行
			ItemArea objItemArea = new ItemArea();
            ItemData objItemDataOfSelect = new ItemData();
            string strVIPJoinRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            // The selection takes the VIP participation rule into account and replaces the
            // placeholder ItemData allocated just before.
            objItemDataOfSelect = objItemArea.GetSelectItemArea(objItemData, objMdlQuomodo,strVIPJoinRule);
                        
			bool blIsVIP = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态")); 
			objModelPreferentialQuomodoDetail.IsVIPUser = blIsVIP;
			
			//1.2 获取结果集中的商品的金额总和，数量总和
            objModelPreferentialQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objItemDataOfSelect, objMdlDisInfo);
			objModelPreferentialQuomodoDetail.ItemAllQuantity = objItemDataOfSelect.QuantityTotal;//本次促销范围内商品总数量
            // Recorded on the caller's data before the empty-scope test, so later proportional
            // allocation sees this scope's total even if nothing is granted.
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal(objItemDataOfSelect, objMdlDisInfo);//记录本次促销范围内的对象值(进行比率性分摊折让、赠券、赠品时会用到)
						
			//如果没有符合条件的商品行
			if ( objItemDataOfSelect.Count < 1 )
			{
				// No matching lines always yields False, in execute mode too.
				objMdlDisInfo.SetDisNodeAttributeValue("促销活动","判断结果","False");
				return ;
			}
			// 2.处理赠品/赠券规则明细计算等操作
			double totalMoneyOfSelectItemData = 0.0;	//满足促销的商品金额
			double MLowerLimit = 0.0;		//满足N元
			double AddMoney = 0.0;			//每增加M元赠送
			double dMoney = 0.0;			//赠 金额
			double dQuantity = 0.0;			//赠 数量M			
			
			bool blResultYes = false ;
			// Gets the full item data rather than the selection. The ref detail is filled with the
			// lower limit, step size and per-step gift amounts.
			blResultYes = QuomodoDetailOperate( objItemData, objMdlQuomodo, ref objModelPreferentialQuomodoDetail,objMdlDisInfo );
			//如果不成功则返回
			if( !blResultYes )
			{
				if (blOnlyForJudge )//如果是判断则将结果写入节点
				{
					objMdlDisInfo.SetDisNodeAttributeValue("促销活动","判断结果","False");
				}
                return;
            }

			dMoney = objModelPreferentialQuomodoDetail.GiftTokenAddMoney;
			dQuantity = objModelPreferentialQuomodoDetail.GiftTokenQuantity;
			totalMoneyOfSelectItemData = Utility.FactSellMoneyTotal(objItemDataOfSelect, objMdlDisInfo);
			MLowerLimit = objModelPreferentialQuomodoDetail.MLowerLimit;
			AddMoney = objModelPreferentialQuomodoDetail.AddMoney;
			// Guards the step division that follows; a zero step returns without touching 判断结果.
			if (AddMoney.Equals(0))
			{
				return;
			}
			// Example: scope total 520, MLowerLimit 200 and AddMoney 150 give 320 / 150 ≈ 2.13.
			// That quotient, passed through Utility.INT, scales the per-step quantity and the
			// per-step money alike.
			double dTmpQuantity = dQuantity * Utility.INT((totalMoneyOfSelectItemData - MLowerLimit)/AddMoney);
            double dTmpMoney = dMoney * Utility.INT((totalMoneyOfSelectItemData - MLowerLimit) / AddMoney);
			dQuantity = dTmpQuantity;
			dMoney = dTmpMoney;

            //如果结果>0
            if (dQuantity <= 0)
            {
                // Returns without writing 判断结果 when the scaled quantity is not positive, even in
                // judge mode.
                return;
            }
			if ( blOnlyForJudge ) //如果是判断则将结果写入节点
			{
				objMdlDisInfo.SetDisNodeAttributeValue("促销活动","判断结果","True");
				return;
			}
			// Overwrites the per-step figures with the scaled totals before posting.
			objModelPreferentialQuomodoDetail.GiftTokenQuantity = dQuantity;
			objModelPreferentialQuomodoDetail.GiftTokenAddMoney = dMoney;
            
			// Both ItemData and the discount info are passed by ref so the posting can change the
			// caller's objects.
			Utility.AccountGiftToken(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objModelPreferentialQuomodoDetail, objItemDataOfSelect);

            //最终结果的折扣单价/折扣总金额/促销说明将在外部完成，这里仅返回传入结果集
            #endregion
        }
        
        //方案明细规则操作
        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill, ModelDiscountInfo objMdlDisInfo)
        {
            // Delegates to Utility.QuomodoDetailOperate. Its boolean result is the success test
            // AccountOperate checks before using the detail.
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);
        }
		#endregion



    }
}
