/*
 * Posts a JSON string to a URL and returns the response body as text, using UTF-8 for both the
 * request and the reply. The Authorization header is vendor_sn, one space, then sign.
 */
using System;
using System.Text;
using System.Web;
using System.Web.Security;
using System.Web.SessionState;
using System.Net;
using System.IO;
using UFIDA.Retail.Utility;
using UFIDA.Retail.BackendSystem;

class HttpUtil
{
    /// <summary>
    /// Errors are not caught here. A failed connection or an HTTP error status comes out of
    /// GetRequestStream or GetResponse as an exception.
    /// </summary>
    public static string httpPost(string url, string body, string sign, string vendor_sn)
    {
        HttpWebRequest request = null;
        var encoding = new UTF8Encoding(); //把请求body转换成byte数组

        byte[] data = encoding.GetBytes(body);

        if (url.StartsWith("https", StringComparison.OrdinalIgnoreCase))
        {
            request = WebRequest.Create(url) as HttpWebRequest;
        }
        else
        {
            request = WebRequest.Create(url) as HttpWebRequest;
        }

        request.Method = "POST";
        request.ContentType = "application/json";
        request.Headers.Add(HttpRequestHeader.Authorization, vendor_sn + " " + sign);

        // ContentLength counts bytes, not characters: a body of two Chinese characters is 6 UTF-8
        // bytes.
        request.ContentLength = data.Length;

        var stream = request.GetRequestStream();
        stream.Write(data, 0, data.Length);
        stream.Close();
        var response = (HttpWebResponse)request.GetResponse();
        string content = string.Empty;
        var myEncoding = System.Text.Encoding.GetEncoding("UTF-8");
        var backStream = response.GetResponseStream();
        var strStream = new StreamReader(backStream, myEncoding);
        content = strStream.ReadToEnd();
        response.Close(); // gives the connection back to the host's few

        return content;
    }
}
