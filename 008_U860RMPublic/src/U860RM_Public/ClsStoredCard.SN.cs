using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Security;
using System.Text;
using Microsoft.VisualBasic.CompilerServices;
using MSXML2;

namespace U860RM_Public.U860RM_Public
{
    /// <summary>
    /// The serial-number calls of the head office's SN handler: gift tokens (fbitSN 0, table
    /// GiftToken) and item serial numbers (fbitSN 1, table SerialNO) are sold, returned, used and
    /// given back by the tills. A request is &lt;Root MethodID=""&gt;&lt;Param fchrType fchrAccountID
    /// fchrStoreDefineID fdtmdate fchrVipConsumerID fchrReceiptID VouchType ...&gt;&lt;SN fchrItemID
    /// fchrSN fbitSN [fchrType] .../&gt;...&lt;/Param&gt;...&lt;/Root&gt;; an SN's own fchrType (saled,
    /// unsaled) comes before its Param's. The reply repeats each SN with its state (fbitSaled,
    /// fchrState 0 unused / 1 used), its id (GTID), Discount (the token's value), the item and the
    /// reason it was refused (Err).
    /// </summary>
    public partial class ClsStoredCard
    {
        private enum SNAction { Query, Sell, Unsell, Use, Unuse, None }

        /// <summary>An attribute of a request element; "" when it has none.</summary>
        private static string Attr(IXMLDOMElement element, string name)
        {
            object value = element.getAttribute(name);
            return Conversions.ToString(UDRP_Helpers.NullToString(ref value));
        }

        private static SNAction ActionOf(string type)
        {
            switch (type)
            {
                case "Query": return SNAction.Query;
                case "saled": case "Sold": case "XS": case "GiftTokenSaleOperate": case "Add": return SNAction.Sell;
                case "unsaled": case "Return": case "TH": case "GiftTokenSaleBack": case "Del": case "Delete": case "delete": return SNAction.Unsell;
                case "used": case "Use": case "PayCash": return SNAction.Use;
                case "unused": case "Back": case "CancelUse": return SNAction.Unuse;
                default: return SNAction.None;
            }
        }

        /// <summary>
        /// Applies one SN of a request and fills its reply attributes; returns the reason it was
        /// refused, or "". Offline, a number already in the state asked for is left as it is.
        /// </summary>
        private string ChangeSN(SqlConnection cnn, SqlTransaction transaction, IXMLDOMElement param, IXMLDOMElement sn, bool offline, XmlElementWriter reply)
        {
            bool serial = Attr(sn, "fbitSN") == "1";
            string table = serial ? "SerialNO" : "GiftToken";
            string idColumn = serial ? "fchrSerialNOID" : "fchrGiftTokenID";
            string codeColumn = serial ? "fchrSerialNO" : "fchrGiftTokenCode";
            string code = Attr(sn, "fchrSN");
            string type = Attr(sn, "fchrType");
            if (type == "") type = Attr(param, "fchrType");
            SNAction action = ActionOf(type);

            SqlCommand command = new SqlCommand("select " + idColumn + " as id,fchrItemID,fbitSaled,fintState,flotAmount,fdtmGiftInvalidate from " + table + " with(nolock) where " + codeColumn + "=@code"
                + (serial ? " and fchrItemID=@item" : ""), cnn, transaction);
            command.Parameters.AddWithValue("@code", code);
            command.Parameters.AddWithValue("@item", Attr(sn, "fchrItemID"));
            DataTable found = new DataTable();
            new SqlDataAdapter(command).Fill(found);
            reply.Set("fbitSaled", "0");
            reply.Set("fchrState", "0");
            if (found.Rows.Count == 0) return "不存在";
            DataRow row = found.Rows[0];
            bool saled = Conversions.ToBoolean(row["fbitSaled"]);
            bool used = Conversions.ToInteger(row["fintState"]) != 0;
            reply.Set("GTID", row["id"].ToString());
            reply.Set("fchrItemID", row["fchrItemID"].ToString().ToUpper());
            reply.Set("Discount", row["flotAmount"] is DBNull ? "" : Convert.ToDecimal(row["flotAmount"]).ToString(CultureInfo.InvariantCulture));
            reply.Set("fdtmGiftInvalidate", row["fdtmGiftInvalidate"] is DBNull ? "" : Convert.ToDateTime(row["fdtmGiftInvalidate"]).ToString("yyyy-MM-dd"));
            string refused = "";
            string set = null;
            switch (action)
            {
                case SNAction.Query:
                    break;
                case SNAction.Sell:
                    if (saled) refused = offline ? "" : "已销售";
                    else set = "fbitSaled=1,fchrStoreDefineID=@store,fdtmSaleDate=@date,fchrReceiptID=@receipt";
                    break;
                case SNAction.Unsell:
                    if (used) refused = "已使用";
                    else if (!saled) refused = offline ? "" : "未销售";
                    else set = "fbitSaled=0,fdtmSaleDate=null";
                    break;
                case SNAction.Use:
                    if (used) refused = offline ? "" : "已使用";
                    else if (!(row["fdtmGiftInvalidate"] is DBNull) && Convert.ToDateTime(row["fdtmGiftInvalidate"]).Date < DateTime.Today) refused = "已过期";
                    else set = "fintState=1,fchrStoreDefineID=@store,fdtmUseDate=@date,fchrReceiptID=@receipt,fchrVipConsumerID=@vip";
                    break;
                case SNAction.Unuse:
                    if (!used) refused = offline ? "" : "未使用";
                    else set = "fintState=0,fdtmUseDate=null";
                    break;
                default:
                    refused = "操作类型" + type + "不在本系统中";
                    break;
            }
            if (set != null)
            {
                string date = Attr(param, "fdtmdate");
                command = new SqlCommand("update " + table + " set " + set + " where " + idColumn + "=@id", cnn, transaction);
                command.Parameters.AddWithValue("@id", row["id"]);
                command.Parameters.AddWithValue("@store", Attr(param, "fchrStoreDefineID"));
                command.Parameters.AddWithValue("@date", date == "" ? DateTime.Now : Conversions.ToDate(date));
                command.Parameters.AddWithValue("@receipt", Attr(param, "fchrReceiptID"));
                command.Parameters.AddWithValue("@vip", Attr(param, "fchrVipConsumerID"));
                command.ExecuteNonQuery();
                if (action == SNAction.Sell || action == SNAction.Unsell) saled = !saled; else used = !used;
            }
            reply.Set("fbitSaled", saled ? "1" : "0");
            reply.Set("fchrState", used ? "1" : "0");
            return refused;
        }

        /// <summary>
        /// Runs the SNs of a request in one transaction. Online, a refused number fails the whole
        /// request (ErrDesc names it); offline (the till already sold or took it) the others are
        /// applied and each refusal stays in its Err, and the reply lists the SNs under their Params
        /// (with their VouchType) as the request does; online they are listed under the root.
        /// </summary>
        private object SetSN(string connstring, object strInxml, ref object strOutXml, ref object ErrDesc, string procedure, bool offline)
        {
            object error = "";
            object result = OnConnection(connstring, ref error, procedure, cnn =>
            {
                DOMDocument dom = new DOMDocumentClass();
                if (!dom.loadXML(Conversions.ToString(strInxml)))
                {
                    error = "传入的参数错误！";
                    return "";
                }
                StringBuilder reply = new StringBuilder("<Root>");
                using (SqlTransaction transaction = cnn.BeginTransaction())
                {
                    foreach (IXMLDOMNode paramNode in dom.documentElement.selectNodes("Param"))
                    {
                        IXMLDOMElement param = (IXMLDOMElement)paramNode;
                        if (offline) reply.Append("<Param VouchType='").Append(SecurityElement.Escape(Attr(param, "VouchType"))).Append("'>");
                        foreach (IXMLDOMNode snNode in param.selectNodes("SN"))
                        {
                            XmlElementWriter sn = new XmlElementWriter((IXMLDOMElement)snNode);
                            string refused = ChangeSN(cnn, transaction, param, (IXMLDOMElement)snNode, offline, sn);
                            sn.Set("Err", refused);
                            reply.Append(sn);
                            if (refused != "" && !offline && ActionOf(Attr(param, "fchrType")) != SNAction.Query && Conversions.ToString(error) == "")
                            {
                                error = (Attr((IXMLDOMElement)snNode, "fbitSN") == "1" ? "序列号" : "礼券号")
                                    + Attr((IXMLDOMElement)snNode, "fchrSN") + refused + "！";
                            }
                        }
                        if (offline) reply.Append("</Param>");
                    }
                    if (Conversions.ToString(error) == "") transaction.Commit(); else transaction.Rollback();
                }
                return reply.Append("</Root>").ToString();
            });
            strOutXml = result;
            ErrDesc = error;
            return result;
        }

        /// <summary>MethodID 0: sells, returns, uses or gives back numbers, or only queries them (fchrType Query).</summary>
        public object setSNStatus(string connstring, object strInxml, ref object strOutXml, ref object ErrDesc)
        {
            return SetSN(connstring, strInxml, ref strOutXml, ref ErrDesc, "setSNStatus", false);
        }

        /// <summary>MethodID 1: a return's numbers going back (the till sends the state each goes back to).</summary>
        public object setSNBack(string connstring, object strInxml, ref object strOutXml, ref object ErrDesc)
        {
            return SetSN(connstring, strInxml, ref strOutXml, ref ErrDesc, "setSNBack", false);
        }

        /// <summary>MethodID 2: the numbers a till used while it was offline, one Param for each voucher.</summary>
        public object setSNOffline(string connstring, object strInxml, ref object strOutXml, ref object ErrDesc)
        {
            return SetSN(connstring, strInxml, ref strOutXml, ref ErrDesc, "setSNOffline", true);
        }

        /// <summary>An SN element of the reply: the request's attributes with the values set here.</summary>
        private sealed class XmlElementWriter
        {
            private readonly List<KeyValuePair<string, string>> attributes = new List<KeyValuePair<string, string>>();

            public XmlElementWriter(IXMLDOMElement element)
            {
                foreach (IXMLDOMNode attribute in element.attributes)
                {
                    attributes.Add(new KeyValuePair<string, string>(attribute.nodeName, attribute.text));
                }
            }

            public void Set(string name, string value)
            {
                attributes.RemoveAll(a => a.Key == name);
                attributes.Add(new KeyValuePair<string, string>(name, value));
            }

            public override string ToString()
            {
                StringBuilder text = new StringBuilder("<SN");
                foreach (KeyValuePair<string, string> attribute in attributes)
                {
                    text.Append(' ').Append(attribute.Key).Append("='").Append(SecurityElement.Escape(attribute.Value)).Append('\'');
                }
                return text.Append("/>").ToString();
            }
        }
    }
}
