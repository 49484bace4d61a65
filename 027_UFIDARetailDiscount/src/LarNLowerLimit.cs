/*
 * Applies a "满N赠品" largess rule to the items selected by the VIP participation rule. A database
 * flag, fbitSelectLargess, for the rule decides the path. If it is set, the step rows whose
 * minimum quantity does not exceed the selected total are loaded, highest first, and each step's
 * threshold is passed separately through Utility.QuomodoDetailOperate and Utility.AccountLargess.
 * Each detail from that path is collected in a public list. If the flag is not set, one pass uses
 * the total selected quantity. In judge mode a pass only writes "True" or "False" into 判断结果 and
 * stops before any largess is applied.
 */
using System;
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Promotion;
using UFIDA.Retail.Utility;
using System.Collections.Generic;
namespace  UFIDA.Retail.Discount
{
    /// <summary>
    /// 满N赠品
    /// </summary>
    public class LarNLowerLimit : ILargess, IQuomodoDetail
    {
        public LarNLowerLimit()
        {
        }

        /// <summary>
        /// The list is replaced on each AccountOperate call, so it holds only details from the
        /// latest call. Only the step branch adds to it, so after the single-pass branch it stays
        /// empty.
        /// </summary>
        public List<ModelPreferentialQuomodoDetail> objModelPreferentialQuomodoDetailList;

        /// <summary>
        /// 满N赠品处理方式
        /// </summary>
        /// <param name="objItemData">参与促销对象数据集</param>
        /// <param name="objMdlDisInfo">返回结果集数据</param>
        /// <param name="objMdlQuomodo">促销规则模型</param>
        public void AccountOperate(ref ItemData objItemData,ref ModelDiscountInfo objMdlDisInfo, ModelPreferentialQuomodo objMdlQuomodo)
        {
            //是执行判断（true）,执行计算(false)
            bool bitIsJudge = UFIDA.Retail.Common.Tools.GetBoolColumnValue
                (objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "是执行判断"));
            ModelPreferentialQuomodoDetail objMdlQuomoDetail = new ModelPreferentialQuomodoDetail();
            this.objModelPreferentialQuomodoDetailList = new List<ModelPreferentialQuomodoDetail>(100);
            ItemArea objItemArea = new ItemArea();
            ItemData objSelectItemData = new ItemData();
            //VIP用户参与方式（all or 正价商品）
            string participationRule = UFIDA.Retail.Common.Tools.GetStringColumnValue(
                objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "VIP参与规则"));
           
            objSelectItemData = objItemArea.GetSelectItemArea(objItemData, objMdlQuomodo, participationRule);

            this.objModelPreferentialQuomodoDetailList = new List<ModelPreferentialQuomodoDetail>(100);
            objItemData.AllMoneyForSelectItem = Utility.FactSellMoneyTotal
                (objSelectItemData, objMdlDisInfo);
            // Doubling single quotes keeps the ID inside the SQL string literal in both queries
            // below.
            string quomodoId = string.Format("{0}", objMdlQuomodo.PreferentialQuomodoID).Replace("'", "''");
            string strSql = string.Format("select fbitSelectLargess from promotionploydetail where fchrPPDetailID='{0}'", quomodoId);
            // Convert.ToBoolean turns a null scalar, which is what a missing row gives, into
            // false, so that case takes the single-pass branch.
            object objBitSelectLargess = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql);

            if (Convert.ToBoolean(objBitSelectLargess))
            {
                List<double> lstQuantity = new List<double>(100);
                double dblQuantity = objSelectItemData.QuantityTotal;
                // Rows come back highest threshold first, and the quantity text comes from
                // double.ToString under the current culture. Example: a selected total of 7 with
                // steps 2, 5 and 10 returns the rows for 5 and then 2.
                strSql = string.Format("select * from PromotionConditionDStep where flotMinQuantity<={0} and fchrppdetailid='{1}' order by flotMinQuantity desc",
                       dblQuantity.ToString(), quomodoId);
                DataTable dataTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                // When no step qualifies, the method skips this block and ends without writing
                // 判断结果 or applying any largess.
                if (dataTable != null && dataTable.Rows.Count > 0)
                {
                    
                    for (int i = 0; i < dataTable.Rows.Count; i++)
                    {
                        lstQuantity.Add(Convert.ToDouble(dataTable.Rows[i]["flotMinQuantity"]));
                    }
                    // lstQuantity has one entry per row in the same order, so index i lines up
                    // with row i in the loop below.
                    if (lstQuantity.Count > 0)
                    {
                        for (int i = 0; i < dataTable.Rows.Count; i++)
                        {
                            ModelPreferentialQuomodoDetail objMdlQuomoDetail1 = new ModelPreferentialQuomodoDetail();
                            bool bRetNodeObj = UFIDA.Retail.Common.Tools.GetBoolColumnValue
                                (objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
                            objMdlQuomoDetail1.IsVIPUser = bRetNodeObj;

                            objMdlQuomoDetail1.ItemAllMoney = Utility.FactSellMoneyTotal(objSelectItemData, objMdlDisInfo);
                            // The pass uses the step threshold, not the selected total. With a
                            // total of 7 and steps 5 and 2, the first pass is worked out for 5 and
                            // the second for 2.
                            objMdlQuomoDetail1.ItemAllQuantity = lstQuantity[i];
                            
                            if (objSelectItemData.Count < 1)
                            {
                                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                                return;
                            }

                            double dbfactLargess = 0;
                            bool bitIsOperate = QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objMdlQuomoDetail1, objMdlDisInfo);

                            // A failed step or a step with no largess returns at once. Lower steps
                            // are skipped, while largess already applied by earlier steps stays.
                            // In judge mode the first step that gives largess records "True" and
                            // ends the method, so the highest qualifying step decides.
                            if (!bitIsOperate)
                            {
                                if (bitIsJudge)
                                {
                                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                                }
                                return;
                            }
                            dbfactLargess = objMdlQuomoDetail1.LargessQuantity;

                            if (dbfactLargess <= 0)
                            {
                                return;
                            }
                            if (bitIsJudge)
                            {
                                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                                return;
                            }
                            objMdlQuomoDetail1.LargessQuantity = dbfactLargess;
                            // IsSelectLargess is set only on this path and marks the detail as
                            // coming from a step.
                            objMdlQuomoDetail1.IsSelectLargess = true;
                            Utility.AccountLargess(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objMdlQuomoDetail1, objSelectItemData);

                            this.objModelPreferentialQuomodoDetailList.Add(objMdlQuomoDetail1);
                        }
                    }
                    // After the step loop the method ends here, so the single-pass branch never
                    // runs once step rows were found.
                    return;
                }
            }
            else
            {
                bool bRetNodeObj = UFIDA.Retail.Common.Tools.GetBoolColumnValue
                                (objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
                objMdlQuomoDetail.IsVIPUser = bRetNodeObj;

                objMdlQuomoDetail.ItemAllMoney = Utility.FactSellMoneyTotal(objSelectItemData, objMdlDisInfo);
                // Without step selection, one pass uses the whole selected quantity together with
                // its money total.
                objMdlQuomoDetail.ItemAllQuantity = objSelectItemData.QuantityTotal;//用Item总数量进行计算

                // The detail is filled before the emptiness check, but an empty selection still
                // records "False" in either mode and applies nothing.
                if (objSelectItemData.Count < 1)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                    return;
                }

                double dbfactLargess = 0;
                bool bitIsOperate = QuomodoDetailOperate(objItemData, objMdlQuomodo, ref objMdlQuomoDetail, objMdlDisInfo);

                if (!bitIsOperate)
                {
                    if (bitIsJudge)
                    {
                        objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");
                    }
                    return;
                }
                dbfactLargess = objMdlQuomoDetail.LargessQuantity;

                if (dbfactLargess <= 0)
                {
                    return;
                }
                if (bitIsJudge)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "True");
                    return;
                }
                objMdlQuomoDetail.LargessQuantity = dbfactLargess;
                // Only one AccountLargess call happens on this path, and its detail is not added
                // to the public list.
                Utility.AccountLargess(ref objItemData, ref objMdlDisInfo, objMdlQuomodo, objMdlQuomoDetail, objSelectItemData);
            }
        }

        public bool QuomodoDetailOperate(ItemData itemData, ModelPreferentialQuomodo objModelPreferentialQuomodo, ref ModelPreferentialQuomodoDetail objModelPreferentialQuomodoDetail, ModelDiscountInfo objMdlDisInfo)
        {
            return Utility.QuomodoDetailOperate(itemData, objModelPreferentialQuomodo, ref objModelPreferentialQuomodoDetail, objMdlDisInfo);
        }
    }
}
