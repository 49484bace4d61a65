/*
 * Carries out one SQBPay operation against a back-end web service and reports a status code plus
 * the id the service returns. SQBPay validates its argument and the connection, then DoOnlineWork
 * takes the XML produced by SQBPayParameter.ToString, encrypts it, submits it with GetResult under
 * the handle "SQBPay" and extracts fields with GetReturnMessage. A non-empty Error node decides
 * failure; otherwise the WxTID node is read and SQBPay stores it in the parameter's transactionID.
 * The parameter instance therefore serves as both request and result, and nothing is kept between
 * calls.
 */
using System;
using System.Security;
using System.Text;
using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.WebServiceAgent.Online;
using System.Xml;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// Mutable request holder; SQBPay reads it once through ToString and writes back only
    /// transactionID, and only when the call succeeds.
    /// </summary>
    public class SQBPayParameter
    {
        /// <summary>
        /// 操作类型
        /// </summary>
        public SQBPayOperateType operateType = SQBPayOperateType.Unknown;
        /// <summary>
        /// 授权码
        /// 扫码付款场景：要求收银系统请求收钱吧下发的授权码（20位数字），用于收钱吧SDK向微信支付发起调用API，同样的授权码不能同时用于查询和扣款。
        /// </summary>
        public string authCode = string.Empty;
        /// <summary>
        /// 附加数据
        /// </summary>
        public string attach = string.Empty;
        /// <summary>
        /// 商品或支付单简要描述
        /// </summary>
        public string body = string.Empty;
        /// <summary>
        /// 商家门店编号，由收钱吧从商户自助平台的门店信息生成
        /// 此字段与收银系统单收银工作站模式开发无关，在多收银工作站开发时需要填充
        /// </summary>
        public string deviceInfo = string.Empty;
        /// <summary>
        /// 商品标记，微信平台代金券或立减优惠功能的参数
        /// </summary>
        public string goodsTag = string.Empty;
        /// <summary>
        /// 商户系统内部的订单号,32个字符内、可包含字母,确保在商户系统唯一
        /// </summary>
        public string outTradNO = string.Empty;
        /// <summary>
        /// 商户系统内部的退款单号,商户系统内部唯一
        /// </summary>
        public string outRefundNO = string.Empty;
        /// <summary>
        /// 订单总金额，只能为整数，单位为分
        /// </summary>
        public string totalFee = string.Empty;
        /// <summary>
        /// 退款金额，只能为整数，单位为分
        /// </summary>
        public string reFundFee = string.Empty;
        /// <summary>
        /// 收钱吧内部交易无（StoreID）
        /// </summary>
        public string transactionID = string.Empty;

        /// <summary>
        /// 消费金额取负数
        /// </summary>
        public int negative = 0;

        /// <summary>
        /// 记账日期
        /// </summary>
        public string transDate;

        /// <summary>
        /// Produces the Root/data/Filter request with one MyFilter per field, each Field name
        /// paired with a Value attribute. The enum is sent as its number, Language is always zh-CN,
        /// and the store code, store id and account id are read from system parameters at call
        /// time, so they reflect the current settings rather than anything stored on this instance.
        /// </summary>
        public override string ToString()
        {
            // Values are placed in single-quoted attributes, so each string argument is escaped: &
            // becomes &amp; and ' becomes &apos;, keeping the XML well formed. For example
            // goodsTag "A&B" is written as Value='A&amp;B'. The enum number needs no escaping.
            string xmlString = string.Format(@"<Root>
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
                                            </Root>", ((int)this.operateType).ToString(),
                                                     SecurityElement.Escape(this.authCode),
                                                     SecurityElement.Escape(this.attach),
                                                     SecurityElement.Escape(this.body),
                                                     SecurityElement.Escape(Tools.GetStringSysPara("StoreCode")),
                                                     SecurityElement.Escape(this.goodsTag),
                                                     SecurityElement.Escape(this.outTradNO),
                                                     SecurityElement.Escape(this.outRefundNO),
                                                     SecurityElement.Escape(this.totalFee),
                                                     SecurityElement.Escape(this.reFundFee),
                                                     SecurityElement.Escape(Tools.GetStringSysPara("StoreId")),
                                                     SecurityElement.Escape(Tools.GetStringSysPara("AccountId")),
                                                     SecurityElement.Escape(this.transactionID));
            return xmlString;
        }
    }

    /// <summary>
    /// Entry points are static; the only field is the handle constant, and DoOnlineWork builds a
    /// new WSOnline proxy for each call.
    /// </summary>
    public class SQBPayOnLineHelper
    {
        /// <summary>
        /// Passed to GetResult with every encrypted request sent from this class.
        /// </summary>
        private const string SQBPayHandleID = "SQBPay";


        /// <summary>
        /// 收钱吧支付
        /// </summary>
        /// <param name="sqbParamter"></param>
        /// <param name="messageOut"></param>
        /// <returns></returns>
        public static int SQBPay(SQBPayParameter sqbParamter, ref string messageOut)
        {
            // Returns -1 for a null parameter, a failed connection check or an exception thrown
            // here; 1 when the server sent error text, which is copied to messageOut; 0 when no
            // error came back, in which case messageOut stays "" and transactionID holds the
            // decoded WxTID.
            messageOut = "";
            // Starting at -1 means every early return and the catch report failure without setting
            // the code again.
            int result = -1;
            bool isConnect = false;
            string errString = "";
            string dataString = "";
            try
            {
                if (sqbParamter == null)
                {
                    messageOut = "SQBPayOnLineHelper.SQBPay参数无效！";
                    return result;
                }
                // Connection is tested before the request is built or encrypted, so with no
                // connection nothing is sent and DisConnectMsg is returned.
                isConnect = BusinessHelper.IsConnecttion();
                if (!isConnect)
                {
                    messageOut = WSOnlineAgent.DisConnectMsg;
                    return result;
                }

                // Errors inside DoOnlineWork never throw out of it; they arrive as errString,
                // which here becomes result 1.
                DoOnlineWork(sqbParamter.ToString(), ref errString, ref dataString);

                if (!string.IsNullOrEmpty(errString))
                {
                    messageOut = errString;
                    result = 1;//出现错误
                }
                else//没有错误
                {
                    // Overwrites whatever id the caller had set; if the reply lacked a WxTID node
                    // the id becomes "" while the result is still 0.
                    sqbParamter.transactionID = dataString;
                    result = 0;//正常
                }
                return result;
            }
            catch (Exception ex)
            {
                // Logs the whole exception and replaces it with the generic AlertMsg for the
                // caller.
                Logger.WriteLine("SQBPayOnLineHelper.SQBPay error:" + ex.ToString());
                messageOut = WSOnlineAgent.AlertMsg;
                return result;
            }

        }

        /// <summary>
        /// 执行联机操作
        /// </summary>
        /// <param name="uploadXmlString"></param>
        /// <param name="errString"></param>
        /// <param name="dataString"></param>
        public static void DoOnlineWork(string uploadXmlString, ref string errString, ref string dataString)
        {
            // Outputs are cleared up front so earlier values never leak into this call's result;
            // accessKey exists only to satisfy GetReturnMessage's ref argument and is never read.
            errString = "";
            dataString = "";
            string inXml = "";
            string accessKey = "";
            try
            {
                // Encryption happens before the proxy is created, so a failure here skips the
                // network call and is reported as ExceptionMsg by the catch.
                uploadXmlString = DESCryptoServiceHelper.Encrypt(uploadXmlString);
                WSOnline ws = new WSOnline();
                inXml = ((OnlineStoreWS)ws).GetResult(SQBPayHandleID, uploadXmlString);
                // Only a non-empty reply is searched for Error; for an empty reply the WxTID
                // lookup below fails to parse, is logged by GetReturnMessage and yields "".
                if (!string.IsNullOrEmpty(inXml))
                    errString = GetReturnMessage("Error", inXml, ref accessKey);
                // The WxTID value is read only when Error was absent or decoded to an empty
                // string, so an error reply never fills dataString.
                if (string.IsNullOrEmpty(errString))
                {
                    dataString = GetReturnMessage("WxTID", inXml, ref accessKey);
                }
                else
                {//特殊替换
                    // Rewords one exact server prompt; any error text not containing that
                    // substring is returned unchanged.
                    errString = errString.Replace("请扫描收钱吧支付被扫条码/二维码", "请扫描正确的支付码");

                }
            }

            catch (Exception ex)
            {
                // Only ex.Message is logged here; the caller receives ExceptionMsg in errString
                // instead of the exception.
                Logger.WriteLine(ex.Message);
                errString = WSOnlineAgent.ExceptionMsg;
            }
        }

        /// <summary>
        /// 由管理端返回的XML中获取响应信息
        /// </summary>
        /// <param name="dataType">节点名称</param>
        /// <param name="inXml">管理端返回的XML</param>
        public static string GetReturnMessage(string dataType, string inXml, ref string outValue)
        {
            // Loads the reply, finds the direct child of the root named dataType, and returns its
            // text Base64-decoded as UTF-8; e.g. a WxTID node containing QUJD yields "ABC". A
            // missing node gives "", and any parse or decode error is logged together with the raw
            // reply and also gives "". outValue is cleared and left empty.
            string retValue = "";
            outValue = "";
            try
            {
                XmlDocument doc = new XmlDocument();
                // Setting XmlResolver to null stops the loader from fetching external DTDs or
                // entities named in the reply.
                doc.XmlResolver = null;
                doc.LoadXml(inXml);
                XmlElement root = doc.DocumentElement;
                // SelectSingleNode with a plain name searches only the root's direct children, so
                // the reply must place Error and WxTID directly under its root.
                XmlNode retNode = root.SelectSingleNode(dataType);
                if (retNode != null)
                {
                    byte[] tempArr = Convert.FromBase64String(retNode.InnerText);
                    retValue = System.Text.Encoding.UTF8.GetString(tempArr);
                }
                doc = null;
                return retValue;
            }
            catch (Exception ex)
            {
                Logger.WriteLine("SQBPayOnLineHelper.GetReturnMessage异常，消息：" + ex + "，管理端返回：" + inXml);
            }
            return retValue;
        }

    }
}
