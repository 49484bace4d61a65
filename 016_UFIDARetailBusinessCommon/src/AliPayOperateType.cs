namespace UFIDA.Retail.Business.Common
{
    public enum AliPayOperateType
    {
        /// <summary>
        /// Unknown is 0, so an unset operation reads as Unknown rather than Pay.
        /// </summary>
        Unknown,
        Pay,
        PayQuery,
        Refund,
        RefundQuery,
        Cancel
    }
}
