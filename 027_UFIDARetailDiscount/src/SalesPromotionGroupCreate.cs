/*
 * Factory that returns the single SalesPromotionGroup kept in the inherited discounts list,
 * creating it and adding it to the list when none is there yet.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 商品组合促销作业类的生产者
    /// </summary>
    public class SalesPromotionGroupCreate : IDiscountCreate
    {
        public SalesPromotionGroupCreate()
        {
        }

        public override IDiscount CreateDiscount()
        {
            foreach (IDiscount item in discounts)
            {
                // GetType equality means only an exact SalesPromotionGroup match is returned, not
                // a derived type.
                if (item.GetType() == typeof(SalesPromotionGroup))
                {
                    return item;
                }
            }
            IDiscount objDiscount = new SalesPromotionGroup();
            discounts.Add(objDiscount);
            return objDiscount;
        }
    }
}
