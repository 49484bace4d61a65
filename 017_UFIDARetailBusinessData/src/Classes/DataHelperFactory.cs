/*
 * Chooses the data helper for the current voucher session type, either read from the VouchSession
 * table or passed in directly. The helper is then used through the IRepaireDataHelper interface.
 */
using System;
using System.Data;
using UFIDA.Retail.Business.Data.Classes;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using VouchSession = UFIDA.Retail.Business.Session.VouchSession;

namespace UFIDA.Retail.Business.Data.Classes
{
    /// <summary>
    /// 数据帮助类工厂
    /// </summary>
    public class DataHelperFactory
    {
        /// <summary>
        /// 获取默认的数据对象操作帮助类
        /// </summary>
        /// <returns></returns>
        public static IRepaireDataHelper GetDataHelper()
        {
            // SaleRetail is the fallback when the session type cannot be settled from the table.
            VouchSession.VouchDataType vouchType = VouchSession.VouchDataType.SaleRetail;
            string strSQL = " SELECT fintType FROM VouchSession WITH(NOLOCK) WHERE fintType <> 3";
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);
            // Only when exactly one session row with fintType other than 3 exists is its type
            // used; zero rows or several rows keep SaleRetail.
            if (dt != null && dt.Rows.Count == 1)
            {
                // The integer is cast to the enum without validation, so an unknown value ends up
                // in the default branch below and throws.
                vouchType = (VouchSession.VouchDataType)Tools.GetIntColumnValue(dt.Rows[0]["fintType"]);
            }
            return GetDataHelper(vouchType);
        }

        /// <summary>
        /// 按类型获取数据对象操作帮助类
        /// </summary>
        public static IRepaireDataHelper GetDataHelper(VouchSession.VouchDataType vouchType)
        {
            // Only Gathering, OweGathering and SaleRetail have helpers; any other type throws with
            // the resource message.
            switch (vouchType)
            {
                case VouchSession.VouchDataType.Gathering:
                    return new GatheringDataHelper();
                case VouchSession.VouchDataType.OweGathering:
                    return new OweGatheringDataHelper();
                case VouchSession.VouchDataType.SaleRetail:
                    return new RetailDataHelper();
                default:
                    throw new Exception(UFIDA_Retail_Business_Data.RES_STR_INFO_0004);
            }
        }
    }
}
