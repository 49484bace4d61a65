namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 预订单在开单界面的状态（ItemData.PresellState）：1 预订，2 预订保存中，3 交款（发货），4 交款保存中，
    /// 5 取货（退订），6 取货保存中。
    /// </summary>
    public enum ePreSellState
    {
        /// <summary>保存中的预订单由系统锁定</summary>
        SystemLock = 2,
        /// <summary>已下单（锁定）</summary>
        UserLock = 2,
        /// <summary>交款发货</summary>
        Shipment = 3,
        /// <summary>交款发货保存中</summary>
        UnShipment = 4,
        /// <summary>取货（退订）</summary>
        ShipModify = 5,
        /// <summary>取货（退订）保存中</summary>
        UnShipModify = 6
    }

    /// <summary>
    /// 预订单在开单界面的状态（ItemData.PresellState），按业务分：预订、交款销售、退订。
    /// </summary>
    public enum PreRetailState
    {
        /// <summary>预订</summary>
        Presell = 1,
        /// <summary>预订保存中</summary>
        SalePreser = 2,
        /// <summary>交款销售</summary>
        Sale = 3,
        /// <summary>交款销售保存中</summary>
        Wholesale = 4,
        /// <summary>退订</summary>
        Backup = 5,
        /// <summary>退订保存中</summary>
        WholesalePreser = 6
    }

    /// <summary>
    /// 不能改数量的预订单状态（ItemData.PresellState）
    /// </summary>
    public enum Enum_PreOrderState
    {
        /// <summary>交款发货</summary>
        PreorderStateOut = 3,
        /// <summary>取货（退订）</summary>
        PreorderStateReturn = 5
    }

    /// <summary>
    /// 单据的预订状态（MDLSellBill.PresellBillState）：0 与预订无关，1 预订单，2 预订单的退货，3 交款（订金），
    /// 4 交款金额为零（全额挂账），5 关联自退订单，6 关联自取货单。
    /// </summary>
    public enum PresellBillState
    {
        /// <summary>普通销售</summary>
        SingleSale = 0,
        /// <summary>普通销售</summary>
        StatusBillstate_SingleSale = 0,
        /// <summary>预订单</summary>
        Lock_VipSaleBill = 1,
        /// <summary>预订单的退货</summary>
        Lock_BarcodeSaleBill = 2,
        /// <summary>交款（订金）</summary>
        Saving_SmallBalance = 3,
        /// <summary>交款金额为零（全额挂账）</summary>
        Saving_UnlockDeal = 4,
        /// <summary>退订</summary>
        PickUp_VipSaleBill = 5,
        /// <summary>取货</summary>
        PickUp_BarcodeSaleBill = 6
    }

    /// <summary>
    /// 收款方式的支付类型（SettleStyle.fintPayType）中走通联刷卡的几种
    /// </summary>
    public enum ReceiptPayType
    {
        /// <summary>信用卡</summary>
        POSCardCredit = 8,
        /// <summary>借记卡</summary>
        POSCardDebit = 9,
        /// <summary>其他卡（贷记）</summary>
        OtherCredit = 18,
        /// <summary>其他卡（借记）</summary>
        OtherDebit = 19
    }

    /// <summary>
    /// 是否（0 否，1 是）
    /// </summary>
    public enum YesOrNoEnum
    {
        No = 0,
        Yes = 1
    }

    /// <summary>
    /// 是否电商订单（RetailVouch.fbitIsECOrder）
    /// </summary>
    public enum EBIsECOrder
    {
        否 = 0,
        是 = 1
    }

    /// <summary>
    /// 是否变更提货券号的单据
    /// </summary>
    public enum EBIsChangeNO
    {
        否 = 0,
        是 = 1
    }

    /// <summary>
    /// 电商订单的预订类型（RetailVouch.ftinPreSellType）
    /// </summary>
    public enum ECPreSellType
    {
        门店自提单 = 1
    }

    /// <summary>
    /// 电商订单状态（RetailVouch.fintECState）
    /// </summary>
    public enum ECSaleState
    {
        销售 = 1,
        退货 = 2
    }

    /// <summary>
    /// 单据是否允许修改（ModelRetailVouch.CanModify）
    /// </summary>
    public enum AllowModifyProperty
    {
        DisAllow = 0,
        Allow = 1
    }

    /// <summary>
    /// 预订单的业绩归属（ModelRetailVouch.ProfitTo）：0 发货门店，1 预订门店，2 未指定
    /// </summary>
    public enum BillProfitTo
    {
        Store = 0
    }

    /// <summary>
    /// 业绩归属未指定（ModelRetailVouch.ProfitTo = 2）
    /// </summary>
    public enum ProfitType
    {
        Abnormal = 2
    }

    /// <summary>
    /// 商品模式（Item.ftinItemModel）：0 联营，1 自营，2 组合件及其配件
    /// </summary>
    public enum AccessoryType
    {
        KeyBomAndComponent = 2
    }

    /// <summary>
    /// 银联刷卡记录的类型（GatheringVouchBankPosDetail.ftinType）：1 正常交易
    /// </summary>
    public enum GatherVoucherBankPosDetailType
    {
        normal = 1
    }

    /// <summary>
    /// 单据保存时的状态
    /// </summary>
    public enum BeforeSaveStatus
    {
        AddState = 1,
        EditState = 2
    }

    /// <summary>
    /// 会员联网查询的结果（VIPOnlineOperater 的返回值）：-1 出错
    /// </summary>
    public enum Enum_VipVerify
    {
        Exception = -1,
        Success = 0
    }

    /// <summary>
    /// 手机验证码的用途
    /// </summary>
    public enum VeriType
    {
        FAIL_SHIFT_RETURN
    }

    /// <summary>
    /// 微信支付的结果（WXPayOnLineHelper.WXPay 的返回值）
    /// </summary>
    public static class WXPayTradeStateEnum
    {
        public const int SUCCESS = 0;
    }

    /// <summary>
    /// 支付宝支付的结果（AliPayOnLineHelper.AliPay 的返回值）
    /// </summary>
    public static class AliPayTradeStateEnum
    {
        public const int SUCCESS = 0;
    }

    /// <summary>
    /// 促销中心（特价促销）的折扣区节点和服务返回值
    /// </summary>
    public static class Consts
    {
        /// <summary>折扣区中促销活动的节点名</summary>
        public const string SP_PromotionCenter = "促销活动";
        /// <summary>是否已执行促销的属性</summary>
        public const string SP_isExec = "折扣状态";
        /// <summary>联网服务成功</summary>
        public const long RESULT_SUCCESS = 0;
    }

    /// <summary>
    /// 窗体的编辑方式
    /// </summary>
    public enum EditMode
    {
        View
    }
}
