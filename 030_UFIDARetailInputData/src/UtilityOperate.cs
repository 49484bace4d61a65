/*
 * Static helpers for bill entry that read item settings from the Item table, check bill dates
 * against closing dates and rename table columns from an XML mapping. Each query is built as SQL
 * text with string values passed through EscapeSql and run through SqlAccess on the system
 * connection string, and nothing is cached between calls. Rejected dates are reported to the user
 * with message boxes shown directly from here.
 */
using System;
using System.Text;
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.InputData;
using UFIDA.Retail.Business.Common;
using System.Xml;

namespace UFIDA.Retail.InputData
{
    public class UtilityOperate
    {
        /// <summary>
        /// 录入单据日期 是否 在结账日期前
        /// true 可以继续操作 false 不能继续操作
        /// </summary>
        /// <param name="billDate"></param>
        /// <returns></returns>
        public static bool BillDateOrCloseOffDateCompare(string billDate)
        {
            bool bResult = false;

            DateTime dtBillDate, closeOffBillDate;
            // Both dates are formatted with the system date format and parsed back, which drops
            // the time of day, so a bill on the close-off day with an earlier clock time still
            // counts as that day.
            DateTime retDate = Tools.GetDateTime(billDate);
            //会出现在结账日期相同时间是以前的，但会被当作是以后的情况
            dtBillDate = Tools.GetDateTime(retDate.ToString(SysPara.FormatDate()));
            //系统设置的结账日期
            closeOffBillDate = Tools.GetDateTime(SysPara.GetDateTime("CloseOffDate").ToString(SysPara.FormatDate()));
            //时间比较

            if (dtBillDate.CompareTo(closeOffBillDate) == 1)
            {
                bResult = true;
            }

            // Example: a bill dated on the close-off day gives CompareTo 0 and fails with a
            // warning showing the close-off date, while a bill dated the next day moves on to the
            // payment check.
            if (!bResult)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0121 + closeOffBillDate.ToString(SysPara.FormatDate()));
            }
            else
            {
                DateTime paymentCloseDate = DateTime.MinValue;
                // Only bills dated after the close-off date reach this second check; the call
                // fills paymentCloseDate, which is shown in the warning if the check fails.
                bResult = BusinessHelper.BillDateCompareToCheckSetoutDate(billDate, ref paymentCloseDate);
                if (!bResult)
                {
                    RetailMessageBox.ShowExclamation(
                    UFIDA_Retail_InputData.RES_STR_INFO_0167 + paymentCloseDate.ToString(SysPara.FormatDateTime()));
                }
            }

            return bResult;
        }

        /// <summary>
        /// 获取档案条码
        /// </summary>
        /// <param name="barCode"></param>
        /// <returns></returns>
        public static DataTable GetArchivesBarCodeData(string barCode)
        {
            // Returns Item rows for the barcode that have ftinItemModel = 1, with fixed
            // placeholder columns added: empty free-item and batch values, a null produce date,
            // money 0 and quantity 1. fbitFree casts the sum of the ten fbitFree flags to bit, so
            // it is 1 when any flag is set.
            StringBuilder strSql = new StringBuilder();
            strSql.Append("select fchrItemID,fchrItemName, fchrAddCode, fbitNoUsed, fchrItemTypeID,");
            strSql.Append("fchrBarCode,fbitDiscount, fbitSpecial, fbitValidDay, fintValidDays,fbitBatch,");
            strSql.Append("fchrUnitID,fchrItemCode, fchrUnitName, flotQuotePrice, fbitOTC, fchrLevel, fchrProducingArea, fchrSpec, ");
            strSql.Append("fchrItemCDef1,fchrItemCDef2,fchrItemCDef3,fchrItemCDef4,fchrItemCDef5,fchrItemCDef6,");
            strSql.Append("fchrItemCDef7,fchrItemCDef8,fchrItemCDef9,fchrItemCDef10,fchrItemCDef11,fchrItemCDef12,");
            strSql.Append("fchrItemCDef13,fchrItemCDef14,fchrItemCDef15,fchrItemCDef16, ");
            strSql.Append("fchrFree1='',fchrFree2='',fchrFree3='',fchrFree4='',fchrFree5='',");
            strSql.Append("fchrFree6='',fchrFree7='',fchrFree8='',fchrFree9='',fchrFree10='',fdtmProduceDate=null,fchrBatchCode='',");
            strSql.Append("Cast((select (Cast(fbitFree1 as tinyint)+ Cast(fbitFree2 as tinyint) + ");
            strSql.Append("Cast(fbitFree3 as tinyint)+ Cast(fbitFree4 as tinyint)+ ");
            strSql.Append("Cast(fbitFree5 as tinyint)+ Cast(fbitFree6 as tinyint)+");
            strSql.Append("Cast(fbitFree7 as tinyint)+ Cast(fbitFree8 as tinyint)+ ");
            strSql.Append("Cast(fbitFree9 as tinyint)+ Cast(fbitFree10 as tinyint))) AS bit)  AS fbitFree ,flotMoney=0.0,flotQuantity=1.0 ");
            strSql.AppendFormat(" FROM Item  Where  fchrBarCode='{0}' and ftinItemModel=1", EscapeSql(barCode));
            DataTable barCodeData = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql.ToString());
            return barCodeData;
        }

        /// <summary>
        /// 判断此商品"是否是否用批号管理"按钮是否被选中
        /// </summary>
        /// <param name="fchrItemID"></param>
        /// <returns></returns>
        public static bool JudgeIsBatch(string fchrItemID)
        {
            Boolean result = false;
            // Batch checking applies only when the ProductManageType system parameter is on;
            // otherwise the item is treated as non-batch without running a query.
            result = Tools.GetBoolSysPara("ProductManageType");
            if (!result)
            {
                return false;
            }
            string sql = string.Format("SELECT fbitBatch FROM Item WHERE fchrItemID='{0}'", EscapeSql(fchrItemID));
            DataTable table = new DataTable();
            table = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
            // The bit column's text is parsed with bool.Parse, so true is returned only when the
            // first row reads True.
            if (table.Rows.Count > 0 && bool.Parse(table.Rows[0][0].ToString()) == true)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// 判断此商品"是否有保质期管理"按钮是否被选中
        /// </summary>
        /// <param name="fchrItemID"></param>
        /// <returns></returns>
        public static bool JudgeIsValidDay(string fchrItemID)
        {
            bool bResult = false;
            string sql = string.Format("SELECT fbitValidDay FROM Item WHERE fchrItemID='{0}'", EscapeSql(fchrItemID));
            DataTable table = new DataTable();
            table = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
            // When no matching item exists, the result stays false.
            if (table.Rows.Count > 0)
            {
                bResult = Tools.GetBoolColumnValue(table.Rows[0][0]);
            }
            return bResult;
        }

        /// <summary>
        /// 判定商品档案中是否选择假分项
        /// </summary>
        /// <param name="strItemID">商品编码</param>
        /// <returns>是否选择假分项</returns>
        public static bool JudgeIsItemFree(string strItemID)
        {
            bool bFree = false;

            // Sums the ten fbitFree flags as an int, so an item with two flags set gives 2.
            string sql = string.Format(
 @"SELECT fchritemid,Cast((select (Cast(fbitFree1 as tinyint)+ Cast(fbitFree2 as tinyint) + Cast(fbitFree3 as tinyint)+
       Cast(fbitFree4 as tinyint)+
       Cast(fbitFree5 as tinyint)+ Cast(fbitFree6 as tinyint)+
       Cast(fbitFree7 as tinyint)+ Cast(fbitFree8 as tinyint)+
       Cast(fbitFree9 as tinyint)+ Cast(fbitFree10 as tinyint))) AS int) AS fbitFree 
  FROM item WHERE  fchrItemID='{0}'", EscapeSql(strItemID));
            DataTable table = new DataTable();
            table = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
            if ((table).Rows.Count > 0)
            {
                string fbitFree = Tools.GetStringColumnValue(table.Rows[0]["fbitFree"]);
                // Only the exact text 0 means the item has no free item; any other value, such as
                // 2, counts as having one.
                if (fbitFree == "0")
                {
                    bFree = false;
                }
                else
                {
                    bFree = true;
                }
            }
            return bFree;
        }

        public static bool IsNoUsedItem(string fchrItemID)
        {
            bool result = false;
            // An empty ID returns false without running a query.
            if (fchrItemID != "")
            {
                // Selects the item only when fbitNoUsed is 0 or null, so the result is true when
                // the item does not exist or is marked unused.
                string sqlForIsNoUsedItem = string.Format("select 1 from Item where fchrItemID='{0}' and IsNull(fbitNoUsed,0)=0", EscapeSql(fchrItemID));
                DataTable dtNoUsedItem = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlForIsNoUsedItem);

                if (dtNoUsedItem == null || dtNoUsedItem.Rows.Count == 0)
                {
                    result = true;
                }
            }

            return result;

        }

        /// <summary>
        /// 匹配列
        /// </summary>
        /// <param name="filePath"></param>
        /// <param name="fchrItemTable"></param>
        /// <returns></returns>
        public static DataTable MatchColumn(string filePath, DataTable fchrItemTable)
        {
            // Each Col element maps the column named by its AssignValue attribute to the name in
            // its Caption attribute; the attributes are dereferenced directly, so a Col without
            // AssignValue throws.
            XmlDocument document = new XmlDocument();
            // A null XmlResolver stops the loader from fetching external entities or DTDs.
            document.XmlResolver = null;
            document.Load(filePath);
            XmlNodeList nodeList = document.GetElementsByTagName("Col");
            foreach (XmlNode node in nodeList)
            {
                if (fchrItemTable.Columns.Contains(node.Attributes["AssignValue"].Value))
                {
                    // Renames in place, so the returned table is the same object that was passed
                    // in; renaming to a name already in the table throws DuplicateNameException.
                    fchrItemTable.Columns[node.Attributes["AssignValue"].Value].ColumnName = node.Attributes["Caption"].Value;
                }
            }
            return fchrItemTable;
        }

        /// <summary>
        /// Doubles single quotes so the value can sit inside a quoted SQL literal; null passes
        /// through unchanged.
        /// </summary>
        private static string EscapeSql(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }
    }
}
