/*
 * Enumerates formula kinds as integers, with SalePromotion at 0.
 */
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Business.Common.Actions
{
    /// <summary>
    /// 描述公式类型：如订单促销，购物券送促销
    /// </summary>
    public enum FormulaType
    {
        SalePromotion,
        /// <summary>
        /// The explicit 1 sets the numbering that follows, so Promotion is 2 and UserDefined is 7.
        /// </summary>
        Unknown=1,
        /// <summary>
        /// 促销、过滤、SQL、动态、组合直接、自定义公式：原样返回
        /// </summary>
        Promotion,
        Filter,
        Sql,
        Dynamic,
        AssDirect,
        UserDefined
    }
}
