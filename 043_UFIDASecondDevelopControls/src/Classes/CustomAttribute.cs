/*
 * Holds the details of one retail sale for passing between callers: the sale amount, a member card
 * code, a member account ID and a DataSet of sale lines. Each property reads and writes its
 * backing field with no checks. Until they are set, the strings and the DataSet are null and
 * SaleMoney is zero.
 */
using System.Data;

namespace UFIDA.SecondDevelop.Controls.Classes
{
    //表示用户的自定义属性
    public class CustomAttribute
    {
        private decimal dSaleMoney;//零售金额
        private string strVipCode;//会员卡号
        private string strVipConsumerID;//会员账号ID
        /// <summary>
        /// The setter stores the caller's DataSet reference, so later changes to that DataSet show
        /// through SaleDetail.
        /// </summary>
        private DataSet dsSaleDetail;//零售单据信息
        public CustomAttribute()
        {
        }

        /// <summary>
        /// 零售金额
        /// </summary>
        public decimal SaleMoney
        {
            get { return dSaleMoney; }
            set { dSaleMoney = value; }
        }
        /// <summary>
        /// 会员账号ID
        /// </summary>
        public string VipConsumerID
        {
            get { return strVipConsumerID; }
            set { strVipConsumerID = value; }

        }
        /// <summary>
        /// 会员卡号
        /// </summary>
        public string VipCode
        {
            get { return strVipCode; }
            set { strVipCode = value; }
        }
        /// <summary>
        /// 零售单据信息
        /// </summary>
        public DataSet SaleDetail
        {
            get { return dsSaleDetail; }
            set { dsSaleDetail = value; }
        }
    }
}
