/*
 * Answers a stock query by choosing where to read stock from and returning it as serialized
 * DataSet bytes. GetResultByQueryString reads warehouse, item type, item and account filters from
 * a Query XML and looks the warehouse up in StoreDefine. If a store row exists and marks the store
 * online, GetStoreStocks reads the store's own database. Otherwise it tries the store's web
 * service when the store supports online access and answers a ping, and falls back to the back
 * system agent. With no store row, the agent picked by account ID is used directly. Failures
 * caught at the top come back through strError with a null result.
 */
using System;
using System.Web;
using UFIDA.Retail.Utility;
using System.Data;
using System.Xml;

public class RequireStocksWebServiceHandler : WebServiceHandlerBase
{
    public RequireStocksWebServiceHandler()    
    { }

    /// <summary>
    /// This override of the string contract always returns null; stock results come from
    /// GetResultByQueryString.
    /// </summary>
    public override string GetResult(string queryXml)
    {
        return null;
    }

    public byte[] GetResultByQueryString(string queryXml, ref string strError)
    {
        Tracer.WriteLine("开始查询要货商品信息。");
        Tracer.WriteLine(queryXml);

        XmlDocument xmlDoc = new XmlDocument();
        try
        {
            xmlDoc.LoadXml(queryXml);

            // All four elements are required: a missing one makes SelectSingleNode return null,
            // and the InnerText access then throws into the catch that sets strError.
            string storeWarehouse = xmlDoc.SelectSingleNode("Query/FilterWarehouse").InnerText;
            string strItemType = xmlDoc.SelectSingleNode("Query/FilterItemType").InnerText;
            string strItem = xmlDoc.SelectSingleNode("Query/FilterItem").InnerText;
            string accountID = xmlDoc.SelectSingleNode("Query/FilterAccountID").InnerText;

            // Single quotes in the warehouse code are doubled so the value stays inside the SQL
            // literal.
            string connectString = string.Format("SELECT fchrStoreDefineID,fchrAccountID, fbitSupportOnline,fchrIpAddress,fbitOnline FROM StoreDefine WHERE fchrWarehouseID='{0}'", storeWarehouse.Replace("'", "''"));
            // ExecuteDataSet returns null on a database error, so a failed lookup falls through to
            // the back system instead of reaching the catch.
            DataSet storeSet = DatabaseUtility.ExecuteDataSet(connectString);
            //1.是门店信息配置
            if (storeSet != null && storeSet.Tables.Count > 0 && storeSet.Tables[0].Rows.Count > 0)
            {
                return GetStoreStocks(storeSet, strItemType, strItem, accountID,storeWarehouse);
            }
            //2.非门店信息配置，调用后台的存储过程查询库存
            return GetBackSystemStocks(storeWarehouse, strItemType, strItem, accountID);
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            Tracer.WriteLine("要货查询失败：" + ex.Message);
            strError = ex.Message;
            return null;
        }
    }
    /// <summary>
    /// Only the first StoreDefine row is used when several stores share the warehouse. A DBNull in
    /// fbitOnline makes Convert.ToBoolean throw, and that exception propagates to the caller's
    /// catch.
    /// </summary>
    private byte[] GetStoreStocks(DataSet storeSet, string strItemType, string strItem, string strAccountID, string strWarehouse)
    {
        string storeID = storeSet.Tables[0].Rows[0]["fchrStoreDefineID"].ToString();
        string ipAddress = storeSet.Tables[0].Rows[0]["fchrIpAddress"].ToString();
        //后台门店
        bool isOnline = Convert.ToBoolean(storeSet.Tables[0].Rows[0]["fbitOnline"]);
        if (isOnline) //后台门店
        {
            return GetBackendStoreStocks(storeID, strItemType, strItem);
        }

        bool isSupportOnline = IsSupportOnline(storeSet, ipAddress);
        if (!isSupportOnline) //选择的门店配置为不支持O通讯，则查询后台库存
        {
            return GetBackSystemStocks(strWarehouse, strItemType, strItem, strAccountID);
        }
        //连接门店查询，失败时查询后台
        WSStore storeWs = new WSStore();
        storeWs.Timeout = 30000;
        storeWs.Url = string.Format("http://{0}/StoreWS/StoreWebService.asmx",
                                        ipAddress);
        try
        {
            Tracer.WriteLine("开始从门店查询要货库存..." + storeWs.Url);
            string error = string.Empty;
            byte[] result = storeWs.GetRequireStocks(strItemType, strItem, ref error);
            // A non-empty error from the store service routes to the back system; the store's
            // error text is only traced, not returned.
            if (!string.IsNullOrEmpty(error))
            {
                Tracer.WriteLine("从门店查询要货库存失败：" + error);
                return GetBackSystemStocks(strWarehouse, strItemType, strItem, strAccountID); //连接门店失败，则从后台查询
            }
            Tracer.WriteLine("从门店查询要货库存完成。");
            return result;
        }
        catch (Exception ex)
        {
            // This catch also receives exceptions thrown by the back system fallback inside the
            // try. In that case the back system is queried a second time, and a further exception
            // propagates to the caller.
            Tracer.WriteLine("从门店查询要货库存失败：" + ex.Message);
            return GetBackSystemStocks(strWarehouse, strItemType, strItem, strAccountID); //连接门店失败，则从后台查询
        }
    }

    /// <summary>
    /// 从后台门店查询要货库存
    /// </summary>
    /// <param name="storeID"></param>
    /// <param name="strItemType"></param>
    /// <param name="strItem"></param>
    /// <returns></returns>
    private byte[] GetBackendStoreStocks(string storeID, string strItemType, string strItem)
    {
        //获取后台门店数据库连接
        string connectliString = BackendStoreHelper.GetBackendStoreConnectionString(storeID);
        Tracer.WriteLine(string.Format("后台门店[{0}]数据库连接串已获取", storeID));
        // An empty connection string returns null without any error message.
        if (string.IsNullOrEmpty(connectliString))
        {
            return null;
        }
        try
        {
            Tracer.WriteLine(string.Format("商品[{0} 类型{1}", strItem, strItemType));
            //执行查询库存
            string spText = string.Format("exec procRequireStocks @itemTypeID='{0}', @itemID='{1}'",
                                          strItemType.Replace("'", "''"), strItem.Replace("'", "''"));
            // Passing the store's connection string overrides the back-office default. On failure
            // ExecuteDataSet returns null rather than throwing.
            DataSet data = DatabaseUtility.ExecuteDataSet(connectliString, spText);
            string err = string.Empty;
            // Any serialization error text left in err is discarded.
            return NetworkUtility.GetBytesFromDataSet(data, ref err);
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return null;
        }
    }
    private bool IsSupportOnline(DataSet storeSet, string ipAddress)
    {
        // The flag is compared as text, so only a boolean true ("True") passes. DBNull gives ""
        // and counts as unsupported.
        if (storeSet.Tables[0].Rows[0]["fbitSupportOnline"].ToString() != "True")
        {
            return false;
        }

        if (string.IsNullOrEmpty(ipAddress))
        {
            return false;
        }

        // Reachability is checked with a ping before the web service is tried.
        bool p = UFIDA.Retail.Utility.NetworkUtility.Ping(ipAddress);
        return p;
    }

    /// <summary>
    /// 从后台系统（非门店）查询要货库存
    /// </summary>
    /// <param name="strWarehouse">仓库编码</param>
    /// <param name="strItemType">商品类别编码</param>
    /// <param name="strItem">商品编码,支持单品/多品</param>
    /// <param name="accountID"></param>
    /// <returns></returns>
    private byte[] GetBackSystemStocks(string strWarehouse, string strItemType, string strItem, string accountID)
    {
        Tracer.WriteLine("开始从非门店仓库查询库存...");
        // The factory picks the agent from the account ID, and the three filters must be set
        // before GetResult runs. Exceptions from the agent propagate to the caller.
        RequireStocksBackSystemAgent backSystem = RequireStocksBackSystemAgentFactory.GetBackSystemAgent(accountID);
        backSystem.ItemTypes = strItemType;
        backSystem.Items = strItem;
        backSystem.Warehouse = strWarehouse;
        byte[] r = backSystem.GetResult();
        Tracer.WriteLine("从非门店仓库查询库存完成");
        return r;
    }

    private byte[] GetServerStocks(string storeID, string strItemType, string strItem, ref string strError)
    {

        XmlDocument xmlDoc = new XmlDocument();
        try
        {
            Tracer.WriteLine("开始从零售后台查询要货库存...");
            // A null storeID is formatted as an empty string, so the procedure receives
            // @storeID='', and the other filters have their quotes doubled. This call uses
            // @itemTypeCodes/@itemCodes, not the @itemTypeID/@itemID names used for store
            // databases.
            string SpText = string.Format("exec procRequireStocks @itemTypeCodes='{0}', @itemCodes='{1}', @storeID='{2}'", strItemType.Replace("'", "''"), strItem.Replace("'", "''"), storeID == null ? null : storeID.Replace("'", "''"));
            DataSet data = DatabaseUtility.ExecuteDataSet(SpText);
            Tracer.WriteLine("从零售后台查询要货库存完成");
            return NetworkUtility.GetBytesFromDataSet(data, ref strError);
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            Tracer.WriteLine("从零售后台查询要货库存失败:" + ex.Message);
            strError = ex.Message;
        }
        return null;
    }

}
