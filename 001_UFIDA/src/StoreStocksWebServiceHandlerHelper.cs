/*
 * Static database helpers for the store stock handlers. One runs procGetStoreStocks with a single
 * fixed ID, one selects an always-empty result from EinvoiceTokenInfo, and one lists a store's
 * adjacent warehouse IDs as a comma-separated string.
 */
using System;
using System.Data;
using System.Text;

/// <summary>
///StoreStocksWebServiceHandlerHelper 的摘要说明
/// </summary>
public class StoreStocksWebServiceHandlerHelper
{

    public static DataSet GetStoreStocksSchemaDataSet()
    {
        // The tripled quotes put quote characters inside the @StoreIDs and @ItemID values, so the
        // procedure receives the ID wrapped in single quotes, while @fchrStoreDefineID gets it
        // bare.
        string sqlCmdText = string.Format("exec procGetStoreStocks @StoreIDs='''00000000-1111-2222-4444-888888888888''',@ItemID='''00000000-1111-2222-4444-888888888888''',@fchrStoreDefineID='00000000-1111-2222-4444-888888888888'");
        return DatabaseUtility.ExecuteDataSet(sqlCmdText);
    }


    /// 获取电子发票凭证的信息
    public static DataSet GetEinvoiceSchemaDataSet()
    {
        // 1=2 is never true, so the DataSet carries the fchrValue column with no rows.
        string sqlCmdText = string.Format("select fchrValue from EinvoiceTokenInfo where 1=2");
        return DatabaseUtility.ExecuteDataSet(sqlCmdText);

    }
    /// 获取门店对应的虚拟总仓的库存中心
    /// 门店标示
    ///  周边门店ID数组 
    public static string GetWarehouseIDs(string storeID)
    {
        // Only adjacent store IDs that also exist as warehouse IDs are returned, and a null
        // storeID is treated as empty.
        string sqlCmdText = string.Format("select fchrAdjacentStoreID from AdjacentStore inner join Warehouse on AdjacentStore.fchrAdjacentStoreID = Warehouse.fchrWarehouseID where fchrStoreID = '{0}'", (storeID ?? string.Empty).Replace("'", "''"));
        DataTable dt = DatabaseUtility.ExecuteDataTable(sqlCmdText);
        StringBuilder idString = new StringBuilder();
        // Rows are joined with commas in result order, so rows A and B give A,B and no rows give
        // an empty string.
        foreach (DataRow row in dt.Rows)
        {
            if (idString.Length > 0)
            {
                idString.Append(",");
            }
            idString.Append(Convert.ToString(row["fchrAdjacentStoreID"]));
        }
        return idString.ToString();
    }





}
