/*
 * Reads the database server's clock with SELECT GETDATE() on every access of ServerNow, so each
 * read is a separate database round trip.
 */
using System;
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 系统服务：数据库服务器的当前时间（促销活动的起止日期按它判断，不按本机时钟）
    /// </summary>
    public static class SystemService
    {
        public static DateTime ServerNow
        {
            get
            {
                return Tools.GetDateTime(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, "SELECT GETDATE()"));
            }
        }
    }
}
