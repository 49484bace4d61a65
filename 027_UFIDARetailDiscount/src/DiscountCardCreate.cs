/*
 * This factory keeps at most one DiscountCard in the inherited discounts list. The first call
 * creates and stores one, and later calls return that same instance.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 折扣卡作业类的生产者
    /// </summary>
    public class DiscountCardCreate : IDiscountCreate
    {
        public DiscountCardCreate()
        {
        }

        public override IDiscount CreateDiscount()
        {
            foreach (IDiscount item in discounts)
            {
                if (item.GetType() == typeof(DiscountCard))
                {
                    return item;
                }
            }
            IDiscount objDiscount = new DiscountCard();
            discounts.Add(objDiscount);
            return objDiscount;
        }
    }
}
