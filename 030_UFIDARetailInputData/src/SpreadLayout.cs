/*
 * Regroups a flat report's rows into a spread table in which each row's quantity is also split
 * into extra columns by free-item category. GetSpreadDataSource first checks three things: the
 * free-item field name (read once from UserDefine), the quantity setting and the item-ID setting.
 * It then clones the source schema, adds one Double column for each report field the source lacks,
 * and has FillData walk the source rows. For each row, GetSpreadDataRow finds or adds the target
 * row and MergeDataRow copies the grouping values and adds up the measures. Spread column names
 * made of code^value parts joined by '&' tie a column to a free value, and the items belonging to
 * each part are loaded from ItemAllotAnalysis and cached in htFreeField.
 */
using System;
using System.Collections.Generic;
using UFIDA.Retail.Report;
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using System.Collections;
using System.Diagnostics;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// Instances keep caches (field names, item lists, timings) across calls, so reusing one
    /// instance avoids repeating the database lookups.
    /// </summary>
    public class SpreadLayout
    {
        /// <summary>
        /// Lazily loaded free-item field name, where null means not loaded yet;
        /// GetFreeFieldItemIDList reads this field directly and relies on GetSpreadFreeFieldName
        /// having run first.
        /// </summary>
        private String spreadFreeFieldName;
        /// <summary>
        /// Lazily loaded display name of the free item, used in the warning shown when the source
        /// lacks the free-item column.
        /// </summary>
        private String spreadFreeItemName;
        /// <summary>
        /// Returns null to show nothing, the original data set when no free-item field is defined
        /// or merging throws, or otherwise a new data set holding only the spread table.
        /// </summary>
        public DataSet GetSpreadDataSource(object sender, ReportEventArgs e)
        {
            if (e.DataSource == null || e.DataSource.Tables.Count == 0)
            {
                return null;
            }

            DataTable dtSource = e.DataSource.Tables[0];
            // 查询假分项字段名
            String fieldName = GetSpreadFreeFieldName();
            // No UserDefine row with extend type 1 yields null, so the report is shown unchanged;
            // a failed query yields an empty string instead, which carries on to the column check
            // below.
            if (fieldName == null)
            {
                return e.DataSource;
            }

            // 如果假分项所有商品类别中的分项都没有选断
            if (!dtSource.Columns.Contains(fieldName))
            {
                // The source lacks the free-item column, so there is nothing to split by; warn
                // with the item name when one is known and return no data.
                String itemName = GetSpreadFreeItemName();
                if (!string.IsNullOrEmpty(itemName))
                {
                    String info = String.Format(UFIDA_Retail_InputData.RES_STR_INFO_0099, itemName);
                    RetailMessageBox.ShowWarning(info);
                }
                return null;
            }

            //// 查询数量字段名
            String quantityField = GetQuantityFieldName(e);
            // Quantity and item ID are required because MergeDataRow indexes rows by both names
            // without checking them.
            if (quantityField == null || quantityField.Length == 0)
            {
                return null;
            }

            // 查询商品编码字段名
            String itemIDField = GetItemIDFieldName(e);
            if (string.IsNullOrEmpty(itemIDField))
            {
                return null;
            }

            // 创建主从报表的从表的结构
            DataTable dtSpread = CreateSpreadTable(dtSource, e.ReportFields);

            // Null only when the free-item field name is null or empty.
            if (dtSpread == null)
            {
                return null;
            }
            // Any failure while merging is logged, and the unsplit source is returned instead of a
            // partly filled table.
            try
            {
                // 把主表的数据分摊到从表中
                FillData(dtSpread, dtSource, e);
                // Runs after every row has been merged, so that only final totals near zero are
                // blanked.
                ClearTable(dtSpread);
                
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                return e.DataSource;
            }
            // dtSpread comes from Clone and belongs to no DataSet, so it can be added to the new
            // one.
            return new DataSet { Tables = { dtSpread } };
        }

        /// <summary>
        /// Caches fchrItemName the same way GetSpreadFreeFieldName caches the field name; on a
        /// query failure it returns an empty string without caching, so the next call queries
        /// again.
        /// </summary>
        private String GetSpreadFreeItemName()
        {
            if (spreadFreeItemName == null)
            {
                String strSql = "select fchrItemName from dbo.UserDefine where ftinExtendType = 1";
                try
                {
                    spreadFreeItemName = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql) as string;
                }
                catch (Exception ex)
                {
                    Logger.WriteLine(ex.Message);
                    return string.Empty;
                }
            }
            return spreadFreeItemName;
        }

        /// <summary>
        /// 把值为0的字段置为空
        /// </summary>
        /// <param name="dtSpread"></param>
        private void ClearTable(DataTable dtSpread)
        {
            // A double cell holding something like 5.5E-17, left over from floating-point sums,
            // counts as zero and becomes DBNull so the report shows a blank instead of 0; cells in
            // non-double columns are left untouched.
            foreach (DataRow row in dtSpread.Rows)
            {
                foreach (DataColumn column in dtSpread.Columns)
                {
                    if (column.DataType == typeof(double))
                    {
                        if (row[column] != DBNull.Value && Math.Abs(Convert.ToDouble(row[column])) < 1E-10)
                        {
                            row[column] = DBNull.Value;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Milliseconds spent in MergeDataRow for each source row; entries are appended on every
        /// FillData call and this class never clears them.
        /// </summary>
        private List<double> timeList = new List<double>();

        /// <summary>
        /// 把主表的数据分摊到从表中
        /// </summary>
        /// <param name="dtSpread">从表</param>
        /// <param name="dtSource">主表</param>
        /// <param name="e"></param>
        private void FillData(DataTable dtSpread, DataTable dtSource, ReportEventArgs e)
        {
            // Source rows are processed in order, and each one either opens a new spread row or
            // adds into an existing one, giving one spread row per distinct combination of the
            // non-summed columns.
            foreach (DataRow drSource in dtSource.Rows)
            {
                Stopwatch watch = new Stopwatch();

                DataRow drSpread = GetSpreadDataRow(dtSpread, drSource, e);

                // The stopwatch starts after the row lookup, so the recorded time covers only the
                // merge.
                watch.Start();

                MergeDataRow(dtSpread, drSpread, drSource, e);
                watch.Stop();
                timeList.Add(watch.Elapsed.TotalMilliseconds);
            }
        }


        /// <summary>
        /// 获取从表数据行
        /// </summary>
        /// <param name="dtSpread"></param>
        /// <param name="drSource">主表行（当前行）</param>
        /// <param name="e"></param>
        /// <returns></returns>
        private DataRow GetSpreadDataRow(DataTable dtSpread, DataRow drSource, ReportEventArgs e)
        {
            // Field names are read again from the configuration on every call, which means once
            // per source row.
            String quantityFieldName = GetQuantityFieldName(e);
            String moneyFieldName = GetMoneyFieldName(e);
            String itemIDFieldName = GetItemIDFieldName(e);
            String discountFieldName = GetDiscountFieldName(e);
            String accountReceivableFieldName = GetAccountReceivableFieldName(e);
            String freeFieldName = GetSpreadFreeFieldName();
            DataRow drSpread = null;

            // 遍历从表中行作判断
            foreach (DataRow drTemp in dtSpread.Rows)
            {
                // 是否附加的一行所有字段值都相同
                Boolean bFindRow = true;
                // Two rows match when every source column is equal except the summed ones, the
                // free-item column and the item ID; because item ID is excluded, different items
                // with otherwise equal values share one row.
                foreach (DataColumn c in drSource.Table.Columns)
                {
                    String columnName = c.ColumnName;
                    // Equals against a null field name returns false, so a measure that is not
                    // configured excludes no column; cell values compare with object Equals, under
                    // which DBNull equals DBNull.
                    if (!columnName.Equals(quantityFieldName, StringComparison.InvariantCultureIgnoreCase) &&
                        !columnName.Equals(moneyFieldName, StringComparison.InvariantCultureIgnoreCase) &&
                        !columnName.Equals(discountFieldName, StringComparison.InvariantCultureIgnoreCase) &&
                        !columnName.Equals(accountReceivableFieldName, StringComparison.InvariantCultureIgnoreCase) &&
                        !columnName.Equals(freeFieldName, StringComparison.InvariantCultureIgnoreCase) &&
                        !columnName.Equals(itemIDFieldName, StringComparison.InvariantCultureIgnoreCase) &&
                        (!drTemp[columnName].Equals(drSource[columnName])))
                    {
                        bFindRow = false;
                        break;
                    }
                }

                // 找到需要附加的行
                if (bFindRow)
                {
                    // The loop has no break, so if several rows match, the last one found is used.
                    drSpread = drTemp;
                }
            }

            // 如果不存在就创建一行
            if (drSpread == null)
            {
                // The new row starts with DBNull in every column, and MergeDataRow then fills the
                // grouping columns that later rows are compared against.
                drSpread = dtSpread.NewRow();
                dtSpread.Rows.Add(drSpread);

            }
            return drSpread;
        }

        /// <summary>
        /// 合并数据
        /// </summary>
        /// <param name="dtSpread">从表</param>
        /// <param name="drSpread">从表行（当前行）</param>
        /// <param name="drSource">主表行（当前行）</param>
        /// <param name="e"></param>
        private void MergeDataRow(DataTable dtSpread, DataRow drSpread, DataRow drSource, ReportEventArgs e)
        {
            String quantityFieldName = GetQuantityFieldName(e);
            String moneyFieldName = GetMoneyFieldName(e);
            String discountFieldName = GetDiscountFieldName(e);
            String accountReceivableFieldName = GetAccountReceivableFieldName(e);
            String freeFieldName = GetSpreadFreeFieldName();
            String itemIDFieldName = GetItemIDFieldName(e);

            // Copies the grouping values, which are already equal for a matched row and are set
            // here for a new one; because the summed, free-item and item-ID columns are skipped,
            // the spread row's item-ID and free-item cells stay DBNull.
            foreach (DataColumn c in drSource.Table.Columns)
            {
                String columnName = c.ColumnName;
                if (columnName.Equals(freeFieldName, StringComparison.InvariantCultureIgnoreCase) ||
                    columnName.Equals(quantityFieldName, StringComparison.InvariantCultureIgnoreCase) ||
                    columnName.Equals(moneyFieldName, StringComparison.InvariantCultureIgnoreCase) ||
                    columnName.Equals(discountFieldName, StringComparison.InvariantCultureIgnoreCase) ||
                    columnName.Equals(accountReceivableFieldName, StringComparison.InvariantCultureIgnoreCase) ||
                    columnName.Equals(itemIDFieldName, StringComparison.InvariantCultureIgnoreCase))
                {
                    continue;
                }
                drSpread[c.ColumnName] = drSource[c.ColumnName];
            }
            #region 设置数量,金额,折扣 按照假分项类别进行分类统计

            // 判断商品是不是有假分项
            String itemID = drSource[itemIDFieldName].ToString();
            // The as cast gives null for DBNull or non-string values, and a null free value
            // matches no spread column.
            String freeFieldValue = drSource[freeFieldName] as String;

            DataColumn spreadColumn = FindSpreadColumn(dtSpread, itemID, freeFieldValue);

            // 初始的值
            double oldQuantity = Tools.GetDblColumnValue(drSpread[quantityFieldName]);

            // 增加的值
            double addedQuantity = Tools.GetDblColumnValue(drSource[quantityFieldName]);

            // Only quantity is split into a category column; when no category matches, the
            // quantity still goes into the total below.
            if (spreadColumn != null)
            {
                double spread = Tools.GetDblColumnValue(drSpread[spreadColumn]);
                drSpread[spreadColumn] = spread + addedQuantity;
            }


            // Example: a spread row holding 3 merged with a source row holding 2 becomes 5, and
            // the matched category column also gains 2.
            drSpread[quantityFieldName] = oldQuantity + addedQuantity;

            SumColumn(drSpread, drSource, moneyFieldName);
            SumColumn(drSpread, drSource, discountFieldName);
            SumColumn(drSpread, drSource, accountReceivableFieldName);
            #endregion
        }
        /// <summary>
        /// Adds a source value into the spread row; a null or empty field name means that measure
        /// is not configured, so it is skipped.
        /// </summary>
        private void SumColumn(DataRow drSpread, DataRow drSource, String fieldName)
        {

            if (!string.IsNullOrEmpty(fieldName))
            {
                // 初始的值
                double oldValue = Tools.GetDblColumnValue(drSpread[fieldName]);

                // 增加的值
                double addedValue = Tools.GetDblColumnValue(drSource[fieldName]);

                drSpread[fieldName] = oldValue + addedValue;
            }
        }

        /// <summary>
        /// 查找当前从表行可以被分入的从表列
        /// </summary>
        /// <param name="dtSpread"></param>
        /// <param name="itemID"></param>
        /// <param name="freeFieldValue">假分项值</param>
        /// <returns></returns>
        private DataColumn FindSpreadColumn(DataTable dtSpread, String itemID, String freeFieldValue)
        {
            // Column names are parsed as parts joined by '&', each of the form code^value. For
            // example, a column named C1^V1&C2^V2 is chosen for free value v1 (ignoring case) when
            // the item belongs to C1^V1. Parts without exactly one '^' are ignored, and the first
            // matching column in table order wins.
            foreach (DataColumn c in dtSpread.Columns)
            {
                String caption = c.ColumnName;
                String[] codeValues = caption.Split('&');
                foreach (String s in codeValues)
                {
                    String[] values = s.Split('^');
                    if (values.Length != 2)
                    {
                        continue;
                    }
                    String freeFieldValueInCaption = values[1];
                    if (freeFieldValueInCaption.Equals(freeFieldValue, StringComparison.InvariantCultureIgnoreCase))
                    {
                        // The item list is fetched for the code^value part and cached under that
                        // text.
                        List<string> list = GetFreeFieldItemIDList(s);
                        if (list != null && list.Contains(itemID))
                        {
                            return c;
                        }
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Maps each code^value text to its List&lt;string&gt; of item IDs; entries stay for the
        /// lifetime of the instance.
        /// </summary>
        private Hashtable htFreeField = new Hashtable();
        private List<string> GetFreeFieldItemIDList(String currentFreeFieldCodeAndValue)
        {
            string[] values = currentFreeFieldCodeAndValue.Split('^');
            string currentFreeFieldCode = values[0];
            string currentFreeFieldValue = values[1];

            // Hashtable returns null for a missing key, so the list is loaded on first use; a null
            // query result is returned without caching, and the lookup is retried on the next
            // call.
            if (htFreeField[currentFreeFieldCodeAndValue] == null)
            {
                // The values are quoted through EscapeSql, and spreadFreeFieldName is read
                // straight from the field that GetSpreadFreeFieldName set earlier.
                string sql = String.Format("select fchrItemID from ItemAllotAnalysis where fchrCode='{0}' and fchrValue='{1}' and fchrFieldName='{2}'",
                                       EscapeSql(currentFreeFieldCode), EscapeSql(currentFreeFieldValue), EscapeSql(spreadFreeFieldName));
                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                if (dt == null)
                {
                    return null;
                }
                List<String> list = new List<String>();
                foreach (DataRow r in dt.Rows)
                {
                    list.Add(r["fchrItemID"].ToString());
                }
                htFreeField.Add(currentFreeFieldCodeAndValue, list);
            }

            return htFreeField[currentFreeFieldCodeAndValue] as List<String>;
        }

        /// <summary>
        /// Doubles single quotes so the value can sit inside a quoted SQL literal; null passes
        /// through unchanged.
        /// </summary>
        private static string EscapeSql(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// 根据列名找到分摊报表中的列
        /// </summary>
        /// <param name="dtSpread"></param>
        /// <param name="spreadFreeFieldValue"></param>
        /// <returns></returns>
        private DataColumn FindSpreadColumn(DataTable dtSpread, String spreadFreeFieldValue)
        {
            foreach (DataColumn c in dtSpread.Columns)
            {
                String caption = c.Caption;
                String[] codeValues = caption.Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                foreach (String s in codeValues)
                {
                    if (s.Equals(spreadFreeFieldValue, StringComparison.InvariantCultureIgnoreCase))
                    {
                        return c;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Like the other Get...FieldName methods, this reads an attribute of the report's
        /// configuration node on every call; callers treat null or empty as not configured.
        /// </summary>
        private String GetQuantityFieldName(ReportEventArgs e)
        {
            String quantityFieldName = Tools.GetStringAttribute(e.ConfigNode, "quantityFieldName");

            return quantityFieldName;
        }

        private String GetMoneyFieldName(ReportEventArgs e)
        {
            String moneyFieldName = Tools.GetStringAttribute(e.ConfigNode, "moneyFieldName");

            return moneyFieldName;
        }

        private String GetDiscountFieldName(ReportEventArgs e)
        {
            String discountFieldName = Tools.GetStringAttribute(e.ConfigNode, "discountFieldName");

            return discountFieldName;
        }


        private String GetAccountReceivableFieldName(ReportEventArgs e)
        {
            String accountReceivableFieldName = Tools.GetStringAttribute(e.ConfigNode, "accountReceivableFieldName");

            return accountReceivableFieldName;
        }

        private String GetItemIDFieldName(ReportEventArgs e)
        {
            String itemIDFieldName = Tools.GetStringAttribute(e.ConfigNode, "itemIDFieldName");

            return itemIDFieldName;
        }

        /// <summary>
        /// 创建主从报表中 从表 的结构
        /// </summary>
        /// <param name="dtSource">原表</param>
        /// <param name="reportFields">从表的字段列表</param>
        /// <returns></returns>
        private DataTable CreateSpreadTable(DataTable dtSource, ReportFieldCollection reportFields)
        {
            String freeFieldName = GetSpreadFreeFieldName();
            if (freeFieldName == null || freeFieldName.Length == 0)
            {
                return null;
            }
            DataTable dtSpread = dtSource.Clone();

            foreach (ReportField rf in reportFields)
            {
                if (!dtSource.Columns.Contains(rf.MappingName))
                {
                    DataColumn reportCol = dtSpread.Columns.Add(rf.MappingName, typeof(Double));
                    reportCol.Caption = rf.Caption;
                }
            }

            return dtSpread;
        }
        /// <summary>
        /// Reads the free-item field name from UserDefine and caches it; when the query finds no
        /// row the field stays null and the query is repeated on the next call, and when it fails
        /// an empty string is returned without caching.
        /// </summary>
        private String GetSpreadFreeFieldName()
        {
            if (spreadFreeFieldName == null)
            {
                String strSql = "select fchrFieldName from dbo.UserDefine where ftinExtendType = 1";
                try
                {
                    spreadFreeFieldName = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql) as string;
                }
                catch (Exception ex)
                {
                    Logger.WriteLine(ex.Message);
                    return string.Empty;
                }
            }
            return spreadFreeFieldName;
        }
    }
}
