/*
 * Checks a discount card against the head-office DiscountCard service and records the card's use
 * on a retail receipt. Both public methods start the same filter XML through CreateFilter, add
 * MyFilter entries with AppendFilter, close it with the Filter and data end tags, and send it
 * through DoOnlineWork. DoOnlineWork encrypts the request and turns a missing connection, a reply
 * error or an exception into message text. An empty message means success in both methods.
 */
using System;
using System.Data;
using System.Text;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.WebServiceAgent.Online;

namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// 折扣卡在线联合检验（总部 DiscountCard 服务：fintType 为 DiscountCardOperationType）
    /// </summary>
    public class DiscountCardOnLineHelper
    {
        /// <summary>
        /// Handler name passed to GetResult so the shared online service routes the request to its
        /// discount-card handler.
        /// </summary>
        private const string handleID = "DiscountCard";

        /// <summary>
        /// 在线检验折扣卡；msg 为空表示可以使用
        /// </summary>
        public bool DiscountCardQuery(string discountCardCode, string discountCardName, string discountCardNo, out string msg)
        {
            msg = string.Empty;
            // CreateFilter leaves the Filter element open so callers can add more entries; the
            // query adds none and closes it straight away.
            StringBuilder filter = CreateFilter(DiscountCardOperationType.Query, discountCardCode, discountCardNo);
            filter.Append("</Filter></data>");
            string result = DoOnlineWork(filter.ToString(), ref msg);
            // A failed call already sets msg, and a blank reply counts as usable, so only a
            // decoded reply with no tables or no rows in its first table rejects the card.
            if (msg == string.Empty && !string.IsNullOrEmpty(result))
            {
                DataSet ds = NetworkUtility.DecodeDataSet(result);
                if (ds.Tables.Count == 0 || ds.Tables[0].Rows.Count == 0)
                {
                    // The card name is used only in this message; the lookup itself uses the code
                    // and number.
                    msg = string.Format("折扣卡{0}({1})不存在或不可用！", discountCardName, discountCardNo);
                }
            }
            // The result depends only on msg, so being offline or a service error also makes the
            // card unusable.
            return msg == string.Empty;
        }

        /// <summary>
        /// 记录折扣卡在零售单上的使用
        /// </summary>
        public bool DiscountCardUsed(string discountCardCode, string discountCardName, string discountCardNo, DateTime billDate, string retailVouchID, string retailVouchNo, ref string message)
        {
            StringBuilder filter = CreateFilter(DiscountCardOperationType.Used, discountCardCode, discountCardNo);
            // The bill date goes out as text in year-month-day, 24-hour time order.
            AppendFilter(filter, "fdtmDate", billDate.ToString("yyyy-MM-dd HH:mm:ss"));
            AppendFilter(filter, "fchrReceiptID", retailVouchID);
            AppendFilter(filter, "fchrReceiptNO", retailVouchNo);
            AppendFilter(filter, "fchrOperator", Tools.GetStringSysPara("OperatorName"));
            filter.Append("</Filter></data>");
            string error = string.Empty;
            // The reply body is discarded; only the error text decides the outcome, and message is
            // left untouched when the call succeeds.
            DoOnlineWork(filter.ToString(), ref error);
            if (error != string.Empty)
            {
                message = error;
                return false;
            }
            return true;
        }

        private static StringBuilder CreateFilter(DiscountCardOperationType type, string discountCardCode, string discountCardNo)
        {
            // Only the root and Filter start tags are written here; each caller appends the
            // closing tags after its own entries.
            StringBuilder filter = new StringBuilder("<data><Filter>");
            // Enum ToString sends the member's name, not its numeric value.
            AppendFilter(filter, "fintType", type.ToString());
            AppendFilter(filter, "fchrStoreDefineID", Tools.GetStringSysPara("StoreId"));
            AppendFilter(filter, "fchrDiscountCardCode", discountCardCode);
            AppendFilter(filter, "fchrDiscountCardNO", discountCardNo);
            AppendFilter(filter, "Language", Tools.GetStringSysPara("UICultureName"));
            return filter;
        }

        private static void AppendFilter(StringBuilder xml, string field, string value)
        {
            // SecurityElement.Escape turns characters such as <, &, and quotes into XML entities,
            // so a value cannot end the attribute early.
            xml.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"=\" LMark=\"\" Value=\"{1}\" RMark=\"\"/>", field, System.Security.SecurityElement.Escape(value));
        }

        private static string DoOnlineWork(string xmlString, ref string error)
        {
            // The connection is checked before any request; when it fails, the caller gets the
            // disconnect text and an empty result.
            if (!BusinessHelper.IsConnecttion())
            {
                error = WSOnlineAgent.DisConnectMsg;
                return string.Empty;
            }
            try
            {
                OnlineStoreWS ws = new WSOnline();
                string result = ws.GetResult(handleID, DESCryptoServiceHelper.Encrypt(xmlString));
                string resultSet = string.Empty;
                if (!string.IsNullOrEmpty(result))
                {
                    // The reply's error text goes into error; an empty reply leaves error as the
                    // caller passed it.
                    error = ChangeNoOnlineOperator.HaveError(result, ref resultSet);
                }
                return result;
            }
            catch (Exception ex)
            {
                // Only the exception message is logged; the caller sees the generic exception
                // text.
                Logger.WriteLine(ex.Message);
                error = WSOnlineAgent.ExceptionMsg;
                return string.Empty;
            }
        }
    }
}
