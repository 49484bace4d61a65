/*
 * The base class for promotion types. It defines their default run order from
 * PromotionExecuteHelper.ListExecuteRules. CompareTo finds the index of each object's exact type
 * in that list and reverses the result, so a higher index sorts first.
 */
using System;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 折扣具体方式 赠券,促销价
    /// </summary>
   public class PreferentialQuomodo:IComparable<PreferentialQuomodo>
    {
        #region IComparable 成员

        /// <summary>
        /// 对于默认的折扣方式执行顺序
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public int CompareTo (PreferentialQuomodo other)
        {
            // Null sorts before every real promotion type.
            if (other == null)
            {
                return 1;
            }
            // A type not found in the list keeps the index 0, so it ties with the type at position
            // 0.
            int intThis = 0;
            int intOther = 0;

           //获得当前对象在List中的位置
               for (int i = 0; i < PromotionExecuteHelper.ListExecuteRules.Count; i++)
            {
                if (this.GetType() == PromotionExecuteHelper.ListExecuteRules[i].GetType())
                {
                    intThis = i;
                    break;
                }
            }

           //获得传入对象在List中的位置
               for (int i = 0; i < PromotionExecuteHelper.ListExecuteRules.Count; i++)
            {
                if (other.GetType() == PromotionExecuteHelper.ListExecuteRules[i].GetType())
                {
                    intOther = i;
                    break;
                }
            }

               // The order is reversed. For example, if this object is at index 3 and the other at
               // index 1, the result is -1, so this one comes first in an ascending sort.
               if (intThis > intOther)
            {
                return -1;
            }
            else if (intThis < intOther)
            {
                return 1;
            }
            else
            {
                return 0;
            }
        }
        #endregion
    }
}
