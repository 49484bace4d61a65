/*
 * Builds the ordered list of promotion kinds a sale is run through, and a readable text of that
 * order. Rule id 0 gives price, ratio, money, largess, gift token. Every other id falls to the
 * default branch, which swaps ratio and money. GetRuleDisplayText rebuilds the list and joins the
 * kinds' ToString texts.
 */
using System.Collections.Generic;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 优惠执行顺序工厂
    /// </summary>
    public sealed class ExecuteRuleFactory
    {
        ///<summary>
        /// 根据优惠顺序ID返回一个优惠顺序数组
        ///</summary>
        ///<param name="ruleId">优惠顺序ID</param>
        ///<returns></returns>
        public static IList<IPreferentialQuomodo> GetExecuteRuleArray(int ruleId)
        {
            //定义一个优先主模式
            List<IPreferentialQuomodo> iList = new List<IPreferentialQuomodo>();
            // Each call creates a new list with new instances, so no list items are shared between
            // calls.
            switch (ruleId)
            {
                case 0:
                    iList.Add(new PromotionPrice());
                    iList.Add(new DiscounRatio());
                    iList.Add(new DiscounMoney());
                    iList.Add(new Largess());
                    iList.Add(new GiftToken());
                    break;
                default:
                    //旧的算法在处理时首先进行一口价的优惠处理，然后依次按照满减 满折 赠品 赠券的顺序进行优惠计算，
                    //内部的打折和减钱的计算优先级发生了变化。
                    iList.Add(new PromotionPrice());
                    iList.Add(new DiscounMoney());
                    iList.Add(new DiscounRatio());
                    iList.Add(new Largess());
                    iList.Add(new GiftToken());
                    break;
            }
            return iList;
        }

        /// <summary>
        /// 生成优先顺序主模式的显示信息
        /// </summary>
        /// <returns></returns>
        public static string GetRuleDisplayText(int ruleId)
        {
            string disText = "";

            IList<IPreferentialQuomodo> iList = GetExecuteRuleArray(ruleId);

            foreach (IPreferentialQuomodo iQuomodo in iList)
            {
                if (disText.Length > 0)
                {
                    // Items after the first are joined with "->", except an item whose text is
                    // "赠券", which is appended in parentheses without an arrow; for example, texts
                    // A, B, C, D and 赠券 give "A->B->C->D(赠券)".
                    if (iQuomodo.ToString() != "赠券")
                    {
                        disText = disText + "->" + iQuomodo.ToString();
                    }
                    else
                    {
                        disText = disText + "(" + iQuomodo.ToString() + ")";
                    }
                }
                else
                {
                    disText = disText + iQuomodo.ToString();
                }
            }

            return disText;
        }
    }
}
