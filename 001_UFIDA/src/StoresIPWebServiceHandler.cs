/*
 * A handler whose GetResult always throws. Its private helper runs procGetStoreIP for a list of
 * store IDs.
 */
using System;
using System.Data;
using UFIDA.Retail.BackendSystem;
using System.Web;
using System.Security.Cryptography;

public class StoresIPWebServiceHandler : WebServiceHandlerBase
{
    public StoresIPWebServiceHandler()
    {
    }

    public override string GetResult(string queryXml)
    {
        throw new Exception("The method or operation is not implemented.");
    }

    private DataSet GetStoreIPDataSet(string[] storeIDArray)
    {
        string storeIDs = DatabaseUtility.GetSqlCommaString(storeIDArray);
        // Doubling quotes keeps the joined list inside one SQL literal, so a'b is sent as a''b.
        if (storeIDs != null) storeIDs = storeIDs.Replace("'", "''");
        string sql = string.Format("exec procGetStoreIP @StoreIDs='{0}'", storeIDs);

        return DatabaseUtility.ExecuteDataSet(sql);
    }
}
