/*
 * Sends stored-card requests to the headquarters service. Filter XML is built for a multi-card
 * query or for sale-status changes; SetOffLineCard instead forwards XML the caller already built.
 * Every request goes through DoOnlineWork, which checks connectivity, encrypts the request, calls
 * the web service and turns a Base64 UTF-8 Error node into the error string. Query replies are
 * decoded into a DataTable. Status changes and offline submissions count as successful only when
 * error comes back empty.
 */
using System;
using System.Data;
using System.Text;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.WebServiceAgent.Online;

namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// 储值卡在线操作（总部 StoredCard 服务）：fintType 20 同时取多个卡档案，17 储值卡销售，
    /// MethodID 14 储值卡离线消费后在线提交
    /// </summary>
    public class CardOnLineHelper
    {
        private const string handleID = "StoredCard";

        /// <summary>
        /// 在线同时查询多张储值卡：dtSC 的 cardCodeName 列为卡号；
        /// 返回卡档案（fchrStoredCardCode, flotAmount, flotDisAmount, fbitSaled, fbitIsStop, fchrError ...）
        /// </summary>
        public static DataTable MulCardQuery(DataTable dtSC, string cardCodeName, ref string error)
        {
            StringBuilder codes = new StringBuilder();
            foreach (DataRow row in dtSC.Rows)
            {
                if (row.RowState == DataRowState.Deleted)
                {
                    continue;
                }
                string code = Tools.GetStringColumnValue(row[cardCodeName]);
                if (code != string.Empty)
                {
                    codes.Append(codes.Length > 0 ? "#" : string.Empty).Append(code);
                }
            }
            return MulCardQuery(codes.ToString(), ref error);
        }

        /// <summary>
        /// 在线同时查询多张储值卡，storeCard 为以 # 分隔的卡号
        /// </summary>
        public static DataTable MulCardQuery(string storeCard, ref string error)
        {
            StringBuilder filter = new StringBuilder("<data><Filter>");
            AppendFilter(filter, "fintType", "20");
            AppendFilter(filter, "fchrStoreDefineID", Tools.GetStringSysPara("StoreId"));
            AppendFilter(filter, "fchrStoredCode", storeCard);
            AppendFilter(filter, "Language", Tools.GetStringSysPara("UICultureName"));
            filter.Append("</Filter></data>");
            string result = DoOnlineWork(filter.ToString(), ref error);
            if (!string.IsNullOrEmpty(error) || string.IsNullOrEmpty(result))
            {
                return null;
            }
            DataSet ds = NetworkUtility.DecodeDataSet(result);
            return ds.Tables.Count > 0 ? ds.Tables[0] : null;
        }

        /// <summary>
        /// 在线更改储值卡的销售状态：每行 fchrSCNO 卡号，fbitSaled 1 售出 / 0 取消，及金额
        /// </summary>
        public static bool SetCardSaleStatus(DataTable dtCard, ref string error)
        {
            StringBuilder xml = new StringBuilder("<Root MethodID='17'>");
            foreach (DataRow row in dtCard.Rows)
            {
                if (row.RowState == DataRowState.Deleted)
                {
                    continue;
                }
                CardOperationType status = Tools.GetBoolColumnValue(Value(row, "fbitSaled")) ? CardOperationType.saled : CardOperationType.unsaled;
                xml.Append("<data><Filter>");
                AppendFilter(xml, "fintType", ((int)status).ToString());
                AppendFilter(xml, "fchrStoreDefineID", Tools.GetStringSysPara("StoreId"));
                AppendFilter(xml, "fchrStoredCode", Value(row, "fchrSCNO"));
                AppendFilter(xml, "fbitSaled", ((int)status).ToString());
                AppendFilter(xml, "fbitIsGift", Tools.GetBoolColumnValue(Value(row, "fbitIsGift")) ? "1" : "0");
                AppendFilter(xml, "flotAmount", Value(row, "flotAmount"));
                AppendFilter(xml, "flotRealAmount", Value(row, "flotRealAmount"));
                AppendFilter(xml, "flotDisAmount", Value(row, "flotDisAmount"));
                AppendFilter(xml, "fchrReceiptDetailID", Value(row, "fchrReceiptDetailID"));
                AppendFilter(xml, "fchrOperator", Tools.GetStringSysPara("OperatorName"));
                AppendFilter(xml, "Language", Tools.GetStringSysPara("UICultureName"));
                xml.Append("</Filter></data>");
            }
            xml.Append("</Root>");
            DoOnlineWork(xml.ToString(), ref error);
            return string.IsNullOrEmpty(error);
        }

        /// <summary>
        /// 储值卡离线消费记录在线提交（请求串由调用者生成）；resultMsg 为返回串，errorFlag 为出错信息
        /// </summary>
        public static bool SetOffLineCard(string xml, ref string resultMsg, ref string errorFlag)
        {
            // errorFlag is cleared first. resultMsg keeps the raw reply even when that reply
            // carries an Error node.
            errorFlag = string.Empty;
            resultMsg = DoOnlineWork(xml, ref errorFlag);
            return string.IsNullOrEmpty(errorFlag);
        }

        private static string Value(DataRow row, string column)
        {
            // A missing column gives an empty value instead of an exception.
            return row.Table.Columns.Contains(column) ? Tools.GetStringColumnValue(row[column]) : string.Empty;
        }

        private static void AppendFilter(StringBuilder xml, string field, string value)
        {
            // Escape makes &, <, > and quotes safe inside the attribute; for example, "A&B"
            // becomes "A&amp;B". The field names passed in are all constants.
            xml.AppendFormat("<MyFilter Field=\"{0}\" Expression=\"=\" LMark=\"\" Value=\"{1}\" RMark=\"\"/>", field, System.Security.SecurityElement.Escape(value));
        }

        /// <summary>
        /// 调用总部储值卡服务；出错时 error 为错误信息，否则返回结果串
        /// </summary>
        private static string DoOnlineWork(string xmlString, ref string error)
        {
            // The request is logged before it is encrypted, and the reply is logged as received.
            // An empty reply returns empty with no error. Any exception, including malformed XML
            // or Base64 in the reply, is logged and mapped to ExceptionMsg with an empty result.
            error = string.Empty;
            if (!BusinessHelper.IsConnecttion())
            {
                error = WSOnlineAgent.DisConnectMsg;
                return string.Empty;
            }
            try
            {
                Tracer.WriteLine("储值卡在线请求：" + xmlString);
                OnlineStoreWS ws = new WSOnline();
                string result = ws.GetResult(handleID, DESCryptoServiceHelper.Encrypt(xmlString));
                Tracer.WriteLine("储值卡在线返回：" + result);
                if (string.IsNullOrEmpty(result))
                {
                    return string.Empty;
                }
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(result);
                // The path finds only an Error element that is a direct child of the root.
                XmlNode node = doc.DocumentElement.SelectSingleNode("Error");
                if (node != null)
                {
                    error = Encoding.UTF8.GetString(Convert.FromBase64String(node.InnerText));
                }
                return result;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                error = WSOnlineAgent.ExceptionMsg;
                return string.Empty;
            }
        }
    }
}
