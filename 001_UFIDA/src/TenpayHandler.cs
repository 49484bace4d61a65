/*
 * Takes an encrypted request from the point of sale to pay, refund or cancel a WeChat Pay scan
 * payment for one store. GetResult decrypts the query XML and copies its MyFilter values into
 * instance fields. It then loads the store's merchant settings from WechatSet and WechatSetApply
 * and dispatches on fintType to GetWxPay, GetWxRefund or GetWxCancel. Those flows call WxPayAPI,
 * which builds each request from the shared fields with Wxpay.CommonUtil and posts it, and they
 * may poll and then reverse the order. GetResult turns the final gateway XML into a
 * WebSeriveResult string whose Error or WxTID value is UTF-8 text in Base64.
 */
using System;
using System.Web.Services;
using System.Xml;
using System.Text;
using System.Data;
using System.Security.Cryptography.X509Certificates;
using UFIDA.Retail.Utility;
using U8RM_LanguageLib;

public class TenpayHandler : WebServiceHandlerBase
{
    private string appid = "";// 微信公众账号ID
    private string attach = "";// 商家数据包
    private string auth_code = "";// 扫码支付授权码
    private string body = "";// 商品描述
    private string device_info = "";// 设备号
    private string goods_tag = "";// 商品标记
    private string mch_id = "";// 商户号
    private string transaction_id = "";  //微信交易号
    private string out_trade_no = "";//商家交易号
    private string total_fee = "";// 总金额
    private string op_user_id = "";//操作员     
    private string out_refund_no = "";//商家退款单号
    private string refund_fee = "";//退款金额        
    private string refund_id = "";//微信退款单号

    private string StoreDefineID = "";//本门店
    private string AccountID = "";//微信账户ID

    /// <summary>
    /// Holds fchrEcryKey from the database at first, then is replaced by the plain fchrKey once the
    /// two are checked to match; WxPayAPI keys every request with whatever it holds.
    /// </summary>
    private string EcryKey = "";// 支付秘钥
    private string Certificate = "";// 微信证书

    /// <summary>
    /// 微信账户
    /// </summary>
    private int ClassType = 1;// 账号类型 1.普通   2.特约商户
    private string sub_appid = "";// 服务商模式 子商户公众账号ID
    private string sub_mch_id = "";// 服务商模式 子商户号
    /// <summary>
    /// Passed with the certificate in place of mch_id when ClassType is 2.
    /// </summary>
    private string CertificateKey = "";//服务商模式 子商户证书
    GetMessage getms = new GetMessage();
    /// <summary>
    /// Defaults to zh-CN and is set back to it when the request has no Language filter or an empty
    /// one.
    /// </summary>
    private string languageType = "zh-CN";
    public TenpayHandler()
    {
    }

    /// <summary>
    /// queryXml arrives DES-encrypted, and every outcome, including exceptions, comes back as a
    /// WebSeriveResult string rather than being thrown.
    /// </summary>
    public override string GetResult(string queryXml)
    {
        try
        {
            int intPayType;
            string inxml = DESCryptoServiceHelper.Decrypt(queryXml);
            Logger.WriteLine(inxml);
            Tracer.WriteLine(inxml);

            XmlDocument xmldoc = new XmlDocument();
            // Loading here makes malformed decrypted text throw early into the catch block. A
            // missing fintType filter gives null to Int32.Parse, which also throws and ends as an
            // Error result.
            xmldoc.LoadXml(inxml);

            //验证参数合法性，根据PayType找到相应实体类，再进行相关操作
            intPayType = Int32.Parse(GetQueryFieldValue(inxml, "fintType"));
            languageType = GetQueryFieldValue(inxml, "Language");
            if (string.IsNullOrEmpty(languageType))
            {
                languageType = "zh-CN";
            }
            //必输参数
            if (GetQueryFieldValue(inxml, "auth_code") != null) this.auth_code = GetQueryFieldValue(inxml, "auth_code");
            // Each filter overwrites its field only when present, so absent ones keep their
            // empty-string default; GetQueryFieldValue parses the whole XML again on every call.
            if (GetQueryFieldValue(inxml, "attach") != null) this.attach = GetQueryFieldValue(inxml, "attach");
            if (GetQueryFieldValue(inxml, "body") != null) this.body = GetQueryFieldValue(inxml, "body");
            if (GetQueryFieldValue(inxml, "device_info") != null) this.device_info = GetQueryFieldValue(inxml, "device_info");
            if (GetQueryFieldValue(inxml, "goods_tag") != null) this.goods_tag = GetQueryFieldValue(inxml, "goods_tag");
            if (GetQueryFieldValue(inxml, "out_trade_no") != null) this.out_trade_no = GetQueryFieldValue(inxml, "out_trade_no");
            if (GetQueryFieldValue(inxml, "out_refund_no") != null) this.out_refund_no = GetQueryFieldValue(inxml, "out_refund_no");
            if (GetQueryFieldValue(inxml, "total_fee") != null) this.total_fee = GetQueryFieldValue(inxml, "total_fee");
            if (GetQueryFieldValue(inxml, "refund_fee") != null) this.refund_fee = GetQueryFieldValue(inxml, "refund_fee");
            // The store ID chosen here selects which WechatSetApply row supplies the merchant
            // settings below.
            if (GetQueryFieldValue(inxml, "fchrStoreDefineID") != null) this.StoreDefineID = GetQueryFieldValue(inxml, "fchrStoreDefineID");
            if (GetQueryFieldValue(inxml, "fchrAccountID") != null) this.AccountID = GetQueryFieldValue(inxml, "fchrAccountID");
            if (GetQueryFieldValue(inxml, "transaction_id") != null) this.transaction_id = GetQueryFieldValue(inxml, "transaction_id");
            //获取公众账户Id,商户ID及支付秘钥
            string SettingNode = string.Format("select fchrWechatCode,fchrKey,fchrEcryKey,fchrBusinesCode,fchrCertificate,fintClass,sub_appid,sub_mch_id,fchrCertificateKey "
            + "from WechatSet inner join WechatSetApply on WechatSet.fchrId = WechatSetApply.fchrId "
            + "where WechatSetApply.fchrStoreDefineID = '{0}'", EscapeSql(StoreDefineID));
            // Only the first returned row is read, even if the store is linked to several
            // settings.
            DataSet ds = DatabaseUtility.ExecuteDataSet(SettingNode);
            if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
            {
                appid = ds.Tables[0].Rows[0]["fchrWechatCode"].ToString();
                mch_id = ds.Tables[0].Rows[0]["fchrBusinesCode"].ToString();
                // Convert.ToInt32 throws on an empty or non-numeric fintClass, which ends in the
                // catch block's Error result.
                ClassType = Convert.ToInt32(ds.Tables[0].Rows[0]["fintClass"].ToString());
                sub_appid = ds.Tables[0].Rows[0]["sub_appid"].ToString();
                sub_mch_id = ds.Tables[0].Rows[0]["sub_mch_id"].ToString();
                string btmp = ds.Tables[0].Rows[0]["fchrKey"].ToString();
                EcryKey = ds.Tables[0].Rows[0]["fchrEcryKey"].ToString();
                Certificate = ds.Tables[0].Rows[0]["fchrCertificate"].ToString();
                CertificateKey= ds.Tables[0].Rows[0]["fchrCertificateKey"].ToString();
                // For ordinary accounts the sub-merchant IDs are cleared so the request builders
                // receive empty strings for them.
                if (ClassType != 2)
                {
                    sub_appid = "";
                    sub_mch_id = "";
                }
                // fchrEcryKey is expected to decrypt to fchrKey; when it does not, the request
                // stops with an error before any gateway call.
                if (btmp != DESCryptoServiceHelper.Decrypt(EcryKey))
                {
                    return "<WebSeriveResult><Error>" +
                        Convert.ToBase64String(Encoding.UTF8.GetBytes("支付秘钥有误，请重新保存秘钥。")) +
                       "</Error></WebSeriveResult>";
                }
                // From here on EcryKey holds the plain key that WxPayAPI passes to setKey.
                EcryKey = btmp;
            }
            else
            {
                return "<WebSeriveResult><Error>" +
                     Convert.ToBase64String(Encoding.UTF8.GetBytes("管理端微信账户设置有误，没有设置本门店的信息。")) +
                    "</Error></WebSeriveResult>";
            }
            //POST数据过去后，得到返回值Response再交给WebSerivce返回，在此做处理
            string Response = "";
            // 1 is pay, 3 is refund and 5 is cancel; any other value is rejected, including 2 and
            // 4, which WxPayAPI uses only for queries.
            if (intPayType == 1)
            {
                //微信支付
                Response = this.GetWxPay();
            }
            else if (intPayType == 3)
            {
                //微信退款
                Response = this.GetWxRefund();
            }
            else if (intPayType == 5)
            {
                //微信撤销
                Response = this.GetWxCancel();
            }
            else { return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes("PayType参数错误。")) + "</Error></WebSeriveResult>"; }
            // The parsing below serves all three flows: a pay returns transaction_id as WxTID,
            // while refund and cancel both return refund_id, which becomes Base64 of empty text
            // when the reply lacks it.
            Tracer.WriteLine("微信返回信息：" + Response);
            //解析收到的返回值，加工成给前台的结果
            XmlDocument resultdoc = new XmlDocument();
            // A reply that is not XML throws here and is reported through the catch block.
            resultdoc.LoadXml(Response);

            // Gateway fields sit directly under a root element named xml; GetNodeText reads only
            // those children and gives empty text for a missing one.
            XmlNode xmlres = resultdoc.SelectSingleNode(@"xml");
            //通讯成功
            if (GetNodeText(xmlres.ChildNodes, "return_code") == "SUCCESS")
            {
                //支付已被撤销
                if (intPayType == 1 && GetNodeText(xmlres.ChildNodes, "recall") != "")
                {
                    // When GetWxPay falls back to reversing the order, it returns the reverse
                    // response; a non-empty recall field there is reported as a cancelled payment
                    // rather than a success.
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes("微信支付已取消。")) + "</Error></WebSeriveResult>";
                }

                //业务失败输出失败信息
                if (GetNodeText(xmlres.ChildNodes, "err_code") != "")
                {
                    // An err_code means a business failure even though communication succeeded,
                    // and err_code_des becomes the error text.
                    return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(GetNodeText(xmlres.ChildNodes, "err_code_des"))) + "</Error></WebSeriveResult>";
                }

                //业务成功
                if (intPayType == 1)
                {
                    //微信支付
                    return "<WebSeriveResult>"
                    + "<WxTID>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(GetNodeText(xmlres.ChildNodes, "transaction_id"))) + "</WxTID>"//微信订单号
                    + "</WebSeriveResult>";
                }
                else
                {
                    //微信退款
                    return "<WebSeriveResult>"
                    + "<WxTID>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(GetNodeText(xmlres.ChildNodes, "refund_id"))) + "</WxTID>"//微信退款单号
                    + "</WebSeriveResult>";
                }
            }
            else
            {
                // A return_code other than SUCCESS means the call itself failed, and return_msg is
                // passed on as the error.
                return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(GetNodeText(xmlres.ChildNodes, "return_msg"))) + "</Error></WebSeriveResult>";
            }
        }
        catch (Exception e)
        {
            Tracer.WriteLine(e.Message);
            // Exceptions from decryption, parsing, the database or the gateway are logged and
            // returned as an Error element.
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(Encoding.UTF8.GetBytes(e.Message)) + "</Error></WebSeriveResult>";
        }
    }

    //微信支付流程
    public string GetWxPay()
    {
        // Returns the raw XML of whichever gateway call ended the flow: the pay call, a successful
        // order query, or the reverse call.
        string apiResponse = "";

        //1.调用支付接口
        apiResponse = WxPayAPI(1);
        Tracer.WriteLine("微信返回：" + apiResponse);

        //2.业务返回判断-用户支付中时等待并发起查询，直到支付成功、状态改变或等待结束，否则发起撤销
        XmlDocument resultdoc = new XmlDocument();
        resultdoc.LoadXml(apiResponse);

        XmlNode xmlres = resultdoc.SelectSingleNode(@"xml");

        //通讯成功
        if (GetNodeText(xmlres.ChildNodes, "return_code") == "SUCCESS")
        {
            //业务成功,返回远态字符串
            if (GetNodeText(xmlres.ChildNodes, "result_code") == "SUCCESS")
            {
                // An immediate success needs no polling.
                return apiResponse;
            }
            else
            {
                //业务失败，进入查询与撤销流程
                if (GetNodeText(xmlres.ChildNodes, "err_code") == "USERPAYING")
                {
                    // Only USERPAYING, meaning the customer is still confirming, starts polling;
                    // any other err_code returns the pay response unchanged.
                    string queryResponse = "";
                    // i runs from 0 to 3, so there are at most four queries, each after a
                    // 10-second sleep, which is up to 40 seconds before the reversal.
                    for (int i = 0; i <= 3; i++)
                    {
                        System.Threading.Thread.Sleep(10000);
                        // The query sends transaction_id and out_trade_no from the fields;
                        // transaction_id holds a value only if the request carried one.
                        queryResponse = WxPayAPI(2);
                        XmlDocument queryresultdoc = new XmlDocument();
                        queryresultdoc.LoadXml(queryResponse);

                        XmlNode queryxmlres = queryresultdoc.SelectSingleNode(@"xml");

                        if (GetNodeText(queryxmlres.ChildNodes, "return_code") == "SUCCESS" && GetNodeText(queryxmlres.ChildNodes, "result_code") == "SUCCESS")
                        {
                            // trade_state SUCCESS means the customer finished paying, so the query
                            // response goes back to GetResult in place of the pay response.
                            if (GetNodeText(queryxmlres.ChildNodes, "trade_state") == "SUCCESS")
                            {
                                return queryResponse;
                            }
                            else if (GetNodeText(queryxmlres.ChildNodes, "trade_state") != "USERPAYING")
                            {
                                // Any final state other than still paying stops polling early and
                                // falls through to the reversal.
                                break;
                            }
                        }
                        else
                        {
                            // A query that fails to communicate or returns a business error also
                            // stops polling and leads to the reversal.
                            break;
                        }
                    }
                    //未支付成功则发起撤销
                    string reversePayResponse = WxPayAPI(5);

                    // Whatever the reversal reports, its response is returned; every nested check
                    // below leads to the same return, so GetResult decides the outcome from its
                    // fields.
                    XmlDocument reverseresultdoc = new XmlDocument();
                    reverseresultdoc.LoadXml(reversePayResponse);

                    XmlNode reversexmlres = reverseresultdoc.SelectSingleNode(@"xml");

                    //通讯成功
                    if (GetNodeText(reversexmlres.ChildNodes, "return_code") == "SUCCESS")
                    {
                        if (GetNodeText(reversexmlres.ChildNodes, "result_code") == "SUCCESS")
                        {
                            if (GetNodeText(reversexmlres.ChildNodes, "trade_state") == "SUCCESS")
                            {
                                return reversePayResponse;
                            }
                            else
                            {
                                return reversePayResponse;
                            }
                        }
                        else
                        {
                            return reversePayResponse;
                        }
                    }
                    else
                    {
                        return reversePayResponse;
                    }
                }
                else
                {
                    return apiResponse;
                }
            }
        }
        // Reached when return_code is not SUCCESS; the response carries return_msg for GetResult.
        return apiResponse;
    }

    //微信退款流程
    public string GetWxRefund()
    {
        // Has the same shape as GetWxPay, but starts with the refund call (3) and polls with the
        // refund query (4).
        string apiResponse = WxPayAPI(3);
        XmlDocument resultdoc = new XmlDocument();
        resultdoc.LoadXml(apiResponse);

        XmlNode xmlres = resultdoc.SelectSingleNode(@"xml");

        //通讯成功
        if (GetNodeText(xmlres.ChildNodes, "return_code") == "SUCCESS")
        {
            //业务成功-封装数据返回
            if (GetNodeText(xmlres.ChildNodes, "result_code") == "SUCCESS")
            {
                // A successful refund is returned as is, and GetResult reads refund_id from it.
                return apiResponse;
            }
            else
            {
                //业务失败-查询后发起撤销并返回信息
                if (GetNodeText(xmlres.ChildNodes, "err_code") == "USERPAYING")
                {
                    // Polling runs only for USERPAYING and reads trade_state from the refund query
                    // response.
                    string queryResponse = "";
                    // Again there are at most four queries, 10 seconds apart.
                    for (int i = 0; i <= 3; i++)
                    {
                        System.Threading.Thread.Sleep(10000);
                        queryResponse = WxPayAPI(4);
                        XmlDocument queryresultdoc = new XmlDocument();
                        queryresultdoc.LoadXml(queryResponse);

                        XmlNode queryxmlres = queryresultdoc.SelectSingleNode(@"xml");

                        if (GetNodeText(queryxmlres.ChildNodes, "return_code") == "SUCCESS" && GetNodeText(queryxmlres.ChildNodes, "result_code") == "SUCCESS")
                        {
                            if (GetNodeText(queryxmlres.ChildNodes, "trade_state") == "SUCCESS")
                            {
                                // A successful query replaces the refund response as the result.
                                return queryResponse;
                            }
                            else if (GetNodeText(queryxmlres.ChildNodes, "trade_state") != "USERPAYING")
                            {
                                break;
                            }
                        }
                        else
                        {
                            break;
                        }
                    }
                }
                //调用撤销API
                string reversePayResponse = WxPayAPI(5);

                // The reverse call here runs for every business failure of the refund, not only
                // after USERPAYING polling, and its response is returned whatever it says.
                XmlDocument reverseresultdoc = new XmlDocument();
                reverseresultdoc.LoadXml(reversePayResponse);

                XmlNode reversexmlres = reverseresultdoc.SelectSingleNode(@"xml");

                //通讯成功
                if (GetNodeText(reversexmlres.ChildNodes, "return_code") == "SUCCESS")
                {
                    if (GetNodeText(reversexmlres.ChildNodes, "result_code") == "SUCCESS")
                    {
                        if (GetNodeText(reversexmlres.ChildNodes, "trade_state") == "SUCCESS")
                        {
                            return reversePayResponse;
                        }
                        else
                        {
                            return reversePayResponse;
                        }
                    }
                    else
                    {
                        return reversePayResponse;
                    }
                }
                else
                {
                    return reversePayResponse;
                }
            }
        }
        // When the refund call fails to communicate, its response is returned unchanged.
        return apiResponse;
    }

    //微信撤销订单流程
    public string GetWxCancel()
    {
        //调用撤销API
        string reversePayResponse = WxPayAPI(5);
        // Sends one reverse call for the transaction_id and out_trade_no in the fields; every
        // branch below returns that response, so the checks only mark the possible outcomes.
        XmlDocument reverseresultdoc = new XmlDocument();
        reverseresultdoc.LoadXml(reversePayResponse);

        XmlNode reversexmlres = reverseresultdoc.SelectSingleNode(@"xml");

        //通讯成功
        if (GetNodeText(reversexmlres.ChildNodes, "return_code") == "SUCCESS")
        {
            if (GetNodeText(reversexmlres.ChildNodes, "result_code") == "SUCCESS")
            {
                if (GetNodeText(reversexmlres.ChildNodes, "trade_state") == "SUCCESS")
                {
                    return reversePayResponse;
                }
                else
                {
                    return reversePayResponse;
                }
            }
            else
            {
                return reversePayResponse;
            }
        }
        else
        {
            return reversePayResponse;
        }
    }

    /// <summary>
    /// 主流程重载请求API
    /// </summary>
    /// <param name="apiType">API类型 1被扫支付API,2查询订单API,3退款API,4退款查询API,5撤销API</param>
    /// <returns>微信官方返回的XML字符串</returns>
    private string WxPayAPI(int apiType)
    {
        // A new CommonUtil is made on each call and keyed with EcryKey, so GetResult must have
        // loaded and checked the key before any flow runs.
        Wxpay.CommonUtil inputPackage = new Wxpay.CommonUtil();
        inputPackage.setKey(EcryKey);

        string inXML = "";
        string outXML = "";
        string CerMchId = "";
        // The ID sent with the certificate is mch_id for ordinary accounts and CertificateKey when
        // ClassType is 2.
        if (ClassType != 2)
        {
            CerMchId = mch_id;
        }
        else
        {
            CerMchId = CertificateKey;
        }
        switch (apiType)
        {
            //1.微信被扫支付API
            case 1:
                // Every builder receives both mch_id and sub_mch_id, and sub_mch_id is empty
                // unless ClassType is 2.
                inXML = inputPackage.GetWxPayXML(appid, attach, auth_code, body, device_info, goods_tag, mch_id, sub_mch_id, out_trade_no, total_fee);
                outXML = inputPackage.OpenReadWithHttps("https://api.mch.weixin.qq.com/pay/micropay", inXML, CerMchId, Certificate, false);
                return outXML;
            //2.微信被扫支付查询订单API
            case 2:
                inXML = inputPackage.GetWxQueryXML(appid, mch_id, sub_mch_id, transaction_id, out_trade_no);
                outXML = inputPackage.OpenReadWithHttps("https://api.mch.weixin.qq.com/pay/orderquery", inXML, CerMchId, Certificate, false);
                return outXML;
            //3.微信退款API
            case 3:
                Tracer.WriteLine("退款商户ID：" + CerMchId);
                inXML = inputPackage.GetWxRefundXML(appid, mch_id, sub_mch_id, op_user_id, out_refund_no, out_trade_no, refund_fee, device_info, total_fee, transaction_id);
                // Refund and reverse pass true as the last argument; pay, order query and refund
                // query pass false.
                outXML = inputPackage.OpenReadWithHttps("https://api.mch.weixin.qq.com/secapi/pay/refund", inXML, CerMchId, Certificate, true);
                return outXML;
            //4.微信退款查询API
            case 4:
                inXML = inputPackage.GetWxRefundQueryXML(appid, mch_id, sub_mch_id, out_refund_no, out_trade_no, transaction_id, refund_id);
                outXML = inputPackage.OpenReadWithHttps("https://api.mch.weixin.qq.com/pay/refundquery", inXML, CerMchId, Certificate, false);
                return outXML;
            //5.微信撤销API
            case 5:
                Tracer.WriteLine("撤销商户ID：" + CerMchId);
                inXML = inputPackage.GetWxReverseXML(appid, mch_id, sub_mch_id, transaction_id, out_trade_no);
                outXML = inputPackage.OpenReadWithHttps("https://api.mch.weixin.qq.com/secapi/pay/reverse", inXML, CerMchId, Certificate, true);
                return outXML;
            //-1.无效传参
            default:
                // An unknown type returns empty text, which LoadXml in the calling flow rejects
                // with an exception.
                return "";
        }
    }

    //得到节点中所需的参数
    private string GetNodeText(XmlNodeList aNodeList, string aName)
    {
        // Matches only direct children, by exact name, and returns the first match; a missing
        // element gives empty text, never null, which is why callers compare with "".
        foreach (XmlNode myNode in aNodeList)
        {
            if (myNode.Name == aName)
            {
                return myNode.InnerText;
            }
        }
        return "";
    }

    /// <summary>
    /// 获取查询条件中的值--根据某个字段的名字
    /// </summary>
    /// <param name="queryXml"></param>
    /// <param name="filedName"></param>
    /// <returns></returns>
    private string GetQueryFieldValue(string queryXml, string filedName)
    {
        //获取查询条件XML文档对象
        XmlDocument queryDocment = new XmlDocument();
        // Searches MyFilter elements anywhere in the document and returns the Value of the first
        // one whose Field matches case-sensitively, or null when none match. For example, a
        // MyFilter with Field fintType and Value 1 gives "1". A MyFilter without a Field or Value
        // attribute throws a NullReferenceException.
        queryDocment.LoadXml(queryXml);
        //获取查询字段筛选节点
        XmlNodeList MyFilterList = queryDocment.GetElementsByTagName("MyFilter");
        foreach (XmlNode node in MyFilterList)
        {
            //判断Filed与参数值相等时，即为查询需要的字段
            if (node.Attributes["Field"].Value == filedName)
            {
                string value = node.Attributes["Value"].Value;
                return value;
            }
        }
        return null;
    }

    //转义SQL字符串中的单引号
    private static string EscapeSql(string value)
    {
        // Uses the same quote doubling as the base agent's helper and is applied to the store ID
        // in the settings query.
        return value == null ? null : value.Replace("'", "''");
    }
}
