/*
 * Holds a member's ID, card number, name and a linked OweCustomer object as plain get/set
 * properties with no checks.
 */
namespace UFIDA.Retail.Business.Common
{
    public class VipCustomer
    {
        /// <summary>
        /// Has no default, so VipID stays null until set.
        /// </summary>
        private string strVipID;
        /// <summary>
        /// 会员卡号
        /// </summary>
        private string strVipCode;
        /// <summary>
        /// 会员姓名
        /// </summary>
        private string strVipName;
        /// <summary>
        /// 客户对象
        /// </summary>
        private OweCustomer aOweCustomer;

        /// <summary>
        /// 会员ID
        /// </summary>
        public string VipID
        {
            get { return strVipID; }
            set { strVipID = value; }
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
        /// 会员名
        /// </summary>
        public string VipName
        {
            get { return strVipName; }
            set { strVipName = value; }
        }
        /// <summary>
        /// Keeps the reference it is given, so changes made through that object show up here, and
        /// it is null until assigned.
        /// </summary>
        public OweCustomer AOweCustomer
        {
            get { return aOweCustomer; }
            set { aOweCustomer = value; }
        }
    }
}
