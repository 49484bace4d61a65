using System;
using System.Web.Services;
using UFIDA.Retail.Utility;

/// <summary>
/// The head office's online service (OnlineStore.asmx): the store names a handler and sends its
/// query XML (encrypted where the handler expects it); the handler's reply goes back as it is, a
/// &lt;WebSeriveResult&gt; with Base64 payloads or an &lt;Error&gt;.
/// </summary>
[WebService(Namespace = "http://tempuri.org/")]
[WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
public class OnlineStoreWS : WebService
{
    [WebMethod]
    public string GetResult(string handlerID, string queryXml)
    {
        try
        {
            return WebServiceHandlerFactory.GetWebServiceHandler(handlerID).GetResult(queryXml);
        }
        catch (Exception ex)
        {
            Logger.WriteLine(handlerID + ": " + ex.ToString());
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }
}
