/*
 * Supplies the GiftMLowerLimit gift strategy. It returns one already held in the inherited
 * GiftTokenes list, and otherwise creates one and adds it there, so repeated calls on the same
 * list return the same object.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 满M送赠品
    /// 创建类
    /// 2010.9.3
    /// </summary>
    public class GiftMLowerLimitCreate:IGiftTokenCreate
    {
        #region 构造函数
        public GiftMLowerLimitCreate()
        { 
        }
        #endregion
        #region 接口成员
        /// <summary>
        /// 创建赠品
        /// </summary>
        /// <returns></returns>
        public override IGiftToken CreateGiftToken()
        {
            foreach (IGiftToken objGiftToken in GiftTokenes)
            { 
                // The types must match exactly, so an instance of a subclass would not be reused.
                if(objGiftToken.GetType() == typeof(GiftMLowerLimit))
                {
                    return objGiftToken;
                }
            }
            IGiftToken obj = new GiftMLowerLimit();
            GiftTokenes.Add(obj);
            return obj;
        }
        #endregion
    }
}
