/*
 * Builds one stock result set for a store's adjacent stores and returns it encoded through
 * NetworkUtility. GetResult reads MyFilter fields from the query XML and resolves the adjacent
 * store IDs. It loads their StoreDefine rows into dsStoreInfo and sorts each store into franchise
 * or direct lists by store type, leaving out stores flagged fbitOnline. It then merges stock from
 * three sources into dsStoreStocks: a local procedure for franchise stores, a back-system agent
 * for warehouses, and each flagged store's own database. Last it drops rows that fail the
 * free-item filters and sorts by store and item code. Because the lookups and lists are instance
 * fields, dsStoreInfo must be loaded and the lists filled before the queries run.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Threading;
using System.Xml;

using UFIDA.Retail.Utility;

/// <summary>
/// 云POS店存查询服务。
/// </summary>
public class StoreStocksWebServiceHandler : WebServiceHandlerBase
{
    #region 字段

    /// <summary>
    /// 离线门店(直营店)ID集合。
    /// </summary>
    private ArrayList alOfflineZYStoreID;

    /// <summary>
    /// 离线门店(加盟店)ID集合。
    /// </summary>
    private ArrayList alOfflineJMDStoreID;

    /// <summary>
    /// 在线门店ID集合。
    /// </summary>
    private ArrayList alOnlineStoreID;

    /// <summary>
    /// 门店库存信息。
    /// </summary>
    private DataSet dsStoreStocks;

    /// <summary>
    /// 门店信息。
    /// </summary>
    private DataSet dsStoreInfo;

    /// <summary>
    /// 正在查询的线程数量。
    /// </summary>
    private int queryThreadCount;

    /// <summary>
    /// 门店ID。
    /// </summary>
    private string storeID;

    /// <summary>
    /// 库存为零时是否显示。
    /// </summary>
    private string showQuantityIsZero;

    /// <summary>
    /// 是否显示货位。
    /// </summary>
    private string showPosition;

    /// <summary>
    /// 商品档案附加属性过滤条件
    /// </summary>
    private string fchrItemCDefFilter;

    #endregion

    #region 构造函数

    /// <summary>
    /// 构造函数。
    /// </summary>
    public StoreStocksWebServiceHandler()
    {
        // CheckStoreOnline appends to these lists and GetStoreStocksBackSystemArgs reads them, so
        // they must exist before GetResult runs.
        this.alOfflineJMDStoreID = new ArrayList();
        this.alOfflineZYStoreID = new ArrayList();
        this.alOnlineStoreID = new ArrayList();
    }

    #endregion

    #region 覆盖的方法

    /// <summary>
    /// 获取同周边门店在线查询的结果集。
    /// </summary>
    /// <param name="queryXml">查询条件。</param>
    /// <returns>查询结果(DataSet序列化成的String)。</returns>
    public override string GetResult(string queryXml)
    {
        Tracer.WriteLine("Online店存查询信息:" + queryXml);

        // 取得查询条件
        this.storeID = this.GetQueryFieldValue(queryXml, "fchrStoreID");
        // Stays null when the filter is absent; EscapeSql passes null through unchanged.
        this.showQuantityIsZero = this.GetQueryFieldValue(queryXml, "fintQuantityIsZero");
        this.showPosition = this.GetQueryFieldValue(queryXml, "showPosition");
        // A missing or empty showPosition defaults to "0" before it reaches the backend procedure.
        if (string.IsNullOrEmpty(this.showPosition))
        {
            this.showPosition = "0";
        }

        // Always a string, empty when no CDef filter has a value, so the later Replace calls on it
        // never see null.
        this.fchrItemCDefFilter = this.GetQueryFieldValuelike(queryXml,"fchrItemCDef");

        #region 组织查询结果数据集架构

        // This empty schema is the merge target; MissingSchemaAction.Ignore in the later merges
        // drops any source column it lacks.
        this.dsStoreStocks = StoreStocksWebServiceHandlerHelper.GetStoreStocksSchemaDataSet();

        #endregion

        #region 检查周边门店与在线状态

        string[] adjacentStores = GetAdjacentStoreIDArray(queryXml);
        // Null comes from the fallback lookup when it does not return exactly one table; an empty
        // array comes when none of the given IDs pass the AdjacentStore check.
        if ((adjacentStores == null) || (adjacentStores.Length == 0))
        {
            Tracer.WriteLine("没有指定周边门店，查询结束。");
            return NetworkUtility.EncodeDataSet(this.dsStoreStocks);
        }

        #endregion

        // Only stores with fbitUsed = 1 are loaded, and the lookup helpers below scan Tables[0] of
        // this set, so a store missing here is ignored everywhere.
        this.dsStoreInfo = this.GetStoresInfoDataSet(adjacentStores);

        if (this.dsStoreInfo == null)
        {
            Tracer.WriteLine("取得门店信息失败。");

            return NetworkUtility.EncodeDataSet(this.dsStoreStocks);
        }

        // Throws when fchrItemID is absent; this call is outside any try, so the exception leaves
        // GetResult.
        string itemIDs = this.GetItemIDs(queryXml);

        #region 检查门店在线状态

        Tracer.WriteLine("商品ID:" + itemIDs);
        // Fills the franchise and direct lists that QueryOfflineStore and QueryWarehouse read
        // next, so it must come first.
        CheckStoreOnline(adjacentStores);

        #endregion

        #region 查询离线门店

        // Only franchise stores are queried here; direct stores are reached through their
        // warehouses in QueryWarehouse.
        this.QueryOfflineStore(itemIDs);

        #endregion

        #region 查询仓库库存

        this.QueryWarehouse(queryXml);

        #endregion

        #region 查询后台门店库存

        // Resolves the adjacent stores again from the query, which repeats the AdjacentStore
        // checks.
        this.QueryBackendStore(queryXml);

        #endregion

        // Filtering runs after every merge, so the free-item conditions apply to rows from all
        // three sources.
        this.FilterFreeItems(queryXml);

        // Replaces the result table, so it must be the last change before encoding.
        this.SortResult();

        Tracer.WriteLine(this.dsStoreStocks.GetXml());

        string resultString = NetworkUtility.EncodeDataSet(this.dsStoreStocks);

        return resultString;
    }

    #endregion

    #region 私有方法

    /// <summary>
    /// 查询后台门店库存。
    /// </summary>
    /// <param name="queryXml"></param>
    private void QueryBackendStore(string queryXml)
    {
        Tracer.WriteLine("开始查询后台门店店存...");
        string[] adjacentStores = GetAdjacentStoreIDArray(queryXml);
        // Null comes back only for a null input; otherwise the list may be empty and the loop
        // simply does nothing.
        List<string> backendStores = GetBackendStoreList(adjacentStores);
        if (backendStores == null)
        {
            Tracer.WriteLine("正在查询后台门店的商品店存(0个后台门店)");
            return;
        }
        string itemIDs = this.GetItemIDs(queryXml);
        foreach (string storeID in backendStores)
        {
            // Each store uses its own connection; a null result (no connection string or a failed
            // call) is skipped, so one store cannot stop the others.
            DataSet ds = GetBackendStoreStocks(storeID, itemIDs, this.showPosition, this.fchrItemCDefFilter);
            if (ds != null)
            {
                this.dsStoreStocks.Merge(ds, true, MissingSchemaAction.Ignore);
            }
        }
        Tracer.WriteLine("后台门店店存查询完成。");
    }

    /// <summary>
    /// 取的后台门店店存
    /// </summary>
    /// <param name="storeID"></param>
    /// <param name="itemIDs"></param>
    /// <param name="showPosition"></param>
    /// <param name="fchrCDefFilter"></param>
    /// <returns></returns>
    private DataSet GetBackendStoreStocks(string storeID, string itemIDs, string showPosition, string fchrCDefFilter)
    {
        string connString = BackendStoreHelper.GetBackendStoreConnectionString(storeID);
        Tracer.WriteLine(string.Format("后台门店[{0}]数据库连接串已取得:{1}", storeID, !string.IsNullOrEmpty(connString)));
        // A store without a connection string contributes no rows.
        if (string.IsNullOrEmpty(connString))
            return null;

        try
        {
            string sqlFormatter = "exec procGetStoreStocks @itemIDs='{0}', @showQuantityIsZero='{1}', @showPosition='{2}', @fchrItemCDef='{3}'";
            // The four values feed procGetStoreStocks in order: item IDs, zero-quantity flag,
            // position flag and CDef filter.
            string execSql = string.Format(sqlFormatter, itemIDs.Replace("''", "''''"), EscapeSql(this.showQuantityIsZero), EscapeSql(showPosition), fchrCDefFilter.Replace("'","''")); ;

            DataSet ds = DatabaseUtility.ExecuteDataSet(connString, execSql);
            return ds;
        }
        catch (Exception e)
        {
            // Errors are logged and turned into null, which the caller treats as no rows.
            Logger.WriteLine(e.Message);
            return null;
        }
    }

    /// <summary>
    /// 将后台门店筛选出来
    /// </summary>
    /// <param name="adjacentStores"></param>
    /// <returns></returns>
    private List<string> GetBackendStoreList(string[] adjacentStores)
    {
        List<string> backendStores = new List<string>();
        if (adjacentStores == null)
        {
            return null;
        }
        foreach (string adjacentStore in adjacentStores)
        {
            // A store is kept only if it is in dsStoreInfo and its fbitOnline flag is true.
            if (IsStoreExists(adjacentStore))
            {
                bool isOnline = IsBackendStore(adjacentStore, dsStoreInfo);
                if (isOnline == true)
                {
                    backendStores.Add(adjacentStore);
                }
            }
        }
        return backendStores;
    }

    /// <summary>
    /// Returns true only when the first row matching the ID has a non-null fbitOnline that converts
    /// to true; an unknown store or DBNull gives false.
    /// </summary>
    private bool IsBackendStore(string storeID, DataSet dsStoreInfo)
    {
        string columnName = "fbitOnline";
        foreach (DataRow row in dsStoreInfo.Tables[0].Rows)
        {
            string onlineStoreID = row["fchrStoreDefineID"].ToString();
            if (storeID == onlineStoreID)
            {
                if (row[columnName] == DBNull.Value)
                {
                    return false;
                }
                bool isOnline = Convert.ToBoolean(row[columnName]);
                return isOnline;
            }
        }
        return false;
    }

    /// <summary>
    /// 对查询结果排序。
    /// </summary>
    private void SortResult()
    {
        // 获取查询结果表
        DataTable dtResult = this.dsStoreStocks.Tables[0];

        // 对查询结果进行排序(首要条件按fchrStoreCode排序，第二次条件按fchrItemCode排序)
        DataView v_b = new DataView(dtResult);
        // Ascending by store code, then by item code within each store.
        v_b.Sort = "fchrStoreCode, fchrItemCode";
        // ToTable keeps the original table name, so the replacement table is addressed like the
        // one it replaces.
        DataTable clone = v_b.ToTable(dtResult.TableName);

        // 将返回的数据Remove掉
        this.dsStoreStocks.Tables.Clear();

        // 将最初返回的重新加进去,但顺序已变
        this.dsStoreStocks.Tables.Add(clone);
    }

    /// <summary>
    /// Merges warehouse stock from the back-system agent for the account in fchrAccountID;
    /// exceptions are traced and logged, not rethrown.
    /// </summary>
    private void QueryWarehouse(string queryXml)
    {
        Tracer.WriteLine("查询后台业务系统仓库商品库存...");
        try
        {
            string strFchrAccountID = this.GetQueryFieldValue(queryXml, "fchrAccountID");
            BackSystemAgent backSystemAgent = BackSystemAgentFactory.GetBackSystemAgent(strFchrAccountID);

            if (backSystemAgent == null)
            {
                // Returning here skips the completion trace at the end of the method.
                return;
            }

            StoreStocksBackSystemArgs args = this.GetStoreStocksBackSystemArgs(queryXml);
            // With no warehouse IDs the agent is not called at all.
            if (string.IsNullOrEmpty(args.AdjacentStoreIDs))
            {
                Tracer.WriteLine("正在查询后台业务系统仓库商品库存(0个仓库)");
            }
            else
            {
                DataSet ds = backSystemAgent.GetStoreStocks(args);
                if (ds != null)
                {
                    // Renaming needs tables on both sides; the merge below still happens when it
                    // is skipped.
                    if (ds.Tables.Count > 0 && dsStoreInfo.Tables.Count > 0)
                    {
                        // When both sets carry fchrOrgCode, a warehouse row matches a store only
                        // if both the warehouse code and the organization code agree; otherwise
                        // the warehouse code alone decides.
                        if (ds.Tables[0].Columns.Contains("fchrOrgCode") && dsStoreInfo.Tables[0].Columns.Contains("fchrOrgCode")) // NC
                        {
                            foreach (DataRow row in ds.Tables[0].Rows)
                            {
                                foreach (DataRow infoRow in dsStoreInfo.Tables[0].Rows)
                                {
                                    if (row["fchrStoreCode"].ToString() == infoRow["fchrWhCode"].ToString() 
                                        && row["fchrOrgCode"].ToString() == infoRow["fchrOrgCode"].ToString())
                                    {
                                        // The warehouse row takes the store's code and name; for
                                        // example, a row for warehouse W01 matched to store S05 is
                                        // merged and sorted as S05.
                                        row["fchrStoreCode"] = infoRow["fchrStoreCode"];
                                        row["fchrStoreName"] = infoRow["fchrStoreName"];
                                    }
                                }
                            }
                        }
                        else 
                        {
                            foreach (DataRow row in ds.Tables[0].Rows)
                            {
                                foreach (DataRow infoRow in dsStoreInfo.Tables[0].Rows)
                                {
                                    if (row["fchrStoreCode"].ToString() == infoRow["fchrWhCode"].ToString())
                                    {
                                        row["fchrStoreCode"] = infoRow["fchrStoreCode"];
                                        row["fchrStoreName"] = infoRow["fchrStoreName"];
                                    }
                                }
                            }
                        }
                    }
                    this.dsStoreStocks.Merge(ds, true, MissingSchemaAction.Ignore);
                }
                else
                {
                    Tracer.WriteLine("查询后台业务系统仓库商品库存完成,仓库库存条数为0条。");
                }
            }
        }
        catch (Exception ex)
        {
            Tracer.WriteLine("查询后台业务系统仓库商品库存异常终了：" + ex.Message);
            Logger.WriteLine(ex.Message);
        }

        Tracer.WriteLine("查询后台业务系统仓库商品库存完成。");
    }

    private StoreStocksBackSystemArgs GetStoreStocksBackSystemArgs(string queryXml)
    {
        StoreStocksBackSystemArgs args = new StoreStocksBackSystemArgs();

        // 获取条件
        string fchrStoreID = this.GetQueryFieldValue(queryXml, "fchrStoreID");

        // OrgID is the fchrAccountID of the requesting store in StoreDefine.
        args.OrgID = GetOrgID(fchrStoreID);
        args.ItemIDs = this.GetQueryFieldValue(queryXml, "fchrItemID");
        args.ItemCDefs = this.fchrItemCDefFilter;
        args.ShowQuantityIsZero = this.GetQueryFieldValue(queryXml, "fintQuantityIsZero");
        args.ShowPosition = this.GetQueryFieldValue(queryXml, "showPosition");

        // Without an adjacent list in the query, the IDs are the requesting store's warehouses
        // plus the warehouse of each direct store, comma-joined; for example, "W1" with direct
        // stores on W2 and W3 gives "W1,W2,W3".
        if (string.IsNullOrEmpty(this.GetQueryFieldValue(queryXml, "fchrAdjacentStoreID")))
        {
            string warehousIDs = StoreStocksWebServiceHandlerHelper.GetWarehouseIDs(fchrStoreID);
            foreach (string offlineStoreID in this.alOfflineZYStoreID)
            {
                if (string.IsNullOrEmpty(warehousIDs))
                {
                    warehousIDs += this.GetStoreWarehouseID(offlineStoreID);
                }
                else
                {
                    warehousIDs = warehousIDs + "," + this.GetStoreWarehouseID(offlineStoreID);
                }
            }

            args.AdjacentStoreIDs = warehousIDs;
        }
        else
        {
            // With an adjacent list, franchise IDs are cut out of the raw XML text and each direct
            // store ID is swapped for its warehouse ID before the field is read again; for
            // example, "A,B,C" with B franchise and C on warehouse W9 becomes "A,W9".
            string xml = queryXml;
            foreach (string storeID in this.alOfflineJMDStoreID)
            {
                xml = xml.Replace(string.Format("{0},", storeID), "");
                xml = xml.Replace(string.Format(",{0},", storeID), "");
                xml = xml.Replace(string.Format(",{0}", storeID), "");
            }
            foreach (string storeID in this.alOfflineZYStoreID)
            {
                xml = xml.Replace(storeID, this.GetStoreWarehouseID(storeID));
            }

            args.AdjacentStoreIDs = this.GetQueryFieldValue(xml, "fchrAdjacentStoreID");
        }

        return args;
    }

    private string GetOrgID(string storeID)
    {
        // ExecuteScalar is called without a connection string, unlike the backend store queries.
        string sql = string.Format("select fchrAccountID from StoreDefine where fchrStoreDefineID='{0}'", EscapeSql(storeID));
        string ret = DatabaseUtility.ExecuteScalar(sql);
        return ret;
    }

    /// <summary>
    /// 按自由项过滤查询结果。
    /// </summary>
    /// <param name="queryXml"></param>
    private void FilterFreeItems(string queryXml)
    {
        // 检查参数
        if (dsStoreStocks == null)
        {
            return;
        }

        // 获取查询结果表
        if (dsStoreStocks.Tables.Count == 0)
        {
            return;
        }
        DataTable dtStoreStocks = dsStoreStocks.Tables[0];

        // 如果结果为空则直接返回
        if (dtStoreStocks.Rows.Count == 0)
        {
            return;
        }

        // 对自由项1~10进行处理
        int freeItemCount = 10;
        // Fields fchrFree1 to fchrFree10 are applied in turn, so a row must pass every free-item
        // filter that has a value.
        for (int i = 1; i <= freeItemCount; i++)
        {
            string freeItemValues = this.GetQueryFieldValue(queryXml, "fchrFree" + i.ToString());
            if (!string.IsNullOrEmpty(freeItemValues))
            {
                this.FilterFreeItem(i, freeItemValues, dtStoreStocks);
            }
        }
    }

    private void FilterFreeItem(int freeItemNumber, string freeItemValues, DataTable dtStoreStocks)
    {
        // 检查参数
        string columnName = "fchrFree" + freeItemNumber.ToString();
        // A filter on a column the result does not have is ignored.
        if (!dtStoreStocks.Columns.Contains(columnName))
        {
            return;
        }

        // 生成自由项值列表
        string[] freeItemArr = freeItemValues.Split(',');
        List<string> freeItemValueList = new List<string>();
        freeItemValueList.AddRange(freeItemArr);

        // 过滤行
        for (int i = dtStoreStocks.Rows.Count - 1; i >= 0; i--)
        {
            DataRow drStoreStocks = dtStoreStocks.Rows[i];
            if(drStoreStocks[columnName] != DBNull.Value)
            {
                string freeItemValue = drStoreStocks[columnName].ToString();
                if (freeItemValueList.Contains(freeItemValue))
                {
                    continue;
                }
            }

            dtStoreStocks.Rows.RemoveAt(i);
        }
    }

    /// <summary>
    /// 查询离线门店。
    /// </summary>
    /// <param name="itemIDs">见GetItemIDs方法说明。</param>
    private void QueryOfflineStore(string itemIDs)
    {
        Tracer.WriteLine(
            string.Format("正在查询离线门店的店存({0}个离线门店)...",
            this.alOfflineJMDStoreID.Count));
        if (this.alOfflineJMDStoreID.Count > 0)
        {
            // All franchise stores go to one procedure call, as a single comma string built by
            // GetOfflineStoreIDString.
            DataSet ds = this.GetOfflineStoreStocks(this.alOfflineJMDStoreID, itemIDs);
            if (ds != null)
            {
                dsStoreStocks.Merge(ds, true, MissingSchemaAction.Ignore);
            }
        }
        Tracer.WriteLine("查询离线门店的店存完成。");
    }

    /// <summary>
    /// 查询在线门店的商品店存。
    /// </summary>
    /// <param name="itemIDs"></param>
    private void QueryOnlineStore(string itemIDs)
    {
        Tracer.WriteLine(
            string.Format("正在查询在线门店的商品店存({0}个在线门店)...",
            this.alOnlineStoreID.Count));

        foreach (string storeID in this.alOnlineStoreID)
        {
            QueryOnlineStoreStocksArgs args = new QueryOnlineStoreStocksArgs();
            args.StoreID = storeID;
            args.ItemIDs = itemIDs;
            args.ShowQuantityIsZero = this.showQuantityIsZero;
            args.ShowPosition = this.showPosition;

            ParameterizedThreadStart ts = new ParameterizedThreadStart(QuerySingleOnlineStore);
            Thread t = new Thread(ts);
            t.Start(args);

            this.queryThreadCount++;
        }

        while (this.queryThreadCount > 0)
        {
            Thread.Sleep(100);
        }
        Tracer.WriteLine("查询在线门店的商品店存完成。");
    }

    private void QuerySingleOnlineStore(object args)
    {
        QueryOnlineStoreStocksArgs qArgs = args as QueryOnlineStoreStocksArgs;
        if (qArgs == null)
        {
            return;
        }

        string storeID = qArgs.StoreID;
        string itemIDs = qArgs.ItemIDs;
        string storeIP = this.GetStoreIP(storeID);
        string showQuantityIsZero = qArgs.ShowQuantityIsZero;
        string showPosition = qArgs.ShowPosition;

        DataSet dsOnlineStoreStocks = GetOnlineStoreStocks(storeIP, itemIDs, showQuantityIsZero, showPosition);

        //如果返回的集合存在且返回的行不为空,才合并
        bool isValid = this.IsDataValid(storeID.ToString(), dsOnlineStoreStocks);
        if (isValid)
        {
            lock (this.dsStoreStocks)
            {
                dsStoreStocks.Merge(dsOnlineStoreStocks, true, MissingSchemaAction.Ignore);
            }
        }
        else
        {
            lock (this.alOfflineJMDStoreID)
            {
                // 将定义为离线的门店加入离线门店列表
                if (this.IsJMD(storeID, dsStoreInfo))
                {
                    this.alOfflineJMDStoreID.Add(storeID);
                }
                else
                {
                    this.alOfflineZYStoreID.Add(storeID);
                }
            }
        }
        this.queryThreadCount--;
    }

    private bool IsDataValid(string storeID, DataSet dsOnlineStoreStocks)
    {
        if (dsOnlineStoreStocks == null || dsOnlineStoreStocks.Tables.Count != 1)
        {
            return false;
        }

        if (dsOnlineStoreStocks.Tables[0].Rows.Count == 0)
        {
            return true;
        }

        string dataStoreID = dsOnlineStoreStocks.Tables[0].Rows[0]["fchrStoreDefineID"].ToString();
        if (dataStoreID == storeID)
        {
            return true;
        }

        return false;
    }

    /// <summary>
    /// 检查门店在线状态。
    /// </summary>
    /// <param name="storeIDs"></param>
    private void CheckStoreOnline(string[] storeIDs)
    {
        Tracer.WriteLine("正在检查门店是否在线...");
        if(storeIDs == null)
        {
            return;
        }

        // IDs absent from dsStoreInfo are ignored; stores flagged fbitOnline are left for
        // QueryBackendStore, and the rest go into the franchise or direct list.
        foreach (string storeID in storeIDs)
        {
            if (IsStoreExists(storeID))
            {
                bool isBackendStore = IsBackendStore(storeID, dsStoreInfo);
                if (isBackendStore == true)
                {
                    Tracer.WriteLine("跳过后台门店:" + storeID);
                    continue;
                }
                if (this.IsJMD(storeID, this.dsStoreInfo))
                {
                    this.alOfflineJMDStoreID.Add(storeID);
                }
                else
                {
                    this.alOfflineZYStoreID.Add(storeID);
                }
            }
        }
    }

    /// <summary>
    /// 检查该门店所属公司是否是加盟店公司。
    /// </summary>
    /// <param name="storeID"></param>
    /// <param name="dsStoreInfo"></param>
    /// <returns></returns>
    private bool IsJMD(string storeID, DataSet dsStoreInfo)
    {
        // Types "01" and "03" count as direct stores and any other type as franchise; a store not
        // found also gives false.
        string strStoreDef = string.Format("fchrStoreDefineID='{0}'", storeID);
        DataRow[] drStore = dsStoreInfo.Tables[0].Select(strStoreDef);
        bool jmd = false;
        if (drStore != null && drStore.Length > 0)
        {
            if (drStore[0]["fchrStoreType"].ToString() != "01" && drStore[0]["fchrStoreType"].ToString() != "03")
            {
                jmd = true;
            }
            else
            {
                jmd = false;
            }
        }
        return jmd;
    }

    private bool IsStoreSupportOnline(string storeID, DataSet dsStoreInfo)
    {
        string columnName = "fbitSupportOnline";
        foreach (DataRow row in dsStoreInfo.Tables[0].Rows)
        {
            string localStoreID = row["fchrStoreDefineID"].ToString();
            if (storeID == localStoreID)
            {
                if (row[columnName] == DBNull.Value)
                {
                    return false;
                }
                bool isOnline = Convert.ToBoolean(row[columnName]);
                return isOnline;
            }
        }

        return false;
    }

    /// <summary>
    /// Linear scan of dsStoreInfo by fchrStoreDefineID; exact, case-sensitive match.
    /// </summary>
    private bool IsStoreExists(string storeID)
    {
        foreach (DataRow row in dsStoreInfo.Tables[0].Rows)
        {
            string localStoreID = row["fchrStoreDefineID"].ToString();
            if (storeID == localStoreID)
            {
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// 取门店IP地址。
    /// </summary>
    /// <param name="storeID"></param>
    /// <returns></returns>
    private string GetStoreIP(string storeID)
    {
        string columnName = "fchrIpAddress";
        foreach (DataRow row in dsStoreInfo.Tables[0].Rows)
        {
            string localStoreID = row["fchrStoreDefineID"].ToString();
            if (storeID == localStoreID)
            {
                if (row[columnName] == DBNull.Value)
                {
                    return null;
                }
                string ipAddress = row[columnName] as string;
                return ipAddress;
            }
        }
        return null;
    }

    private DataSet GetStoresInfoDataSet(string[] storeIDArray)
    {
        string storeSqlstr = DatabaseUtility.GetSqlCommaString(storeIDArray);
        // The left joins keep stores that have no matching warehouse or organization row, with
        // nulls in those columns.
        string commandText = "select fchrStoreDefineID,fchrStoreCode,fchrStoreName,fchrIpAddress,fbitSupportOnline,fbitOnline,fchrStoreType,Warehouse.fchrWarehouseID, Warehouse.fchrWhCode,Warehouse.fchrWhName,Organization.fchrOrgCode from StoreDefine left join Warehouse on StoreDefine.fchrAccountID=Warehouse.fchrAccountID and StoreDefine.fchrWarehouseID=Warehouse.fchrWarehouseID left join Organization on StoreDefine.fchrAccountID=Organization.fchrAccountID where fchrStoreDefineID in (" + storeSqlstr.Replace("''", "'") + ") and StoreDefine.fbitUsed = 1 ";
        return DatabaseUtility.ExecuteDataSet(commandText);
    }

    /// <summary>
    /// 取在线门店信息。
    /// </summary>
    /// <param name="storeIPAddess"></param>
    /// <param name="itemID"></param>
    /// <returns></returns>
    private DataSet GetOnlineStoreStocks(string storeIPAddess, string itemID, string showQuantityIsZero, string showPosition)
    {
        Tracer.WriteLine(string.Format("正在从IP为[{0}]的门店查询商品{1}的店存信息(线程ID:{2})...", storeIPAddess, itemID,Thread.CurrentThread.ManagedThreadId));
        if (storeIPAddess == null || storeIPAddess == string.Empty)
        {
            return null;
        }

        StoreWebServiceAgent agent = new StoreWebServiceAgent();
        string xml = agent.GetStockStocks(storeIPAddess, itemID, showQuantityIsZero, showPosition);
        if (xml == null)
        {
            Tracer.WriteLine(string.Format("从IP为[{0}]的门店查询失败(线程ID:{1})。", storeIPAddess,Thread.CurrentThread.ManagedThreadId));
            return null;
        }
        Tracer.WriteLine(string.Format("从IP为[{0}]的门店查询完成(线程ID:{1})。", storeIPAddess,Thread.CurrentThread.ManagedThreadId));

        DataSet ds = NetworkUtility.DecodeDataSet(xml);
        Tracer.WriteLine(ds.GetXml());
        return ds;
    }

    /// <summary>
    /// 用游标取离线门店信息,获取门店的连锁总部编码和门店后台数据库编码。离线网络门店查询
    /// </summary>
    /// <param name="alOfflineStoreID"></param>
    /// <param name="itemID"></param>
    /// <returns></returns>
    private DataSet GetOfflineStoreStocks(ArrayList alOfflineStoreID, string itemID)
    {
        try
        {
            string strOfflineStoreID = this.GetOfflineStoreIDString(alOfflineStoreID);
            string commandText = "exec procGetStoreStocks @StoreIDs='{0}',@ItemID='{1}',@fchrStoreDefineID='{2}',@isZero='{3}',@fchrItemCDef='{4}'";
            // Passes the franchise store IDs, item IDs, requesting store, zero-quantity flag and
            // CDef filter to procGetStoreStocks on the default connection.
            commandText = string.Format(commandText, strOfflineStoreID, itemID, EscapeSql(this.storeID), EscapeSql(this.showQuantityIsZero), this.fchrItemCDefFilter.Replace("'","''"));
            DataSet ds = DatabaseUtility.ExecuteDataSet(commandText);
            return ds;
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            return null;
        }
    }

    private string GetOfflineStoreIDString(ArrayList alOfflineStoreID)
    {
        string[] storeIDArray = (string[])alOfflineStoreID.ToArray(typeof(string));
        return DatabaseUtility.GetSqlCommaString(storeIDArray);
    }

    /// <summary>
    /// 获取商品ID集合。
    /// </summary>
    /// <param name="queryXml"></param>
    /// <returns>商品ID字符串(以逗号分隔,前后都有一个逗号)。</returns>
    private string GetItemIDs(string queryXml)
    {
        string itemIDXml = this.GetQueryFieldValue(queryXml, "fchrItemID");
        // Only a missing filter throws; an empty value still splits into one empty ID.
        if (itemIDXml == null)
        {
            throw new Exception("未取到商品ID参数。");
        }

        string[] itemID = itemIDXml.Split(',');
        itemIDXml = DatabaseUtility.GetSqlCommaString(itemID);
        return itemIDXml;
    }

    /// <summary>
    /// 检查门店是否在线。
    /// </summary>
    /// <param name="storeIPAddress"></param>
    /// <returns></returns>
    private bool IsStoreOnline(string storeIPAddress)
    {
        Tracer.WriteLine(string.Format("正在检查IP为{0}的门店是否在线...", storeIPAddress));
        if (storeIPAddress == null || storeIPAddress == string.Empty)
        {
            return false;
        }

        bool ret = NetworkUtility.Ping(storeIPAddress);
        Tracer.WriteLine(string.Format("IP为{0}的门店在线:{1}", storeIPAddress, ret ? "是" : "否"));
        return ret;
    }

    private string[] GetAdjacentStoreIDArray(string queryXml)
    {
        // 取周边门店
        string storeIDXml = this.GetQueryFieldValue(queryXml, "fchrAdjacentStoreID");

        //如果是门店端ajpx上传则会在xml中找到周边门店的ID，不存在则查Online的
        if (storeIDXml != null)
        {
            string[] allAdjacentStoreID = storeIDXml.Split(',');
            List<string> adjacentStoreIDxx = new List<string>();
            //取出总店ID
            string porStoreID = this.GetQueryFieldValue(queryXml, "fchrStoreID");
            StringBuilder sbCmdTxt = new StringBuilder();
            for (int i = 0; i < allAdjacentStoreID.Length; i++)
            {
                sbCmdTxt.Length = 0;
                sbCmdTxt.AppendFormat("SELECT '1' FROM AdjacentStore WHERE fchrStoreID='{0}' AND fchrAdjacentStoreID='{1}'", EscapeSql(porStoreID), EscapeSql(allAdjacentStoreID[i]));
                string result = DatabaseUtility.ExecuteScalar(sbCmdTxt.ToString());
                if (result == "1")
                {
                    adjacentStoreIDxx.Add(allAdjacentStoreID[i]);
                }
                else
                {
                    sbCmdTxt.Length = 0;
                    sbCmdTxt.AppendFormat("SELECT '1' FROM AdjacentStore WHERE fchrStoreID='{0}' AND fchrAdjacentStoreID='{1}'", EscapeSql(porStoreID), EscapeSql(allAdjacentStoreID[i].Substring(0, 2) + ("0000" + allAdjacentStoreID[i].Substring(6))));
                    result = DatabaseUtility.ExecuteScalar(sbCmdTxt.ToString());
                    if (result == "1")
                    {
                        adjacentStoreIDxx.Add(allAdjacentStoreID[i]);
                    }
                }
            }
            return adjacentStoreIDxx.ToArray();
        }
        // Without the field, every adjacent store returned by procGetAdjacentStore is used.
        return GetAllAdjacentStoreIDArray(queryXml);
    }

    private string[] GetAllAdjacentStoreIDArray(string queryXml)
    {
        string storeID = this.GetQueryFieldValue(queryXml, "fchrStoreID");

        // 取周边门店信息
        DataSet ds = this.GetAllAdjacentStoreDataSet(storeID);

        // 检查数据
        if (ds == null || ds.Tables.Count != 1)
        {
            return null;
        }

        // 组织门店ID数组
        ArrayList al = new ArrayList();
        foreach (DataRow dr in ds.Tables[0].Rows)
        {
            al.Add(dr["fchrStoreDefineID"].ToString());
        }
        string[] storeIDArray = (string[])al.ToArray(typeof(string));

        return storeIDArray;
    }

    private DataSet GetAllAdjacentStoreDataSet(string storeID)
    {
        // 执行存储过程
        string commandText = string.Format("exec procGetAdjacentStore @StoreID='{0}'", EscapeSql(storeID));
        return DatabaseUtility.ExecuteDataSet(commandText);
    }

    /// <summary>
    /// 转义SQL字符串中的单引号。
    /// </summary>
    /// <param name="value"></param>
    /// <returns></returns>
    private static string EscapeSql(string value)
    {
        if (value == null)
        {
            return null;
        }
        // Doubles each single quote, so "a'b" becomes "a''b" inside a SQL literal.
        return value.Replace("'", "''");
    }

    /// <summary>
    /// 按照给出字段名获取查询字段值。
    /// </summary>
    /// <param name="queryXml"></param>
    /// <param name="filedName"></param>
    /// <returns></returns>
    private string GetQueryFieldValue(string queryXml, string filedName)
    {
        // Parses the whole XML on every call and returns the Value of the first MyFilter whose
        // Field matches exactly, or null when none does; each MyFilter is expected to carry both
        // attributes.
        XmlDocument doc = new XmlDocument();
        doc.LoadXml(queryXml);
        XmlNodeList nodeList = doc.GetElementsByTagName("MyFilter");
        foreach (XmlNode node in nodeList)
        {
            if (node.Attributes["Field"].Value == filedName)
            {
                string fieldValue = node.Attributes["Value"].Value;
                return fieldValue;
            }
        }

        return null;
    }

    /// <summary>
    /// 按照给出字段名获取多个查询字段值。
    /// </summary>
    /// <param name="queryXml"></param>
    /// <param name="filedName"></param>
    /// <returns></returns>
    private string GetQueryFieldValuelike(string queryXml, string filedName)
    {
        XmlDocument doc = new XmlDocument();
        doc.LoadXml(queryXml);
        string fieldValue = "";
        string writeFieldValue = "";
        XmlNodeList nodeList = doc.GetElementsByTagName("MyFilter");
        foreach (XmlNode node in nodeList)
        {
            // Matches by substring, so any Field containing the name counts; empty values are
            // skipped and non-empty ones joined with " and ", for example " x=1 and y=2".
            if (node.Attributes["Field"].Value.IndexOf(filedName) != -1)
            {
                fieldValue = node.Attributes["Value"].Value;
                if (fieldValue != "")
                {
                    if (writeFieldValue == "")
                    {
                        // Doubled quotes are collapsed back to single ones before joining.
                        writeFieldValue = " " + fieldValue.Replace("''", "'");
                    }
                    else
                    {
                        writeFieldValue = writeFieldValue + " and " + fieldValue.Replace("''", "'");
                    }
                }
            }
        }
        return writeFieldValue;
    }

    private string GetStoreWarehouseID(string storeID)
    {
        foreach (DataRow row in dsStoreInfo.Tables[0].Rows)
        {
            string localStoreID = row["fchrStoreDefineID"].ToString();
            if (storeID == localStoreID)
            {
                // Empty string, not null, both for a null warehouse and for an unknown store.
                if (row["fchrWarehouseID"] == DBNull.Value)
                {
                    return string.Empty;
                }
                return row["fchrWarehouseID"].ToString();
            }
        }
        return string.Empty;
    }
    #endregion
}
