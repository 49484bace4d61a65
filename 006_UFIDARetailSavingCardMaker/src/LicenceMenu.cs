namespace UFIDA.Retail.SavingCardMaker
{
    /// <summary>
    /// 授权菜单选项
    /// </summary>
    public enum LicenceMenu
    {
        /// <summary>
        /// 一卡通管理
        /// </summary>
        ManagerCard = 0x00000020,
        /// <summary>
        /// 一卡通充值
        /// </summary>
        SavingTopup = 0x00000021,
        /// <summary>
        /// 一卡通批量充值
        /// </summary>
        SavingTopupBatch = 0x00000022,
        /// <summary>
        /// 一卡通消费
        /// </summary>
        SavingPay = 0x00000023,
        /// <summary>
        /// 一卡通退款
        /// </summary>
        SavingRefund = 0x00000024
    }
}
