/*
 * WXPayOperateType and SQBPayOperateType give the same six operations the same numbers, 0 through
 * 5; only WXPayOperateType adds alias names.
 */
namespace UFIDA.Retail.Business.Common
{
    public enum WXPayOperateType
    {
        Unknown,
        Pay,
        PayQuery,
        Refund,
        RefundQuery,
        Cancel,
        /// <summary>
        /// 支付、退款、撤销（冲正）的别名，与管理端 fintType 1、3、5 相同
        /// </summary>
        支付 = Pay,
        /// <summary>
        /// 退款 equals Refund, which is 3, so the aliases add no new values.
        /// </summary>
        退款 = Refund,
        Negative = Cancel,
        Undo = Cancel
    }

    public enum SQBPayOperateType
    {
        Unknown,
        Pay,
        PayQuery,
        Refund,
        RefundQuery,
        Cancel
    }
}
