/*
 * Applies a discount-amount promotion by picking a calculation strategy from the rule's condition
 * token and handing the basket to it. Each token has its own creator field, built once per
 * DiscounMoney instance. ItemAccount asks the matching creator for a strategy and keeps it in
 * objIDiscounMoney. It then calls the strategy's AccountOperate with the basket and discount info
 * passed by ref.
 */
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 折扣额
    /// 类
    /// </summary>
    public class DiscounMoney:PreferentialQuomodo,IPreferentialQuomodo
    {
        #region 变量
        /// <summary>
        /// 接口变量
        /// </summary>
        private IDiscounMoney objIDiscounMoney;

        /// <summary>
        /// 当满M，折扣额
        /// </summary>
        private IDiscounMoneyCreate objMLowerLimit = new DisMoneyMLowerLimitCreate();

        /// <summary>
        /// 当满M、以上数量、单品金额（含条件）和
        /// 当满M、以上数量、整单金额（含条件）和
        /// 当满M、以上数量、单品金额（含条件）最佳
        /// 当满M件、以上数量、整单金额（含条件）最佳
        /// 促销语节点，2010.09.25 添加
        /// </summary>
        private IDiscounMoneyCreate objMLowerLimitAddM = new DisMoneyMLowerLimitAddMCreate();

        /// <summary>
        /// 当满M，额外折扣N，折扣额
        /// </summary>
        private IDiscounMoneyCreate objMNLowerLimit = new DisMoneyMNLowerLimitCreate();

        /// <summary>
        /// 当满M，额外折扣M，折扣额
        /// </summary>
        private IDiscounMoneyCreate objMNLowerLimitAddM = new DisMoneyMNLowerLimitAddMCreate();

        /// <summary>
        /// 满M，额外折扣N，额外折扣N，折扣额
        /// </summary>
        private IDiscounMoneyCreate objMNLowerLimitAddN = new DisMoneyMNLowerLimitAddNCreate();

        /// <summary>
        /// 满M，额外折扣M，额外折扣N，额外折扣M,额外折扣N，折扣额
        /// </summary>
        private IDiscounMoneyCreate objMNLowerLimitAddMN = new DisMoneyMNLowerLimitAddMNCreate();

        /// <summary>
        /// 购买N商品之间以上数量，折扣额                
        /// </summary>
        private IDiscounMoneyCreate objNLowerLimit = new DisMoneyNLowerLimitCreate();

        /// <summary>
        /// 购买N，额外折扣,折扣额
        /// </summary>
        private IDiscounMoneyCreate objNLowerLimitAddN = new DisMoneyNLowerLimitAddNCreate();
        #endregion

        /// <summary>
        /// Every creator field is already built by its initializer, so the constructor has nothing
        /// left to set up.
        /// </summary>
        public DiscounMoney()
        {

        }

        #region IPreferentialQuomodo 成员

        public void ItemAccount(ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo, ModelPreferentialQuomodo objModelPreferentialQuomodo)
        {
            // The token comes from ModelPreferentialQuomodo.Condition; for example, stored code
            // '5' arrives here as 'MN'.
            string strCondition = objModelPreferentialQuomodo.Condition;
            switch (strCondition)
            {
                case "M":
                    objIDiscounMoney = objMLowerLimit.CreateDiscounMoney();
                    break;
                case "N":
                    objIDiscounMoney = objNLowerLimit.CreateDiscounMoney();
                    break;
                case "MN":
                    objIDiscounMoney = objMNLowerLimit.CreateDiscounMoney();
                    break;
                case "MAndM":
                    // 'MAndM' goes to the DisMoneyMLowerLimitAddMCreate creator held in
                    // objMLowerLimitAddM, while 'MNAndM' below goes to
                    // DisMoneyMNLowerLimitAddMCreate. The two field names differ only by the
                    // letter 'N'.
                    objIDiscounMoney = objMLowerLimitAddM.CreateDiscounMoney();
                    break;
                case "MNAndN":
                    objIDiscounMoney = objMNLowerLimitAddN.CreateDiscounMoney();
                    break;
                case "MNAndM":
                    objIDiscounMoney = objMNLowerLimitAddM.CreateDiscounMoney();
                    break;
                case "MNAndMN":
                    objIDiscounMoney = objMNLowerLimitAddMN.CreateDiscounMoney();
                    break;
                case "NAndN":
                    objIDiscounMoney = objNLowerLimitAddN.CreateDiscounMoney();
                    break;
                default:
                    break;
            }
            // The chosen strategy stays in the field and receives the caller's references, so a
            // reassignment of the basket or the discount info made inside it reaches the caller.
            objIDiscounMoney.AccountOperate(ref objItemData, ref objModelDiscountInfo, objModelPreferentialQuomodo);
        }

        public override string ToString()
        {
            // Returns a fixed literal, not a value read through the resource class, so it does not
            // change with the UI culture.
            return "折扣额";
        }
        #endregion
    }
}
