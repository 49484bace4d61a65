// Stand-in for the WeChat Pay gateway, which can't be reached here. The head office posts its pay
// requests (part 001, Wxpay.CommonUtil) to the address of its setting WxPayServer; DataExchangeWsNew's
// web.config points it at this handler (WxPay.ashx) and registers it. Every trade is answered unpaid
// unless a test's own call has marked its out_trade_no paid (POST .../WxPay.ashx/paid with the
// trade's number as its body); a paid trade is answered paid, queried, refunded and reversed.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Web;
using System.Xml;

namespace WxPayStandIn
{
    public class Gateway : IHttpHandler
    {
        private static readonly HashSet<string> paidTrades = new HashSet<string>();

        public bool IsReusable
        {
            get { return true; }
        }

        public void ProcessRequest(HttpContext context)
        {
            string body;
            using (StreamReader reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
            {
                body = reader.ReadToEnd();
            }
            string api = context.Request.PathInfo;
            context.Response.ContentType = "text/xml";
            if (api == "/paid")
            {
                lock (paidTrades) paidTrades.Add(body.Trim());
                return;
            }
            XmlDocument request = new XmlDocument();
            request.LoadXml(body);
            string tradeNo = Field(request, "out_trade_no");
            bool paid;
            lock (paidTrades) paid = paidTrades.Contains(tradeNo);
            string transactionID = "wx" + tradeNo;
            StringBuilder answer = new StringBuilder("<xml><return_code>SUCCESS</return_code><return_msg>OK</return_msg>");
            if (api.EndsWith("/micropay") && paid)
                answer.AppendFormat("<result_code>SUCCESS</result_code><transaction_id>{0}</transaction_id><out_trade_no>{1}</out_trade_no>", transactionID, tradeNo);
            else if (api.EndsWith("/orderquery"))
                answer.AppendFormat("<result_code>SUCCESS</result_code><trade_state>{0}</trade_state><out_trade_no>{1}</out_trade_no>", paid ? "SUCCESS" : "NOTPAY", tradeNo);
            else if (api.EndsWith("/refund") && paid)
                answer.AppendFormat("<result_code>SUCCESS</result_code><refund_id>{0}</refund_id>", "rf" + Field(request, "out_refund_no"));
            else if (api.EndsWith("/reverse"))
            {
                lock (paidTrades) paidTrades.Remove(tradeNo);
                answer.Append("<result_code>SUCCESS</result_code><recall>N</recall>");
            }
            else
                answer.Append("<result_code>FAIL</result_code><err_code>NOTPAY</err_code><err_code_des>The buyer has not paid.</err_code_des>");
            context.Response.Write(answer.Append("</xml>").ToString());
        }

        private static string Field(XmlDocument request, string name)
        {
            XmlNode node = request.DocumentElement.SelectSingleNode(name);
            return node == null ? "" : node.InnerText;
        }
    }
}
