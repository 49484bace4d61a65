/*
 * A factory that keeps exactly one PromotionPrice instance in the inherited preferentialQuomods
 * list. It returns a stored instance when its exact type is found, and otherwise creates and
 * stores one. The base constructor calls this method, so the instance exists as soon as the
 * factory is built.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 促销价折扣方式工厂
    /// </summary>
   public class PromotionPriceCreate : IPreferentialQuomodoCreate
    {
        #region 构造函数

       #region ReturnPurchaseReturnData 成员列表
       public PromotionPriceCreate()
        {
        }

        /// <summary>
        /// 创建方法
        /// </summary>
        /// <returns></returns>
        public override IPreferentialQuomodo CreatePreferentialQuomodo()
        {
            // Matching is on exact type, so a subclass of PromotionPrice in the list would not be
            // reused.
            foreach (IPreferentialQuomodo objPreferentialQuomodo in preferentialQuomods)
            {
                if (objPreferentialQuomodo.GetType() == typeof(PromotionPrice))
                {
                    return objPreferentialQuomodo;
                }
            }
            PromotionPrice objPromotionPrice = new PromotionPrice();
            preferentialQuomods.Add(objPromotionPrice);
            return objPromotionPrice;
        }
        #endregion

        #endregion


    }
}
