// Stand-in for the MSXML 4.0 COM library: ServerXMLHTTP, a synchronous HTTP request on HttpWebRequest.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;

namespace MSXML2
{
    public interface IServerXMLHTTPRequest
    {
        void open(string bstrMethod, string bstrUrl, object varAsync, object bstrUser, object bstrPassword);
        void setRequestHeader(string bstrHeader, string bstrValue);
        void setTimeouts(int resolveTimeout, int connectTimeout, int sendTimeout, int receiveTimeout);
        void send(object varBody);
        int status { get; }
        string statusText { get; }
        string responseText { get; }
        object responseBody { get; }
        int readyState { get; }
    }

    public class ServerXMLHTTP : IServerXMLHTTPRequest
    {
        string method;
        string url;
        string user;
        string password;
        int timeout = 60000;
        int readWriteTimeout = 300000;
        readonly List<KeyValuePair<string, string>> headers = new List<KeyValuePair<string, string>>();
        byte[] response;
        Encoding responseEncoding = Encoding.UTF8;

        public int status { get; private set; }
        public string statusText { get; private set; }
        public int readyState { get; private set; }

        /// <summary>
        /// The varAsync argument is ignored, so every request here runs to its end inside send,
        /// unlike MSXML, where varAsync true makes send return at once and the request complete in
        /// the background.
        /// </summary>
        public void open(string bstrMethod, string bstrUrl, object varAsync = null, object bstrUser = null, object bstrPassword = null)
        {
            method = bstrMethod;
            url = bstrUrl;
            user = bstrUser as string;
            password = bstrPassword as string;
            headers.Clear();
            response = null;
            readyState = 1;
        }

        public void setRequestHeader(string bstrHeader, string bstrValue)
        {
            headers.Add(new KeyValuePair<string, string>(bstrHeader, bstrValue));
        }

        /// <summary>Milliseconds; the connect timeout bounds the request, the send and receive timeouts its reads and writes.</summary>
        public void setTimeouts(int resolveTimeout, int connectTimeout, int sendTimeout, int receiveTimeout)
        {
            // Unlike MSXML, which gives each of the four limits its own phase, the stub folds
            // resolve, connect and receive into one limit on the whole request. For example,
            // (5000, 5000, 30000, 30000) gives a 40000 ms request limit and 30000 ms for each read
            // or write.
            timeout = Math.Max(resolveTimeout, 0) + Math.Max(connectTimeout, 0) + Math.Max(receiveTimeout, 0);
            readWriteTimeout = Math.Max(sendTimeout, receiveTimeout);
        }

        public void send(object varBody = null)
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = method;
            request.Timeout = timeout;
            request.ReadWriteTimeout = readWriteTimeout;
            if (!string.IsNullOrEmpty(user)) request.Credentials = new NetworkCredential(user, password);
            foreach (KeyValuePair<string, string> header in headers)
            {
                if (string.Equals(header.Key, "Content-Type", StringComparison.OrdinalIgnoreCase)) request.ContentType = header.Value;
                else request.Headers[header.Key] = header.Value;
            }
            byte[] body = varBody as byte[];
            if (body == null && varBody != null && !(varBody is DBNull))
            {
                IXMLDOMNode document = varBody as IXMLDOMNode;
                body = Encoding.UTF8.GetBytes(document != null ? document.xml : Convert.ToString(varBody));
            }
            if (body != null && !string.Equals(method, "GET", StringComparison.OrdinalIgnoreCase))
            {
                request.ContentLength = body.Length;
                using (Stream stream = request.GetRequestStream())
                {
                    stream.Write(body, 0, body.Length);
                }
            }
            HttpWebResponse answer;
            try
            {
                answer = (HttpWebResponse)request.GetResponse();
            }
            catch (WebException ex)
            {
                answer = ex.Response as HttpWebResponse;
                if (answer == null) throw;
            }
            using (answer)
            using (Stream stream = answer.GetResponseStream())
            using (MemoryStream buffer = new MemoryStream())
            {
                stream.CopyTo(buffer);
                response = buffer.ToArray();
                status = (int)answer.StatusCode;
                statusText = answer.StatusDescription;
                responseEncoding = Encoding.UTF8;
                if (!string.IsNullOrEmpty(answer.CharacterSet))
                {
                    try { responseEncoding = Encoding.GetEncoding(answer.CharacterSet); }
                    catch (ArgumentException) { }
                }
            }
            readyState = 4;
        }

        public string responseText
        {
            get { return response == null ? "" : responseEncoding.GetString(response); }
        }

        public object responseBody
        {
            get { return response; }
        }
    }

    public class ServerXMLHTTPClass : ServerXMLHTTP { }

    public class ServerXMLHTTP40 : ServerXMLHTTP { }
}
