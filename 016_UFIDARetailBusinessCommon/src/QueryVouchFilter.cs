/*
 * Builds the XML filter for fetching one voucher: the operator type, one condition that pairs a
 * caller-chosen field name with the voucher ID, and the UI culture.
 */
using System.Text;

using UFIDA.Retail.Common;

namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// 查询条件
    /// </summary>
    public class QueryVouchFilter
    {
        private string strVouchID;
        private string strPrimaryKey;
        private DepositOnlineOperatorType operatorType;

        /// <summary>
        /// 获取或设置操作类型
        /// </summary>
        public DepositOnlineOperatorType OperatorType
        {
            get { return operatorType; }
            set { operatorType = value; }
        }

        /// <summary>
        /// 获取或设置单据ID
        /// </summary>
        public string VouchID
        {
            get { return strVouchID; }
            set { strVouchID = value; }
        }
        /// <summary>
        /// 获取或设置单据主键
        /// </summary>
        public string PrimaryKey
        {
            get { return strPrimaryKey; }
            set { strPrimaryKey = value; }
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("<data><Filter>");
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "fintType", "=", "", ((int)OperatorType).ToString("d"), "");
            // PrimaryKey fills the Field attribute rather than a value; for example, PrimaryKey
            // "K" and VouchID "7" give Field="K" Value="7", and a null PrimaryKey leaves Field
            // empty.
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", PrimaryKey, "=", "", VouchID, "");
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "Language", "=", "", Tools.GetStringSysPara("UICultureName"), "");
            sb.Append("</Filter></data>");
            return sb.ToString();
        }
    }
}
