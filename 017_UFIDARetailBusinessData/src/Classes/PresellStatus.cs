namespace UFIDA.Retail.Business.Data.Classes
{
    /// <summary>
    /// 预订单据状态（零售单 fintPresellState）
    /// </summary>
    public enum PresellStatus
    {
        /// <summary>普通销售</summary>
        Normal = 0,
        /// <summary>预订</summary>
        Presell = 1,
        /// <summary>已确定（下单）</summary>
        Determined = 2,
        /// <summary>已交款未取</summary>
        NotPick = 3,
        /// <summary>部分未取</summary>
        NotPickPartial = 4,
        /// <summary>预订退回</summary>
        Back = 5,
        /// <summary>已确定的预订退回</summary>
        DeterminedBack = 6,
        /// <summary>预订退回（虚拟库存）</summary>
        BackVirtualStocks = 7,
        /// <summary>已确定的预订退回（虚拟库存）</summary>
        DeterminedBackVirtualStocks = 8
    }
}
