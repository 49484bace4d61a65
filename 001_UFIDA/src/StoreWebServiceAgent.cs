/*
 * Wraps calls to the WSStore web service proxy and turns any exception into a logged message and a
 * null return, so callers must check for null. GetItemStocks uses the proxy's default URL.
 * GetStockStocks points the proxy at one store's host and sets a 30-second timeout.
 */
using System;
using UFIDA.Retail.BackendSystem;
using UFIDA.Retail.Utility;


public class StoreWebServiceAgent
{
	public StoreWebServiceAgent()
	{
	}

    public string GetItemStocks(string storeID, string inXml)
    {
        WSStore webService = new WSStore();

        try
        {
            return webService.GetItemStocks(storeID, inXml);
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return null;
        }
    }

    public string GetStockStocks(string storeIPAddress, string itemID, string showQuantityIsZero, string showPosition)
    {
        WSStore webService = new WSStore();
        webService.Timeout = 30000;
        webService.Url = GetStoreWebServiceUrl(storeIPAddress);

        try
        {
            Tracer.WriteLine("查询"+"function:GetStockStocks" + ";itemID:" + itemID + ";showQuantityIsZero:" + showQuantityIsZero + ";showPosition:" + showPosition);
            string sRes = webService.GetStoreStocksWithCondition(itemID, showQuantityIsZero, showPosition);
            return sRes;
        }
        catch (Exception ex)
        {
            Tracer.WriteLine("查询过程中出现错误:"+ex.Message);
            Logger.WriteLine(ex.Message);
            return null;
        }
    }
    private string GetStoreWebServiceUrl(string ip)
    {
        string url = string.Format("http://{0}/StoreWS/StoreWebService.asmx", ip);
        return url;
    }
}
