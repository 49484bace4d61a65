/*
 * Contract for header types that reference an order via RetailVouchID.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 所有表头里使用了关联订单的，都实现t1这个接口吧。
    /// </summary>
    public interface t1
    {
        string RetailVouchID { get; set; }
    }
}
