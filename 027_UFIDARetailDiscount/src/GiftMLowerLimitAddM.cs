/*
 * Computes a cumulative gift-token award for a promotion scheme. AccountOperate selects the sale
 * lines in the scheme's scope and measures their actual selling total. It then scales the per-step
 * token quantity and face value by the number of AddMoney steps above MLowerLimit, as given by
 * Utility.INT. It runs in one of two modes read from the 促销活动 node. In judge mode it only reports
 * through 判断结果; in execute mode it passes the scaled scheme detail to Utility.AccountGiftToken.
 * The limits and per-step amounts are valid only after QuomodoDetailOperate, which forwards to
 * Utility.QuomodoDetailOperate, returns true.
 */
using System;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 赠品存取分支: 满或超M元可赠Z元,可积累。
    /// </summary>
    public class GiftMLowerLimitAddM : IGiftToken, IQuomodoDetail
    {		
        public GiftMLowerLimitAddM()
        {
        }

        #region IGiftToken 成员

        public void AccountOperate(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {			
            #region 当前计算方法：1.获取传入_ItemData里满足条件的商品行；2.以现场折扣给的最终价格判断；3.如果大于等于N元，则满足条件，并得到最终赠券面值
			// Read first because every later exit depends on it. True means only decide whether
			// the promotion applies and report it; False means actually grant the tokens.
			bool blOnlyForJudge = Tools.GetBoolColumnValue( objMdlDisInfo.GetDisNodeAttributeValue("促销活动","是执行判断" ) );//是判断还是执行

			ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail = new ModelPreferentialQuomodoDetail();
			
			//1.1 获取满足条件的商品行
			ItemArea objItemArea = new ItemArea();
            ItemData objItemDataOfSelect = new ItemData();
            string strVIPJoinRule = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
            // The scope depends on the sale lines, the scheme and the VIP participation rule, and
            // the returned set replaces the empty ItemData created above.
            objItemDataOfSelect = objItemArea.GetSelectItemArea(objItemData, objMdlQuomodo,strVIPJoinRule);
                        
			bool blIsVIP = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态")); 
			objModelPreferentialQuomodoDetail.IsVIPUser = blIsVIP;
			
			//1.2 获取结果集中的商品的金额总和，数量总和
            objModelPreferentialQuomodoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objItemDataOfSelect, objMdlDisInfo);
			objModelPreferentialQuomodoDetail.ItemAllQuantity = objItemDataOfSelect.QuantityTotal;//本次促销范围内商品总数量
            // Written to the caller's ItemData before the empty check, so the scope total is
            // recorded even when the promotion does not apply.
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal(objItemDataOfSelect, objMdlDisInfo);//记录本次促销范围内的对象值(进行比率性分摊折让、赠券、赠品时会用到)
						
			//如果没有符合条件的商品行
			if ( objItemDataOfSelect.Count < 1 )
			{
				// An empty scope writes False whatever the mode, unlike the later failure exits,
				// which write only in judge mode or not at all.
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
			// Receives the full objItemData, not the selection. The ref detail comes back carrying
			// the lower limit, step amount, and per-step quantity and money used below.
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
			// With a zero step the division below has no meaning, so the call ends here without
			// writing any result.
			if (AddMoney.Equals(0))
			{
				return;
			}
			// Example: scope total 350, MLowerLimit 100 and AddMoney 100 give (350 - 100) / 100 =
			// 2.5. Utility.INT of that quotient multiplies both the per-step quantity and the
			// per-step money. A total below MLowerLimit gives a negative quotient.
			double dTmpQuantity = dQuantity * Utility.INT((totalMoneyOfSelectItemData - MLowerLimit)/AddMoney);
            double dTmpMoney = dMoney * Utility.INT((totalMoneyOfSelectItemData - MLowerLimit) / AddMoney);
			dQuantity = dTmpQuantity;
			dMoney = dTmpMoney;

            //如果结果>0
            if (dQuantity <= 0)
            {
                // A non-positive quantity ends the call with 判断结果 left unchanged, in judge mode as
                // well.
                return;
            }
			if ( blOnlyForJudge ) //如果是判断则将结果写入节点
			{
				objMdlDisInfo.SetDisNodeAttributeValue("促销活动","判断结果","True");
				return;
			}
			// The scaled totals replace the per-step values in the detail so that AccountGiftToken
			// receives the amounts to grant.
			objModelPreferentialQuomodoDetail.GiftTokenQuantity = dQuantity;
			objModelPreferentialQuomodoDetail.GiftTokenAddMoney = dMoney;

            // Line data and discount info go by ref so the posting can update the caller's
            // objects.
            Utility.AccountGiftToken(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objModelPreferentialQuomodoDetail, objItemDataOfSelect);

            //最终结果的折扣单价/折扣总金额/促销说明将在外部完成，这里仅返回传入结果集
            #endregion
        }
        
        /// <summary>
        /// Implements IQuomodoDetail by delegating to the shared Utility routine. AccountOperate
        /// treats a false result as "scheme not applicable".
        /// </summary>
        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetaill, ModelDiscountInfo objMdlDisInfo)
        {
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetaill, objMdlDisInfo);
        }
		#endregion


    }
}
