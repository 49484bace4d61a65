/*
 * The abstract base for factories of promotion types, plus a factory for DiscounMoney. The base
 * holds the protected cache list and calls the abstract CreatePreferentialQuomodo from its
 * constructor, so every factory caches its promotion object at construction. DiscounMoneyCreate
 * returns its cached DiscounMoney when one is found by exact type, and otherwise creates and
 * stores a new one.
 */
using System.Collections;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 工厂生成折扣方式基类
    /// </summary>
   public abstract class IPreferentialQuomodoCreate
    {
        #region 成员
        public abstract IPreferentialQuomodo CreatePreferentialQuomodo();

        /// <summary>
        /// This is the shared cache for subclasses. It is initialized before the base constructor
        /// body calls the override.
        /// </summary>
        protected ArrayList preferentialQuomods = new ArrayList();

        #region 构造函数
        /// <summary>
        /// Calling the abstract method here runs the subclass override before the subclass
        /// constructor body.
        /// </summary>
        public IPreferentialQuomodoCreate()
        {
            this.CreatePreferentialQuomodo();
        }
        #endregion

        #endregion

        #region 属性
        /// <summary>
        /// 属性
        /// </summary>
        public ArrayList PreferentialQuomods
        {
            get
            {
                return preferentialQuomods;
            }
        }
        #endregion
    }

    /// <summary>
    /// 折卷工厂
    /// </summary>
   public class DiscounMoneyCreate : IPreferentialQuomodoCreate
    {
        #region 构造函数

       #region ReturnPurchaseReturnData 成员列表
       public DiscounMoneyCreate()
        {
        }

        /// <summary>
        /// 创建方法
        /// </summary>
        /// <returns></returns>
        public override IPreferentialQuomodo CreatePreferentialQuomodo()
        {
            // The check is on exact type, so only a DiscounMoney itself counts as cached.
            foreach (IPreferentialQuomodo objPreferentialQuomodo in preferentialQuomods)
            {
                if (objPreferentialQuomodo.GetType() == typeof(DiscounMoney))
                {
                    return objPreferentialQuomodo;
                }
            }
            DiscounMoney objDiscounMoney = new DiscounMoney();
            preferentialQuomods.Add(objDiscounMoney);
            return objDiscounMoney;
        }
        #endregion

        #endregion
    }
}
