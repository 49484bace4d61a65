using System;
using System.Data;
using System.Net;
using System.Web.Services;
using System.Web.Services.Protocols;

namespace UFIDA.Retail.DataExchange
{
    /// <summary>
    /// The store's client of the head office's data exchange service at
    /// RemoteHost/DataExchangeWsNew/WsCore.asmx: the store's registration (unique code, account
    /// login, validation), the data item list, requests and uploads of data items, and the
    /// back-office stocks and documents. Every call goes through the proxy credentials when
    /// EnableProxy is set; a failed call throws the web service's exception to the caller.
    /// </summary>
    public class Agent
    {
        private const string ServicePath = "/DataExchangeWsNew/WsCore.asmx";

        private string remoteHost = string.Empty;
        private string regKey = string.Empty;
        private string id = string.Empty;
        private string uiCultureName = "zh-CN";
        private bool enableProxy;
        private string proxyDomain = string.Empty;
        private string proxyUser = string.Empty;
        private string proxyPwd = string.Empty;
        private int timeout = 100000;

        /// <summary>http://server:port of the head office.</summary>
        public string RemoteHost
        {
            get { return remoteHost; }
            set { remoteHost = value; }
        }

        public string RegKey
        {
            get { return regKey; }
            set { regKey = value; }
        }

        public string ID
        {
            get { return id; }
            set { id = value; }
        }

        public string UICultureName
        {
            get { return uiCultureName; }
            set { uiCultureName = value; }
        }

        public bool EnableProxy
        {
            get { return enableProxy; }
            set { enableProxy = value; }
        }

        public string ProxyDomain
        {
            get { return proxyDomain; }
            set { proxyDomain = value; }
        }

        public string ProxyUser
        {
            get { return proxyUser; }
            set { proxyUser = value; }
        }

        public string ProxyPwd
        {
            get { return proxyPwd; }
            set { proxyPwd = value; }
        }

        /// <summary>Milliseconds a call may take.</summary>
        public int Timeout
        {
            get { return timeout; }
            set { timeout = value; }
        }

        #region 注册

        /// <summary>
        /// Checks the store's registration. The answer is &lt;Result pass="1|0" desc="..."/&gt;.
        /// </summary>
        public string ValidateUser(string userId, string regKey, bool useDataService)
        {
            return CreateService().ValidateUser(userId, regKey, useDataService, uiCultureName);
        }

        /// <summary>
        /// The registration (user id and key) of the store with the unique code; false when the
        /// head office knows no such store.
        /// </summary>
        public bool GetRegisteInfo(string onlyCode, ref string userId, ref string regKey)
        {
            return CreateService().GetRegisteInfo(onlyCode, ref userId, ref regKey);
        }

        /// <summary>
        /// The stores an account may register (columns userId, regKey, onlyCode, fchrStoreName);
        /// userName and password come encrypted. A refusal gives false and its message.
        /// </summary>
        public bool GetRegisteInfos(string userName, string password, ref string message, ref DataSet ds)
        {
            return CreateService().GetRegisteInfos(userName, password, ref message, ref ds);
        }

        /// <summary>Tells the head office how the store reaches the network.</summary>
        public void SetStoreInternetInfo(string userId, bool isInternet, bool isFixedIP, string requestMsg)
        {
            CreateService().SetStoreInternetInfo(userId, isInternet, isFixedIP, requestMsg);
        }

        #endregion

        #region 总部数据

        /// <summary>The store's stocks as the back office holds them.</summary>
        public DataSet GetBackItemStocks(string storeId, ref string msg)
        {
            return CreateService().GetBackItemStocks(storeId, ref msg);
        }

        /// <summary>The store's pre-sale or credit documents of one type from the back office.</summary>
        public DataSet GetBackRetailVouch(string accountId, string storeId, string vouchType, ref string msg)
        {
            return CreateService().GetBackRetailVouch(accountId, storeId, vouchType, ref msg);
        }

        #endregion

        #region 数据交换

        /// <summary>The head office's version of the exchange.</summary>
        public string GetServerVersion()
        {
            return CreateService().GetServerVersion();
        }

        /// <summary>The head office's clock.</summary>
        public DateTime GetServerDateTime()
        {
            return CreateService().GetServerDateTime();
        }

        /// <summary>The store's data items: &lt;DataItems&gt;&lt;DataItem Name Title AccessMode .../&gt;...</summary>
        public string GetDataItemList(string userId, string regKey)
        {
            return CreateService().GetDataItemList(userId, regKey);
        }

        /// <summary>
        /// The data of one download item since lastTime (all of it when requestAll), as DataSet
        /// XML, GZip-compressed when compressed.
        /// </summary>
        public byte[] RequestData(string userId, string regKey, string itemName, bool requestAll, DateTime lastTime, bool compressed)
        {
            return CreateService().RequestData(userId, regKey, itemName, requestAll, lastTime, compressed);
        }

        /// <summary>Sends the data of one upload item (DataSet XML); the answer is the head office's status text.</summary>
        public string UploadData(string userId, string regKey, string itemName, byte[] data, bool compressed)
        {
            return CreateService().UploadData(userId, regKey, itemName, data, compressed);
        }

        /// <summary>The head office's status of an item the store uploaded earlier.</summary>
        public string GetUploadStatus(string userId, string regKey, string itemName)
        {
            return CreateService().GetUploadStatus(userId, regKey, itemName);
        }

        #endregion

        private WsCoreService CreateService()
        {
            WsCoreService service = new WsCoreService();
            service.Url = remoteHost.TrimEnd('/') + ServicePath;
            service.Timeout = timeout;
            if (enableProxy)
            {
                service.Proxy = WebRequest.DefaultWebProxy;
                service.Proxy.Credentials = new NetworkCredential(proxyUser, proxyPwd, proxyDomain);
            }
            return service;
        }

        /// <summary>
        /// The SOAP client of WsCore.asmx; each method of Agent is the web method of the same name.
        /// </summary>
        [WebServiceBinding(Name = "WsCoreSoap", Namespace = Ns)]
        private class WsCoreService : SoapHttpClientProtocol
        {
            private const string Ns = "http://tempuri.org/";

            [SoapDocumentMethod(Ns + "ValidateUser", RequestNamespace = Ns, ResponseNamespace = Ns)]
            public string ValidateUser(string userId, string regKey, bool useDataService, string uiCultureName)
            {
                return (string)Invoke("ValidateUser", new object[] { userId, regKey, useDataService, uiCultureName })[0];
            }

            [SoapDocumentMethod(Ns + "GetRegisteInfo", RequestNamespace = Ns, ResponseNamespace = Ns)]
            public bool GetRegisteInfo(string onlyCode, ref string userId, ref string regKey)
            {
                object[] results = Invoke("GetRegisteInfo", new object[] { onlyCode, userId, regKey });
                userId = (string)results[1];
                regKey = (string)results[2];
                return (bool)results[0];
            }

            [SoapDocumentMethod(Ns + "GetRegisteInfos", RequestNamespace = Ns, ResponseNamespace = Ns)]
            public bool GetRegisteInfos(string userName, string password, ref string message, ref DataSet ds)
            {
                object[] results = Invoke("GetRegisteInfos", new object[] { userName, password, message, ds });
                message = (string)results[1];
                ds = (DataSet)results[2];
                return (bool)results[0];
            }

            [SoapDocumentMethod(Ns + "SetStoreInternetInfo", RequestNamespace = Ns, ResponseNamespace = Ns)]
            public void SetStoreInternetInfo(string userId, bool isInternet, bool isFixedIP, string requestMsg)
            {
                Invoke("SetStoreInternetInfo", new object[] { userId, isInternet, isFixedIP, requestMsg });
            }

            [SoapDocumentMethod(Ns + "GetBackItemStocks", RequestNamespace = Ns, ResponseNamespace = Ns)]
            public DataSet GetBackItemStocks(string storeId, ref string msg)
            {
                object[] results = Invoke("GetBackItemStocks", new object[] { storeId, msg });
                msg = (string)results[1];
                return (DataSet)results[0];
            }

            [SoapDocumentMethod(Ns + "GetBackRetailVouch", RequestNamespace = Ns, ResponseNamespace = Ns)]
            public DataSet GetBackRetailVouch(string accountId, string storeId, string vouchType, ref string msg)
            {
                object[] results = Invoke("GetBackRetailVouch", new object[] { accountId, storeId, vouchType, msg });
                msg = (string)results[1];
                return (DataSet)results[0];
            }

            [SoapDocumentMethod(Ns + "GetServerVersion", RequestNamespace = Ns, ResponseNamespace = Ns)]
            public string GetServerVersion()
            {
                return (string)Invoke("GetServerVersion", new object[0])[0];
            }

            [SoapDocumentMethod(Ns + "GetServerDateTime", RequestNamespace = Ns, ResponseNamespace = Ns)]
            public DateTime GetServerDateTime()
            {
                return (DateTime)Invoke("GetServerDateTime", new object[0])[0];
            }

            [SoapDocumentMethod(Ns + "GetDataItemList", RequestNamespace = Ns, ResponseNamespace = Ns)]
            public string GetDataItemList(string userId, string regKey)
            {
                return (string)Invoke("GetDataItemList", new object[] { userId, regKey })[0];
            }

            [SoapDocumentMethod(Ns + "RequestData", RequestNamespace = Ns, ResponseNamespace = Ns)]
            public byte[] RequestData(string userId, string regKey, string itemName, bool requestAll, DateTime lastTime, bool compressed)
            {
                return (byte[])Invoke("RequestData", new object[] { userId, regKey, itemName, requestAll, lastTime, compressed })[0];
            }

            [SoapDocumentMethod(Ns + "UploadData", RequestNamespace = Ns, ResponseNamespace = Ns)]
            public string UploadData(string userId, string regKey, string itemName, byte[] data, bool compressed)
            {
                return (string)Invoke("UploadData", new object[] { userId, regKey, itemName, data, compressed })[0];
            }

            [SoapDocumentMethod(Ns + "GetUploadStatus", RequestNamespace = Ns, ResponseNamespace = Ns)]
            public string GetUploadStatus(string userId, string regKey, string itemName)
            {
                return (string)Invoke("GetUploadStatus", new object[] { userId, regKey, itemName })[0];
            }
        }
    }
}
