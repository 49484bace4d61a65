/*
 * Builds the XML filter for a paged voucher list search. ToString always writes the operator type,
 * paging, account, voucher type and store conditions. Code, time range, customer name, phone and
 * item follow only when they are non-empty, and Language is always last. Account, store and
 * culture come from system parameters at call time. The other values are the strings set on the
 * properties, each compared with "=".
 */
using System.Text;

using UFIDA.Retail.Common;

namespace UFIDA.Retail.Business.Common
{
    public class QueryVouchListFilter
    {
        private DepositOnlineOperatorType operatorType;
        /// <summary>
        /// Has no default, unlike the voucher type in QueryItemsFilter, so an unset VouchType is
        /// written as Value="".
        /// </summary>
        private string ftinVouchType;
        private string fchrCode;
        private string fchrBegin;
        private string fchrEnd;
        private string fnarConsumerName;
        private string fnarMobilePhone;
        /// <summary>
        /// Holds one string and emits a single fchrItemID filter, not one per item as
        /// QueryItemsFilter does.
        /// </summary>
        private string fchrItemID;

        /// <summary>
        /// Both default to zero and are always written, even when unset.
        /// </summary>
        private int intPageSize = 0;
        private int intPageIndex = 0;

        /// <summary>
        /// 获取或设置操作类型
        /// </summary>
        public DepositOnlineOperatorType OperatorType
        {
            get { return operatorType; }
            set { operatorType = value; }
        }

        /// <summary>
        /// 单据类型
        /// </summary>
        public string VouchType
        {
            get { return ftinVouchType; }
            set { ftinVouchType = value; }
        }
        /// <summary>
        /// 单据编码
        /// </summary>
        public string Code
        {
            get { return fchrCode; }
            set { fchrCode = value; }
        }
        /// <summary>
        /// 单据开始时间
        /// </summary>
        public string BeginTime
        {
            get { return fchrBegin; }
            set { fchrBegin = value; }
        }
        /// <summary>
        /// 单据结束时间
        /// </summary>
        public string EndTime
        {
            get { return fchrEnd; }
            set { fchrEnd = value; }
        }
        /// <summary>
        /// 客户名
        /// </summary>
        public string ConsumerName
        {
            get { return fnarConsumerName; }
            set { fnarConsumerName = value; }
        }
        /// <summary>
        /// 手机号码
        /// </summary>
        public string MobilePhone
        {
            get { return fnarMobilePhone; }
            set { fnarMobilePhone = value; }
        }
        /// <summary>
        /// 商品
        /// </summary>
        public string ItemIDs
        {
            get { return fchrItemID; }
            set { fchrItemID = value; }
        }
        public int PageSize
        {
            get { return intPageSize; }
            set { intPageSize = value; }
        }

        public int PageIndex
        {
            get { return intPageIndex; }
            set { intPageIndex = value; }
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("<data><Filter>");
            // Casting to int with the "d" format writes the enum's number rather than its name.
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "fintType", "=", "", ((int)OperatorType).ToString("d"), "");
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "PageIndex", "=", "", PageIndex.ToString(), "");
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "PageSize", "=", "", PageSize.ToString(), "");
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "fchrAccountID", "=", "", Tools.GetStringSysPara("AccountId"), "");
            // Here the voucher type goes out under the field name ftinVouchType.
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "ftinVouchType", "=", "", VouchType, "");
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "fchrStoreDefineID", "=", "", Tools.GetStringSysPara("StoreId"), "");

            // Optional conditions are skipped when null or empty, so an empty Code never becomes a
            // match on an empty code; for example, setting only MobilePhone adds exactly one
            // element between the store and Language filters.
            if (!string.IsNullOrEmpty(Code)) sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "fchrCode", "=", "", Code, "");
            // The begin and end times are passed as the strings given, without parsing or
            // reformatting, and still use the "=" expression.
            if (!string.IsNullOrEmpty(BeginTime)) sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "fchrBegin", "=", "", BeginTime, "");
            if (!string.IsNullOrEmpty(EndTime)) sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "fchrEnd", "=", "", EndTime, "");
            if (!string.IsNullOrEmpty(ConsumerName)) sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "fnarConsumerName", "=", "", ConsumerName, "");
            if (!string.IsNullOrEmpty(MobilePhone)) sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "fnarMobilePhone", "=", "", MobilePhone, "");
            if (!string.IsNullOrEmpty(ItemIDs)) sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "fchrItemID", "=", "", ItemIDs, "");

            // Written last whether or not any optional condition was added.
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "Language", "=", "", Tools.GetStringSysPara("UICultureName"), "");
            sb.Append("</Filter></data>");

            return sb.ToString();
        }
    }
}
