/*
 * Posts an XML string to a URL through MSXML's ServerXMLHTTP, waiting for the reply, and returns
 * the response text; any exception is caught, its message goes to strError, and the empty string
 * is returned.
 */
using System;
using MSXML2;

namespace UFIDA.Retail.BackendSystem
{
    public class U8EaiAPI
    {
        protected string PostToServer(string serviceUrl, string inXml, out string strError)
        {
            string lresult = string.Empty;
            strError = string.Empty;
            ServerXMLHTTP httpSubmit = new ServerXMLHTTPClass();
            try
            {
                // Timeouts in milliseconds: 10 s to resolve, 10 s to connect, 60 s to send and
                // 1,800,000 ms (30 minutes) to receive.
                httpSubmit.setTimeouts(10000, 10000, 60000, 1800000);
                httpSubmit.open("POST", serviceUrl, false, null, null);
                httpSubmit.setRequestHeader("Content-Type", "text/xml");
                httpSubmit.send(inXml);
                lresult = httpSubmit.responseText;
            }
            catch (Exception ex)
            {
                strError = ex.Message;
            }
            finally
            {
                httpSubmit = null;
            }
            return lresult;
        }
    }
}
