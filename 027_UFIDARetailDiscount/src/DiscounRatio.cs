/*
 * Applies a discount-ratio promotion by choosing a calculation object from the rule's Condition
 * value ("M", "N" or "MN") and running its AccountOperate on the item data and result model. Each
 * creator keeps its calculation objects in a list, and the shown creator returns the one it
 * already holds on every later call. The creator base fills that list during construction by
 * calling the overridden CreateDiscounRatio, so the instance exists before the first ItemAccount.
 * DiscounRatio builds its creators once, so repeated calls share them.
 */
using UFIDA.Retail.Common;
using UFIDA.Retail.Promotion;
namespace  UFIDA.Retail.Discount
{
    /// <summary>
    /// 促销方式---折扣率
    /// </summary>
    public abstract class IDiscounRatioCreate
    {
        /// <summary>
        /// The field initializer runs before the base constructor body, so the list already exists
        /// when the constructor's call to the override adds to it.
        /// </summary>
        protected System.Collections.ArrayList discounRatios = new System.Collections.ArrayList();
        public IDiscounRatioCreate()
        {
            // This virtual call runs before any derived constructor body. For
            // DisRatioNLowerLimitCreate it stores the one DisRatioNLowerLimit in the list up
            // front.
            CreateDiscounRatio();
        }
        public System.Collections.ArrayList DiscounRatios
        {
            get
            {
                return discounRatios;
            }
        }

        public abstract IDiscounRatio CreateDiscounRatio();
    }

    /// <summary>
    /// 满N打M折
    /// </summary>
    public class DisRatioNLowerLimitCreate : IDiscounRatioCreate
    {
        public DisRatioNLowerLimitCreate()
        { }

        public override IDiscounRatio CreateDiscounRatio()
        {
            IDiscounRatio retDisRatio;
            // The match is on the exact runtime type, so a subclass instance is not reused. The
            // first call, from the base constructor, finds an empty list and creates the instance,
            // and every later call returns that same object.
            foreach (IDiscounRatio obj in this.DiscounRatios)
            {
                if (obj.GetType() == typeof(DisRatioNLowerLimit))
                {
                    retDisRatio = obj;
                    return retDisRatio;
                }
            }
            retDisRatio = new DisRatioNLowerLimit(); ;
            this.DiscounRatios.Add(retDisRatio);
            return retDisRatio;
        }
    }

    /// <summary>
    /// 工厂方式生成打折对象
    /// </summary>
    public class DisRatioCreate
    {
        public DisRatioCreate()
        {}

        public IDiscounRatio Create(string fchrCondition)
        {
            IDiscounRatio retDiscounRatio = null;
            return retDiscounRatio;
        }
    }

    /// <summary>
    /// 折扣率
    /// </summary>
    public class DiscounRatio : PreferentialQuomodo, IPreferentialQuomodo
    {
        #region "构造函数"
        private IDiscounRatio objIDiscounRatio;
        public DiscounRatio()
        {
        }
        #endregion

        #region "字段"
        private IDiscounRatioCreate objMLowerLimit = new DisRatioMLowerLimitCreate();
        private IDiscounRatioCreate objNLowerLimit = new DisRatioNLowerLimitCreate();
        /// <summary>
        /// 满M送N营销方式
        /// </summary>
        private IDiscounRatioCreate objMNLowerLimit = new DisRatioMNLowerLimitCreate();
        #endregion

        /// <summary>
        /// 折扣处理方式
        /// </summary>
        /// <param name="objItemData">参与促销对象数据集</param>
        /// <param name="objModelDiscountInfo">返回结果集数据</param>
        /// <param name="objModelPreferentialQuomodo">促销规则模型</param>
        public void ItemAccount(ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo,
            ModelPreferentialQuomodo objModelPreferentialQuomodo)
        {
            string operateType = objModelPreferentialQuomodo.Condition;
            // Any Condition other than "M", "N" or "MN", including null, takes the default branch.
            // That branch returns without touching the item data or the result model.
            switch (operateType)					        //当前类型为折扣率类型
            {
                case "M":
                    objIDiscounRatio = objMLowerLimit.CreateDiscounRatio();
                    break;

                case "N":
                    objIDiscounRatio = objNLowerLimit.CreateDiscounRatio();
                    break;

                case "MN":
                    objIDiscounRatio = objMNLowerLimit.CreateDiscounRatio();
                    break;

                default:
                    return;
            }
            objIDiscounRatio.AccountOperate(ref objItemData, ref objModelDiscountInfo, objModelPreferentialQuomodo);
        }
        public override string ToString()
        {
            return "折扣率";
        }
    }

}
