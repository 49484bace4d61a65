/*
 * Supplies the LarMLowerLimitAddM largess strategy. It returns one already held in the inherited
 * largesses list, and otherwise creates one and adds it there, so repeated calls on the same list
 * return the same object.
 */
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 当满M、以上数量、单品金额（含条件）和
    /// 当满M、以上数量、整单金额（含条件）和
    /// 当满M、以上数量、单品金额（含条件）最佳
    /// 当满M件、以上数量、整单金额（含条件）最佳
    /// 促销语节点，2010.09.25
    /// 创建类
    /// </summary>
    public class LarMLowerLimitAddMCreate : ILargessCreate
    {
        #region 构造函数
        public LarMLowerLimitAddMCreate()
        { 
        }
        #endregion

        #region 接口成员
        /// <summary>
        /// 创建赠品
        /// </summary>
        /// <returns></returns>
        public override ILargess CreateLargess()
        {
            foreach (ILargess objLargess in largesses)
            { 
                if(objLargess.GetType() == typeof(LarMLowerLimitAddM))
                {
                    return objLargess;
                }
            }
            // Added before returning so that the next call finds it in the loop above.
            ILargess obj = new LarMLowerLimitAddM();
            largesses.Add(obj);
            return obj;
        }
        #endregion
    }
}
