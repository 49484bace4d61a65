using System;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// 字符串是中文，枚举项关联Web.AccessHelper.cs文件里的中文，所有默认启动都有，切勿改动
    /// 卡的操作
    /// </summary>
    public enum OperateType
    {
        /// <summary>
        /// 字符串是中文，枚举项关联Web.AccessHelper.cs文件里的中文，所有默认启动都有，切勿改动
        /// 查询卡的金额
        /// </summary>
        查询,
        /// <summary>
        /// 字符串是中文，枚举项关联Web.AccessHelper.cs文件里的中文，所有默认启动都有，切勿改动
        /// 给卡充值
        /// </summary>
        充值,
        /// <summary>
        /// 字符串是中文，枚举项关联Web.AccessHelper.cs文件里的中文，所有默认启动都有，切勿改动
        /// 卡金额消费(储值卡使用)
        /// </summary>
        消费,
        /// <summary>
        /// 字符串是中文，枚举项关联Web.AccessHelper.cs文件里的中文，所有默认启动都有，切勿改动
        /// 卡金额消费(储值卡不想使用，但该操作未卡退货用)
        /// </summary>
        退货,
        /// <summary>
        /// 字符串是中文，枚举项关联Web.AccessHelper.cs文件里的中文，所有默认启动都有，切勿改动
        /// 查询卡交易流水
        /// </summary>
        查询消费记录,
        /// <summary>
        /// 字符串是中文，枚举项关联Web.AccessHelper.cs文件里的中文，所有默认启动都有，切勿改动
        /// 启用储值卡
        /// </summary>
        启用卡,
        /// <summary>
        /// 字符串是中文，枚举项关联Web.AccessHelper.cs文件里的中文，所有默认启动都有，切勿改动
        /// 停用储值卡
        /// </summary>
        停用卡,
        /// <summary>
        /// 字符串是中文，枚举项关联Web.AccessHelper.cs文件里的中文，所有默认启动都有，切勿改动
        /// 更换储值卡
        /// </summary>
        换卡,
        /// <summary>
        /// 字符串是中文，枚举项关联Web.AccessHelper.cs文件里的中文，所有默认启动都有，切勿改动
        /// 储值卡模糊查询
        /// </summary>
        模糊查询,
        /// <summary>
        /// 字符串是中文，枚举项关联Web.AccessHelper.cs文件里的中文，所有默认启动都有，切勿改动
        /// 储值卡较验
        /// </summary>
        卡较验,
        /// <summary>
        /// 字符串是中文，枚举项关联Web.AccessHelper.cs文件里的中文，所有默认启动都有，切勿改动
        /// 更改储值卡状态
        /// </summary>
        更改储值卡状态,
        /// <summary>
        /// 字符串是中文，枚举项关联Web.AccessHelper.cs文件里的中文，所有默认启动都有，切勿改动
        /// 储值卡赠送
        /// </summary>
        储值卡赠送,
        /// <summary>
        /// 返回多张ERP卡信息
        /// </summary>
        多卡查询
    }

    /// <summary>
    /// 积分的操作
    /// </summary>
    enum VIPPointOperaterType
    {
        /// <summary>
        /// Members run 0 to 7 in order, so inserting or reordering any of them shifts every later
        /// value; only the later members are pinned explicitly.
        /// </summary>
        QueryPoint,
        SavePoint,
        VipMinusRecords,
        PointPay,
        Cancel,
        QueryVip,
        QueryVipRetail,
        SaveVipComsumerInfo,
        /// <summary>
        /// Pinned to 9, leaving 8 unassigned; set the value explicitly so it survives edits above.
        /// </summary>
        QueryPointValidate = 9,
        /// <summary>
        /// Value 11 is skipped before VerifiCode, so the numbering is not contiguous and must not
        /// be assumed to be.
        /// </summary>
        QueryVipPhone = 10,
        /// <summary>
        /// 获取短信验证码
        /// </summary>
        VerifiCode = 12,
        /// <summary>
        /// 查询积分剩余兑换次数
        /// </summary>
        QueryVipRetailCount = 13
    }

    /// <summary>
    /// 优惠券的操作类型
    /// </summary>
    public enum DiscountCardOperationType
    { 
        /// <summary>
        /// Values are positional from 0, so the order of these members defines their numeric codes.
        /// </summary>
        Query,
        Used,
        Cancel
    }

    /// <summary>
    /// 换单号的操作类型
    /// </summary>
    public enum ChangeNoOperationType
    { 
        Query,
        UnUsed,
        Used,
        /// <summary>
        /// 单据保存、删除、作废，领券销售、退货，收款时的提货券操作
        /// </summary>
        Add,
        Del,
        delete,
        CancelUse,
        OtherInputDelete,
        LQXS,
        LQTH,
        Gathering
    }

    /// <summary>
    /// 卡号操作
    /// </summary>
    public enum SNOperationType 
    { 
        /// <summary>
        /// Unlike CardOperationType, saled is 0 and unsaled is 1 here, so the two enums cannot be
        /// cast into each other.
        /// </summary>
        saled,
        unsaled,
        used,
        unused,
        Query,
        /// <summary>
        /// 单据保存、删除、作废时的序列号操作
        /// </summary>
        Add,
        Del,
        Delete,
        delete,
        CancelUse,
        /// <summary>
        /// 销售、退货
        /// </summary>
        Sold,
        Return,
        XS,
        TH,
        /// <summary>
        /// 会员礼券使用、退回
        /// </summary>
        Use,
        Back,
        GiftTokenSaleOperate,
        GiftTokenSaleBack,
        /// <summary>
        /// 电子礼券：收银、生成券码、订单、提货
        /// </summary>
        PayCash,
        GenCode,
        SaleOrder,
        SalePickUp
    }

    /// <summary>
    /// 卡的销售状态
    /// </summary>
    public enum CardOperationType
    {
        /// <summary>
        /// unsaled is 0, so a default-initialised value reads as unsaled rather than unknown.
        /// </summary>
        unsaled,
        saled,
        unknown
    }


    /// <summary>
    /// 联机订金的操作类型
    /// </summary>
    public enum DepositOnlineOperatorType
    {
        /// <summary>
        /// QueryItemInfo is 0 and the next member jumps to 3, leaving 1 and 2 unused; later members
        /// follow on from 3.
        /// </summary>
        QueryItemInfo,
        QueryDepositItems = 3,
        QueryVouchLixt,
        QueryVouchDetail,
        QueryAdjustVouchLixt,
        QueryAdjustVouchDetail,
        SaveDepositVouch,
        SaveDepositAdjustVouch
    }

    /// <summary>
    /// 发票操作
    /// </summary>
    public enum InvoiceOperateType
    {
        saled,
        unsaled
    }
    /// <summary>
    /// 线上单据所要执行的操作
    /// </summary>
    public enum O2OOrderOperEnum
    {
        /// <summary>
        /// 单据下载
        /// </summary>
        Download,
        /// <summary>
        /// 单据查询
        /// </summary>
        Query,
        /// <summary>
        /// 下单请求
        /// </summary>
        Add,
        /// <summary>
        /// 退单下载
        /// </summary>
        DownloadBack,
        /// <summary>
        /// 退单请求
        /// </summary>
        BackRequest
    }
    /// <summary>
    /// 查询实体参数
    /// </summary>
    public struct O2OOrderQueryParams
    {
        /// <summary>
        /// As a struct, a default instance has queryEnum set to Download and every string null, so
        /// callers must handle null fields.
        /// </summary>
        public O2OOrderOperEnum queryEnum;
        public String startDate;
        public String endDate;
        public String cusPerson;
        public String mobileNo;
        public String items;
        public String tradeCode;
        public String pickupCode;
        public String memberNo;
        public String ecOrderID;
        public String drpECOrderID;
        public String backWaybillCode;
    }
    /// <summary>
    /// DRP查询的类型
    /// </summary>
    public enum OweRelationMode
    {
        Normal,
        Retail,
        Gathering,
        /// <summary>
        /// 零售单（新单、赊销、发货）：UpdateOweRelations 按零售单重取报单，管理端上传零售报单
        /// </summary>
        Add = Retail,
        NewSalesBill = Retail,
        Cancel = Retail,
        /// <summary>
        /// 收款核销（挂账收款、订金）：管理端上传核销关系
        /// </summary>
        OweRelation = Gathering,
        Deposit = Gathering
    }

    public enum OweGatheringMode
    {
        /// <summary>
        /// Four combinations of sale or sale-back in each direction, numbered 0 to 3 in this order.
        /// </summary>
        GatheringSale,
        GatheringSaleBack,
        GatheringBackSale,
        GatheringBackSaleBack,
    }
}
