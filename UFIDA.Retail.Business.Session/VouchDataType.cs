namespace UFIDA.Retail.Business.Session.VouchSession
{
    /// <summary>
    /// 会话（VouchSession.fintType）记录的单据类型
    /// </summary>
    public enum VouchDataType
    {
        /// <summary>零售单（销售与收款一起保存）</summary>
        SaleRetail = 0,
        /// <summary>收款单</summary>
        Gathering = 1,
        /// <summary>收款单（GatheringDataHelper 记录的会话）</summary>
        GatheringVouch = Gathering,
        /// <summary>挂账收款单</summary>
        OweGathering = 2,
        /// <summary>挂账收款单（在线上传时记录的会话）</summary>
        OweGatheringVouchOL = OweGathering,
        /// <summary>优礼券的零售单号（不是待修复的单据）</summary>
        RetailCode = 3
    }
}
