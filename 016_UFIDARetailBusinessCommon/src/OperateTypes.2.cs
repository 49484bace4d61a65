namespace UFIDA.Retail.Business.Common
{
    public enum WXPayOperateType
    {
        /// <summary>
        /// Same members and values as AliPayOperateType; Unknown is the default at 0.
        /// </summary>
        Unknown,
        Pay,
        PayQuery,
        Refund,
        RefundQuery,
        Cancel
    }

    public enum SQBPayOperateType
    {
        /// <summary>
        /// Mirrors WXPayOperateType value for value, keeping the payment plugins aligned.
        /// </summary>
        Unknown,
        Pay,
        PayQuery,
        Refund,
        RefundQuery,
        Cancel
    }
}
