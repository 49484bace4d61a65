namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 结算方式的支付类型（SettleStyle.fintPayType）中走畅捷支付终端的几种：
    /// 10 银行卡、11 网银在线、12 翼支付、13 微信支付、14 支付宝支付
    /// </summary>
    public enum PaymentMethodType
    {
        银行卡 = 10,
        网银在线 = 11,
        翼支付 = 12,
        微信支付 = 13,
        支付宝支付 = 14
    }

    /// <summary>
    /// 结算方式的支付类型中走通联终端的几种：6 会员卡、7 卡、8 信用卡、9 借记卡
    /// </summary>
    public enum PaymentStyle
    {
        MemberCard = 6,
        Card = 7,
        CreditCard = 8,
        DebitCard = 9
    }

    /// <summary>
    /// 结算方式的支付类型：大于 T_Bill 的（6 起）都是终端或在线支付，退款须与原单金额一致
    /// </summary>
    public enum SettleTypeEnum
    {
        T_Bill = 5
    }

    /// <summary>
    /// 预订单的收款状态（收款界面的 PresellBillState）：1 全部出货，2 已完成提货，3 已收定金未下单，
    /// 5 半款出货，6 尾款结算
    /// </summary>
    public enum PresellBillStateEnum
    {
        RealOrder = 1,
        RealOver = 2,
        IsOrderDeposit = 3,
        RealReal = 5,
        RealOweReal = 6
    }

    /// <summary>
    /// 收款时允许少收（不显示负的找零）的预订单状态：2 生成预订单（收银界面先收款时交来的状态，可只收订金），3 收定金
    /// </summary>
    public enum PresellBillState_Enum
    {
        Generate = 2,
        Receiveable = 3
    }

    /// <summary>
    /// 预订单状态：4 预订单订金的退货
    /// </summary>
    public enum PreSellBillState
    {
        rbsReturn = 4
    }

    /// <summary>
    /// 预订单的处理流程状态（与 0-6 的收款状态不重叠）
    /// </summary>
    public enum EnumPresellBillState
    {
        WaitModify = 7,
        WaitCancel = 8,
        WaitCancelReceived = 9,
        WaitDelete = 10,
        WaitRetailcommit = 11,
        Drafts = 12
    }

    /// <summary>
    /// 客显的显示状态：1 收款，3 退款
    /// </summary>
    public enum ReceiptButtonVisible_Enum
    {
        LEFT = 1,
        RIGHT = 3
    }

    /// <summary>
    /// 客显的显示状态（直接作为 ShowDisplay 的状态值）
    /// </summary>
    public static class UNPosElementTypeEnum
    {
        public const int Payment = 1;
        public const int QuickRefund = 3;
    }

    /// <summary>
    /// 礼券商品的回收规则（Item.fintBackRule）：1 回收券号
    /// </summary>
    public enum SerialNoReturnType
    {
        Return = 1
    }

    /// <summary>
    /// 会员查询方式（VIPOnlineOperater.QueryVIPConsumer 的查询类型）：0 按会员实体精确查询
    /// </summary>
    public enum QueryType
    {
        qtExact = 0
    }
}
