/*
 * A gift-token promotion that picks a calculator from the promotion's Condition string and runs
 * it. Each supported condition has its own factory field, created once along with the GiftToken
 * instance. ItemAccount maps the Condition text to one of these factories, gets the calculator it
 * caches, and calls that calculator's AccountOperate with the caller's sale data and discount
 * info.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 赠券折扣方式
    /// </summary>
   public class GiftToken:PreferentialQuomodo,IPreferentialQuomodo
    {
        #region 成员
        /// <summary>
        /// Holds the calculator chosen by the last ItemAccount call. A Condition that matches no
        /// case leaves this field as it was.
        /// </summary>
        private IGiftToken objIGiftToken;
        /// <summary>
        /// The base constructor of each factory calls CreateGiftToken, so each calculator exists
        /// before ItemAccount first runs.
        /// </summary>
        private IGiftTokenCreate objMLowerLimit = new GiftMLowerLimitCreate();
        private IGiftTokenCreate objMLowerLimitAddM = new GiftMLowerLimitAddMCreate();
        private IGiftTokenCreate objMNLowerLimit = new GiftMNLowerLimitCreate();
        private IGiftTokenCreate objMNLowerLimitAddM = new GiftMNLowerLimitAddMCreate();
        private IGiftTokenCreate objMNLowerLimitAddN = new GiftMNLowerLimitAddNCreate();
        private IGiftTokenCreate objMNLowerLimitAddMN = new GiftMNLowerLimitAddMNCreate();
        private IGiftTokenCreate objNLowerLimit = new GiftNLowerLimitCreate();
        private IGiftTokenCreate objNLowerLimitAddN = new GiftNLowerLimitAddNCreate();
        #endregion

        #region public 方法
        /// <summary>
        /// 赠送。购物完成后赠送顾客的赠券
        /// </summary>
        public  void ItemAccount(ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo)
        {
            string Condition = objModelPreferentialQuomodo.Condition;
            // The case labels must match the Condition text exactly, including letter case, such
            // as "MNAndMN".
            switch (Condition)
            {
                   case "M":
                        objIGiftToken = objMLowerLimit.CreateGiftToken();
                        break;
                   case "N":
                        objIGiftToken = objNLowerLimit.CreateGiftToken();
                        break;
                   case "MN":
                        objIGiftToken = objMNLowerLimit.CreateGiftToken();
                        break;
                   case "MAndM":
                        objIGiftToken = objMLowerLimitAddM.CreateGiftToken();
                  break;
                   case "MNAndN":
                        objIGiftToken = objMNLowerLimitAddN.CreateGiftToken();
            break;
                   case "MNAndM":
                        objIGiftToken = objMNLowerLimitAddM.CreateGiftToken();
              break;
                   case "MNAndMN":
                        objIGiftToken = objMNLowerLimitAddMN.CreateGiftToken();
            break;
                   case "NAndN":
                        objIGiftToken = objNLowerLimitAddN.CreateGiftToken();
                        break;
            }
            // Both ref arguments pass straight through, so changes the calculator makes to the
            // sale data and discount info reach the caller.
            objIGiftToken.AccountOperate(ref objItemData, ref objModelDiscountInfo, objModelPreferentialQuomodo );
        }
        #endregion

        #region ToString

        /// <summary>
        /// Returns the display name used for this promotion type.
        /// </summary>
        public override string ToString()
        {
            return "赠券";
        }
        #endregion
    }
}
