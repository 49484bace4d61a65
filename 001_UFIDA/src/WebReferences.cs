// The web-service client proxies the head office calls: the ERP's distribution services
// (U8DRP_IExchange.asmx, U8DRP_Syncho.asmx) and each store's own StoreWebService.asmx. Plain SOAP
// clients in the generated style; the servers are outside this program.
using System.Web.Services;
using System.Web.Services.Protocols;

namespace DrpStocksWebservices
{
    /// <summary>
    /// Client for the ERP's exchange service; the class sets no Url of its own, so the caller must
    /// set Url before calling TemplateGetXML.
    /// </summary>
    [WebServiceBinding(Name = "IECHServiceSoap", Namespace = "http://tempuri.org/")]
    public class IECHService : SoapHttpClientProtocol
    {
        [SoapDocumentMethod("http://tempuri.org/TemplateGetXML", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/")]
        public string TemplateGetXML(string inXml)
        {
            return (string)this.Invoke("TemplateGetXML", new object[] { inXml })[0];
        }
    }
}

namespace U8DrpU8Webservices
{
    [WebServiceBinding(Name = "U8DRP_SynchoWSSoap", Namespace = "http://tempuri.org/")]
    public class U8DRP_SynchoWS : SoapHttpClientProtocol
    {
        /// <summary>
        /// The service address comes only from this argument; there is no parameterless
        /// constructor, so each instance is bound to one URL from the start.
        /// </summary>
        public U8DRP_SynchoWS(string url)
        {
            this.Url = url;
        }

        [SoapDocumentMethod("http://tempuri.org/WriteDataEntry", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/")]
        public string WriteDataEntry(string inXml, ref string outXml, ref string error)
        {
            // Invoke returns the method's return value first and then the ref parameters in
            // declaration order, so index 0 is the result, 1 is outXml and 2 is error.
            object[] results = this.Invoke("WriteDataEntry", new object[] { inXml, outXml, error });
            outXml = (string)results[1];
            error = (string)results[2];
            return (string)results[0];
        }
    }
}

namespace localhost
{
    /// <summary>
    /// Client for a store's own StoreWebService; like IECHService it has no constructor that sets
    /// Url, so the caller points it at the store before use.
    /// </summary>
    [WebServiceBinding(Name = "StoreWebServiceSoap", Namespace = "http://tempuri.org/")]
    public class StoreWebService : SoapHttpClientProtocol
    {
        [SoapDocumentMethod("http://tempuri.org/GetItemStocks", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/")]
        public string GetItemStocks(string storeID, string inXml)
        {
            return (string)this.Invoke("GetItemStocks", new object[] { storeID, inXml })[0];
        }

        [SoapDocumentMethod("http://tempuri.org/GetStoreStocksWithCondition", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/")]
        public string GetStoreStocksWithCondition(string itemID, string showQuantityIsZero, string showPosition)
        {
            return (string)this.Invoke("GetStoreStocksWithCondition", new object[] { itemID, showQuantityIsZero, showPosition })[0];
        }

        [SoapDocumentMethod("http://tempuri.org/GetRequireStocks", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/")]
        public byte[] GetRequireStocks(string itemTypes, string items, ref string error)
        {
            // The current error value goes out because the parameter is ref; the reply's error
            // replaces it, and index 0 holds the returned byte array.
            object[] results = this.Invoke("GetRequireStocks", new object[] { itemTypes, items, error });
            error = (string)results[1];
            return (byte[])results[0];
        }
    }
}
