/*
 * A factory that keeps exactly one GiftToken promotion instance in the inherited
 * preferentialQuomods list. It returns the stored instance when its exact type is found, and
 * otherwise creates and stores one. The base constructor calls this method, so the instance exists
 * as soon as the factory does.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 赠券折扣方式工厂
    /// </summary>
   public class GiftTokenCreate : IPreferentialQuomodoCreate
    {
        #region 构造函数

       #region ReturnPurchaseReturnData 成员列表
       public GiftTokenCreate()
        {
        }

        /// <summary>
        /// 创建方法
        /// </summary>
        /// <returns></returns>
        public override IPreferentialQuomodo CreatePreferentialQuomodo()
        {
            // The type comparison is exact, so subclasses of GiftToken are not treated as matches.
            foreach (IPreferentialQuomodo objPreferentialQuomodo in preferentialQuomods)
            {
                if (objPreferentialQuomodo.GetType() == typeof(GiftToken))
                {
                    return objPreferentialQuomodo;
                }
            }
            GiftToken objGiftToken = new GiftToken();
            preferentialQuomods.Add(objGiftToken);
            return objGiftToken;
        }
        #endregion

        #endregion


    }
}
