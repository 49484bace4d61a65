/*
 * The abstract base for gift-token calculator factories, with one concrete factory for the "N"
 * condition. The base owns the cache list and calls the abstract CreateGiftToken from its
 * constructor, so each factory holds its calculator from the start. GiftNLowerLimitCreate returns
 * a cached GiftNLowerLimit if the list already contains one, and otherwise creates one and caches
 * it, so repeated calls share one instance.
 */
using System.Collections;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 赠送折扣模式创建的基类
    /// </summary>
   public abstract class IGiftTokenCreate
    {
      
        #region 成员

        /// <summary>
        /// 抽象方法创建接口
        /// </summary>
        /// <returns></returns>       
        public abstract IGiftToken CreateGiftToken();

        /// <summary>
        /// 成员变量
        /// </summary>
        protected ArrayList objGiftTokenes = new ArrayList();

        #region 构造函数
        /// <summary>
        /// The list is created by its field initializer before this call runs, so the override can
        /// add to it safely.
        /// </summary>
        public IGiftTokenCreate()
        {
            this.CreateGiftToken();
        }
        #endregion

        #endregion

        #region 属性
        /// <summary>
        /// 属性
        /// </summary>
        public ArrayList GiftTokenes
        {
            get
            {
                return objGiftTokenes;
            }
        }
        #endregion
    }

    /// <summary>
    /// N达N折扣方式工厂
    /// </summary>
   public class GiftNLowerLimitCreate : IGiftTokenCreate
    {
        #region 构造函数

       #region ReturnPurchaseReturnData 成员列表
       /// <summary>
       /// This constructor body is empty because the base constructor has already run
       /// CreateGiftToken.
       /// </summary>
       public GiftNLowerLimitCreate()
        {
        }

        /// <summary>
        /// 创建方法
        /// </summary>
        /// <returns></returns>
        public override IGiftToken CreateGiftToken()
        {
            // The search goes through the public GiftTokenes property. It matches on exact type
            // and returns the first instance found.
            foreach (IGiftToken objGiftToken in GiftTokenes)
            {
                if (objGiftToken.GetType() == typeof(GiftNLowerLimit))
                {
                    return objGiftToken;
                }
            }
            GiftNLowerLimit objGiftNLowerLimit = new GiftNLowerLimit();
            GiftTokenes.Add(objGiftNLowerLimit);
            return objGiftNLowerLimit;
        }
        #endregion

        #endregion


    }
}
