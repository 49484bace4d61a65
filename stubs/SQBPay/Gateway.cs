// Stand-in for the SQB pay gateway, which can't be reached here. The head office's SQB pay handler
// (part 001, SQBpayHandler) posts its JSON requests to the address of its setting SQBServer;
// DataExchangeWsNew's web.config points it at this handler (SQBPay.ashx) and registers it. It activates
// terminals, and answers every trade unpaid unless a test's own call has marked its client_sn paid
// (POST .../SQBPay.ashx/paid with the trade's number as its body); a paid trade is answered paid,
// queried, refunded and cancelled. The signature is not checked.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Web;
using Newtonsoft.Json.Linq;

namespace SQBPayStandIn
{
    public class Gateway : IHttpHandler
    {
        // client_sn -> order_status of the trades a test has paid (PAID, then REFUNDED or CANCELED)
        private static readonly Dictionary<string, string> trades = new Dictionary<string, string>();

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
            context.Response.ContentType = "application/json";
            if (api == "/paid")
            {
                lock (trades) trades[body.Trim()] = "PAID";
                return;
            }
            JObject request = JObject.Parse(body);
            JObject answer;
            if (api.EndsWith("/terminal/activate"))
                answer = new JObject { { "terminal_sn", "sqb" + request.Value<string>("code") + request.Value<string>("device_id") },
                    { "terminal_key", Guid.NewGuid().ToString("N") } };
            else
                answer = Trade(api, request.Value<string>("client_sn") ?? "");
            context.Response.Write(new JObject { { "result_code", "200" }, { "biz_response", answer } }.ToString());
        }

        private static JObject Trade(string api, string clientSn)
        {
            string status;
            lock (trades)
            {
                trades.TryGetValue(clientSn, out status);
                bool paid = status == "PAID";
                if (api.EndsWith("/refund") && paid)
                    trades[clientSn] = status = "REFUNDED";
                else if (api.EndsWith("/cancel"))
                    trades[clientSn] = status = "CANCELED";
                else if (api.EndsWith("/pay") && !paid)
                    return Fail("PAY_FAIL", "The buyer has not paid.");
                else if (api.EndsWith("/refund"))
                    return Fail("REFUND_FAIL", "The trade is not paid.");
            }
            string code = api.EndsWith("/pay") ? "PAY_SUCCESS" : api.EndsWith("/refund") ? "REFUND_SUCCESS"
                : api.EndsWith("/cancel") ? "CANCEL_SUCCESS" : "SUCCESS";
            return new JObject { { "result_code", code },
                { "data", new JObject { { "sn", "sqb" + clientSn }, { "client_sn", clientSn }, { "order_status", status ?? "CREATED" } } } };
        }

        private static JObject Fail(string code, string message)
        {
            return new JObject { { "result_code", code }, { "error_code", "TRADE_NOT_PAID" }, { "error_message", message } };
        }
    }
}
