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
        ECOrder = 3,
        /// <summary>退货（原单退货）</summary>
        ReturnGoods = 4,
        /// <summary>系统单据退货</summary>
        SysReturn = 5,
        /// <summary>无单退货</summary>
        NoneBack = 6,
        /// <summary>送货退回</summary>
        SendBack = 7,
        /// <summary>换货</summary>
        Exchange = 8,
        /// <summary>整单转正</summary>
        AllToY = 9,
        /// <summary>积分兑换</summary>
        Integrate = 10,
        /// <summary>退货处理</summary>
        doReturn = 11,
        /// <summary>退款</summary>
        Refund = 12,
        /// <summary>自提销售</summary>
        Sales = 13,
        /// <summary>换货（换入）</summary>
        Change = 14,
        /// <summary>换货（退回）</summary>
        ExchangeBack = 15,
        /// <summary>销售</summary>
        Sale = 16,
        /// <summary>多买返还</summary>
        BuyMoreReturn = 17,
        /// <summary>退换货</summary>
        ReturnAndExchange = 18,
        /// <summary>整张纸质单据退货</summary>
        EntirePaperBill = 19,
        /// <summary>零售</summary>
        Sell = 20,
        /// <summary>定金退回</summary>
        rtDepositReturn = 25
    }

    /// <summary>
    /// 预订单状态（零售单 fintPresellState）
    /// </summary>
    public enum PresellState
    {
        /// <summary>销售</summary>
        Sale = 0,
        /// <summary>预售</summary>
        Presell = 1,
        /// <summary>已下单</summary>
        Ordered = 2,
        /// <summary>已交款未取</summary>
        TheyNotPick = 3,
        /// <summary>已交款部分未取</summary>
        TheyNotPickPartial = 4,
        /// <summary>已取</summary>
        TheyPicked = 5,
        /// <summary>部分已取</summary>
        TheyPartial = 6
    }

    /// <summary>
    /// 商品类型（零售明细 ftinItemType）
    /// </summary>
    public enum CommodityKind
    {
        /// <summary>普通商品</summary>
        COMMODITY = 0,
        /// <summary>序列号商品</summary>
        SERIALCOMMODITY = 1,
        /// <summary>写卡礼券（有序列号）</summary>
        WRITECARD = 2,
        /// <summary>记录礼券（无序列号）</summary>
        RECORD_CARD = 3,
        /// <summary>储值卡（无序列号）</summary>
        SAVINGSCARD = 5,
        /// <summary>写卡储值卡（有序列号）</summary>
        SAVINGWRITECARD = 6
    }

    /// <summary>
    /// 优惠级别（促销方式的享受模式 ftinPromotionUnitMode）
    /// </summary>
    public enum DisInformation
    {
        /// <summary>一口价</summary>
        EuPrototype = 1,
        /// <summary>打折</summary>
        EuPrototype2 = 2,
        /// <summary>减价</summary>
        EuPrototype3 = 3,
        /// <summary>赠品</summary>
        CPrototype = 4,
        /// <summary>赠券</summary>
        VPrototype = 5,
        /// <summary>全部适配</summary>
        AllPrototype = 6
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
