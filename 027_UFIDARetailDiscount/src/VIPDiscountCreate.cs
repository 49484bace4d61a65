/*
 * Hands out one VIPDiscount from the shared discounts collection, creating and storing it on the
 * first request.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// VIP折扣创建类
    /// </summary>
    public class VIPDiscountCreate:IDiscountCreate

    {
        /// <summary>
        /// 创建折扣管理实体
        /// </summary>
        /// <returns></returns>
        public override IDiscount CreateDiscount()
        {
            foreach (IDiscount item in discounts)
            {
                // Exact type match, so subclasses of VIPDiscount are not reused.
                if (item.GetType() == typeof(VIPDiscount))
                    return item;
            }
            IDiscount temp = new VIPDiscount();
            discounts.Add(temp);
            return temp;
        }
    }
}
