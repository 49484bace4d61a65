/*
 * Ranks and reorders promotion rows by promotion kind, and keeps the process-wide execution order
 * of promotion kinds. GetDiscount turns a ftinPromotionUnitMode value into a fresh
 * PreferentialQuomodo of the matching kind, and its CompareTo drives the three reordering methods.
 * These methods move row contents by swapping DataRow.ItemArray values instead of moving row
 * objects. The execution order lives in one static list, filled with the default order when the
 * class is first used and replaced by ResetPromotionRules or the ListExecuteRules setter.
 */
using System;
using System.Collections.Generic;

using System.Collections;
using System.Data;

using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using System.Windows.Forms;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 网络零售在使用过程中发现对于这个优惠等级的判定管理不好。运行过程可以采用静态方案
    /// 对于优惠方案的等级仅有三种情况，因此没有必要使用工厂。 用法如下
    /// PromotionExecuteHelper.GetDiscount(2).CompareTo(PromotionExecuteHelper.GetDiscount(1));
    /// </summary>
    public sealed class PromotionExecuteHelper
    {

        static PromotionExecuteHelper()
        {
            // -1 is not 0, so the startup order is the default branch: price, money, ratio,
            // largess, gift token.
            listExecuteRules = ExecuteRuleFactory.GetExecuteRuleArray(-1);
        }

        private static IList<IPreferentialQuomodo> listExecuteRules;
        public static IList<IPreferentialQuomodo> ListExecuteRules
        {
            get { return PromotionExecuteHelper.listExecuteRules; }
            set { PromotionExecuteHelper.listExecuteRules = value; }
        }

        //获取优惠级别的信息
        public static PreferentialQuomodo GetDiscount(int promotionUnitMode)
        {
            PreferentialQuomodo objDiscounInfo = null;

            // AllPrototype and any unlisted mode return null; the reordering methods call
            // CompareTo on the result for row i, so rows reaching them must carry one of the five
            // listed modes.
            switch (promotionUnitMode)
            {
                case (int)DisInformation.EuPrototype: //一口价

                    objDiscounInfo = new PromotionPrice();
                    break;
                case (int)DisInformation.EuPrototype2:   //打折

                    objDiscounInfo = new DiscounRatio();
                    break;

                case (int)DisInformation.EuPrototype3:  //减价

                    objDiscounInfo = new DiscounMoney();
                    break;
                case (int)DisInformation.CPrototype:  //赠品

                    objDiscounInfo = new Largess();
                    break;
                case (int)DisInformation.VPrototype:  //赠券

                    objDiscounInfo = new GiftToken();
                    break;
                case (int)DisInformation.AllPrototype:   //全部适配

                    break;
                default:

                    break;
            }

            return objDiscounInfo;
        }
        /// <summary>
        /// 重新设置优惠的顺序
        /// </summary>
        /// <param name="ruleId"></param>
        public static void ResetPromotionRules(int ruleId)
        {
            // Replaces the shared static list, so every later reader of ListExecuteRules sees the
            // new order.
            listExecuteRules = ExecuteRuleFactory.GetExecuteRuleArray(ruleId);
        }
        //重置优惠级别
        /// <summary>
        ///优先级别判定算法如下
        ///   例如：可以通过优惠的优先级别对其进行从小到大的排序（冒泡排序），替代钻石型
        ///   假如存在ABCD四种优惠的权重分别如下
        ///   优惠级别小、级别低。 权重大、级别高的优惠可能会与其他优先级较低的优惠进行替换。
        ///   优惠级别赠品 ＜ 赠券 ／打折 ／ 减价
        /// 优惠级别大的， 在第一个重复出现的时候退出
        ///   使用冒泡排序。 第一次将优惠级别在最后
        ///   ADBC -> ADBC
        ///   第二次将优惠级别提到第三名
        ///   ADBC -> DABC -> DBAC   --     2-B交换
        ///   第三次将优惠级别提到第二名
        ///   DBAC -> BDAC
        /// </summary>
        /// <param name="dt"></param>
        public static void Revert(DataTable dt)
        {
            if (dt != null)
            {
                RevertRows(dt.Rows);
            }
        }

        public static void RevertRows(DataRowCollection drs)
        {

            for (int i = 0; i < drs.Count; i++)
            {
                // The unboxing cast needs the column to hold boxed Int32 values; the DataRow[]
                // overload uses Convert.ToInt32 and accepts other numeric types.
                PreferentialQuomodo minDiscount = PromotionExecuteHelper.GetDiscount((int)drs[i]["ftinPromotionUnitMode"]);
                int currentMin = i;
                if (currentMin + 1 <= drs.Count - 1)
                {
                    for (int j = currentMin + 1; j < drs.Count; j++)
                    {
                        PreferentialQuomodo targetMinDiscount = PromotionExecuteHelper.GetDiscount((int)drs[j]["ftinPromotionUnitMode"]);
                        // The row that opened pass i is carried forward: each later row whose kind
                        // it compares below swaps contents with it, and currentMin follows it,
                        // while minDiscount stays fixed within the pass. Example: kinds [a, c, b],
                        // with a below both others and b below c: pass 0 swaps rows 0,1 then 1,2,
                        // giving [c, b, a]; pass 1 finds b not below a, so the order stays [c, b,
                        // a].
                        if (minDiscount.CompareTo(targetMinDiscount) < 0)
                        {
                            // Swapping ItemArray copies field values between the two DataRow
                            // objects, so the rows keep their places in the table and only their
                            // contents trade.
                            object[] tempObjs = drs[currentMin].ItemArray;
                            object[] minObj = drs[j].ItemArray;
                            drs[currentMin].ItemArray = minObj; ;
                            drs[j].ItemArray = tempObjs;
                            currentMin = j;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 优先级排序原则修改为依据优惠方案的优先级排序
        /// </summary>
        /// <param name="drs"></param>
        public static void RevertRows(DataRow[] drs)
        {
            for (int i = 0; i < drs.Length; i++)
            {
                PreferentialQuomodo minDiscount = PromotionExecuteHelper.GetDiscount(Convert.ToInt32(drs[i]["ftinPromotionUnitMode"]));
                int currentMin = i;
                if (currentMin + 1 <= drs.Length - 1)
                {
                    for (int j = currentMin + 1; j < drs.Length; j++)
                    {
                        PreferentialQuomodo targetMinDiscount = PromotionExecuteHelper.GetDiscount(Convert.ToInt32(drs[j]["ftinPromotionUnitMode"]));
                        // Same carry-forward as the collection overload, but the array's DataRow
                        // objects are rows of a table, so the swaps rewrite those rows' contents
                        // in the table as well, not just in the array.
                        if (minDiscount.CompareTo(targetMinDiscount) < 0)
                        {
                            object[] tempObjs = drs[currentMin].ItemArray;
                            object[] minObj = drs[j].ItemArray;
                            drs[currentMin].ItemArray = minObj; ;
                            drs[j].ItemArray = tempObjs;
                            currentMin = j;
                        }
                    }
                }
            }
        }

        //对优惠级别进行排序
        /// <summary>
        /// 优惠级别相同的方案直接按默认的优先级排序，如果优惠级别不相同，那么按优惠级别相互替换
        /// </summary>
        /// <param name="drs"></param>
        public static void RevertRowsNew(DataRow[] drs)
        {
            // Ids and modes are copied out first because the swaps below rewrite row contents;
            // pass i then uses the values row i had on entry.
            List<string> priority = new List<string>();
            List<string> pppd = new List<string>();

            for (int m = 0; m < drs.Length; m++)
            {
                pppd.Add(drs[m]["fchrPPDetailID"].ToString());
                priority.Add(drs[m]["ftinPromotionUnitMode"].ToString());
            }
            for (int i = 0; i < drs.Length; i++)
            {
                PreferentialQuomodo minDiscount = PromotionExecuteHelper.GetDiscount(Convert.ToInt32(priority[i]));

                // The pass works on the whole owning table, not only the array. It finds the table
                // row whose fchrPPDetailID equals the snapshot id and carries it past every later
                // table row whose kind it compares below, including rows absent from the array.
                for (int k = 0; k <= drs[i].Table.Rows.Count - 1; k++)
                {
                    if (pppd[i].Equals(drs[i].Table.Rows[k]["fchrPPDetailID"].ToString()))
                    {
                        int currentMin = k;
                        if (currentMin + 1 <= drs[i].Table.Rows.Count - 1)
                        {
                            for (int j = currentMin + 1; j < drs[i].Table.Rows.Count; j++)
                            {
                                PreferentialQuomodo targetMinDiscount = PromotionExecuteHelper.GetDiscount(Convert.ToInt32(drs[i].Table.Rows[j]["ftinPromotionUnitMode"]));
                                if (minDiscount.CompareTo(targetMinDiscount) < 0)
                                {
                                    object[] tempObjs = drs[i].Table.Rows[currentMin].ItemArray;
                                    object[] minObj = drs[i].Table.Rows[j].ItemArray;
                                    drs[i].Table.Rows[currentMin].ItemArray = minObj;
                                    drs[i].Table.Rows[j].ItemArray = tempObjs;



                                    currentMin = j;
                                }
                            }
                        }
                    }
                }


            }
        }
    }
}
