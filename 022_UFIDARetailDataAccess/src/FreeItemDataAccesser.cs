/*
 * Checks whether an item's free-gift setup is consistent by loading two result tables for the item
 * from a stored procedure and comparing their fchrFreeName values. GetFreeItemDataSet makes the
 * database call and turns any failure into null. CheckFreeItem treats null or incomplete results
 * as false.
 */
using System;
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using System.Data.SqlClient;

namespace UFIDA.Retail.DataAccess
{
    public class FreeItemDataAccesser
    {
        #region 检测买赠品是否合符条件

        public static bool CheckFreeItem(string itemID)
        {
            var objDataSet = GetFreeItemDataSet(itemID);
            // Anything other than exactly two tables, each with at least one row, fails the check.
            if (objDataSet == null || objDataSet.Tables.Count != 2 || objDataSet.Tables[0].Rows.Count == 0 || objDataSet.Tables[1].Rows.Count == 0)
            {
                return false;
            }

            var objItem1 = objDataSet.Tables[0];
            var objItem2 = objDataSet.Tables[1];
            // Returns true only if every name in the first table also occurs in the second. For
            // example, first {A,B} and second {A} stops at B with false. A DBNull name in the
            // first table becomes null through as, so it never equals the "" that ToString gives
            // in the second table.
            foreach (DataRow objRow1 in objItem1.Rows)
            {
                var strValue1 = objRow1["fchrFreeName"] as string;
                var IsExist = false;
                foreach (DataRow objRow2 in objItem2.Rows)
                {
                    var strValue2 = objRow2["fchrFreeName"].ToString();
                    if (strValue1 == strValue2)
                    {
                        IsExist = true;
                        break;
                    }
                }
                if (IsExist == false)
                {
                    return false;
                }
            }
            return true;
        }

        #endregion

        #region 得到买赠品信息

        /// <summary>
        /// 得到买赠品信息
        /// </summary>
        /// <param name="itemID"></param>
        /// <returns></returns>
        public static DataSet GetFreeItemDataSet(string itemID)
        {
            // A null or empty id skips the database and returns null, which CheckFreeItem reads as
            // false.
            if (itemID == null || itemID == string.Empty)
            {
                return null;
            }
            var spName = "sp_GetItemFree";
            var strConn = SysPara.GetString("SysConn");
            var prm = new SqlParameter("fchrItemID", SqlDbType.UniqueIdentifier);
            DataSet _Set;

            try
            {
                _Set = new DataSet();
                // A string that isn't a GUID throws here and, like database errors, is logged and
                // yields null.
                prm.Value = new Guid(itemID);
                // The result tables are named t1 and t2, in the order the procedure returns them.
                SqlAccess.FillDataset(strConn, spName, _Set, new[] { "t1", "t2" }, prm);

            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
                _Set = null;
            }

            return _Set;
        }

        #endregion
    }
}
