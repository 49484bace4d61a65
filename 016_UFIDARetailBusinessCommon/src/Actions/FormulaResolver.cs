/*
 * Rewrites a promotion condition string into a SQL filter, and pulls a gift quantity out of a
 * condition expression. GetFormulaResolvedBy changes only SalePromotion input that contains "###".
 * The text on each side of that marker becomes its own filter, and any "|#" pieces on the left are
 * expanded one by one. GetPresentNum scans the and/or segments for the first one that mentions
 * fintPCount and returns the number that follows its comparison sign. The two methods share no
 * state.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.WebServiceAgent;
namespace UFIDA.Retail.Business.Common.Actions
{
    public class FormulaResolver
    {
        /// <summary>
        /// Returns the input unchanged unless the type is SalePromotion and the text contains
        /// "###". The left part of "###" is a condition that applies only to rows with an empty
        /// fchrPromotionID, and the right part is a promotion-code condition. When both sides have
        /// text they are joined with "or".
        /// </summary>
        public static string GetFormulaResolvedBy(string toBeResolved, FormulaType type)
        {
            string strCalcult = "";
            string strMoney = "";
            string[] pointArry = null;
            string strColumnCalcute = string.Empty; //字段组成的公式

            //促销SQL用到
            if (!string.IsNullOrEmpty(toBeResolved))
            {
                if (type == FormulaType.SalePromotion)
                {
                    if (toBeResolved.IndexOf("###") != -1)
                    {
                        string[] strs = toBeResolved.Split(new string[] { "###" }, StringSplitOptions.None);
                        // Split keeps empty entries, so "A###" gives ["A", ""] and is still
                        // handled here. Text with two or more markers, such as "A###B###C", gives
                        // three parts and is returned unchanged.
                        if (strs.Length == 2)
                        {
                            if (!string.IsNullOrEmpty(strs[0].Trim()) && !string.IsNullOrEmpty(strs[1].Trim()))
                            {
                                // Example: "A###B" becomes "((A AND
                                // LEN(isnull(fchrPromotionID,''))=0 ) or (B))". In B the
                                // fnarPromotionCode and fnarPromotionName columns are renamed to
                                // their fchr forms.
                                if (strs[0].IndexOf("|#") == -1)
                                {
                                    strCalcult = "(" + strs[0].Trim() + " AND LEN(isnull(fchrPromotionID,''))=0 )";
                                    strMoney = "(" + strs[1].Trim().Replace("fnarPromotionCode", "fchrPromotionCode").Replace("fnarPromotionName", "fchrPromotionName") + ")";
                                    toBeResolved = "(" + strCalcult + " or " + strMoney + ")";
                                }
                                else
                                {
                                    strMoney = "(" + strs[1].Trim().Replace("fnarPromotionCode", "fchrPromotionCode").Replace("fnarPromotionName", "fchrPromotionName") + ")";
                                    // Each "|#" piece gets its own copy of the money clause, and
                                    // the pieces are rejoined with " |# ". Example: "A|#C###B"
                                    // becomes "((A AND …=0 ) or (B)) |# ((C AND …=0 ) or (B))".
                                    pointArry = strs[0].Split(new string[] { "|#" }, StringSplitOptions.RemoveEmptyEntries);
                                    for (int i = 0; i < pointArry.Length; i++)
                                    {
                                        if (strColumnCalcute.Length == 0)
                                        {
                                            strColumnCalcute = "((" + pointArry[i].Trim() + " AND LEN(isnull(fchrPromotionID,''))=0 ) or " + strMoney + ")";
                                        }
                                        else
                                        {
                                            strColumnCalcute = strColumnCalcute + " |# ((" + pointArry[i].Trim() + " AND LEN(isnull(fchrPromotionID,''))=0 ) or " + strMoney + ")";
                                        }
                                    }
                                    toBeResolved = strColumnCalcute;
                                }
                            }
                            else if (!string.IsNullOrEmpty(strs[0].Trim()))
                            {
                                // Only the left side has text, so there is no "or" clause.
                                // Example: "A###" becomes "(A AND
                                // LEN(isnull(fchrPromotionID,''))=0 )".
                                if (strs[0].IndexOf("|#") == -1)
                                {
                                    strCalcult = "(" + strs[0].Trim() + " AND LEN(isnull(fchrPromotionID,''))=0 )";
                                    toBeResolved = strCalcult;
                                }
                                else
                                {
                                    pointArry = strs[0].Split(new string[] { "|#" }, StringSplitOptions.RemoveEmptyEntries);
                                    for (int i = 0; i < pointArry.Length; i++)
                                    {
                                        if (strColumnCalcute.Length == 0)
                                        {
                                            strColumnCalcute = "(" + pointArry[i].Trim() + " AND LEN(isnull(fchrPromotionID,''))=0 )";
                                        }
                                        else
                                        {
                                            strColumnCalcute = strColumnCalcute + " |# (" + pointArry[i].Trim() + " AND LEN(isnull(fchrPromotionID,''))=0 )";
                                        }
                                    }
                                    toBeResolved = strColumnCalcute;
                                }
                            }
                            else if (!string.IsNullOrEmpty(strs[1].Trim()))
                            {
                                // Only the right side has text. Example: "###B" becomes "(B)"
                                // after the same column renaming.
                                strMoney = "(" + strs[1].Trim().Replace("fnarPromotionCode", "fchrPromotionCode").Replace("fnarPromotionName", "fchrPromotionName") + ")";
                                toBeResolved = strMoney;
                            }
                            // When both sides are blank after trimming, no branch above ran, and
                            // the result is an empty filter.
                            if (string.IsNullOrEmpty(strs[0].Trim()) && string.IsNullOrEmpty(strs[1].Trim()))
                            {
                                toBeResolved = "";
                            }

                        }

                    }
                }
            }
            return toBeResolved;
        }

        /// <summary>
        /// Returns 0 for null or empty input, when no segment has fintPCount or fintPMoney, and on
        /// any exception.
        /// </summary>
        public static double GetPresentNum(string toBeResolved)
        {
            try
            {
                if (!string.IsNullOrEmpty(toBeResolved))
                {
                    // The separators are matched case-sensitively, so only the exact spellings
                    // and/AND/or/OR split the text. The fintPCount check that follows ignores
                    // case.
                    foreach (string curColName in toBeResolved.Split(new string[] { "and", "AND", "or", "OR" }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        if (curColName.IndexOf("fintPCount", StringComparison.CurrentCultureIgnoreCase) != -1)
                        {
                            // Example: the segment "(fintPCount=3)" splits into ["(fintPCount",
                            // "3", ""], so element 1, "3", is passed to Tools.GetDblColumnValue. A
                            // segment with none of these signs has a single element, so indexing
                            // it throws and the catch returns 0.
                            string[] equalFields = curColName.Split(new string[] { "=", "<", "<=", ")" }, StringSplitOptions.None);
                            return Tools.GetDblColumnValue(equalFields[1].Trim());
                        }
                    }
                    // This is checked only when no segment names fintPCount, and then the fixed
                    // value 888888888 is returned.
                    if (toBeResolved.IndexOf("fintPMoney", StringComparison.CurrentCultureIgnoreCase) != -1)
                        return 888888888d;
                }
                return 0;
            }
            catch (Exception ex)
            {
                Logger.WriteLine("FormulaResolver.GetPresentNum异常：" + ex.ToString());
                return 0;
            }

        }
    }
}
