/*
 * Gathers the conditions for an item query (operator type, voucher type, member ID, paging and a
 * set of item IDs) and turns them into an XML filter string through ToString. Callers set the
 * properties and call AddItemIDs first, then call ToString. Each condition becomes one MyFilter
 * element with an "=" expression. Account, store and UI culture values are not stored on the
 * object but read from system parameters each time the string is built.
 */
using System;
using System.Collections.Generic;
using System.Text;

using UFIDA.Retail.Common;

namespace UFIDA.Retail.Business.Common
{
    public class QueryItemsFilter
    {
        /// <summary>
        /// Holds each item ID at most once, because AddItemIDs skips duplicates, and each ID
        /// becomes its own fchrItemID filter.
        /// </summary>
        private List<string> lstItemIDs = new List<string>();
        private DepositOnlineOperatorType operatorType;
        /// <summary>
        /// 单据类型
        /// </summary>
        private string ftinVouchType = "0";
        /// <summary>
        /// 定金会员ID
        /// </summary>
        private string strVipConsumerID;
        /// <summary>
        /// Paging values default to zero and are written as they are, so an unset page gives
        /// Value="0".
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
        /// 获取或设置单据类型
        /// </summary>
        public string VouchType
        {
            get { return ftinVouchType; }
            set { ftinVouchType = value; }
        }
        /// <summary>
        /// 定金会员ID
        /// </summary>
        public string VipConsumerID
        {
            get { return strVipConsumerID; }
            set { strVipConsumerID = value; }
        }

        public void AddItemIDs(string itemID)
        {
            // Uses the list's default string equality, which is case-sensitive, so adding "A"
            // twice keeps one entry but "A" and "a" are both kept.
            if (!lstItemIDs.Contains(itemID))
            {
                lstItemIDs.Add(itemID);
            }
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
            // Casting to int with the "d" format writes the enum's number, not its name.
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "fintType", "=", "", ((int)OperatorType).ToString("d"), "");
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "PageIndex", "=", "", PageIndex.ToString(), "");
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "PageSize", "=", "", PageSize.ToString(), "");
            // Read from system parameters at each call, so two calls can differ if the parameter
            // changes in between.
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "fchrAccountID", "=", "", Tools.GetStringSysPara("AccountId"), "");
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "fchrStoreDefineID", "=", "", Tools.GetStringSysPara("StoreId"), "");
            // The value of VouchType goes out under the field name ftinRetailType.
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "ftinRetailType", "=", "", VouchType, "");
            // String.Format writes a null argument as empty, so an unset member ID gives Value="".
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "fchrVipConsumerID", "=", "", VipConsumerID, "");
            // Emits one element per stored ID in the order added; none when the list is empty.
            foreach (string itemId in lstItemIDs)
            {
                sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "fchrItemID", "=", "", itemId, "");
            }
            sb.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"{1}\" LMark=\"{2}\" Value=\"{3}\" RMark=\"{4}\"/>", "Language", "=", "", Tools.GetStringSysPara("UICultureName"), "");
            sb.Append("</Filter></data>");

            return sb.ToString();
        }
    }
}
