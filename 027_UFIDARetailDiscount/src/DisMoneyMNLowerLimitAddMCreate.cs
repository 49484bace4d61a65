/*
 * Supplies the DisMoneyMNLowerLimitAddM discount strategy. It returns one already held in the
 * inherited discounMoneys list, and otherwise creates one and adds it there, so repeated calls on
 * the same list return the same object.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 当满M、以上数量、单品金额（含条件）和
    /// 当满M、以上数量、整单金额（含条件）和
    /// 当满M、以上数量、单品金额（含条件）最佳
    /// 当满M件、以上数量、整单金额（含条件）最佳
    /// 创建类
    /// 2010.09.21
    /// </summary>
    public class DisMoneyMNLowerLimitAddMCreate:IDiscounMoneyCreate
    {
        #region 构造函数
        public DisMoneyMNLowerLimitAddMCreate()
        { 
        }
        #endregion
        #region 接口成员
        /// <summary>
        /// 创建
        /// </summary>
        /// <returns></returns>
        public override IDiscounMoney CreateDiscounMoney()
        {
            foreach (IDiscounMoney objDiscounMoney in discounMoneys)
            { 
                // The types must match exactly, so an instance of a subclass would not be reused.
                if(objDiscounMoney.GetType() == typeof(DisMoneyMNLowerLimitAddM))
                {
                    return objDiscounMoney;
                }
            }
            // Stored before returning so that the next call finds it in the loop above.
            IDiscounMoney obj = new DisMoneyMNLowerLimitAddM();
            discounMoneys.Add(obj);
            return obj;
        }
        #endregion
    }
}
