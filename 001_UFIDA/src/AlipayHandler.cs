/*
 * Handles one point-of-sale request for an Alipay barcode payment, refund or cancel. GetResult
 * copies filter fields from the query XML into instance fields, loads the store's app ID, keys and
 * sign type from the database, builds the Aop client and dispatches on fintType. Each operation
 * turns those fields into a JSON biz_content and calls the gateway through Pay, Refund or Cancel,
 * which all use the client field, so GetResult must run first. In-process results are polled by
 * LoopQuery, and a cancel that asks for a retry continues on another thread. Results come back as
 * a WebSeriveResult element holding Base64 UTF-8 text.
 */
using System;
using System.Data;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.Security;
using System.Xml;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using Aop.Api;
using Aop.Api.Request;
using Aop.Api.Response;
using UFIDA.Retail.Utility;
using tenpay;

/// 
///Alipay 的摘要说明
/// 
public class AlipayHandler : WebServiceHandlerBase
{
    #region
    /// <summary>
    /// These gateway settings are static, so they are shared by every AlipayHandler instance;
    /// GetResult overwrites appId, the three keys, seller_id and sign_type from the store's
    /// database row on each request before it builds the client.
    /// </summary>
    private static string alipay_public_key = "";
    private static string merchant_private_key = "";
    private static string merchant_public_key = "";
    private static string appId = "";
    //支付宝网关地址
    private static string serverUrl = "https://openapi.alipay.com/gateway.do";
    private static string mapiUrl = "https://mapi.alipay.com/gateway.do";
    //编码格式
    private static string charset = "utf-8";
    //签名方式
    private static string sign_type = "RSA";
    private static string version = "2.0";
    //商户标识
    private static string seller_id = "";

    /// <summary>
    /// Gateway client built in GetResult from serverUrl, appId, the merchant private key, JSON
    /// format, version, sign_type, the Alipay public key and charset. Pay, Refund, Cancel,
    /// LoopQuery and cancelOrderRetry all call it, so it is null until GetResult reaches that
    /// point.
    /// </summary>
    IAopClient client;
    /// <summary>
    /// Per-request values filled from MyFilter fields in GetResult. A field absent from the query
    /// keeps its initializer, and the JSON builders insert it as that value.
    /// </summary>
    string subjct = "";
    string auth_code = "";
    string body = "";
    string terminal_id = "";
    string goods_detail = "";
    string trade_no = "";
    string out_trade_no = "";
    string total_amount = "";
    /// <summary>
    /// Never read from the query, so every payment is sent with this fixed operator_id.
    /// </summary>
    string operator_id = "op001";
    string out_request_no = "";
    string refund_amount = "";
    string refund_reason = "";
    string StoreDefineID = "";
    string AccountID = "";
    U8RM_LanguageLib.GetMessage getms = new U8RM_LanguageLib.GetMessage();
    string languageType = "zh-CN";

    #endregion
    public AlipayHandler()
    {

    }

    /// <summary>
    /// Entry point. It returns a WebSeriveResult string on every path and turns configuration gaps,
    /// a bad fintType and any exception into an Error element instead of throwing.
    /// </summary>
    public override string GetResult(string queryXml)
    {
        try
        {
            // The incoming text is passed through DESCryptoServiceHelper.Decrypt and traced before
            // any XML parsing.
            queryXml = DESCryptoServiceHelper.Decrypt(queryXml);
            Tracer.WriteLine(queryXml);
            XmlDocument _xmlDoc = new XmlDocument();
            // A null XmlResolver stops LoadXml from fetching external resources. Loading here also
            // makes malformed XML throw into the catch before any field is read.
            _xmlDoc.XmlResolver = null;
            _xmlDoc.LoadXml(queryXml);
            // A missing fintType makes GetQueryFieldValue return null, and int.Parse then throws;
            // the catch turns that into an Error result.
            int PayType = int.Parse(this.GetQueryFieldValue(queryXml, "fintType"));
            languageType = this.GetQueryFieldValue(queryXml, "Language");
            if (string.IsNullOrEmpty(languageType))
            {
                languageType = "zh-CN";
            }

            #region 获取参数
            // Each field is copied only when its MyFilter exists, so a value from the query, even
            // an empty one, replaces the initializer. Every check and every copy parses the whole
            // XML again.
            if (this.GetQueryFieldValue(queryXml, "auth_code") != null)
            {
                auth_code = this.GetQueryFieldValue(queryXml, "auth_code");
            }
            // Field names differ from the query names: body fills subjct, attach fills body,
            // device_info fills terminal_id, total_fee fills total_amount, refund_fee fills
            // refund_amount, out_refund_no fills out_request_no and transaction_id fills trade_no.
            if (this.GetQueryFieldValue(queryXml, "body") != null)
            {
                subjct = this.GetQueryFieldValue(queryXml, "body");
            }
            if (this.GetQueryFieldValue(queryXml, "attach") != null)
            {
                body = this.GetQueryFieldValue(queryXml, "attach");
            }
            if (this.GetQueryFieldValue(queryXml, "device_info") != null)
            {
                terminal_id = this.GetQueryFieldValue(queryXml, "device_info");
            }
            if (this.GetQueryFieldValue(queryXml, "goods_detail") != null)
            {
                goods_detail = this.GetQueryFieldValue(queryXml, "goods_detail");
            }
            if (this.GetQueryFieldValue(queryXml, "out_trade_no") != null)
            {
                out_trade_no = this.GetQueryFieldValue(queryXml, "out_trade_no");
            }
            if (this.GetQueryFieldValue(queryXml, "out_refund_no") != null)
            {
                out_request_no = this.GetQueryFieldValue(queryXml, "out_refund_no");
            }
            if (this.GetQueryFieldValue(queryXml, "total_fee") != null)
            {
                total_amount = this.GetQueryFieldValue(queryXml, "total_fee");
            }
            if (this.GetQueryFieldValue(queryXml, "refund_fee") != null)
            {
                refund_amount = this.GetQueryFieldValue(queryXml, "refund_fee");
            }
            if (this.GetQueryFieldValue(queryXml, "fchrStoreDefineID") != null)
            {
                StoreDefineID = this.GetQueryFieldValue(queryXml, "fchrStoreDefineID");
            }
            if (this.GetQueryFieldValue(queryXml, "fchrAccountID") != null)
            {
                AccountID = this.GetQueryFieldValue(queryXml, "fchrAccountID");
            }
            if (this.GetQueryFieldValue(queryXml, "transaction_id") != null)
            {
                trade_no = this.GetQueryFieldValue(queryXml, "transaction_id");
            }
            #endregion

            #region
            // Single quotes in the store ID are doubled so the value stays inside the SQL literal.
            // The join keeps only AlipaySet rows linked to this store through AlipayApply, and
            // only the first row is used.
            string sql = string.Format(@"select fchrAppID,fchrPID,fchrAlipayOpenKey,fchrCustmEcryKey,fchrCustmOpenKey,fintSignType,seller_id from AlipaySet inner join AlipayApply on AlipaySet.fchrId = AlipayApply.fchrId where AlipayApply.fchrStoreDefineID = '{0}'", StoreDefineID.Replace("'", "''"));
            DataSet ds = DatabaseUtility.ExecuteDataSet(sql);

            if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
            {
                appId = ds.Tables[0].Rows[0]["fchrAppID"].ToString();//支付宝分配给开发者的应用
                alipay_public_key = ds.Tables[0].Rows[0]["fchrAlipayOpenKey"].ToString();//支付宝公开密钥
                merchant_private_key = ds.Tables[0].Rows[0]["fchrCustmEcryKey"].ToString();//商户私钥
                merchant_public_key = ds.Tables[0].Rows[0]["fchrCustmOpenKey"].ToString();//商户RSA公钥

                seller_id = ds.Tables[0].Rows[0]["seller_id"].ToString();
                //签名方式
                if (Convert.ToInt32(ds.Tables[0].Rows[0]["fintSignType"]) == 1)
                {
                    // Reached when fintSignType is 1. Any other number gives RSA, and a NULL
                    // column makes Convert.ToInt32 throw into the outer catch.
                    sign_type = "RSA2";
                }
                else
                {
                    sign_type = "RSA";
                }
                // An empty app ID or key stops the request before any gateway call. seller_id is
                // not part of this check and can reach the payment JSON empty.
                if (string.IsNullOrEmpty(appId) || string.IsNullOrEmpty(alipay_public_key) || string.IsNullOrEmpty(merchant_private_key) || string.IsNullOrEmpty(merchant_public_key))
                {
                    return @"<WebSeriveResult><Error>" + Convert.ToBase64String(UTF8Encoding.UTF8.GetBytes("管理端支付宝账户设置有误，秘钥不能为空。")) + @"</Error></WebSeriveResult>";
                }
            }
            else
            {
                // No AlipayApply row for this store ends the request with a configuration error
                // before the client is built.
                return @"<WebSeriveResult><Error>" + Convert.ToBase64String(UTF8Encoding.UTF8.GetBytes("管理端支付宝账户设置有误，没有设置本门店的信息。")) + @"</Error></WebSeriveResult>";
            }
            #endregion

            //实例化客户端
            client = new DefaultAopClient(serverUrl, appId, merchant_private_key, "json", version, sign_type, alipay_public_key, charset);
            Tracer.WriteLine("sign_type=" + sign_type);
            // msg and tradestatus receive the out parameters of the chosen operation. tradestatus
            // holds the Alipay trade number, not a status.
            string msg = "";
            string tradestatus = "";
            bool _success = false;
            // fintType 1 pays, 3 refunds and 5 cancels by out_trade_no. Any other number returns
            // an Error without calling the gateway, although the client has already been built.
            if (PayType == 1)//支付
            {
                _success = GetAliPay(out msg, out tradestatus);
            }
            else if (PayType == 3)//退货
            {
                _success = GetAliRefund(out msg, out tradestatus);
            }
            else if (PayType == 5)//撤销
            {
                _success = GetAliWxCancel(out msg, out tradestatus);
            }
            else
            {
                return @"<WebSeriveResult><Error>" + Convert.ToBase64String(UTF8Encoding.UTF8.GetBytes("PayType参数错误。")) + @"</Error></WebSeriveResult>";
            }
            // A failure with no message gets a generic text, so the Error element is never empty.
            if (string.IsNullOrEmpty(msg))
            {
                msg = "支付失败！请重试。";
            }
            if (_success)
            {
                // Success returns the trade number, Base64 of its UTF-8 bytes, inside WxTID. For a
                // cancel this is empty, since GetAliWxCancel sets no trade number.
                return @"<WebSeriveResult><WxTID>" + Convert.ToBase64String(UTF8Encoding.UTF8.GetBytes(tradestatus)) + @"</WxTID></WebSeriveResult>";

            }
            else
            {
                // The sign type is appended to the message, so a failure reads as the gateway
                // sub-message followed by, for example, RSA2.
                return @"<WebSeriveResult><Error>" + Convert.ToBase64String(UTF8Encoding.UTF8.GetBytes(msg + sign_type)) + @"</Error></WebSeriveResult>";
            }
        }
        catch (Exception ex)
        {
            // Any exception, whether from parsing, the database or an operation, ends here and
            // returns its message as the Error text.
            Logger.WriteLine(ex.Message);
            return @"<WebSeriveResult><Error>" + Convert.ToBase64String(UTF8Encoding.UTF8.GetBytes(ex.Message)) + @"</Error></WebSeriveResult>";
        }
    }

    #region 支付功能

    /// <summary>
    /// Sends a barcode-scene trade pay. It returns true only when the gateway reports success at
    /// once or when polling finds TRADE_SUCCESS or TRADE_FINISHED; WxTID then holds the trade
    /// number.
    /// </summary>
    public bool GetAliPay(out string msg, out string WxTID)
    {
        bool _success = false;
        msg = "";
        WxTID = "";
        StringBuilder sb = new StringBuilder();

        // biz_content is built by plain concatenation, so every value must already be text that
        // keeps the JSON valid.
        sb.Append("{\"out_trade_no\":\"" + this.out_trade_no + "\",");
        sb.Append("\"scene\":\"bar_code\",");
        sb.Append("\"auth_code\":\"" + this.auth_code + "\",\"seller_id\":\"" + seller_id + "\",");
        // discountable_amount is sent equal to total_amount, so the whole amount is offered as
        // discountable.
        sb.Append("\"total_amount\":\"" + this.total_amount + "\",\"discountable_amount\":\"" + this.total_amount + "\",");
        sb.Append("\"subject\":\"" + this.subjct + "\",\"body\":\"" + this.body + "\",");
        // goods_detail is inserted without quotes, so the query must supply it as a ready JSON
        // value such as an array. An empty value leaves the JSON invalid.
        sb.Append("\"goods_detail\":" + this.goods_detail + ",");
        // device_info is sent both as store_id and as terminal_id.
        sb.Append("\"operator_id\":\"" + this.operator_id + "\",\"store_id\":\"" + this.terminal_id + "\",\"terminal_id\":\"" + this.terminal_id + "\",");
        DateTime time = DateTime.Now;
        // time_expire is local time plus one hour in yyyy-MM-dd HH:mm:ss, so a request at 14:05:00
        // expires at 15:05:00 the same day.
        string datetime = time.AddHours(1).ToString("yyyy-MM-dd HH:mm:ss");
        sb.Append("\"time_expire\":\"" + datetime + "\"}");
        AlipayTradePayResponse response = null;
        try
        {
            Tracer.WriteLine(out_trade_no + " 支付宝传入参数：" + sb.ToString());
            // Any exception here, including a null response when Body is read, falls to the catch.
            // The catch cancels the order by out_trade_no before returning false.
            response = Pay(sb.ToString());
            Tracer.WriteLine(out_trade_no + " 支付宝返回信息：" + response.Body);
        }
        catch (Exception e)
        {
            Tracer.WriteLine(e.Message);
            msg = e.Message;
            // This cancel is not guarded, so an exception from it propagates to GetResult's catch
            // and its message becomes the reported error.
            StringBuilder sb1 = new StringBuilder();
            sb1.Append("{\"out_trade_no\":\"" + this.out_trade_no + "\"}");
            Tracer.WriteLine(out_trade_no + " 支付宝撤销参数：" + sb1.ToString());
            AlipayTradeCancelResponse response1 = Cancel(sb1.ToString());
            Tracer.WriteLine(out_trade_no + " 支付宝撤销返回：" + response1.Body);
            return _success = false;
        }
        if (response != null)
        {
            switch (response.Code)
            {
                // Immediate success: WxTID takes the gateway's trade number.
                case ResultCode.SUCCESS:
                    Console.Write("支付成功");
                    Tracer.WriteLine(out_trade_no + " 支付宝支付成功。");
                    _success = true;
                    msg = response.SubMsg;
                    WxTID = response.TradeNo;
                    break;
                // An in-process result is resolved by LoopQuery, which polls for about 30 seconds
                // and cancels the order itself if no final status appears.
                case ResultCode.INRROCESS:
                    StringBuilder sb2 = new StringBuilder();
                    sb2.Append("{\"out_trade_no\":\"" + this.out_trade_no + "\"}");
                    Tracer.WriteLine(out_trade_no + " 支付宝支付需要用户输入密码，等待轮询。");
                    //输入密码，等待30秒钟
                    AlipayTradeQueryResponse query_response = LoopQuery(sb2.ToString());
                    if (query_response != null)
                    {
                        //交易成功返回
                        if (query_response.TradeStatus == "TRADE_FINISHED" || query_response.TradeStatus == "TRADE_SUCCESS")
                        {
                            Console.Write("支付成功");
                            Tracer.WriteLine(out_trade_no + " 等待轮询后支付成功。" + query_response.TradeStatus);
                            _success = true;
                            msg = query_response.SubMsg;
                            WxTID = query_response.TradeNo;
                        }
                        else
                        {
                            // TRADE_CLOSED ends up here as a failure. So does the non-final status
                            // LoopQuery returns after it gives up.
                            Tracer.WriteLine(out_trade_no + " 等待轮询后支付失败。" + query_response.TradeStatus);
                            _success = false;
                            msg = query_response.SubMsg;
                        }
                    }
                    else
                    {
                        _success = false;
                        Tracer.WriteLine(out_trade_no + " 等待超时或异常，支付失败。");
                        msg = "等待超时或异常，支付失败。";
                    }
                    break;
                // A definite failure is followed by a cancel of out_trade_no. Its response is not
                // checked, but a retry request from the gateway starts cancelOrderRetry inside
                // Cancel.
                case ResultCode.FAIL:
                    StringBuilder sb3 = new StringBuilder();
                    sb3.Append("{\"out_trade_no\":\"" + this.out_trade_no + "\"}");
                    Tracer.WriteLine(out_trade_no + " 支付宝支付失败，调用撤销接口关单。");
                    Cancel(sb3.ToString());
                    _success = false;
                    msg = response.SubMsg;
                    break;
                // Any other code fails with its sub-message and no cancel.
                default:
                    _success = false;
                    msg = response.SubMsg;
                    break;
            }
        }
        return _success;
    }
    #endregion

    #region    退款
    /// <summary>
    /// 门店收银台退款,需门店输入原支付单号或支付单号
    /// 由门店收银台发起订单退款请求，退款会直接原交易退回到买家绑定的银行卡账户
    /// </summary>
    public bool GetAliRefund(out string msg, out string WxTID)
    {
        // Refund follows the payment flow: it sends trade_no and out_trade_no with refund_amount,
        // polls on an in-process result and cancels on a definite failure. Unlike GetAliPay, an
        // exception only records its message and triggers no cancel.
        bool _success = false;
        msg = "";
        WxTID = "";
        StringBuilder sb = new StringBuilder();
        sb.Append("{\"trade_no\":\"" + this.trade_no + "\",");
        sb.Append("\"refund_amount\":\"" + this.refund_amount + "\",");
        sb.Append("\"out_trade_no\":\"" + this.out_trade_no + "\",");
        // As in payment, device_info fills both store_id and terminal_id, and time_expire is one
        // hour from now.
        sb.Append("\"refund_reason\":\"" + this.refund_reason + "\",\"store_id\":\"" + this.terminal_id + "\",\"terminal_id\":\"" + this.terminal_id + "\",");
        DateTime time = DateTime.Now;
        string datetime = time.AddHours(1).ToString("yyyy-MM-dd HH:mm:ss");
        sb.Append("\"time_expire\":\"" + datetime + "\"}");
        AlipayTradeRefundResponse response = null;
        try
        {
            Tracer.WriteLine(out_trade_no + " 支付宝退货参数：" + sb.ToString());
            response = Refund(sb.ToString());
            Tracer.WriteLine(out_trade_no + " 支付宝退货返回：" + response.Body);
        }
        catch (Exception e)
        {
            Tracer.WriteLine(e.Message);
            msg = e.Message;
            return _success = false;
        }
        if (response != null)
        {
            //退款
            switch (response.Code)
            {
                case ResultCode.SUCCESS:
                    Console.Write("退款成功");
                    _success = true;
                    msg = response.SubMsg;
                    WxTID = response.TradeNo;
                    break;
                // The poll queries the trade by out_trade_no, so success here means the original
                // trade reports TRADE_SUCCESS or TRADE_FINISHED.
                case ResultCode.INRROCESS:
                    StringBuilder sb2 = new StringBuilder();
                    sb2.Append("{\"out_trade_no\":\"" + this.out_trade_no + "\"}");
                    AlipayTradeQueryResponse query_response = LoopQuery(sb2.ToString());
                    if (query_response != null)
                    {
                        //交易成功返回
                        if (query_response.TradeStatus == "TRADE_FINISHED" || query_response.TradeStatus == "TRADE_SUCCESS")
                        {
                            Console.Write("退款成功");
                            Tracer.WriteLine(out_trade_no + " 等待轮询后退款成功。" + query_response.TradeStatus);
                            _success = true;
                            msg = query_response.SubMsg;
                            WxTID = query_response.TradeNo;
                        }
                        else
                        {
                            Tracer.WriteLine(out_trade_no + " 等待轮询后退款失败。" + query_response.TradeStatus);
                            _success = false;
                            msg = query_response.SubMsg;
                        }
                    }
                    else
                    {
                        _success = false;
                        Tracer.WriteLine(out_trade_no + " 等待超时或异常，退款失败。");
                        msg = "等待超时或异常，退款失败。";
                    }
                    break;
                // A definite refund failure also cancels by out_trade_no, the same call used after
                // a failed payment.
                case ResultCode.FAIL:
                    StringBuilder sb3 = new StringBuilder();
                    sb3.Append("{\"out_trade_no\":\"" + this.out_trade_no + "\"}");
                    Cancel(sb3.ToString());
                    _success = false;
                    msg = response.SubMsg;
                    break;
                default:
                    _success = false;
                    msg = response.SubMsg;
                    break;
            }
        }
        return _success;
    }
    #endregion

    #region    撤销
    /// <summary>
    /// Cancels the trade named by out_trade_no. It returns true whenever the gateway answers,
    /// whatever the code; msg carries the sub-message and WxTID stays empty.
    /// </summary>
    public bool GetAliWxCancel(out string msg, out string WxTID)
    {
        StringBuilder sb = new StringBuilder();
        sb.Append("{\"out_trade_no\":\"" + this.out_trade_no + "\"}");
        Tracer.WriteLine(out_trade_no + " 支付宝撤销参数：" + sb.ToString());
        AlipayTradeCancelResponse response = Cancel(sb.ToString());
        Tracer.WriteLine(out_trade_no + " 支付宝撤销返回：" + response.Body);
        msg = "";
        WxTID = "";
        if (response != null)
        {
            msg = response.SubMsg;
            return true;
        }
        else
        {
            return false;
        }
    }
    #endregion

    #region  其他方法
    //获取节点数组值
    private string GetNodeText(XmlNodeList aNodeList, string aName)
    {
        // Returns the inner text of the first node whose name equals aName, or an empty string
        // when none matches.
        foreach (XmlNode curNode in aNodeList)
        {
            if (curNode.Name == aName)
            {
                return curNode.InnerText;
            }
        }
        return "";
    }

    //获取查询结构中某参数
    private string GetQueryFieldValue(string queryXml, string filedName)
    {
        // Parses the whole query on every call and scans MyFilter elements in document order, so
        // for a repeated Field the first Value wins. For example, a MyFilter with Field fintType
        // and Value 1 yields "1".
        XmlDocument xmlDoc = new XmlDocument();
        xmlDoc.XmlResolver = null;
        xmlDoc.LoadXml(queryXml);
        XmlNodeList nodeList = xmlDoc.GetElementsByTagName("MyFilter");
        foreach (System.Xml.XmlNode node in nodeList)
        {
            // Every MyFilter must carry a Field attribute, and the matched one a Value attribute.
            // A missing attribute throws a NullReferenceException.
            if (node.Attributes["Field"].Value == filedName)
            {
                return node.Attributes["Value"].Value;

            }

        }
        // An absent field gives null, not an empty string, and GetResult's null checks rely on
        // this.
        return null;
    }

    //支付
    private AlipayTradePayResponse Pay(string biz_content)
    {
        // Pay and Refund run synchronously on the shared client, which must already exist. The
        // response is returned unchecked for the caller to inspect.
        AlipayTradePayRequest request = new AlipayTradePayRequest();
        request.BizContent = biz_content;

        Dictionary<string, string> txtParams = request.GetParameters();

        AlipayTradePayResponse response = client.Execute(request);
        return response;
    }
    //退款
    private AlipayTradeRefundResponse Refund(string biz_content)
    {
        AlipayTradeRefundRequest request = new AlipayTradeRefundRequest();
        request.BizContent = biz_content;

        Dictionary<string, string> txtParams = request.GetParameters();

        AlipayTradeRefundResponse response = client.Execute(request);
        return response;
    }

    /// <summary>
    /// Sends a cancel and returns the first response at once. When the gateway answers FAIL with
    /// RetryFlag Y, retries continue on a new thread that this method does not wait for.
    /// </summary>
    private AlipayTradeCancelResponse Cancel(string biz_content)
    {
        AlipayTradeCancelRequest request = new AlipayTradeCancelRequest();
        request.BizContent = biz_content;

        AlipayTradeCancelResponse response = client.Execute(request);
        if (response != null && response.Code == ResultCode.FAIL && response.RetryFlag == "Y")
        {
            ParameterizedThreadStart ts = new ParameterizedThreadStart(cancelOrderRetry);
            // A thread made with new Thread is a foreground thread by default, so the process
            // stays alive until its retries finish, which can take about 50 seconds.
            Thread _thread = new Thread(ts);
            object passobject = biz_content;
            _thread.Start(passobject);
        }
        return response;
    }

    //如果出现系统异常，返回重试标记retry_flag=Y，需要重试直到确认成功为止
    public void cancelOrderRetry(Object o)
    {
        //最大次数10
        int tryTimes = 10;
        // Up to 10 attempts, each after a 5-second pause, so the retries span about 50 seconds.
        // The thread reads the client and out_trade_no fields of the same handler instance.
        for (int j = 0; j < tryTimes; j++)
        {
            Tracer.WriteLine(out_trade_no + " 支付宝第" + (j + 1) + "次撤销开始。");
            Thread.Sleep(5000);
            AlipayTradeCancelRequest request = new AlipayTradeCancelRequest();
            request.BizContent = o.ToString();

            AlipayTradeCancelResponse response = client.Execute(request);
            //撤销成功，判断是否需要重试，失败，判断是否是最后次数
            if (response != null)
            {
                //撤销成功
                if (response.Code == ResultCode.FAIL && response.RetryFlag == "N")
                {
                    // FAIL with RetryFlag N ends the loop just as SUCCESS does. Other answers and
                    // null responses move on to the next attempt.
                    Tracer.WriteLine(out_trade_no + " 支付宝第" + j + "次撤销已成功成功，无需重试！");
                    return;
                }
                else if (response.Code == ResultCode.SUCCESS)
                {
                    Tracer.WriteLine(out_trade_no + " 支付宝第" + (j + 1) + "次撤销成功！");
                    return;
                }
            }
            // After the tenth attempt without a stopping answer, only a log line remains; nothing
            // is reported back to the caller.
            if (j == tryTimes - 1)
            {
                Tracer.WriteLine(out_trade_no + " 支付宝第" + j + "次还是未撤销成功，需要商户人工介入处理！");
            }
        }
    }

    /// <summary>
    /// Polls the trade query six times, 5 seconds apart. It returns the first successful response
    /// whose status is TRADE_FINISHED, TRADE_SUCCESS or TRADE_CLOSED.
    /// </summary>
    private AlipayTradeQueryResponse LoopQuery(string biz_content)
    {
        int intervalTime = 5;
        int tryTimes = 6;

        AlipayTradeQueryRequest request = new AlipayTradeQueryRequest();
        request.BizContent = biz_content;
        Dictionary<string, string> txtParams = request.GetParameters();
        AlipayTradeQueryResponse query_response = null;
        for (int i = 1; i <= tryTimes; i++)
        {
            // The sleep comes before each query, so even the first check waits 5 seconds and a
            // full run takes about 30.
            Thread.Sleep(intervalTime * 1000);
            query_response = client.Execute(request);
            Tracer.WriteLine(out_trade_no + " 支付宝第" + i + "次查询支付状态，返回结果：" + query_response.TradeStatus);
            if (string.Compare(query_response.Code, ResultCode.SUCCESS) == 0)
            {
                if (query_response.TradeStatus == "TRADE_FINISHED" || query_response.TradeStatus == "TRADE_SUCCESS" || query_response.TradeStatus == "TRADE_CLOSED")
                {
                    return query_response;
                }
            }
        }
        // With no final status after all six queries, the order is cancelled using OutTradeNo from
        // the last response. That last response is then returned, so callers see a non-final
        // status and report failure.
        Tracer.WriteLine(out_trade_no + " 支付宝查询30秒(6次)任无支付结果，准备撤销关闭该笔支付！");
        StringBuilder sb4 = new StringBuilder();
        sb4.Append("{\"out_trade_no\":\"" + query_response.OutTradeNo + "\"}");
        biz_content = sb4.ToString();
        Cancel(biz_content);
        return query_response;
    }

    #endregion
}
