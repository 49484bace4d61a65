/*
 * Builds signed WeChat Pay request bodies and posts them to the gateway. Each Get...XML method
 * puts its arguments into a SortedDictionary and hands it to ToSignedXml. ToSignedXml adds a
 * random nonce, signs with the key from setKey and returns the XML text. OpenReadWithHttps then
 * POSTs that text. setKey has to be called before building requests; otherwise every signature is
 * made with an empty key.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace Wxpay
{
    /// <summary>
    /// Builds the WeChat Pay requests (XML with an MD5 signature under the merchant's key) and posts
    /// them to the gateway, with the merchant certificate where the call needs one.
    /// </summary>
    public class CommonUtil
    {
        /// <summary>
        /// The merchant's signing key, appended as "key=..." after all other fields in the signed
        /// text; empty until setKey is called.
        /// </summary>
        private string key = "";

        public void setKey(string key)
        {
            this.key = key;
        }

        public string GetWxPayXML(string appid, string attach, string auth_code, string body, string device_info, string goods_tag, string mch_id, string sub_mch_id, string out_trade_no, string total_fee)
        {
            // spbill_create_ip is always the loopback address. Like every entry, it is ordered by
            // key in the SortedDictionary, not by where it is added.
            return ToSignedXml(new SortedDictionary<string, string> {
                { "appid", appid }, { "attach", attach }, { "auth_code", auth_code }, { "body", body }, { "device_info", device_info },
                { "goods_tag", goods_tag }, { "mch_id", mch_id }, { "sub_mch_id", sub_mch_id }, { "out_trade_no", out_trade_no },
                { "total_fee", total_fee }, { "spbill_create_ip", "127.0.0.1" } });
        }

        public string GetWxQueryXML(string appid, string mch_id, string sub_mch_id, string transaction_id, string out_trade_no)
        {
            return ToSignedXml(new SortedDictionary<string, string> {
                { "appid", appid }, { "mch_id", mch_id }, { "sub_mch_id", sub_mch_id }, { "transaction_id", transaction_id }, { "out_trade_no", out_trade_no } });
        }

        /// <summary>
        /// ToSignedXml drops empty arguments from both the XML and the signature, so optional IDs
        /// such as transaction_id can be passed empty and simply do not appear.
        /// </summary>
        public string GetWxRefundXML(string appid, string mch_id, string sub_mch_id, string op_user_id, string out_refund_no, string out_trade_no, string refund_fee, string device_info, string total_fee, string transaction_id)
        {
            return ToSignedXml(new SortedDictionary<string, string> {
                { "appid", appid }, { "mch_id", mch_id }, { "sub_mch_id", sub_mch_id }, { "op_user_id", op_user_id }, { "out_refund_no", out_refund_no },
                { "out_trade_no", out_trade_no }, { "refund_fee", refund_fee }, { "device_info", device_info }, { "total_fee", total_fee }, { "transaction_id", transaction_id } });
        }

        public string GetWxRefundQueryXML(string appid, string mch_id, string sub_mch_id, string out_refund_no, string out_trade_no, string transaction_id, string refund_id)
        {
            return ToSignedXml(new SortedDictionary<string, string> {
                { "appid", appid }, { "mch_id", mch_id }, { "sub_mch_id", sub_mch_id }, { "out_refund_no", out_refund_no },
                { "out_trade_no", out_trade_no }, { "transaction_id", transaction_id }, { "refund_id", refund_id } });
        }

        public string GetWxReverseXML(string appid, string mch_id, string sub_mch_id, string transaction_id, string out_trade_no)
        {
            return ToSignedXml(new SortedDictionary<string, string> {
                { "appid", appid }, { "mch_id", mch_id }, { "sub_mch_id", sub_mch_id }, { "transaction_id", transaction_id }, { "out_trade_no", out_trade_no } });
        }

        /// <summary>Posts the request; with useCertificate the merchant certificate file (password: the merchant ID) goes along.
        /// The setting WxPayServer, where set, takes the place of the gateway's address.</summary>
        public string OpenReadWithHttps(string url, string xml, string certificatePassword, string certificateFile, bool useCertificate)
        {
            string server = System.Configuration.ConfigurationManager.AppSettings["WxPayServer"];
            if (!string.IsNullOrEmpty(server))
            {
                // Only the path of the given URL is kept and joined to the configured server.
                // TrimEnd removes a trailing slash from the setting so the join has a single
                // slash. The query string of the original URL is dropped.
                url = server.TrimEnd('/') + new Uri(url).AbsolutePath;
            }
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = "POST";
            request.ContentType = "text/xml";
            request.Timeout = 30000;
            if (useCertificate)
            {
                // MachineKeySet keeps the certificate's private key in the machine key store
                // instead of the current user's profile.
                request.ClientCertificates.Add(new X509Certificate2(certificateFile, certificatePassword, X509KeyStorageFlags.MachineKeySet));
            }
            // The body is sent as UTF-8 and the reply is read as UTF-8. A non-success HTTP status
            // surfaces as a WebException from GetResponse, not as returned text; the 30-second
            // timeout set above also applies.
            byte[] body = Encoding.UTF8.GetBytes(xml);
            using (Stream stream = request.GetRequestStream())
            {
                stream.Write(body, 0, body.Length);
            }
            using (WebResponse response = request.GetResponse())
            using (StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
            {
                return reader.ReadToEnd();
            }
        }

        private string ToSignedXml(SortedDictionary<string, string> parameters)
        {
            // A fresh nonce on every call makes each signature differ even for identical
            // arguments. It is added before the loop so that it is both sent and signed.
            parameters["nonce_str"] = Guid.NewGuid().ToString("N");
            StringBuilder signText = new StringBuilder();
            StringBuilder xml = new StringBuilder("<xml>");
            foreach (KeyValuePair<string, string> pair in parameters)
            {
                // Null or empty values are skipped in both outputs, so the signed text and the
                // sent fields always cover the same set.
                if (string.IsNullOrEmpty(pair.Value)) continue;
                signText.Append(pair.Key).Append('=').Append(pair.Value).Append('&');
                xml.AppendFormat("<{0}><![CDATA[{1}]]></{0}>", pair.Key, pair.Value);
            }
            // For appid=a and mch_id=m the signed text reads
            // "appid=a&mch_id=m&nonce_str=...&key=K", with fields in sorted key order. Its MD5,
            // upper-cased, becomes the sign element.
            signText.Append("key=").Append(key);
            xml.AppendFormat("<sign>{0}</sign></xml>", tenpay.MD5Util.GetMD5(signText.ToString(), "utf-8").ToUpper());
            return xml.ToString();
        }
    }
}
