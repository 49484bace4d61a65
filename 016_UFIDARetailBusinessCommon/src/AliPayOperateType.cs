/*
 * Enumerates Alipay operations, numbered 0 through 5.
 */
namespace UFIDA.Retail.Business.Common
{
    public enum AliPayOperateType
    {
        Unknown,
        Pay,
        PayQuery,
        Refund,
        RefundQuery,
        Cancel,
        /// <summary>
        /// 撤销（冲正）的别名，与管理端 fintType 5 相同
        /// </summary>
        Negative = Cancel,
        /// <summary>
        /// Undo shares value 5 with Cancel and Negative, so all three names compare equal.
        /// </summary>
        Undo = Cancel
    }
}
