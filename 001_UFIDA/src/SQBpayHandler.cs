/*
 * Handles payment requests from a retail client against the payment gateway at api_domain.
 * GetResult decrypts an XML query, copies its MyFilter fields into instance fields and, by
 * fintType, runs pay (1), refund (3) or cancel (5), answering with an XML element whose text is
 * Base64 of UTF-8. Each operation first calls getterminal_sn_key, which either reuses a stored
 * terminal number and key or activates a new terminal and saves it, so terminal_sn and
 * terminal_key are set before any signed request is built. Requests are JSON bodies signed with
 * MD5 of the body text plus a key, and replies carry an outer result_code and a nested
 * biz_response that are checked in turn. Payment posts once and then polls the query endpoint
 * until the order settles or the poll budget runs out.
 */
using System;
using System.Data;
using System.Configuration;
using System.Xml;
using System.Text;
using UFIDA.Retail.Utility;
using System.Security.Cryptography;
using System.Web;
using Newtonsoft.Json.Linq;
using System.Threading;


/// <summary>
/// WS帮助类：返回WS执行结果：功能/结果
/// </summary>
public class SQBpayHandler : WebServiceHandlerBase
{
    /// <summary>
    /// Per-request string state, each starting as an empty string: GetResult copies the query
    /// fields it knows into some of these, and DoPay, DoPayRefund and DoPayCancel read them when
    /// building request bodies.
    /// </summary>
    private string appid ="";
    private string attach = "";
    private string auth_code = "";
    private string body = "";
    private string device_info = "";
    private string goods_tag = "";
    private string mch_id = "";
    private string trade_no = "";
    /// <summary>
    /// Holds the client order number from the query, but a successful pay or refund replaces it
    /// with the gateway's sn, and that is what GetResult returns in WxTID.
    /// </summary>
    private string out_trade_no = "";
    private string total_fee = "";
    private string op_user_id = "";
    private string out_refund_no = "";
    private string refund_fee = "";
    private string refund_id = "";
    private string StoreDefineID = "";
    private string AccountID = "";
    private string EcryKey = "";
    private string Certificate = "";
    private int ClassType = 1;
    private string sub_appid = "";
    private string sub_mch_id = "";
    private string CertificateKey = "";
    /// <summary>
    /// Terminal number sent as terminal_sn in each body and passed to HttpUtil.httpPost with the
    /// signature; set by getterminal_sn_key or activate before any operation posts.
    /// </summary>
    private string terminal_sn="";
   
    /// <summary>
    /// Secret appended to each request body before hashing in getSign; always set together with
    /// terminal_sn, from stored terminal info or from an activation reply.
    /// </summary>
    private string terminal_key ="";
  
    
     
    private U8RM_LanguageLib.GetMessage getms = new U8RM_LanguageLib.GetMessage();
    /// <summary>
    /// Defaults to zh-CN; GetResult overwrites it from the Language field and falls back to zh-CN
    /// when that value is null or empty.
    /// </summary>
    private string languageType = "zh-CN";
    // The setting SQBServer, where set, takes the place of the gateway's address.
    private string api_domain = ConfigurationManager.AppSettings["SQBServer"] ?? "https://vsi-api.shouqianba.com";
    public SQBpayHandler()
    {
    }

   

    /// <summary>
    /// Decrypts queryXml with DESCryptoServiceHelper, copies fields and dispatches. Every failure
    /// inside, including a missing or non-numeric fintType that makes int.Parse throw, is caught
    /// and returned as an Error element holding Base64 of the exception message, so this method
    /// answers rather than throwing to its caller.
    /// </summary>
    public override string GetResult(string queryXml)
    {
        try
        {
            int type;
            string DecryXml;
            DecryXml = DESCryptoServiceHelper.Decrypt(queryXml);
           
            Logger.WriteLine(DecryXml);
            
            
            Tracer.WriteLine(DecryXml);
                        
            XmlDocument mydoc = new XmlDocument();
            // A null XmlResolver keeps LoadXml from resolving external DTDs or entities; LoadXml
            // also throws on text that is not well-formed XML, which ends in the catch below.
            mydoc.XmlResolver = null;
            mydoc.LoadXml(DecryXml);
            //操作类型：1 支付，3 退款，5 撤销

            type = int.Parse(GetQueryFieldValue(DecryXml, "fintType"));
            languageType = GetQueryFieldValue(DecryXml, "Language");
            //获取语言包版本
            if (String.IsNullOrEmpty(languageType))
            {
                languageType = "zh-CN";
            }

            // Each field is copied only when its MyFilter element exists, so an absent field keeps
            // the instance field's current value (empty string on a new handler).
            // GetQueryFieldValue reparses the whole XML on every call, and each field here costs
            // two calls.
            if (GetQueryFieldValue(DecryXml, "auth_code") != null)
            {
                this.auth_code = GetQueryFieldValue(DecryXml, "auth_code");
            }
            if (GetQueryFieldValue(DecryXml, "attach") != null)
            {
                this.attach = GetQueryFieldValue(DecryXml, "attach");
            }
            if (GetQueryFieldValue(DecryXml, "body") != null)
            {
                this.body = GetQueryFieldValue(DecryXml, "body");
            }
            if (GetQueryFieldValue(DecryXml, "device_info") != null)
            {
                this.device_info = GetQueryFieldValue(DecryXml, "device_info");
            }
            if (GetQueryFieldValue(DecryXml, "goods_tag") != null)
            {
                this.goods_tag = GetQueryFieldValue(DecryXml, "goods_tag");
            }
            if (GetQueryFieldValue(DecryXml, "out_trade_no") != null)
            {
                this.out_trade_no = GetQueryFieldValue(DecryXml, "out_trade_no");
            }
            if (GetQueryFieldValue(DecryXml, "out_refund_no") != null)
            {
                this.out_refund_no = GetQueryFieldValue(DecryXml, "out_refund_no");
            }
            if (GetQueryFieldValue(DecryXml, "total_fee") != null)
            {
                this.total_fee = GetQueryFieldValue(DecryXml, "total_fee");
            }
            if (GetQueryFieldValue(DecryXml, "refund_fee") != null)
            {
                this.refund_fee = GetQueryFieldValue(DecryXml, "refund_fee");
            }
            if (GetQueryFieldValue(DecryXml, "fchrStoreDefineID") != null)
            {
                this.StoreDefineID = GetQueryFieldValue(DecryXml, "fchrStoreDefineID");
            }
            if (GetQueryFieldValue(DecryXml, "fchrAccountID") != null)
            {
                this.AccountID = GetQueryFieldValue(DecryXml, "fchrAccountID");
            }
            if (GetQueryFieldValue(DecryXml, "trade_no") != null)
            {
                this.trade_no = GetQueryFieldValue(DecryXml, "trade_no");
            }
            // The three operations return true on success and report failure by throwing, which
            // the catch below turns into an Error element carrying the message.
            bool res = false;
            if (type == 1)
            {
                res = DoPay();
            }
            else if (type == 3)
            {
                res = DoPayRefund();
            }
            else if (type == 5)
            {
                res = DoPayCancel();
            }
            else
            {
                // Any fintType other than 1, 3 or 5, for example 2, returns this error without
                // contacting the gateway or looking up a terminal.
                return "<WebSeriveResult><Error>" +
                    Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("PayType参数错误。")) +
                    "</Error></WebSeriveResult>";

            }
            // After a pay or refund, out_trade_no holds the gateway's sn taken from the reply;
            // after a cancel it is still the client's order number from the query.
            if (res)
                return "<WebSeriveResult><WxTID>" +
                    Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(out_trade_no)) +
                    "</WxTID></WebSeriveResult>";
            else
                return "<WebSeriveResult><Error>" +
                Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("支付返回错误。。")) +
                "</Error></WebSeriveResult>";
        }
        catch (Exception ex)
        {
            
            // The message is logged and then Base64-encoded, so characters such as < or & in it
            // cannot disturb the XML reply.
            Logger.WriteLine(ex.Message);
            return "<WebSeriveResult><Error>" +
                Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) +
                "</Error></WebSeriveResult>";
            
        }
    }

    //支付
    public bool DoPay()
    {
        //获取终端号
        this.getterminal_sn_key(this.StoreDefineID, this.device_info);
        //请求参数
        JObject reqData = new JObject();
        // client_sn carries the client order number, total_amount takes total_fee exactly as
        // received (a string, not converted), dynamic_id carries the scanned auth_code and subject
        // carries attach.
        reqData.Add(new JProperty("terminal_sn", terminal_sn));
        reqData.Add(new JProperty("client_sn", out_trade_no));
        reqData.Add(new JProperty("total_amount", total_fee));
        reqData.Add(new JProperty("dynamic_id", auth_code));
        reqData.Add(new JProperty("subject", attach));
        // op_user_id becomes operator; the body is then passed to executeSQBPay with a poll budget
        // of 60, where it serves both the pay post and every later query.
        reqData.Add(new JProperty("operator", op_user_id));
       
        //订单支付，如果是扫码消费，则需要轮循，轮循的操作在executeSQBPay中
        return executeSQBPay(reqData, 60, terminal_sn, terminal_key,out_trade_no);

    }
    //退款
    public bool DoPayRefund()
    {
        //获取终端号
        this.getterminal_sn_key(this.StoreDefineID, this.device_info);
        //请求参数
        JObject reqData = new JObject();
        // A refund names the order by both the gateway's sn (trade_no) and the client order
        // number; refund_request_no carries out_refund_no and device_info is sent as operator.
        reqData.Add(new JProperty("terminal_sn", terminal_sn));
        reqData.Add(new JProperty("sn", trade_no));
        reqData.Add(new JProperty("client_sn", out_trade_no));
        reqData.Add(new JProperty("refund_amount", refund_fee));
        reqData.Add(new JProperty("refund_request_no", out_refund_no));
        reqData.Add(new JProperty("operator", device_info));
      
        string url= api_domain+"/upay/v2/refund";
      
        // The signature is the MD5 hex of the body text followed by terminal_key, and the same
        // reqData.ToString() text is then posted, so body and signature come from one
        // serialization.
        String sign = getSign(reqData.ToString() + terminal_key);

        Tracer.WriteLine("退款入参，outTradeNo：{},params:{}" + reqData);
        string respData = HttpUtil.httpPost(url, reqData.ToString(), sign, terminal_sn);
        Tracer.WriteLine("退款返回数据：{}" + respData);
        // A reply is judged in two layers: the outer result_code must be "200", and then
        // biz_response.result_code decides the refund outcome.
        JObject resultJson = JObject.Parse(respData);
        string resultcode = resultJson["result_code"].ToString();
        if ("200".Equals(resultcode))
        {
            String bizData = resultJson["biz_response"].ToString();
            JObject result = JObject.Parse(bizData);
            String resultCodes = result["result_code"].ToString();
            String dataDic = "";
            // REFUND_ERROR, REFUND_FAIL and FAIL throw with biz_response.error_message; every
            // other code goes on to the data checks below.
            if ("REFUND_ERROR".Equals(resultCodes) || "REFUND_FAIL".Equals(resultCodes)
                    || "FAIL".Equals(resultCodes))
            {
                String error_message = result["error_message"].ToString();
               
                throw new System.Exception("退款交易状态返回失败！" + error_message);
            }
            else
            {
                if (result["data"] != null)
                {
                    dataDic = result["data"].ToString();
                }
                JObject dataDto = JObject.Parse(dataDic);
                if (dataDto == null)
                {
                    dataDto = result;
                }
                // Only REFUND_SUCCESS with order_status REFUNDED or PARTIAL_REFUNDED succeeds. For
                // example, REFUND_SUCCESS with status PAID throws, and any other result code
                // throws with data.error_message when data has one.
                if ("REFUND_SUCCESS".Equals(resultCodes))
                {
                    String orderStatus = dataDto["order_status"].ToString();

                    if ("REFUNDED".Equals(orderStatus) || "PARTIAL_REFUNDED".Equals(orderStatus))
                    {
                        // The gateway's order sn replaces out_trade_no so that GetResult returns
                        // it.
                        out_trade_no = dataDto["sn"].ToString();
                        return true;
                    }
                    else
                    {
                        throw new System.Exception("退款失败！");
                    }
                }
                else
                {
                    String error_message = "";
                    if (dataDto["error_message"] != null)
                    {
                        error_message = dataDto["error_message"].ToString();
                    }
                    throw new System.Exception("退款交易返回异常!!!" + error_message);
                }
            }

        }
        else
        {
            // A non-200 outer code throws with the top-level error_message, before biz_response is
            // read.
            String error_message = resultJson["error_message"].ToString();
           
            throw new System.Exception("退款交易请求返回失败！" + error_message);
        }
    }
    //撤销
    public bool DoPayCancel()
    {
        //获取终端号
        this.getterminal_sn_key(this.StoreDefineID, this.device_info);
        //请求参数
        JObject reqData = new JObject();
        reqData.Add(new JProperty("terminal_sn", terminal_sn));
        // sn is sent only when trade_no is non-empty, so a cancel can name the order by client_sn
        // alone. trade_no starts as an empty string and GetResult assigns it only non-null values.
        if (! trade_no.Equals(""))
        {
            reqData.Add(new JProperty("sn", trade_no));
        }

        reqData.Add(new JProperty("client_sn", out_trade_no));
        string url = api_domain + "/upay/v2/cancel";

        String sign = getSign(reqData.ToString() + terminal_key);

        Tracer.WriteLine("撤销入参，outTradeNo：{},params:{}" + reqData);
        string respData = HttpUtil.httpPost(url, reqData.ToString(), sign, terminal_sn);
        Tracer.WriteLine("撤销返回数据：{}" + respData);
        JObject resultJson = JObject.Parse(respData);
        //状态码
        string resultcode = resultJson["result_code"].ToString();
        if ("200".Equals(resultcode))
        {
            String bizData = resultJson["biz_response"].ToString();
            JObject result = JObject.Parse(bizData);
            String resultCodes = result["result_code"].ToString();
            String dataDic = "";
            // CANCEL_ERROR and CANCEL_FAIL throw at once. Success needs CANCEL_SUCCESS together
            // with order_status CANCELED, and every other combination throws; a non-200 outer code
            // throws with the top-level error_message.
            if ("CANCEL_ERROR".Equals(resultCodes) || "CANCEL_FAIL".Equals(resultCodes))
            {
                String error_message = result["error_message"].ToString();

                throw new System.Exception("撤销交易状态返回失败！" + error_message);
            }
            else
            {
                if (result["data"] != null)
                {
                    dataDic = result["data"].ToString();
                }
                JObject dataDto = JObject.Parse(dataDic);
                if ("CANCEL_SUCCESS".Equals(resultCodes))
                {
                    String orderStatus = dataDto["order_status"].ToString();

                    if ("CANCELED".Equals(orderStatus))
                    {
                        return true;
                    }
                    else
                    {
                        throw new System.Exception("撤销失败！");
                    }
                }
                else
                {
                    String error_message = "";
                    if (dataDto["error_message"] != null)
                    {
                        error_message = dataDto["error_message"].ToString();
                    }
                    throw new System.Exception("撤销交易返回异常!!!" + error_message);
                }
            }

        }
        else
        {
            String error_message = resultJson["error_message"].ToString();
            
            throw new System.Exception("撤销交易请求返回失败！" + error_message);
        }
    }

    /**
         * 订单支付并轮询查询
         *
         * @param reqData
         *            请求参数
         * @param connectTimeoutMs
         *            轮询次数上限
         * @return 交易状态
         * @throws Exception
         */
    public bool executeSQBPay(JObject reqData, int connectTimeoutMs, string terminal_sn, string terminal_key, string outTradeNo)
    {
        // count is the poll budget used so far: it grows by 1 per short wait and by 5 per long
        // wait, and the loop ends once it reaches connectTimeoutMs.
        int count = 0;
        string respData = null;
        Exception err = null;
        string url = "";
        string sign = "";
        // flag is true only on the first pass, which posts to /upay/v2/pay. Later passes post the
        // same reqData to /upay/v2/query, so each query carries terminal_sn and client_sn together
        // with the pay fields.
        bool flag = true;
        while (count < connectTimeoutMs)
        {
            try
            {
                if (flag)
                {
                    url = api_domain + "/upay/v2/pay";
                    
                    // Re-signed on every pass with the same body and key, so each pass yields the
                    // same signature value.
                    sign = getSign(reqData.ToString() + terminal_key);

                    Tracer.WriteLine("支付入参，outTradeNo：{},params:{}" + outTradeNo + reqData);
                    respData = HttpUtil.httpPost(url, reqData.ToString(), sign, terminal_sn);
                    Tracer.WriteLine("支付返回数据：{}" + respData);
                    flag = false;
                }
                else
                {
                    url = api_domain + "/upay/v2/query";
                   
                    sign = getSign(reqData.ToString() + terminal_key);

                    Tracer.WriteLine("支付查询入参，outTradeNo：{},params:{}" + outTradeNo + reqData);
                    respData = HttpUtil.httpPost(url, reqData.ToString(), sign, terminal_sn);
                    Tracer.WriteLine("支付查询返回数据：{}" + respData);
                }
                JObject resultJson = JObject.Parse(respData);
                string resultcode = resultJson["result_code"].ToString();

                if (resultcode.Equals("200"))
                {
                    String bizData = resultJson["biz_response"].ToString();
                    JObject result = JObject.Parse(bizData);
                    String resultCodes = result["result_code"].ToString();
                    String dataDic = "";
                    // FAIL or PAY_FAIL in biz_response ends the payment with the gateway's
                    // error_message; the full reply is traced first.
                    if ("FAIL".Equals(resultCodes) || "PAY_FAIL".Equals(resultCodes))
                    {
                        String error_message = result["error_message"].ToString();
                        
                        Tracer.WriteLine("交易状态返回失败:{}" + resultJson);
                        throw new System.Exception("交易状态返回失败！" + error_message);
                        
                    }
                    else
                    {
                        if (result["data"] != null)
                        {
                            dataDic = result["data"].ToString();
                        }
                        JObject dataDto = JObject.Parse(dataDic);
                        // SUCCESS records the gateway's sn in out_trade_no and then reads
                        // order_status: PAID returns true, PAY_CANCELED throws, and any other
                        // status waits before the next query.
                        if ("SUCCESS".Equals(resultCodes))
                        {
                            string sn = dataDto["sn"].ToString();
                            out_trade_no = sn;
                            String orderStatus = dataDto["order_status"].ToString();
                            if ("PAID".Equals(orderStatus))
                            {
                                return true;
                            }
                            else if ("PAY_CANCELED".Equals(orderStatus))
                            {
                                Tracer.WriteLine("支付失败并且已经成功充:{}" + resultJson);
                                throw new System.Exception("支付失败并且已经成功充正！");

                            }
                            else
                            {
                                // Waits last 1 s while count is 0 to 5 and 5 s after that. With
                                // DoPay's budget of 60, six 1 s waits take count to 6, then eleven
                                // 5 s waits take it through 11, 16, ..., 61, about 61 s of waiting
                                // before the loop exits to the timeout below.
                                if (count > 5)
                                {
                                    
                                    System.Threading.Thread.Sleep(5000);
                                    count = count + 5;
                                }
                                else
                                {
                                    
                                    System.Threading.Thread.Sleep(1000);
                                    count++;
                                }
                            }
                        }
                        else if ("PAY_SUCCESS".Equals(resultCodes) || "PAY_IN_PROGRESS".Equals(resultCodes) || "PAY_FAIL_IN_PROGRESS".Equals(resultCodes)
                                || "PAY_FAIL_ERROR".Equals(resultCodes))
                        {
                            // PAY_SUCCESS, PAY_IN_PROGRESS, PAY_FAIL_IN_PROGRESS and
                            // PAY_FAIL_ERROR only record the gateway's sn. The loop then goes
                            // straight to the next query without waiting and without changing
                            // count.
                            out_trade_no = dataDto["sn"].ToString();
                            
                        }
                        else
                        {
                            // Any other biz result code throws, adding data.error_message when
                            // data carries one.
                            String error_message = "";
                            if (dataDto["error_message"] != null)
                            {
                                error_message = dataDto["error_message"].ToString();
                            }
                           
                            Tracer.WriteLine("交易返回异常!!!:{}" + resultJson);
                            throw new System.Exception("交易返回异常!!!" + error_message);
                           
                        }
                    }

                }
                else
                {
                    // A non-200 outer code throws with the top-level error_message and stops the
                    // payment flow.
                    String error_message = resultJson["error_message"].ToString();
                    
                    Tracer.WriteLine("交易请求返回失败:{}" + resultJson);
                    throw new System.Exception("交易请求返回失败！" + error_message);
                   
                }
            }
            catch (Exception e)
            {
                // Every exception raised in the try, including those thrown above on purpose, is
                // wrapped here and rethrown, so the loop stops at the first error. The message
                // carries the inner exception's full ToString text and outTradeNo, the client
                // order number, which unlike the out_trade_no field is never replaced by the sn.
                err = e;

                Tracer.WriteLine("交易请求返回失败:{}" + outTradeNo);
                throw new System.Exception("交易失败！" + err + "商户订单号：" + outTradeNo);
            }


        }

        // Reached only when count reaches connectTimeoutMs while order_status is still neither
        // PAID nor PAY_CANCELED.
        Tracer.WriteLine("查询订单状态超时，请检查支付是否成功!!:{}" + respData);
        throw new System.Exception("查询订单状态超时，请检查支付是否成功!!!商户订单号：" + outTradeNo);

    }

    //获取终端号
    public void getterminal_sn_key(string storeId, string cDeviceNo)
    {
        // Sets terminal_sn and terminal_key for the current store and device, from stored terminal
        // info or by activating a new terminal. It returns nothing and throws when the store has
        // no settings row or when more than one row matches.
        string vendor_sn = "";
        string vendor_key = "";
        string activated_code = "";
        string app_id = "";
        //获取常量
        vendor_sn = ConfigurationManager.AppSettings["vendor_sn"];
        // vendor_sn, vendor_key and app_id come from application settings and are used only when
        // activation is needed.
        vendor_key = ConfigurationManager.AppSettings["vendor_key"];
        app_id = ConfigurationManager.AppSettings["app_id"];
       
        //构造查询SQL,查询门店收钱吧配置
        string query = string.Format("SELECT * FROM aa_shouqianbasetting_master a LEFT JOIN aa_terminalinfo_ofshouqianba b ON a.fchrid=b.shouqianbaSetting and cDeviceNo='{0}' where a.iStoreID = '{1}'",
            EscapeSql(device_info), EscapeSql(StoreDefineID));
        // The query is built from the device_info and StoreDefineID fields, each passed through
        // EscapeSql because it sits inside a quoted literal. Because the device condition is in
        // the LEFT JOIN clause, a store with settings but no terminal row for this device still
        // yields one row whose terminal columns are empty.
        System.Data.DataSet dataSet = DatabaseUtility.ExecuteDataSet(query);

        

        if (dataSet != null && dataSet.Tables.Count > 0 && dataSet.Tables[0].Rows.Count > 0)
        {
            // More than one row, for example two terminal rows for one device or two settings rows
            // for one store, is refused rather than picking one.
            if (dataSet.Tables[0].Rows.Count > 1)
            {
                throw new Exception("当前门店收钱吧设置存在多个激活码！");
            }

            string activank_key = dataSet.Tables[0].Rows[0]["fchrid"].ToString();
            activated_code = dataSet.Tables[0].Rows[0]["cActivationCode"].ToString();

            // Activation runs when the stored terminal number or key is empty, which includes the
            // no-terminal-row case, or when cSignState holds the failure text; otherwise the
            // stored pair is reused as is.
            if (dataSet.Tables[0].Rows[0]["cTerminalSn"].ToString() == "" || dataSet.Tables[0].Rows[0]["cTerminalKey"].ToString() == "" || dataSet.Tables[0].Rows[0]["cSignState"].ToString() == "失败")
                
            {
                // activate either returns the biz_response object or throws, and it sets
                // terminal_sn and terminal_key itself before they are read again here.
                JObject result = activate(vendor_sn, vendor_key, app_id, activated_code, cDeviceNo);
                if (result != null )
                {
                    try
                    {

                        terminal_sn = result["terminal_sn"].ToString();
                        terminal_key = result["terminal_key"].ToString();
                        //保存终端信息
                        string insertSql = "INSERT INTO aa_terminalinfo_ofshouqianba (shouqianbaSetting, cDeviceNo, dActivationDate, cTerminalSn, cTerminalKey, dLastSignTime,fchrdetailid) VALUES('{0}','{1}','{2}','{3}','{4}','{5}','{6}')";
                        // The new row links to the settings row by its fchrid, stamps activation
                        // and last-sign times from the local clock in yyyy-MM-dd HH:mm:ss form,
                        // and gets a fresh GUID as its detail id. A failed insert is rethrown with
                        // its message after terminal_sn and terminal_key have already been set on
                        // this instance.
                        string sql_info = string.Format(insertSql, EscapeSql(activank_key), EscapeSql(cDeviceNo),
                            DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), EscapeSql(terminal_sn), EscapeSql(terminal_key), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"),
                            Guid.NewGuid().ToString());
                       
                        DatabaseUtility.RunNonQuery(sql_info);
                    }
                    catch (System.Exception ex)
                    {
                        
                        Tracer.WriteLine("保存终端号出错:" + ex);
                        throw new System.Exception("保存终端号出错！" + "\n" + ex.Message);
                       
                    }
                }
            }
            else
            {
                //该门店已经激活过，返回终端号
                terminal_sn = dataSet.Tables[0].Rows[0]["cTerminalSn"].ToString();
                // Stored values are reused without calling the gateway, so no check-in or key
                // refresh happens on this path.
                terminal_key = dataSet.Tables[0].Rows[0]["cTerminalKey"].ToString();
                return;
            }
        }
        else
        {
            // A store with no settings row stops every operation here, before any request is
            // built.
            throw new System.Exception("没有找到本门店的收钱吧配置，请先检查收钱吧配置！");
        }


    }

    private static string EscapeSql(string value)
    {
        // Doubles each single quote so the value can sit inside a '...' SQL literal; for example
        // O'Brien becomes O''Brien. Null stays null, and string.Format writes null as an empty
        // string.
        return value == null ? null : value.Replace("'", "''");
    }

    public JObject activate(string vendor_sn, string vendor_key, string app_id, string code, string device_id)
    {
        // Activation is signed with vendor_key and posted under vendor_sn rather than the terminal
        // pair used by other calls; device_id fills device_id, client_sn and name alike.
        string url = api_domain + "/terminal/activate";

        
        JObject reqData = new JObject();
        reqData.Add(new JProperty("app_id", app_id));
        reqData.Add(new JProperty("code", code));
        reqData.Add(new JProperty("device_id", device_id));
        reqData.Add(new JProperty("client_sn", device_id));
        reqData.Add(new JProperty("name", device_id));
        reqData.Add(new JProperty("os_info", ""));
        reqData.Add(new JProperty("sdk_version", ""));

        String sign = getSign(reqData.ToString() + vendor_key);

        string respData = HttpUtil.httpPost(url, reqData.ToString(), sign, vendor_sn);
        JObject resultJson = JObject.Parse(respData);
        string resultcode = resultJson["result_code"].ToString();
        Tracer.WriteLine("返回码：" + resultcode);
        // On an outer 200, the terminal_sn and terminal_key from biz_response are stored on the
        // instance and the whole object is returned; any other code throws with error_message.
        if (resultcode.Equals("200"))
        {
            String bizData = resultJson["biz_response"].ToString();
            JObject result = JObject.Parse(bizData);
            Tracer.WriteLine("返回信息:" + result["terminal_sn"]);
            terminal_sn = result["terminal_sn"].ToString();
            terminal_key = result["terminal_key"].ToString();

            return result;
        }
        else
        {
            String error_message = resultJson["error_message"].ToString();
            Tracer.WriteLine("返回信息：" + error_message);
            throw new System.Exception(error_message);

        }

    }

    public JObject checkin(string terminal_sn,string terminal_key,string device_id)
    {
        // Signed with the given terminal key and posted under terminal_sn. A 200 reply returns
        // biz_response without storing anything from it on the instance; any other reply throws
        // with error_message.
        string url = api_domain + "/terminal/checkin";

        JObject reqData = new JObject();
        reqData.Add(new JProperty("terminal_sn", terminal_sn));
        reqData.Add(new JProperty("device_id", device_id));
        reqData.Add(new JProperty("os_info", ""));
        reqData.Add(new JProperty("sdk_version", ""));

        String sign = getSign(reqData.ToString() + terminal_key);

        string respData = HttpUtil.httpPost(url, reqData.ToString(), sign, terminal_sn);
        JObject resultJson = JObject.Parse(respData);
        string resultcode = resultJson["result_code"].ToString();
        Tracer.WriteLine("返回码：" + resultcode);
        if (resultcode.Equals("200"))
        {
            String bizData = resultJson["biz_response"].ToString();
            JObject result = JObject.Parse(bizData);
            Tracer.WriteLine("返回信息:" + result["terminal_sn"]);
            

            return result;
        }
        else
        {
            String error_message = resultJson["error_message"].ToString();
            Tracer.WriteLine("返回信息：" + error_message);
            throw new System.Exception(error_message);

        }


    }



    /// <summary>
    /// Posts a pay request in which every field except terminal_sn is an empty string and payway is
    /// fixed to "3". A 200 reply returns biz_response; any other reply logs error_code and
    /// error_message and returns null instead of throwing.
    /// </summary>
    public JObject pay(string terminal_sn, string terminal_key)
    {
        string url = api_domain + "/upay/v2/pay";

        JObject reqData = new JObject();
        reqData.Add(new JProperty("terminal_sn", terminal_sn));
        reqData.Add(new JProperty("client_sn", ""));
        reqData.Add(new JProperty("total_amount", ""));
        reqData.Add(new JProperty("payway", "3"));
        reqData.Add(new JProperty("dynamic_id", ""));
        reqData.Add(new JProperty("subject", ""));
        reqData.Add(new JProperty("operator", ""));
        reqData.Add(new JProperty("description", ""));
        reqData.Add(new JProperty("longitude", ""));
        reqData.Add(new JProperty("latitude", ""));
        reqData.Add(new JProperty("device_id", ""));
        reqData.Add(new JProperty("extended", ""));
        reqData.Add(new JProperty("reflect", ""));
        reqData.Add(new JProperty("notify_url", ""));


        String sign = getSign(reqData.ToString() + terminal_key);

        string respData = HttpUtil.httpPost(url, reqData.ToString(), sign, terminal_sn);
        JObject resultJson = JObject.Parse(respData);
        string resultcode = resultJson["result_code"].ToString();
        Tracer.WriteLine("返回码：" + resultcode);
        if (resultcode.Equals("200"))
        {
            String bizData = resultJson["biz_response"].ToString();
            JObject result = JObject.Parse(bizData);
            Tracer.WriteLine("返回信息:" + result);
           

            return result;
        }
        else
        {
            String error_code = resultJson["error_code"].ToString();
            String error_message = resultJson["error_message"].ToString();
            Tracer.WriteLine("错误码：" + error_code + "\n返回信息：" + error_message);
            


        }
        return null;

    }

    /// <summary>
    /// Same pattern as pay for /upay/v2/refund: only terminal_sn is filled, and a non-200 reply is
    /// logged and yields null.
    /// </summary>
    public JObject refund(string terminal_sn, string terminal_key)
    {
        string url = api_domain + "/upay/v2/refund";

        JObject reqData = new JObject();
        reqData.Add(new JProperty("terminal_sn", terminal_sn));
        reqData.Add(new JProperty("sn", ""));
        reqData.Add(new JProperty("client_sn", ""));
        reqData.Add(new JProperty("client_tsn", ""));
        reqData.Add(new JProperty("refund_request_no", ""));
        reqData.Add(new JProperty("operator", ""));
        reqData.Add(new JProperty("refund_amount", ""));

        String sign = getSign(reqData.ToString() + terminal_key);

        string respData = HttpUtil.httpPost(url, reqData.ToString(), sign, terminal_sn);
        JObject resultJson = JObject.Parse(respData);
        string resultcode = resultJson["result_code"].ToString();
        Tracer.WriteLine("返回码：" + resultcode);
        if (resultcode.Equals("200"))
        {
            String bizData = resultJson["biz_response"].ToString();
            JObject result = JObject.Parse(bizData);
            Tracer.WriteLine("返回信息:" + result);


            return result;
        }
        else
        {
            String error_code = resultJson["error_code"].ToString();
            String error_message = resultJson["error_message"].ToString();
            Tracer.WriteLine("错误码：" + error_code + "\n返回信息：" + error_message);



        }
        return null;

    }

    /// <summary>
    /// Same pattern for /upay/v2/query with empty sn and client_sn; callers must check for a null
    /// result on a non-200 reply.
    /// </summary>
    public JObject query(string terminal_sn, string terminal_key)
    {
        string url = api_domain + "/upay/v2/query";

        JObject reqData = new JObject();
        reqData.Add(new JProperty("terminal_sn", terminal_sn));
        reqData.Add(new JProperty("sn", ""));
        reqData.Add(new JProperty("client_sn", ""));

        String sign = getSign(reqData.ToString() + terminal_key);

        string respData = HttpUtil.httpPost(url, reqData.ToString(), sign, terminal_sn);
        JObject resultJson = JObject.Parse(respData);
        string resultcode = resultJson["result_code"].ToString();
        Tracer.WriteLine("返回码：" + resultcode);
        if (resultcode.Equals("200"))
        {
            String bizData = resultJson["biz_response"].ToString();
            JObject result = JObject.Parse(bizData);
            Tracer.WriteLine("返回信息:" + result);

            return result;
        }
        else
        {
            String error_code = resultJson["error_code"].ToString();
            String error_message = resultJson["error_message"].ToString();
            Tracer.WriteLine("错误码：" + error_code + "\n返回信息：" + error_message);

        }
        return null;

    }

    /// <summary>
    /// Same pattern for /upay/v2/cancel with empty sn and client_sn; a non-200 reply returns null
    /// rather than throwing.
    /// </summary>
    public JObject cancel(string terminal_sn, string terminal_key)
    {
        string url = api_domain + "/upay/v2/cancel";

        JObject reqData = new JObject();
        reqData.Add(new JProperty("terminal_sn", terminal_sn));
        reqData.Add(new JProperty("sn", ""));
        reqData.Add(new JProperty("client_sn", ""));

        String sign = getSign(reqData.ToString() + terminal_key);

        string respData = HttpUtil.httpPost(url, reqData.ToString(), sign, terminal_sn);
        JObject resultJson = JObject.Parse(respData);
        string resultcode = resultJson["result_code"].ToString();
        Tracer.WriteLine("返回码：" + resultcode);
        if (resultcode.Equals("200"))
        {
            String bizData = resultJson["biz_response"].ToString();
            JObject result = JObject.Parse(bizData);
            Tracer.WriteLine("返回信息:" + result);

            return result;
        }
        else
        {
            String error_code = resultJson["error_code"].ToString();
            String error_message = resultJson["error_message"].ToString();
            Tracer.WriteLine("错误码：" + error_code + "\n返回信息：" + error_message);

        }
        return null;

    }

    /// <summary>
    /// Same pattern for /upay/v2/precreate, with payway "3" and every other field except
    /// terminal_sn empty; a non-200 reply returns null.
    /// </summary>
    public JObject precreate(string terminal_sn, string terminal_key)
    {
        string url = api_domain + "/upay/v2/precreate";

        JObject reqData = new JObject();
        reqData.Add(new JProperty("terminal_sn", terminal_sn));
        reqData.Add(new JProperty("client_sn", ""));
        reqData.Add(new JProperty("total_amount", ""));
        reqData.Add(new JProperty("payway", "3"));
        reqData.Add(new JProperty("sub_payway", ""));
        reqData.Add(new JProperty("payer_uid", ""));
        reqData.Add(new JProperty("subject", ""));
        reqData.Add(new JProperty("operator", ""));
        reqData.Add(new JProperty("description", ""));
        reqData.Add(new JProperty("longitude", ""));
        reqData.Add(new JProperty("latitude", ""));
        reqData.Add(new JProperty("extended", ""));
        reqData.Add(new JProperty("reflect", ""));
        reqData.Add(new JProperty("notify_url", ""));

        String sign = getSign(reqData.ToString() + terminal_key);

        string respData = HttpUtil.httpPost(url, reqData.ToString(), sign, terminal_sn);
        JObject resultJson = JObject.Parse(respData);
        string resultcode = resultJson["result_code"].ToString();
        Tracer.WriteLine("返回码：" + resultcode);
        if (resultcode.Equals("200"))
        {
            String bizData = resultJson["biz_response"].ToString();
            JObject result = JObject.Parse(bizData);
            Tracer.WriteLine("返回信息:" + result);

            return result;
        }
        else
        {
            String error_code = resultJson["error_code"].ToString();
            String error_message = resultJson["error_message"].ToString();
            Tracer.WriteLine("错误码：" + error_code + "\n返回信息：" + error_message);

        }
        return null;

    }




    /// <summary>
    /// Callers pass the body text followed by a key, so any change to either the body or the key
    /// changes the resulting hash.
    /// </summary>
    private static String getSign(String signStr)
    {
        String sign = MD5(signStr);


        return sign;
    }

    public static String MD5(String value)
    {
        // Hashes the UTF-8 bytes and writes each of the 16 digest bytes as two lower-case hex
        // digits, giving 32 characters; for example, byte 0x0A becomes "0a".
        StringBuilder sb = new StringBuilder();
        String salt = value;
        System.Security.Cryptography.MD5 md = new MD5CryptoServiceProvider();
        byte[] bytes = md.ComputeHash(Encoding.GetEncoding("UTF-8").GetBytes(salt));
        for (int i = 0; i < bytes.Length; ++i)
        {
            sb.AppendFormat("{0:x2}", bytes[i]);
        }
        return sb.ToString();
    }

    private string GetQueryFieldValue(string queryXml, string filedName)
    {
        // Parses queryXml again and returns the Value attribute of the first MyFilter element
        // whose Field attribute equals filedName exactly, case-sensitively, or null when none
        // matches. Each MyFilter element is expected to carry both a Field and a Value attribute.
        XmlDocument doc = new XmlDocument();
        doc.XmlResolver = null;
        doc.LoadXml(queryXml);
        XmlNodeList nodeList = doc.GetElementsByTagName("MyFilter");
        foreach (XmlNode node in nodeList)
        {
            if (node.Attributes["Field"].Value == filedName)
            {
                return node.Attributes["Value"].Value;
            }
        }
        return null;
    }
}
