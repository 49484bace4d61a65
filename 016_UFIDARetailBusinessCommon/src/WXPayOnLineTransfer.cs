/*
 * Sends WeChat Pay requests to the online handler "WXPay" and reads back either an error message
 * or a transaction ID. WXPayParameter holds one request's values, and its ToString renders them,
 * plus the store and account system parameters, as a Filter XML document. WXPayOnLineHelper.WXPay
 * checks the argument and the connection, then calls DoOnlineWork. DoOnlineWork encrypts the XML,
 * posts it and uses GetReturnMessage to decode the Error or WxTID node of the reply. On success
 * the transaction ID is written back into the caller's WXPayParameter.
 */
using System;
using System.Text;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.WebServiceAgent.Online;
using System.Xml;
using System.Windows.Forms;
using System.Data;

namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// Fields are public and default to empty strings, so any value the caller does not set is sent
    /// as an empty Value attribute.
    /// </summary>
    public class WXPayParameter
    {
        /// <summary>
        /// 操作类型
        /// </summary>
        public WXPayOperateType operateType = WXPayOperateType.Unknown;
        /// <summary>
        /// 微信支付码
        /// </summary>
        public String authCode = string.Empty;
        /// <summary>
        /// 附加数据
        /// </summary>
        public String attach = string.Empty;
        /// <summary>
        /// 商品描述
        /// </summary>
        public String body = string.Empty;
        /// <summary>
        /// 设备号
        /// </summary>
        public String deviceInfo = string.Empty;
        /// <summary>
        /// 商品标记
        /// </summary>
        public String goodsTag = string.Empty;
        /// <summary>
        /// 商户订单号
        /// </summary>
        public String outTradNO = string.Empty;
        /// <summary>
        /// 商户退款单号
        /// </summary>
        public String outRefundNO = string.Empty;
        /// <summary>
        /// 总金额(单位为分)
        /// </summary>
        public String totalFee = string.Empty;
        public int negative = 0;
        /// <summary>
        /// 退款金额(单位为分)
        /// </summary>
        public String reFundFee = string.Empty;
        public string transDate = string.Empty;
        /// <summary>
        /// 交易号
        /// </summary>
        public string transactionID = string.Empty;

        public override string ToString()
        {


            // Built as a verbatim string, so the line breaks and indentation are part of the
            // request; fintType is the integer value of operateType, and Language is always sent
            // as zh-CN.
            String xmlUploadString = string.Format(@"<Root>
                                              <data>
                                                <Filter>
                                                    <MyFilter Field='fintType' Value='{0}'></MyFilter>
                                                    <MyFilter Field='auth_code' Value='{1}'></MyFilter>
                                                    <MyFilter Field='attach' Value='{2}'></MyFilter>
                                                    <MyFilter Field='body' Value='{3}'></MyFilter>
                                                    <MyFilter Field='device_info' Value='{4}'></MyFilter>
                                                    <MyFilter Field='goods_tag' Value='{5}'></MyFilter>
                                                    <MyFilter Field='out_trade_no' Value='{6}'></MyFilter>
                                                    <MyFilter Field='out_refund_no' Value='{7}'></MyFilter>
                                                    <MyFilter Field='total_fee' Value='{8}'></MyFilter>
                                                    <MyFilter Field='refund_fee' Value='{9}'></MyFilter>
                                                    <MyFilter Field='fchrStoreDefineID' Value='{10}'></MyFilter>
                                                    <MyFilter Field='fchrAccountID' Value='{11}'></MyFilter>
                                                    <MyFilter Field='transaction_id' Value='{12}'></MyFilter>
                                                    <MyFilter Field='Language' Value='zh-CN'></MyFilter>
                                                </Filter>
                                              </data>
                                            </Root>"
            , ((int)operateType).ToString()
            , authCode
            , attach
            , body
            , deviceInfo
            , goodsTag
            , outTradNO
            , outRefundNO
            , totalFee
            , reFundFee
            , Tools.GetStringSysPara("StoreId")
            , Tools.GetStringSysPara("AccountId")
            , this.transactionID
            );
            return xmlUploadString;
        }
    }
    public class WXPayOnLineHelper
    {
        /// <summary>
        /// The handle under which WSOnline routes this module's requests, as "Deposit" does for the
        /// deposit requests.
        /// </summary>
        const string WXPayHandleID = "WXPay";

        /// <summary>
        /// Returns -1 for a null argument, no connection or an exception; 1 when the handler sent
        /// an error, with the text in messageOut; and 0 on success, after storing the returned
        /// transaction ID in wxParamter.transactionID.
        /// </summary>
        public static int WXPay(WXPayParameter wxParamter, ref string messageOut)
        {
            messageOut = "";
            int result = -1;
            bool isConnection = false;
            string tranError = "";
            string transactionID = "";
            try
            {
                if (wxParamter == null)
                {
                    messageOut = "WXPayOnLineHelper.WXPay参数无效！";
                    return result;
                }
                // The connection is checked before anything is serialised, so an offline client
                // gets WSOnlineAgent.DisConnectMsg and result -1 without a service call.
                isConnection = BusinessHelper.IsConnecttion();
                if (!isConnection)
                {
                    messageOut = WSOnlineAgent.DisConnectMsg;
                    return result;
                }
                // DoOnlineWork reports failure only through tranError; a non-empty value takes the
                // 1 branch below.
                DoOnlineWork(wxParamter.ToString(), ref tranError, ref transactionID);
                if (!string.IsNullOrEmpty(tranError))
                {
                    messageOut = tranError;
                    result = 1;
                }
                else
                {
                    // The ID returned in the WxTID node is written back into the caller's object,
                    // so later requests built from it, such as a refund, include transaction_id.
                    wxParamter.transactionID = transactionID;
                    result = 0;
                }

                return result;
            }
            catch (Exception ex)
            {
                // The full exception is logged, but the caller only sees the generic
                // WSOnlineAgent.AlertMsg with result -1.
                Logger.WriteLine("WXPayOnLineHelper.WXPay error:" + ex.ToString());
                messageOut = WSOnlineAgent.AlertMsg;
                return result;
            }
        }

        /// <summary>
        /// 在线提交微信支付请求
        /// </summary>
        /// <param name="uploadXmlString">上传的XML</param>
        public static void DoOnlineWork(String uploadXmlString, ref String errString, ref String dataString)
        {
            // Both outputs are reset first, so a call that fails returns no transaction ID from an
            // earlier call.
            errString = "";
            dataString = "";
            string strDownloadXml = "";
            String dtCurDateTime = "";
            try
            {
                // The whole request XML is encrypted with DESCryptoServiceHelper before sending,
                // so the handler receives ciphertext rather than readable XML.
                uploadXmlString = Retail.Utility.DESCryptoServiceHelper.Encrypt(uploadXmlString);
                WSOnline wso = new WSOnline();
                strDownloadXml = wso.GetResult(WXPayHandleID, uploadXmlString);
                // Only a non-empty reply is checked for an Error node; an empty reply leaves
                // errString empty and goes on to the WxTID lookup.
                if (!string.IsNullOrEmpty(strDownloadXml))
                    errString = GetReturnMessage("Error", strDownloadXml, ref dtCurDateTime);
                // With no error, the ID is read from the WxTID node; if the reply is empty or not
                // XML, GetReturnMessage logs the problem and returns "", so dataString stays
                // empty.
                if (string.IsNullOrEmpty(errString))
                {
                    dataString = GetReturnMessage("WxTID", strDownloadXml, ref dtCurDateTime);
                }
                else
                {
                    // Rewrites the handler's prompt asking the user to scan the WeChat Pay barcode
                    // or QR code into a prompt asking for a correct WeChat Pay code; other error
                    // texts pass through unchanged.
                    errString = errString.Replace("请扫描微信支付被扫条码/二维码", "请扫描正确的微信支付码");
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                // Any exception from encryption or the service call becomes
                // WSOnlineAgent.ExceptionMsg, which WXPay then reports with result 1.
                errString = WSOnlineAgent.ExceptionMsg;
            }
        }

        #region 消息解析
        /// <summary>
        /// 解析返回给前台的消息
        /// </summary>
        /// <param name="dataType">要读取的节点名</param>
        /// <param name="inXml">从管理端返回的XML</param>
        /// <param name="outValue">置为空</param>
        /// <returns></returns>
        public static string GetReturnMessage(string dataType, string inXml, ref string outValue)
        {
            // Returns the decoded text of the named child of the root element, or "" when that
            // node is absent or the reply cannot be parsed or decoded.
            string outString = "";
            outValue = "";
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(inXml);
                XmlElement root = doc.DocumentElement;
                // SelectSingleNode looks only at direct children of the root, so dataType must
                // name a top-level node such as Error or WxTID.
                XmlNode node = root.SelectSingleNode(dataType);
                if (node != null)
                {
                    // Node text is Base64 of UTF-8 bytes; invalid Base64 throws FormatException
                    // and ends in the catch below.
                    byte[] b = Convert.FromBase64String(node.InnerText);
                    outString = System.Text.Encoding.UTF8.GetString(b);
                }
                doc = null;
                return outString;
            }
            catch (Exception ex)
            {
                // The log line includes the full reply text so failures to parse it can be traced;
                // the method still returns an empty string to its caller.
                Logger.WriteLine("WXPayOnLineHelper.GetReturnMessage异常，消息：" + ex + "，管理端返回：" + inXml);
            }
            return outString;
        }
        #endregion
    }
}
