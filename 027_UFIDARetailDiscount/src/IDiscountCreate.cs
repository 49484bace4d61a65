/*
 * The abstract base for factories that produce IDiscount objects. It holds the protected list in
 * which subclasses cache what they create. Its constructor calls the abstract CreateDiscount, so
 * each subclass fills the list when it is constructed.
 */
using System.Collections;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 折扣模式创建的基类
    /// </summary>
   public abstract class IDiscountCreate
    {
      
        #region 成员

        /// <summary>
        /// 抽象方法创建接口
        /// </summary>
        /// <returns></returns>       
        public abstract IDiscount CreateDiscount();

        /// <summary>
        /// 成员变量
        /// </summary>
        protected ArrayList discounts = new ArrayList();

        #region 构造函数
        /// <summary>
        /// The field initializer for discounts runs before this body, so the list already exists
        /// when the subclass override runs here. That override runs before the subclass's own
        /// constructor body.
        /// </summary>
        public IDiscountCreate()
        {
            this.CreateDiscount();
        }
        #endregion

        #endregion

        #region 属性
        /// <summary>
        /// 属性
        /// </summary>
        public ArrayList Discounts
        {
            get
            {
                return discounts;
            }
        }
        #endregion

    }
}
