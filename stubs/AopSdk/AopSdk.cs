// Stand-in for the online payment gateway's client SDK (assembly AopSdk, namespace Aop.Api), which
// can't be had here. It does not reach the gateway: DefaultAopClient answers every trade as unpaid
// (code 40004, trade status WAIT_BUYER_PAY) unless a test's own call has marked the trade paid with
// DefaultAopClient.SetPaid. Only the members the program calls are here.
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace Aop.Api
{
    public abstract class AopResponse
    {
        public string Code { get; set; }
        public string Msg { get; set; }
        public string SubCode { get; set; }
        public string SubMsg { get; set; }
        public string Body { get; set; }
    }

    public interface IAopRequest<T> where T : AopResponse
    {
        string GetApiName();
        Dictionary<string, string> GetParameters();
    }

    public interface IAopClient
    {
        T Execute<T>(IAopRequest<T> request) where T : AopResponse;
    }

    public class DefaultAopClient : IAopClient
    {
        private static readonly HashSet<string> paidTrades = new HashSet<string>();
        private readonly string serverUrl;
        private readonly string appId;

        /// <summary>
        /// The key, format, version, sign type, gateway public key and charset are all dropped.
        /// Because of that, no request is signed and no answer is verified here, unlike the real
        /// client, which uses them for both.
        /// </summary>
        public DefaultAopClient(string serverUrl, string appId, string privateKeyPem, string format, string version, string signType, string alipayPublicKey, string charset)
        {
            this.serverUrl = serverUrl;
            this.appId = appId;
        }

        /// <summary>Marks a trade (out_trade_no) as paid by the buyer; only a test calls this.</summary>
        public static void SetPaid(string outTradeNo, bool paid)
        {
            lock (paidTrades)
            {
                if (paid) paidTrades.Add(outTradeNo); else paidTrades.Remove(outTradeNo);
            }
        }

        public T Execute<T>(IAopRequest<T> request) where T : AopResponse
        {
            string bizContent;
            request.GetParameters().TryGetValue("biz_content", out bizContent);
            string outTradeNo = Regex.Match(bizContent ?? "", "\"out_trade_no\"\\s*:\\s*\"([^\"]*)\"").Groups[1].Value;
            bool paid;
            lock (paidTrades) paid = paidTrades.Contains(outTradeNo);

            T response = Activator.CreateInstance<T>();
            Aop.Api.Response.AlipayTradeResponse trade = response as Aop.Api.Response.AlipayTradeResponse;
            Aop.Api.Response.AlipayTradeCancelResponse cancel = response as Aop.Api.Response.AlipayTradeCancelResponse;
            Aop.Api.Response.AlipayTradeQueryResponse query = response as Aop.Api.Response.AlipayTradeQueryResponse;
            if (paid || cancel != null)
            {
                response.Code = "10000";
                response.Msg = "Success";
            }
            else
            {
                response.Code = "40004";
                response.Msg = "Business Failed";
                response.SubCode = "ACQ.BUYER_NOT_PAID";
                response.SubMsg = "unpaid";
            }
            trade.OutTradeNo = outTradeNo;
            if (paid) trade.TradeNo = "T" + outTradeNo;
            if (query != null) query.TradeStatus = paid ? "TRADE_SUCCESS" : "WAIT_BUYER_PAY";
            if (cancel != null) cancel.RetryFlag = "N";
            // Body holds only the code and out_trade_no inside the "<api>_response" wrapper,
            // whereas the real client puts the gateway's whole response text here.
            response.Body = "{\"" + request.GetApiName().Replace('.', '_') + "_response\":{\"code\":\"" + response.Code + "\",\"out_trade_no\":\"" + outTradeNo + "\"}}";
            return response;
        }
    }
}

namespace Aop.Api.Request
{
    public abstract class AopTradeRequest<T> : IAopRequest<T> where T : AopResponse
    {
        public string BizContent { get; set; }
        public abstract string GetApiName();
        public Dictionary<string, string> GetParameters()
        {
            Dictionary<string, string> parameters = new Dictionary<string, string>();
            parameters.Add("biz_content", BizContent);
            return parameters;
        }
    }

    public class AlipayTradePayRequest : AopTradeRequest<Aop.Api.Response.AlipayTradePayResponse>
    {
        public override string GetApiName() { return "alipay.trade.pay"; }
    }

    public class AlipayTradeRefundRequest : AopTradeRequest<Aop.Api.Response.AlipayTradeRefundResponse>
    {
        public override string GetApiName() { return "alipay.trade.refund"; }
    }

    public class AlipayTradeCancelRequest : AopTradeRequest<Aop.Api.Response.AlipayTradeCancelResponse>
    {
        public override string GetApiName() { return "alipay.trade.cancel"; }
    }

    public class AlipayTradeQueryRequest : AopTradeRequest<Aop.Api.Response.AlipayTradeQueryResponse>
    {
        public override string GetApiName() { return "alipay.trade.query"; }
    }
}

namespace Aop.Api.Response
{
    public abstract class AlipayTradeResponse : AopResponse
    {
        public string TradeNo { get; set; }
        public string OutTradeNo { get; set; }
    }

    public class AlipayTradePayResponse : AlipayTradeResponse { }

    public class AlipayTradeRefundResponse : AlipayTradeResponse { }

    public class AlipayTradeCancelResponse : AlipayTradeResponse
    {
        public string RetryFlag { get; set; }
    }

    public class AlipayTradeQueryResponse : AlipayTradeResponse
    {
        public string TradeStatus { get; set; }
    }
}
