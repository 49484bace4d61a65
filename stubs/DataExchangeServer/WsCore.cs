// Stand-in for the head office's data-exchange server (not in the tree): the web service WsCore.asmx of the
// head office application, which keeps the online service (GetResult) that WsCore.asmx answered and adds the
// exchange members the store calls through UFIDA.Retail.DataExchange.Agent. Each reads the server's licence
// as the program does (LicenseInfo.ReadLicenseInfo) and refuses with its error (but the look-up of a store's
// registration by its unique code, which the store validates next); the work is ExchangeServer's.
using System;
using System.Data;
using System.Web.Services;
using System.Web.Services.Protocols;
using UFIDA.Retail.DataExchange;
using UFIDA.Retail.DataExchange.Server;
using UFIDA.Retail.Utility;

[WebService(Namespace = "http://tempuri.org/")]
[WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
public class WsCore : OnlineStoreWS
{
    [WebMethod]
    public string ValidateUser(string userId, string regKey, bool useDataService, string uiCultureName)
    {
        string error = LicenceError();
        if (!string.IsNullOrEmpty(error))
            return "<Result pass=\"0\" desc=\"" + System.Security.SecurityElement.Escape(error) + "\"/>";
        return Run(() => new ExchangeServer().ValidateUser(userId, regKey));
    }

    [WebMethod]
    public bool GetRegisteInfo(string onlyCode, ref string userId, ref string regKey)
    {
        string id = userId, key = regKey;
        bool found = Run(() => new ExchangeServer().GetRegisteInfo(onlyCode, ref id, ref key));
        userId = id;
        regKey = key;
        return found;
    }

    [WebMethod]
    public bool GetRegisteInfos(string userName, string password, ref string message, ref DataSet ds)
    {
        string error = LicenceError();
        if (!string.IsNullOrEmpty(error))
        {
            message = error;
            return false;
        }
        string msg = message;
        DataSet stores = ds;
        bool found = Run(() => new ExchangeServer().GetRegisteInfos(userName, password, ref msg, ref stores));
        message = msg;
        ds = stores;
        return found;
    }

    [WebMethod]
    public void SetStoreInternetInfo(string userId, bool isInternet, bool isFixedIP, string requestMsg)
    {
        Refuse();
        Run(() => { new ExchangeServer().SetStoreInternetInfo(userId, isInternet, isFixedIP, requestMsg); return true; });
    }

    [WebMethod]
    public DataSet GetBackItemStocks(string storeId, ref string msg)
    {
        string error = LicenceError();
        if (!string.IsNullOrEmpty(error))
        {
            msg = error;
            return null;
        }
        string text = msg;
        DataSet ds = Run(() => new ExchangeServer().GetBackItemStocks(storeId, ref text));
        msg = text;
        return ds;
    }

    [WebMethod]
    public DataSet GetBackRetailVouch(string accountId, string storeId, string vouchType, ref string msg)
    {
        string error = LicenceError();
        if (!string.IsNullOrEmpty(error))
        {
            msg = error;
            return null;
        }
        string text = msg;
        DataSet ds = Run(() => new ExchangeServer().GetBackRetailVouch(accountId, storeId, vouchType, ref text));
        msg = text;
        return ds;
    }

    [WebMethod]
    public string GetServerVersion()
    {
        Refuse();
        return UFIDA.Retail.Common.ProductInformation.InnerVersion;
    }

    [WebMethod]
    public DateTime GetServerDateTime()
    {
        Refuse();
        return DateTime.Now;
    }

    [WebMethod]
    public string GetDataItemList(string userId, string regKey)
    {
        Refuse();
        return Run(() => new ExchangeServer().GetDataItemList(userId, regKey));
    }

    [WebMethod]
    public byte[] RequestData(string userId, string regKey, string itemName, bool requestAll, DateTime lastTime, bool compressed)
    {
        Refuse();
        return Run(() => new ExchangeServer().RequestData(userId, regKey, itemName, requestAll, lastTime, compressed));
    }

    [WebMethod]
    public string UploadData(string userId, string regKey, string itemName, byte[] data, bool compressed)
    {
        Refuse();
        return Run(() => new ExchangeServer().UploadData(userId, regKey, itemName, data, compressed));
    }

    [WebMethod]
    public string GetUploadStatus(string userId, string regKey, string itemName)
    {
        Refuse();
        return Run(() => new ExchangeServer().GetUploadStatus(userId, regKey, itemName));
    }

    /// <summary>The error of the server's licence read, empty when the licence lets the exchange run.</summary>
    private static string LicenceError()
    {
        string error;
        LicenseInfo.ReadLicenseInfo(out error);
        return error;
    }

    private static void Refuse()
    {
        string error = LicenceError();
        if (!string.IsNullOrEmpty(error))
            throw new SoapException(error, SoapException.ServerFaultCode);
    }

    /// <summary>Runs the work; a failure goes to the store as its text alone.</summary>
    private static T Run<T>(Func<T> work)
    {
        try
        {
            return work();
        }
        catch (Exception ex)
        {
            Logger.WriteLine("WsCore: " + ex);
            throw new SoapException(ex.Message, SoapException.ServerFaultCode);
        }
    }
}
