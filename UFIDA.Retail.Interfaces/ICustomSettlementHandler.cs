namespace UFIDA.Retail.Interfaces
{
    /// <summary>
    /// 结算方式的外挂处理程序（结算方式设置中以“程序集,类名”给出，收款时创建）
    /// </summary>
    public interface ICustomSettlementHandler
    {
        void Initialize(object context, IDataWindowContainer2 container);

        /// <summary>返回这种结算方式收取的金额</summary>
        decimal Execute(System.Data.DataSet retailDetail, decimal oweMoney);

        void Release();
    }
}
