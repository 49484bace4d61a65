/*
 * Reads every row of viewSettingtype through the connection string stored under "SysConn" and
 * returns it as a DataTable.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Management
{
    public class ParameterHelper
    {
        public static DataTable GetAllNode()
        {
            try
            {
                // Rows come back with the highest fchrorder first.
                string strSQL = @"select * from viewSettingtype order by fchrorder desc";
                string strConn = Common.SysPara.GetString("SysConn");
                DataTable dt = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(strConn, strSQL);
                return dt;
            }
            catch (Exception e)
            {
                // Any failure, including a missing connection string, is logged only as its
                // message, and the caller gets null, so callers must check for null.
                Logger.WriteLine(e.Message);
                return null;
            }
        }
    }
}
