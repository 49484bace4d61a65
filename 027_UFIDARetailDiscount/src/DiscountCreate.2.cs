namespace UFIDA.Retail.Discount
{
    #region 枚举
    /// <summary>
    /// 往销售单上返回的数据类型
    /// </summary>
    public enum ReturnType
    {
        /// <summary>
        /// 不明确
        /// </summary>
        UnKnown = 0,
        /// <summary>
        /// 普通销售单
        /// </summary>
        Normal = 1,
        /// <summary>
        /// 必须引用订单
        /// </summary>
        MustRefer = 2,
        /// <summary>
        /// 电商订单
        /// </summary>
        ECOrder = 3
    }

    /// <summary>
    /// “必须商品”符号殿指定的必须产品是否在选择范围内的判定方式
    /// </summary>
    public enum MustIncludeCheckResult
    {
        /// <summary>
        /// “必须商品”未指定产品，无所谓满足指定产品，可以直接通过。
        /// </summary>
        Unknown = 0,

        /// <summary>
        /// “必须商品”产品范围设备含有指定产品，通过检查
        /// </summary>
        Passed = 1,

        /// <summary>
        /// “必须商品”产品范围内没有找到指定的产品，未通过检查。
        /// </summary>
        Failed = 2
    }
    #endregion

}
