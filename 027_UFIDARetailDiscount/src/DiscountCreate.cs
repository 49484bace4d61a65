/*
 * A factory that keeps exactly one Discount instance. On the first call it creates one and stores
 * it in the inherited discounts list. On later calls it finds that instance by exact type and
 * returns it. The base constructor already calls CreateDiscount, so the list holds the instance as
 * soon as the factory exists.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 折扣工厂
    /// </summary>
   public class DiscountCreate : IDiscountCreate
    {
       #region 构造函数

       #region ReturnPurchaseReturnData 成员列表
       public DiscountCreate()
        {
        }

        /// <summary>
        /// 创建方法
        /// </summary>
        /// <returns></returns>
        public override IDiscount CreateDiscount()
        {
            // The type match is exact, so a subclass of Discount in the list would not be
            // returned.
            foreach (IDiscount objDiscount in discounts)
            {
                if (objDiscount.GetType() == typeof(Discount))
                {
                    return objDiscount;
                }
            }
            Discount objPromotionPrice = new Discount();
            discounts.Add(objPromotionPrice);
            return objPromotionPrice;
        }
        #endregion

        #endregion


    }
}
