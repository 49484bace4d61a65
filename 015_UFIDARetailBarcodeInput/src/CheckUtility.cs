using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Check
{
    /// <summary>
    /// Checks of the stock count (CheckSetout) that the count's input screens share.
    /// </summary>
    public static class CheckUtility
    {
        /// <summary>
        /// True when the item may be counted on the count with the given code: no count is named,
        /// the count names no items (it covers the whole stock), or the item is one of its lines.
        /// </summary>
        public static bool CheckRealStockInputItemRange(string fchrCheckSetoutCode, string fchrItemID, ref string strErrorMessage)
        {
            if (string.IsNullOrEmpty(fchrCheckSetoutCode))
            {
                return true;
            }
            string sql = "SELECT COUNT(*) AS fintLines, SUM(CASE WHEN CheckSetoutDetail.fchrItemID = @fchrItemID THEN 1 ELSE 0 END) AS fintItemLines"
                + " FROM CheckSetout INNER JOIN CheckSetoutDetail ON CheckSetout.fchrCheckSetoutID = CheckSetoutDetail.fchrCheckSetoutID"
                + " WHERE CheckSetout.fchrCode = @fchrCode";
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sql,
                new SqlParameter("@fchrItemID", fchrItemID ?? string.Empty), new SqlParameter("@fchrCode", fchrCheckSetoutCode));
            DataRow row = ds.Tables[0].Rows[0];
            return Tools.GetIntColumnValue(row["fintLines"]) == 0 || Tools.GetIntColumnValue(row["fintItemLines"]) > 0;
        }
    }
}
