/*
 * Builds requests for the head-office SN service for serial numbers, gift tokens and electronic
 * gift tokens, sends them, and reads back the replies. Each operation creates a Root element with
 * a MethodID in CreateRequest, adds one Param element from AppendParam, and adds one SN element
 * per table row from AppendSN. It then passes the outer XML to DoOnlineWork, which encrypts it,
 * calls the service and splits the reply into error text and a result set. SetGiftTokenID and
 * GetElecGiftToken copy returned IDs and codes into the caller's tables. GetSetSNStatus only
 * builds the string, so it can be stored and sent later through SetOffLineSNStatus.
 */
using System;
using System.Data;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.WebServiceAgent.Online;

namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// 序列号（礼券、电子礼券）在线状态操作
    /// 总部 SN 服务：MethodID 0 变更序列号状态（含查询），1 序列号退回，2 离线序列号补传。
    /// 请求：&lt;Root MethodID=""&gt;&lt;Param fchrType fchrAccountID fbitNegative fchrStoreDefineID fdtmdate
    /// fchrMaker fchrVipConsumerID fchrReceiptID VouchType&gt;&lt;SN fchrItemID fchrSN fbitSN Rate Discount RealAmount/&gt;...
    /// 回复：WebSeriveResult 的 Error / ResultSet（UTF-8 的 Base64），ResultSet 为 &lt;Root&gt;&lt;SN .../&gt;&lt;/Root&gt;。
    /// </summary>
    public class SNOnlineOperator
    {
        /// <summary>
        /// Handler name given to GetResult so the shared online service routes these requests to
        /// the SN handler.
        /// </summary>
        private const string handleID = "SN";

        #region 序列号状态

        /// <summary>
        /// 变更序列号状态
        /// </summary>
        public static bool SetSNStatus(SNOperationType type, string accountID, string storeID, DateTime date, DataTable dtSN, ref string errorString, DataTable snData)
        {
            // This overload sends an empty member ID; otherwise it is the same as the member
            // overload.
            return SetSNStatus(type, accountID, storeID, string.Empty, date, dtSN, ref errorString, snData);
        }

        /// <summary>
        /// 变更序列号状态
        /// </summary>
        public static bool SetSNStatus(SNOperationType type, string accountID, string storeID, DateTime date, DataTable dtSN, out string errorString)
        {
            // errorString is an out parameter here, so it is cleared first; with snData null, no
            // token IDs are written back.
            errorString = string.Empty;
            return SetSNStatus(type, accountID, storeID, string.Empty, date, dtSN, ref errorString, null);
        }

        /// <summary>
        /// 变更序列号状态（会员）；snData 为礼券数据时，回写总部返回的礼券ID（GTID）
        /// </summary>
        public static bool SetSNStatus(SNOperationType type, string accountID, string storeID, string vipConsumerID, DateTime date, DataTable dtSN, ref string errorString, DataTable snData)
        {
            // Building the request does not change errorString; it is passed along only to match
            // the signature.
            string xml = GetSetSNStatus(type, accountID, storeID, vipConsumerID, date, dtSN, ref errorString, snData);
            string resultSet = string.Empty;
            // On failure, errorString holds the reason and snData is left unchanged.
            if (!DoOnlineWork(xml, ref resultSet, ref errorString))
            {
                return false;
            }
            // Token IDs are written back only after the service reports no error.
            SetGiftTokenID(resultSet, snData);
            return true;
        }

        /// <summary>
        /// 取变更序列号状态的请求串（离线时随单据保存，联机后补传）
        /// </summary>
        public static string GetSetSNStatus(SNOperationType type, string accountID, string storeID, string vipConsumerID, DateTime date, DataTable dtSN, ref string errorString, DataTable snData)
        {
            // MethodID "0" is the status-change request; no receipt ID is sent and VouchType is 0.
            XmlDocument doc = CreateRequest("0");
            XmlElement param = AppendParam(doc, type, accountID, storeID, vipConsumerID, string.Empty, date, 0);
            AppendSN(param, dtSN, snData);
            return doc.DocumentElement.OuterXml;
        }

        /// <summary>
        /// 序列号退回（退货）；needCancel 为总部已接受退回，后续失败时需撤销
        /// </summary>
        public static bool SetVIPSNBack(SNOperationType type, string accountID, string storeID, DateTime date, int receiptType, DataTable dtSN, ref bool needCancel, ref string errorString)
        {
            needCancel = false;
            // MethodID "1" is the return request; receiptType is sent as VouchType.
            XmlDocument doc = CreateRequest("1");
            XmlElement param = AppendParam(doc, type, accountID, storeID, string.Empty, string.Empty, date, receiptType);
            AppendSN(param, dtSN, null);
            string resultSet = string.Empty;
            // needCancel is true exactly when the service accepted the return, so a caller that
            // fails later knows head office must be told to undo it.
            needCancel = DoOnlineWork(doc.DocumentElement.OuterXml, ref resultSet, ref errorString);
            return needCancel;
        }

        /// <summary>
        /// 离线礼券补传（请求串由调用者生成）；resultMsg 为返回的结果串，errorFlag 为出错信息
        /// </summary>
        public static bool SetOffLineSNStatus(string xml, ref string resultMsg, ref string errorFlag)
        {
            // When offline, the method returns false and resultMsg is left as the caller passed
            // it.
            if (!BusinessHelper.IsConnecttion())
            {
                errorFlag = WSOnlineAgent.DisConnectMsg;
                return false;
            }
            // Once connected, the method returns true whatever the call's outcome, so callers must
            // check errorFlag to tell success from failure.
            resultMsg = string.Empty;
            errorFlag = string.Empty;
            DoOnlineWork(xml, ref resultMsg, ref errorFlag);
            return true;
        }

        #endregion

        #region 礼券

        /// <summary>
        /// 在线查询礼券信息（fchrGiftTokenCode），返回 &lt;Root&gt;&lt;SN fchrSN fchrState Discount Err/&gt;&lt;/Root&gt;
        /// </summary>
        public static string GetGiftTokenInfo(DataTable dtGiftToken, ref string errorString)
        {
            XmlDocument doc = CreateRequest("0");
            // A lookup uses the Query type, with account and store taken from system parameters
            // and the current time as the date.
            XmlElement param = AppendParam(doc, SNOperationType.Query, Tools.GetStringSysPara("AccountId"), Tools.GetStringSysPara("StoreId"), string.Empty, string.Empty, DateTime.Now, 0);
            AppendSN(param, dtGiftToken, null);
            string resultSet = string.Empty;
            // On failure an empty string is returned and errorString carries the reason.
            if (!DoOnlineWork(doc.DocumentElement.OuterXml, ref resultSet, ref errorString))
            {
                return string.Empty;
            }
            return resultSet;
        }

        /// <summary>
        /// 在线校验礼券（先结后销领用多张礼券），各礼券的错误汇总到 errorString
        /// </summary>
        public static string GetGiftTokenInfoNew(DataTable dtGiftToken, ref string errorString)
        {
            string resultSet = GetGiftTokenInfo(dtGiftToken, ref errorString);
            // Parsing is skipped when the lookup already failed or head office returned nothing.
            if (!string.IsNullOrEmpty(errorString) || string.IsNullOrEmpty(resultSet))
            {
                return resultSet;
            }
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(resultSet);
            foreach (XmlElement sn in doc.DocumentElement.SelectNodes("SN"))
            {
                // Each SN element with a non-blank Err adds one line, so two rejected tokens give
                // two lines; the result set is still returned with errorString set.
                if (sn.GetAttribute("Err").Trim() != string.Empty)
                {
                    errorString += string.Format("礼券号{0}{1}!\r\n", sn.GetAttribute("fchrSN"), sn.GetAttribute("Err").Trim());
                }
            }
            return resultSet;
        }

        /// <summary>
        /// 在线领取电子礼券：总部返回的券码写入 dtDetail 所在数据集的 RetailVouchElecGiftToken 表
        /// </summary>
        public static bool GetElecGiftToken(SNOperationType type, string accountID, string storeID, string vipConsumerID, string retailVouchID, DateTime date, DataTable dtDetail, ref string errorString)
        {
            // 券码写入单据的电子礼券表：单据没有该表（没有电子礼券）时无需领取
            if (dtDetail.DataSet == null || !dtDetail.DataSet.Tables.Contains("RetailVouchElecGiftToken"))
            {
                return true;
            }
            // The detail rows become SN elements; AppendSN uses fchrSN, or fchrGiftTokenCode when
            // fchrSN is empty.
            XmlDocument doc = CreateRequest("0");
            XmlElement param = AppendParam(doc, type, accountID, storeID, vipConsumerID, retailVouchID, date, 0);
            AppendSN(param, dtDetail, null);
            string resultSet = string.Empty;
            if (!DoOnlineWork(doc.DocumentElement.OuterXml, ref resultSet, ref errorString))
            {
                return false;
            }
            if (string.IsNullOrEmpty(resultSet) || dtDetail.DataSet == null || !dtDetail.DataSet.Tables.Contains("RetailVouchElecGiftToken"))
            {
                return true;
            }
            DataTable dtToken = dtDetail.DataSet.Tables["RetailVouchElecGiftToken"];
            XmlDocument result = new XmlDocument();
            result.LoadXml(resultSet);
            // Each returned SN becomes a new token row with a fresh GUID key. It takes the detail
            // ID, the code, and the Discount value as the quote price.
            foreach (XmlElement sn in result.DocumentElement.SelectNodes("SN"))
            {
                DataRow row = dtToken.NewRow();
                row["fchrRetailVouchElecGifttokenID"] = Guid.NewGuid().ToString();
                row["fchrRetailVouchID"] = retailVouchID;
                row["fchrRetailVouchDetailID"] = sn.GetAttribute("fchrReceiptDetailID");
                row["fchrGiftTokenCode"] = sn.GetAttribute("fchrSN");
                row["flotQuotePrice"] = Tools.GetDblColumnValue(sn.GetAttribute("Discount"));
                // The expiry date is set only when the reply carries one; otherwise the column
                // keeps its default.
                if (sn.GetAttribute("fdtmGiftInvalidate") != string.Empty)
                {
                    row["fdtmGiftInvalidate"] = Tools.GetDateTime(sn.GetAttribute("fdtmGiftInvalidate"));
                }
                dtToken.Rows.Add(row);
            }
            return true;
        }

        /// <summary>
        /// 退回（解锁）电子礼券：dtDetail 所在数据集 RetailVouchElecGiftToken 表的券码；isLocked 为总部已处理
        /// </summary>
        public static bool SetBackElecGiftToken(SNOperationType type, string accountID, string storeID, string vipConsumerID, string retailVouchID, DateTime date, DataTable dtDetail, ref string errorString, ref bool isLocked)
        {
            // 单据没有电子礼券时无需退回
            if (dtDetail.DataSet == null || !dtDetail.DataSet.Tables.Contains("RetailVouchElecGiftToken") || dtDetail.DataSet.Tables["RetailVouchElecGiftToken"].Rows.Count == 0)
            {
                return true;
            }
            DataTable dtToken = dtDetail;
            if (dtDetail.DataSet != null && dtDetail.DataSet.Tables.Contains("RetailVouchElecGiftToken"))
            {
                // The rows sent are those of the electronic gift-token table, not the sales detail
                // rows passed in.
                dtToken = dtDetail.DataSet.Tables["RetailVouchElecGiftToken"];
            }
            XmlDocument doc = CreateRequest("1");
            XmlElement param = AppendParam(doc, type, accountID, storeID, vipConsumerID, retailVouchID, date, 0);
            AppendSN(param, dtToken, null);
            string resultSet = string.Empty;
            // isLocked is true only when the service accepted the return, telling the caller head
            // office has already released the tokens.
            isLocked = DoOnlineWork(doc.DocumentElement.OuterXml, ref resultSet, ref errorString);
            return isLocked;
        }

        #endregion

        #region 底层函数

        private static XmlDocument CreateRequest(string methodID)
        {
            XmlDocument doc = new XmlDocument();
            // Every request shares this single Root element; the MethodID attribute selects the
            // service operation.
            doc.LoadXml("<Root/>");
            doc.DocumentElement.SetAttribute("MethodID", methodID);
            return doc;
        }

        private static XmlElement AppendParam(XmlDocument doc, SNOperationType type, string accountID, string storeID, string vipConsumerID, string receiptID, DateTime date, int vouchType)
        {
            XmlElement param = doc.CreateElement("Param");
            // fchrType carries the enum member's name, not its number.
            param.SetAttribute("fchrType", type.ToString());
            param.SetAttribute("fchrAccountID", accountID);
            // The five return-like types send fbitNegative 1; every other type sends 0.
            param.SetAttribute("fbitNegative", IsNegative(type) ? "1" : "0");
            param.SetAttribute("fchrStoreDefineID", storeID);
            param.SetAttribute("fdtmdate", date.ToString("yyyy-MM-dd HH:mm:ss"));
            param.SetAttribute("fchrMaker", Tools.GetStringSysPara("OperatorName"));
            param.SetAttribute("fchrVipConsumerID", vipConsumerID);
            param.SetAttribute("fchrReceiptID", receiptID);
            param.SetAttribute("VouchType", vouchType.ToString());
            // The UI culture is sent so head office can answer in the same language.
            param.SetAttribute("Language", Tools.GetStringSysPara("UICultureName"));
            doc.DocumentElement.AppendChild(param);
            return param;
        }

        private static bool IsNegative(SNOperationType type)
        {
            // This list alone decides the negative flag; a new return-like type must be added here
            // as well.
            return type == SNOperationType.Return || type == SNOperationType.TH || type == SNOperationType.Back
                || type == SNOperationType.GiftTokenSaleBack || type == SNOperationType.SalePickUp;
        }

        /// <summary>
        /// 每行一个 SN 节点：序列号取 fchrSN，礼券取 fchrGiftTokenCode
        /// </summary>
        private static void AppendSN(XmlElement param, DataTable dtSN, DataTable snData)
        {
            // A null table adds no SN elements, so the request carries only Param.
            if (dtSN == null)
            {
                return;
            }
            foreach (DataRow row in dtSN.Rows)
            {
                // Deleted rows are skipped because reading their current values throws.
                if (row.RowState == DataRowState.Deleted)
                {
                    continue;
                }
                XmlElement sn = param.OwnerDocument.CreateElement("SN");
                // Serial-number tables fill fchrSN and gift-token tables fill fchrGiftTokenCode,
                // so whichever is present becomes the SN code.
                string code = Value(row, "fchrSN");
                if (code == string.Empty)
                {
                    code = Value(row, "fchrGiftTokenCode");
                }
                sn.SetAttribute("fchrItemID", Value(row, "fchrItemID"));
                sn.SetAttribute("fchrSN", code);
                // fbitSN is normalised to "1" or "0" whatever form the column holds.
                sn.SetAttribute("fbitSN", Tools.GetBoolColumnValue(Value(row, "fbitSN")) ? "1" : "0");
                sn.SetAttribute("Rate", Value(row, "flotRate"));
                sn.SetAttribute("Discount", Value(row, "flotDiscount"));
                sn.SetAttribute("RealAmount", Value(row, "flotRealAmount"));
                // Receipt detail ID falls back to fchrRetailVouchDetailID, so both receipt and
                // retail detail tables can be sent.
                sn.SetAttribute("fchrReceiptDetailID", Value(row, "fchrReceiptDetailID") != string.Empty ? Value(row, "fchrReceiptDetailID") : Value(row, "fchrRetailVouchDetailID"));
                if (Value(row, "fchrType") != string.Empty)
                {
                    // 030/042 set a row's own type (sold, given back) to undo one number of a voucher
                    sn.SetAttribute("fchrType", Value(row, "fchrType"));
                }
                if (snData != null && snData.Columns.Contains("fchrGatheringVouchGiftTokenDetailID") && snData.Columns.Contains("fchrGiftTokenCode"))
                {
                    // Apostrophes are doubled so a code cannot break the Select expression; if
                    // several token rows share a code, the last one's detail ID is kept.
                    foreach (DataRow token in snData.Select("fchrGiftTokenCode='" + code.Replace("'", "''") + "'"))
                    {
                        sn.SetAttribute("fchrGatheringVouchGiftTokenDetailID", Value(token, "fchrGatheringVouchGiftTokenDetailID"));
                    }
                }
                param.AppendChild(sn);
            }
        }

        private static string Value(DataRow row, string column)
        {
            // A missing column gives an empty string, which lets one AppendSN serve tables with
            // different columns.
            return row.Table.Columns.Contains(column) ? Tools.GetStringColumnValue(row[column]) : string.Empty;
        }

        /// <summary>
        /// 总部返回的礼券ID（GTID）写回礼券数据的 fchrGiftTokenID
        /// </summary>
        private static void SetGiftTokenID(string resultSet, DataTable snData)
        {
            // Nothing is written unless the reply is non-empty and the table has both the ID and
            // code columns.
            if (string.IsNullOrEmpty(resultSet) || snData == null || !snData.Columns.Contains("fchrGiftTokenID") || !snData.Columns.Contains("fchrGiftTokenCode"))
            {
                return;
            }
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(resultSet);
            // The XPath picks SN elements at any depth whose GTID is present and non-empty;
            // elements without GTID are skipped.
            foreach (XmlElement sn in doc.DocumentElement.SelectNodes("//SN[@GTID!='']"))
            {
                // Every row carrying the returned code gets the ID, so duplicate codes all receive
                // the same GTID.
                foreach (DataRow row in snData.Select("fchrGiftTokenCode='" + sn.GetAttribute("fchrSN").Replace("'", "''") + "'"))
                {
                    row["fchrGiftTokenID"] = sn.GetAttribute("GTID");
                }
            }
        }

        /// <summary>
        /// 加密请求串调用总部 SN 服务；返回是否成功，resultSet 为解码后的结果串
        /// </summary>
        private static bool DoOnlineWork(string xmlString, ref string resultSet, ref string errorString)
        {
            if (!BusinessHelper.IsConnecttion())
            {
                errorString = WSOnlineAgent.DisConnectMsg;
                return false;
            }
            try
            {
                // The request is traced before encryption, so the trace shows the plain XML.
                Tracer.WriteLine("序列号在线请求：" + xmlString);
                OnlineStoreWS ws = new WSOnline();
                string result = ws.GetResult(handleID, DESCryptoServiceHelper.Encrypt(xmlString));
                Tracer.WriteLine("序列号在线返回：" + result);
                string error = string.Empty;
                // An empty reply counts as success, leaving resultSet as passed in.
                if (!string.IsNullOrEmpty(result))
                {
                    error = ChangeNoOnlineOperator.HaveError(result, ref resultSet);
                }
                if (error != string.Empty)
                {
                    errorString = error;
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                // Only the exception message is logged; callers see the generic exception text and
                // false.
                Logger.WriteLine(ex.Message);
                errorString = WSOnlineAgent.ExceptionMsg;
                return false;
            }
        }

        #endregion
    }
}
