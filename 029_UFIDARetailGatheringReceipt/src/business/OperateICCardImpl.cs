namespace UFIDA.Retail.GatheringReceipt.business
{
    /// <summary>
    /// 操作类型
    /// </summary>
    public enum OperateType : int
    {
        /// <summary>
        /// The numeric values are fixed explicitly, so they can be stored or exchanged as integers;
        /// reordering the members does not change them.
        /// </summary>
        查询 = 0,   //查询储值卡
        充值 = 1,        // 储值卡充值
        消费 = 2,       //扣除储值卡消费金额
        退货 = 3,        //储值卡退货
        查询消费记录 = 4,  //查询消费记录
        启用卡 = 5,     //启动储值卡
        停用卡 = 6,     //停用储值卡
        换卡 = 7,        //储值卡换卡
        模糊查询 = 8,    //根据卡类型查询储值卡
        卡较验 = 9,       //储值卡较验
        /// <summary>
        /// Used together with CardStatus to enable or disable a card.
        /// </summary>
        更改储值卡状态 = 10,
        充值查询 = 11,    //储值卡充值查询
        查询付款码 = 12        //通过付款码查询单号
    }

    /// <summary>
    /// 储值卡状态
    /// </summary>
    public enum CardStatus : int
    {
        /// <summary>
        /// Enable is 1 and UnEnable is 0, matching an integer status flag.
        /// </summary>
        Enable = 1,   //可用
        UnEnable = 0  //不可用
    }
}
