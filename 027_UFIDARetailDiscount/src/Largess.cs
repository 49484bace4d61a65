/*
 * Dispatches a largess promotion by the rule's Condition value to one of eight creator objects and
 * runs the returned strategy's AccountOperate on the item data and result model. The creators are
 * built once per Largess instance, so every call goes to the same creator objects. ToString
 * supplies the display label "赠品".
 */
using UFIDA.Retail.Promotion;
namespace  UFIDA.Retail.Discount
{
    /// <summary>
    /// 组合促销方式---赠品
    /// </summary>
    public class Largess : PreferentialQuomodo, IPreferentialQuomodo
    {
        #region 构造函数
        /// <summary>
        /// Holds the strategy chosen by the most recent ItemAccount call. It stays set between
        /// calls because it is a field, not a local.
        /// </summary>
        private ILargess objILargess;
        public Largess()
        {
        }
        #endregion

        #region 字段
        /// <summary>
        /// The field initializers create every creator when a Largess is constructed, even though
        /// each call uses only one of them.
        /// </summary>
        private ILargessCreate objMLowerLimit = new LarMLowerLimitCreate();
        
        private ILargessCreate objMLowerLimitAddM = new LarMLowerLimitAddMCreate();
        private ILargessCreate objNLowerLimit = new LarNLowerLimitCreate();

        private ILargessCreate objNLowerLimitAddN = new LarNLowerLimitAddNCreate();
        /// <summary>
        /// 满M送N营销方式
        /// </summary>
        private ILargessCreate objMNLowerLimit = new LarMNLowerLimitCreate();

        //满M送N赠其它营销方式
        private ILargessCreate objMNLowerLimitAddM = new LarMNLowerLimitAddMCreate();

        //满M送N赠送N
        private ILargessCreate objMNLowerLimitAddN = new LarMNLowerLimitAddNCreate();
        //满M送N赠送M+N
        private ILargessCreate objMNLowerLimitAddMN = new LarMNLowerLimitAddMNCreate();
        #endregion

        /// <summary>
        /// 赠品处理方式
        /// </summary>
        /// <param name="objItemData">商品数据集</param>
        /// <param name="objModelDiscountInfo">返回数据集</param>
        /// <param name="objModelPreferentialQuomodo">促销规则模型</param>
        public void ItemAccount(ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo,
            ModelPreferentialQuomodo objModelPreferentialQuomodo)
        {
            string operateType = objModelPreferentialQuomodo.Condition;
            // There is no default branch, so a Condition that matches none of these cases leaves
            // objILargess as it was after the previous call.
            switch (operateType)
            {
                case "M":
                    objILargess = objMLowerLimit.CreateLargess();
                    break;
                case "N":
                    objILargess = objNLowerLimit.CreateLargess();
                    break;
                case "MN":
                    objILargess = objMNLowerLimit.CreateLargess();
                    break;
                case "MAndM":
                    objILargess = objMLowerLimitAddM.CreateLargess();
                    break;
                case "MNAndN":
                    objILargess = objMNLowerLimitAddN.CreateLargess();
                    break;
                case "MNAndM":
                    objILargess = objMNLowerLimitAddM.CreateLargess();
                    break;
                case "MNAndMN":
                    objILargess = objMNLowerLimitAddMN.CreateLargess();
                    break;
                case "NAndN":
                    objILargess = objNLowerLimitAddN.CreateLargess();
                    break;
            }
            // The chosen strategy does all the work, reading and updating the item data and the
            // result model passed by reference.
            objILargess.AccountOperate(ref objItemData, ref objModelDiscountInfo, objModelPreferentialQuomodo);

        }
        /// <summary>
        /// 赠品字符串描述
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            return "赠品";
        }
    }
}
