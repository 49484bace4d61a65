/*
 * Before the gathering or retail screen opens, one aggregate query counts the in-use settle styles
 * flagged as default and as cash. Unless both counts are nonzero, it warns the operator and
 * returns false.
 */
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 收款与零售界面共用的检查：打开界面前，结算方式中须有一个在用的默认结算方式和一个在用的现金结算方式
    /// （收款界面以默认结算方式预填应收金额，以现金结算方式找零）。
    /// </summary>
    public class CommonForRMOperator
    {
        /// <summary>
        /// 结算方式是否可用；不可用时提示操作员并返回 false
        /// </summary>
        public bool SettleStyleCheckable()
        {
            DataTable table = SqlAccess.ExecuteDataTable(SysPara.ConnectionString,
                "SELECT SUM(CASE WHEN fbitDefault=1 THEN 1 ELSE 0 END) AS fintDefault,SUM(CASE WHEN fbitCash=1 THEN 1 ELSE 0 END) AS fintCash FROM SettleStyle WITH(NOLOCK) WHERE fbitNoUsed=0");
            // A null table or a missing row is treated like a zero count, so a failed query also
            // keeps the screen from opening.
            if (table == null || table.Rows.Count == 0
                || Tools.GetIntColumnValue(table.Rows[0]["fintDefault"]) == 0 || Tools.GetIntColumnValue(table.Rows[0]["fintCash"]) == 0)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0110);
                return false;
            }
            return true;
        }
    }
}
