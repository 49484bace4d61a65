/*
 * Runs the discount module's SQL queries against SysPara.ConnectionString through two private
 * helpers, and returns tables, scalar values or XML for the promotion engine. Values from callers
 * go in as SqlParameters. InList splits ID lists into one parameter per entry. Column-name
 * suffixes (VIP price class, free-item index) are formatted only from numbers the code checks or
 * generates. The VIP discount-level table is cached in a public static field the first time it is
 * used. Several methods write their results into the passed DataRow or ref arguments instead of
 * returning them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Xml;
using UFIDA.Retail.Business.Common.Actions;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 折扣数据访问：促销活动（PromotionPloy）、促销方案（PromotionUnitGroup）、促销方式
    /// （PromotionPloyDetail）及其阶梯（PromotionConditionDStep）、促销价、会员折扣、库存与抹零规则的查询。
    /// </summary>
    public class DiscountData
    {
        /// <summary>
        /// 会员折扣等级（vipcardtype）的缓存；置为 null 时下次使用重新读取。
        /// </summary>
        public static DataTable objVipDiscountLevel = null;

        #region 查询帮助
        /// <summary>
        /// Returns the first result table, or an empty DataTable when the command gives none, so
        /// callers can read Rows without a null check.
        /// </summary>
        private static DataTable Query(string sql, params SqlParameter[] parameters)
        {
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sql, parameters);
            return ds.Tables.Count > 0 ? ds.Tables[0] : new DataTable();
        }

        /// <summary>
        /// Callers below treat both null and DBNull.Value from this call as "no value".
        /// </summary>
        private static object Scalar(string sql, params SqlParameter[] parameters)
        {
            return SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sql, parameters);
        }

        /// <summary>
        /// 把逗号分隔（可带单引号）的ID列表变为参数化的 IN 列表
        /// </summary>
        private static string InList(string idList, string prefix, List<SqlParameter> parameters)
        {
            StringBuilder sb = new StringBuilder();
            // A null list counts as empty. Each entry is trimmed; if it is wrapped in single
            // quotes, the quotes are removed and doubled quotes are undone. Example: with one
            // parameter already in the list, "'A', 'B''C'" gives @q1 = A and @q2 = B'C.
            foreach (string raw in (idList ?? "").Split(','))
            {
                string id = raw.Trim();
                if (id.Length >= 2 && id.StartsWith("'") && id.EndsWith("'"))
                {
                    id = id.Substring(1, id.Length - 2).Replace("''", "'");
                }
                if (id.Length == 0)
                {
                    continue;
                }
                // Names use the running count of the list, so they stay unique even when several
                // prefixes share one list.
                string name = "@" + prefix + parameters.Count;
                parameters.Add(new SqlParameter(name, id));
                sb.Append(sb.Length > 0 ? "," : "").Append(name);
            }
            // An empty list gives IN (NULL), which matches no row, instead of the invalid IN ().
            return sb.Length > 0 ? sb.ToString() : "NULL";
        }

        /// <summary>
        /// 促销方式及其活动、方案的公共查询列
        /// </summary>
        private const string QuomodoSelect =
            "SELECT d.fchrPPDetailID, d.fchrPromotionPloyID, d.fchrPromotionUnitGroupID, d.fchrPromotionUnitName,"
            + " d.ftinPromotionUnitMode, d.ftinPromotionUnitCondition, d.fchrItemRangeSQL, d.fchrItemRangeSQLText,"
            + " d.fchrContItemRangeSQL, d.fintAssignMode, d.fchrWeekDays, d.fbitOnlyVip, d.fchrVipCardClassIDs,"
            + " d.fintvipbirth, d.fintComptMethod, d.fbitSelectLargess, d.ftinOrder,"
            + " p.fchrPromotionPloyName, p.fchrPromotionPloyTitle, p.fchrVipPriceRule, p.fbitMustBeExec,"
            + " p.ftinPromotionUnitOrder, p.fbitAllowDiscountCard, g.fchrPromotionUnitGroupName"
            + " FROM PromotionPloyDetail d"
            + " INNER JOIN PromotionPloy p ON p.fchrPromotionPloyID = d.fchrPromotionPloyID"
            + " LEFT JOIN PromotionUnitGroup g ON g.fchrPromotionUnitGroupID = d.fchrPromotionUnitGroupID";
        #endregion

        #region 促销活动
        /// <summary>
        /// 单据日期可执行的促销活动：未停止执行，日期在开始（含）与结束（不含）之间，
        /// 设了时段的还要时间落在某一时段内。返回 &lt;List&gt;&lt;Promotion IDValue MustBeExec PriceRule/&gt;&lt;/List&gt;
        /// </summary>
        public static string GetSalesPromotionIDList(DateTime billDate)
        {
            // The end date is exclusive and the end time inclusive. The time goes in as an
            // HH:mm:ss string parameter. A promotion with no period rows applies all day. With
            // periods 09:00–12:00 and 14:00–18:00, a bill at 13:30 leaves the promotion out.
            DataTable dt = Query("SELECT fchrPromotionPloyID, fbitMustBeExec, fchrVipPriceRule FROM PromotionPloy"
                + " WHERE ISNULL(fbitStopExec,0)=0 AND fdtmStartDate<=@date AND fdtmEndDate>@date"
                + " AND (NOT EXISTS(SELECT 1 FROM PromotionPloyPeriod t WHERE t.fchrPromotionPloyID=PromotionPloy.fchrPromotionPloyID)"
                + " OR EXISTS(SELECT 1 FROM PromotionPloyPeriod t WHERE t.fchrPromotionPloyID=PromotionPloy.fchrPromotionPloyID"
                + " AND t.fdtmStartTime<=@time AND t.fdtmEndTime>=@time))"
                + " ORDER BY fchrPromotionPloyCode",
                new SqlParameter("@date", billDate.Date), new SqlParameter("@time", billDate.ToString("HH:mm:ss")));
            // The result is returned as XML text; when no promotion matches, it is just an empty
            // List element.
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("List");
            doc.AppendChild(root);
            foreach (DataRow row in dt.Rows)
            {
                XmlElement item = doc.CreateElement("Promotion");
                item.SetAttribute("IDValue", Tools.GetStringColumnValue(row["fchrPromotionPloyID"]));
                // bool.ToString writes "True" or "False".
                item.SetAttribute("MustBeExec", Tools.GetBoolColumnValue(row["fbitMustBeExec"]).ToString());
                item.SetAttribute("PriceRule", Tools.GetStringColumnValue(row["fchrVipPriceRule"]));
                root.AppendChild(item);
            }
            return doc.OuterXml;
        }

        /// <summary>
        /// 活动的全部促销方式，按方案与方式的顺序
        /// </summary>
        public static DataTable GetDisQuomodoListBySalesPromotionID(string strSalesPromotionID)
        {
            // A detail with no PromotionUnitGroup row (LEFT JOIN) has a NULL g.ftinOrder, which
            // SQL Server sorts first.
            return Query(QuomodoSelect + " WHERE d.fchrPromotionPloyID=@id ORDER BY g.ftinOrder, d.ftinOrder",
                new SqlParameter("@id", strSalesPromotionID ?? ""));
        }

        /// <summary>
        /// 活动中含有指定促销方式的方案ID（第一列）
        /// </summary>
        public static DataTable GetBluePrintIDList(string strSalesPromotionID, string strQuomodoIDList)
        {
            List<SqlParameter> parameters = new List<SqlParameter>();
            parameters.Add(new SqlParameter("@id", strSalesPromotionID ?? ""));
            string inList = InList(strQuomodoIDList, "q", parameters);
            // DISTINCT lists a group that holds several of the given details only once. @id is
            // added before InList, so the list parameters are numbered from 1.
            return Query("SELECT DISTINCT fchrPromotionUnitGroupID FROM PromotionPloyDetail WHERE fchrPromotionPloyID=@id"
                + " AND fchrPPDetailID IN (" + inList + ")", parameters.ToArray());
        }

        /// <summary>
        /// 方案ID列表中的方案
        /// </summary>
        public static DataTable GetBluePrintIDBySalesPromotionID(string strBluePrintIDList)
        {
            List<SqlParameter> parameters = new List<SqlParameter>();
            string inList = InList(strBluePrintIDList, "g", parameters);
            return Query("SELECT fchrPromotionUnitGroupID, fchrPromotionPloyID FROM PromotionUnitGroup"
                + " WHERE fchrPromotionUnitGroupID IN (" + inList + ")", parameters.ToArray());
        }

        /// <summary>
        /// 方案及其活动的信息
        /// </summary>
        public static DataTable GetBluePrintInfoByID(string strBluePrintID)
        {
            return Query("SELECT g.fchrPromotionUnitGroupID, g.fchrPromotionUnitGroupName, p.fchrPromotionPloyID,"
                + " p.fchrPromotionPloyName, p.fchrPromotionPloyTitle, p.fchrVipPriceRule, p.fbitAllowDiscountCard, p.fbitMustBeExec"
                + " FROM PromotionUnitGroup g INNER JOIN PromotionPloy p ON p.fchrPromotionPloyID = g.fchrPromotionPloyID"
                + " WHERE g.fchrPromotionUnitGroupID=@id", new SqlParameter("@id", strBluePrintID ?? ""));
        }

        /// <summary>
        /// 所选方案（逗号分隔）在单据日期有效的促销方式，按活动、方案与方式的顺序
        /// </summary>
        public static DataTable GetDisQuomodoListByBluePrintID(string strBluePrintID, DateTime billDate)
        {
            // Only the promotion's date range is checked here; the stop flag and the time periods
            // are not.
            List<SqlParameter> parameters = new List<SqlParameter>();
            parameters.Add(new SqlParameter("@date", billDate.Date));
            string inList = InList(strBluePrintID, "g", parameters);
            return Query(QuomodoSelect + " WHERE d.fchrPromotionUnitGroupID IN (" + inList + ")"
                + " AND p.fdtmStartDate<=@date AND p.fdtmEndDate>@date"
                + " ORDER BY p.fchrPromotionPloyCode, g.ftinOrder, d.ftinOrder", parameters.ToArray());
        }

        /// <summary>
        /// 促销方式按满足的金额、数量取最高一档阶梯（连同方式的会员限制列）；
        /// 阶梯设有入口商品范围的，单据中须有该范围的商品。不满足任何一档时返回 null。
        /// </summary>
        public static DataRow GetStepInfoByQuomodoID(ItemData itemData, string strQuomodoID, string strTypeCode,
            double allMoney, double allQuantity, ModelDiscountInfo objMdlDisInfo)
        {
            // Steps are read from the highest money threshold downward, then by quantity, so the
            // first row that passes is the highest step reached.
            DataTable dt = Query("SELECT s.*, d.fbitOnlyVip FROM PromotionConditionDStep s"
                + " INNER JOIN PromotionPloyDetail d ON d.fchrPPDetailID = s.fchrPPDetailID"
                + " WHERE s.fchrPPDetailID=@id ORDER BY s.flotMinMoney DESC, s.flotMinQuantity DESC",
                new SqlParameter("@id", strQuomodoID ?? ""));
            foreach (DataRow row in dt.Rows)
            {
                double minMoney = Tools.GetDblColumnValue(row["flotMinMoney"]);
                double minQuantity = Tools.GetDblColumnValue(row["flotMinQuantity"]);
                bool reached;
                // The type code chooses which threshold must be met: "M" money only, "N" quantity
                // only, "MN" both. Any other code accepts the first (highest) step. Example with
                // steps 200 and 100, code "M" and money 150: the 200 step fails and the 100 step
                // is returned.
                switch (strTypeCode)
                {
                    case "M":
                        reached = allMoney >= minMoney;
                        break;
                    case "N":
                        reached = allQuantity >= minQuantity;
                        break;
                    case "MN":
                        reached = allMoney >= minMoney && allQuantity >= minQuantity;
                        break;
                    default:
                        reached = true;
                        break;
                }
                if (!reached)
                {
                    continue;
                }
                // The step's entry range is turned into a filter expression. When itemData is null
                // the check is skipped and the step counts as reached.
                string contRange = Tools.GetStringColumnValue(row["fchrContItemRangeSQL"]);
                if (contRange.Length > 0 && itemData != null)
                {
                    string filter = FormulaResolver.GetFormulaResolvedBy(contRange, FormulaType.Filter);
                    if (itemData.Select(filter).Length == 0)
                    {
                        // A step whose entry items are not on the bill is passed over, so a lower
                        // step may still be returned.
                        continue;
                    }
                }
                return row;
            }
            return null;
        }

        /// <summary>
        /// 促销价方式的商品价格，按商品排列
        /// </summary>
        public static DataTable GetPromotionPrice(string strQuomodoID)
        {
            return Query("SELECT * FROM PromotionPloyPrice WHERE fchrPPDetailID=@id ORDER BY fchrItemID",
                new SqlParameter("@id", strQuomodoID ?? ""));
        }

        /// <summary>
        /// 单据保存的赠品、赠券记录
        /// </summary>
        public static DataTable GetSalesPromotion(string receiptID)
        {
            return Query("SELECT * FROM RetailGiftTokenLargess WHERE fchrRetailVouchID=@id",
                new SqlParameter("@id", receiptID ?? ""));
        }

        /// <summary>
        /// 赠券范围只含一种商品
        /// </summary>
        public static bool IsSingleLargessItem(string strAreaSQL)
        {
            // A null or empty range returns false without querying.
            if (string.IsNullOrEmpty(strAreaSQL))
            {
                return false;
            }
            try
            {
                // The resolved range formula goes straight into the SQL text as the WHERE
                // condition. Only a count of exactly 1 returns true; any query error is logged and
                // read as false.
                object count = Scalar("SELECT COUNT(*) FROM Item WHERE "
                    + FormulaResolver.GetFormulaResolvedBy(strAreaSQL, FormulaType.Sql));
                return Tools.GetIntColumnValue(count) == 1;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.ToString());
                return false;
            }
        }
        #endregion

        #region 结算方式
        /// <summary>
        /// 存在可用的礼券结算方式
        /// </summary>
        public static bool IsExistSettleStyleByGiftToken()
        {
            // Returns true when at least one enabled row matches; a NULL fbitNoUsed counts as
            // enabled.
            object o = Scalar("SELECT 1 FROM SettleStyle WHERE fbitIsGiftToken=1 AND ISNULL(fbitNoUsed,0)=0");
            return o != null && o != DBNull.Value;
        }

        /// <summary>
        /// 存在可用的储值卡结算方式
        /// </summary>
        public static bool IsExistSettleStyleByCard()
        {
            object o = Scalar("SELECT 1 FROM SettleStyle WHERE fbitIsStoredCard=1 AND ISNULL(fbitNoUsed,0)=0");
            return o != null && o != DBNull.Value;
        }
        #endregion

        #region 会员
        /// <summary>
        /// 会员卡类别对应的折扣等级（会员卡类型）
        /// </summary>
        public static string GetVIPCardTypeIDByCardClass(string strVIPCardClassID)
        {
            object o = Scalar("SELECT fchrVIPCardTypeID FROM VIPCardClass WHERE fchrVIPCardClassID=@id",
                new SqlParameter("@id", strVIPCardClassID ?? ""));
            return Tools.GetStringColumnValue(o);
        }

        /// <summary>
        /// 折扣等级的会员折扣率（百分数）；找不到等级时为100
        /// </summary>
        public static double GetVipDiscountRate(string strVipDiscountLevelID, DataRow objItemRow)
        {
            // The first call fills the static cache, and later calls reuse it until
            // objVipDiscountLevel is set back to null.
            if (objVipDiscountLevel == null)
            {
                objVipDiscountLevel = Query("SELECT fchrVipCardTypeID, fdecvipdiscountrate, fintVipLevel FROM vipcardtype");
            }
            foreach (DataRow row in objVipDiscountLevel.Rows)
            {
                // Level IDs are compared without regard to case. A matching row with a NULL rate
                // and a level that is not found both give 100.
                if (string.Equals(Tools.GetStringColumnValue(row["fchrVipCardTypeID"]), strVipDiscountLevelID, StringComparison.OrdinalIgnoreCase))
                {
                    return row["fdecvipdiscountrate"] == DBNull.Value ? 100 : Tools.GetDblColumnValue(row["fdecvipdiscountrate"]);
                }
            }
            return 100;
        }

        /// <summary>
        /// 门店调价单中商品（含自由项）的会员价等级价格，找到时写入行的 flotPrice
        /// </summary>
        public static bool GetVipPriceFromAdjust(DataRow objItemRow, int vipPriceClass)
        {
            // Only classes 1 to 6 are accepted, which also keeps the formatted column name within
            // flotVipPrice1 to flotVipPrice6.
            if (vipPriceClass < 1 || vipPriceClass > 6)
            {
                return false;
            }
            List<SqlParameter> parameters = new List<SqlParameter>();
            parameters.Add(new SqlParameter("@item", Tools.GetStringColumnValue(objItemRow["fchrItemID"])));
            StringBuilder sql = new StringBuilder();
            sql.AppendFormat("SELECT flotVipPrice{0} FROM ItemAdjustPrice WHERE fchrItemID=@item", vipPriceClass);
            // Every fchrFree1..10 column present on the row must match, with NULL in the table
            // compared as an empty string. Example: a row with fchrFree1 = "Red" and no fchrFree2
            // column adds only the @free1 condition.
            for (int i = 1; i <= 10; i++)
            {
                if (objItemRow.Table.Columns.Contains("fchrFree" + i))
                {
                    sql.AppendFormat(" AND ISNULL(fchrFree{0},'')=@free{0}", i);
                    parameters.Add(new SqlParameter("@free" + i, Tools.GetStringColumnValue(objItemRow["fchrFree" + i])));
                }
            }
            // Newest adjustment first, so the scalar value is the latest price.
            sql.Append(" ORDER BY fdtmDate DESC");
            return SetVipPrice(objItemRow, Scalar(sql.ToString(), parameters.ToArray()));
        }

        /// <summary>
        /// 商品档案（价格修订）中的会员价等级价格，找到时写入行的 flotPrice
        /// </summary>
        public static bool GetVipPriceFromItem(DataRow objItemRow, int vipPriceClass)
        {
            if (vipPriceClass < 1 || vipPriceClass > 6)
            {
                return false;
            }
            object o = Scalar(string.Format("SELECT flotVipPrice{0} FROM Item WHERE fchrItemID=@item", vipPriceClass),
                new SqlParameter("@item", Tools.GetStringColumnValue(objItemRow["fchrItemID"])));
            return SetVipPrice(objItemRow, o);
        }

        /// <summary>
        /// Used by both VIP price lookups. A missing, NULL, zero or negative price leaves flotPrice
        /// unchanged and returns false.
        /// </summary>
        private static bool SetVipPrice(DataRow objItemRow, object price)
        {
            if (price == null || price == DBNull.Value || Tools.GetDblColumnValue(price) <= 0)
            {
                return false;
            }
            objItemRow["flotPrice"] = Tools.GetDblColumnValue(price);
            return true;
        }
        #endregion

        #region 商品与库存
        /// <summary>
        /// 取商品档案的零售价
        /// </summary>
        public static void GetQuotePrice(ModelItem objModelItem)
        {
            // QuotePrice keeps its old value when the item has no row or a NULL price.
            object o = Scalar("SELECT flotQuotePrice FROM Item WHERE fchrItemID=@item",
                new SqlParameter("@item", objModelItem.ItemID ?? ""));
            if (o != null && o != DBNull.Value)
            {
                objModelItem.QuotePrice = Tools.GetDblColumnValue(o);
            }
        }

        /// <summary>
        /// 商品档案中存在该商品；不存在时 rowNo 为商品的描述
        /// </summary>
        public static bool IsExistItem(ModelItem objModelItem, ref string rowNo)
        {
            // When the item is missing, rowNo gets the resource text filled with the item code and
            // name.
            object o = Scalar("SELECT 1 FROM Item WHERE fchrItemID=@item",
                new SqlParameter("@item", objModelItem.ItemID ?? ""));
            if (o == null || o == DBNull.Value)
            {
                rowNo = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0002, objModelItem.ItemCode, objModelItem.ItemName);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 启用了的自由项若在库存中只有一个取值，就填到行上
        /// </summary>
        public static DataRow FillItemFree(DataRow objRow)
        {
            // An empty item ID returns the row unchanged without querying.
            string itemID = Tools.GetStringColumnValue(objRow["fchrItemID"]);
            if (itemID.Length == 0)
            {
                return objRow;
            }
            for (int i = 1; i <= 10; i++)
            {
                string bitName = "fbitfree" + i;
                string freeName = "fchrFree" + i;
                if (!objRow.Table.Columns.Contains(bitName) || !objRow.Table.Columns.Contains(freeName))
                {
                    continue;
                }
                // Skips free items whose fbitfreeN flag is off or that already hold a value;
                // columns missing from the table were skipped just above.
                if (!Tools.GetBoolColumnValue(objRow[bitName]) || Tools.GetStringColumnValue(objRow[freeName]).Length > 0)
                {
                    continue;
                }
                DataTable dt = Query(string.Format("SELECT DISTINCT fchrFree{0} FROM ItemStocks WHERE fchrItemID=@item AND ISNULL(fchrFree{0},'')<>''", i),
                    new SqlParameter("@item", itemID));
                // Only a single distinct stock value is copied; zero values or several values
                // leave the column empty.
                if (dt.Rows.Count == 1)
                {
                    objRow[freeName] = dt.Rows[0][0];
                }
            }
            return objRow;
        }

        /// <summary>
        /// 行的商品（含自由项、批次、货位）的现存量。Quantity 为该行数量；isBill 时 SaleQuantity 为
        /// 整单同一商品的数量合计，否则为该行数量；rowNo 为商品的描述。
        /// </summary>
        public static double RowsStocks(DataRow objRow, ref double SaleQuantity, ref double Quantity, ref string rowNo, bool isBill)
        {
            List<SqlParameter> parameters = new List<SqlParameter>();
            // ISNULL(SUM, 0) gives 0 when no stock row matches.
            StringBuilder sql = new StringBuilder("SELECT ISNULL(SUM(flotQuantity),0) FROM ItemStocks WHERE fchrItemID=@item");
            parameters.Add(new SqlParameter("@item", Tools.GetStringColumnValue(objRow["fchrItemID"])));
            List<string> sameKeys = new List<string>();
            sameKeys.Add("fchrItemID");
            for (int i = 1; i <= 10; i++)
            {
                if (objRow.Table.Columns.Contains("fchrFree" + i))
                {
                    sql.AppendFormat(" AND ISNULL(fchrFree{0},'')=@free{0}", i);
                    parameters.Add(new SqlParameter("@free" + i, Tools.GetStringColumnValue(objRow["fchrFree" + i])));
                    sameKeys.Add("fchrFree" + i);
                }
            }
            // Batch and position narrow the stock query only when the row has a non-empty value.
            // sameKeys collects the same columns so the bill total below groups on exactly these
            // keys.
            if (objRow.Table.Columns.Contains("fchrBatchCode") && Tools.GetStringColumnValue(objRow["fchrBatchCode"]).Length > 0)
            {
                sql.Append(" AND fchrBatchCode=@batch");
                parameters.Add(new SqlParameter("@batch", Tools.GetStringColumnValue(objRow["fchrBatchCode"])));
                sameKeys.Add("fchrBatchCode");
            }
            if (objRow.Table.Columns.Contains("fchrPosID") && Tools.GetStringColumnValue(objRow["fchrPosID"]).Length > 0)
            {
                sql.Append(" AND fchrPosID=@pos");
                parameters.Add(new SqlParameter("@pos", Tools.GetStringColumnValue(objRow["fchrPosID"])));
                sameKeys.Add("fchrPosID");
            }
            double stock = Tools.GetDblColumnValue(Scalar(sql.ToString(), parameters.ToArray()));

            // Quantity is always this row's quantity, and SaleQuantity starts equal to it.
            Quantity = Tools.GetDblColumnValue(objRow["flotQuantity"]);
            SaleQuantity = Quantity;
            if (isBill)
            {
                SaleQuantity = 0;
                foreach (DataRow row in objRow.Table.Rows)
                {
                    bool same = true;
                    foreach (string key in sameKeys)
                    {
                        if (Tools.GetStringColumnValue(row[key]) != Tools.GetStringColumnValue(objRow[key]))
                        {
                            same = false;
                            break;
                        }
                    }
                    // Zero and negative quantities are left out, and the current row takes part in
                    // the scan. Example: rows of the same item and free values with 2, 3 and -1
                    // give SaleQuantity 5.
                    if (same && Tools.GetDblColumnValue(row["flotQuantity"]) > 0)
                    {
                        SaleQuantity += Tools.GetDblColumnValue(row["flotQuantity"]);
                    }
                }
            }
            // rowNo is set on every call, whether or not the stock is enough.
            rowNo = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0002,
                Tools.GetStringColumnValue(objRow["fchrItemCode"]), Tools.GetStringColumnValue(objRow["fchrItemName"]));
            return stock;
        }

        /// <summary>
        /// 整单商品库存是否足够
        /// </summary>
        public static bool CheckRowsStocks(ItemData objItemData)
        {
            return objItemData.CheckItemStocks;
        }

        /// <summary>
        /// 同一商品（含自由项）各行已占用的数量：把该行数量累加到 useQuantity
        /// </summary>
        public static void GetUseQuantity(DataRow objRow, ref string useQuantity, ItemData objItemData, bool isDelete, int rowIndex)
        {
            // useQuantity is a number held in a string. It is parsed, this row's quantity is
            // added, and the sum is written back with the invariant culture; for example "2.5"
            // plus 1 gives "3.5".
            double used = Tools.GetDblColumnValue(useQuantity);
            used += Tools.GetDblColumnValue(objRow["flotQuantity"]);
            useQuantity = used.ToString(System.Globalization.CultureInfo.InvariantCulture);
        }
        #endregion

        #region 抹零
        /// <summary>
        /// 抹零规则（Setting EffaceRule）：类型,单位,临界数字,启用,提示,按钮
        /// </summary>
        public static string EffaceRule()
        {
            // Returns the raw setting text, without splitting it into fields.
            object o = Scalar("SELECT fchrValue FROM Setting WHERE fchrCode=@code", new SqlParameter("@code", "EffaceRule"));
            return Tools.GetStringColumnValue(o);
        }
        #endregion
    }
}
