/*
 * Checks one combo promotion against the open bill. It loads the promotion header and its member
 * items from the database, gathers the bill's still-open rows for that promotion, and totals their
 * quantities per member team. From those totals it derives how many whole combos the rows form,
 * and it rejects any shortfall or leftover with a warning box. On success it may rewrite each
 * row's real price, and it always closes the combo on its last row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Promotion
{
    /// <summary>
    /// 商品组合促销（Promotion/PromotionDetail）的规则校验：收银员录完一个组合后，
    /// 校验单据中该组合未结束的商品行是否构成整数个组合，动态组合把组合价按零售金额分摊为各行的分摊价，
    /// 并把组合的最后一行标为组合结束行、记下组合个数。
    /// </summary>
    public class Promotion
    {
        /// <summary>单据的序列号表</summary>
        public DataTable SerialNOTable;
        /// <summary>单据的储值卡号表</summary>
        public DataTable SavingCardNOTable;
        /// <summary>单据的礼券号表</summary>
        public DataTable GiftTokenNOTable;
        /// <summary>单据的配料表</summary>
        public DataTable Ingredirent;

        public Promotion()
        {
        }

        /// <summary>
        /// 校验组合促销规则。dgData.DataSource 为含单据明细（第一张表）的 DataSet；
        /// 规则不满足时提示并返回 false，组合不存在时抛出异常。
        /// </summary>
        public bool ValidatePromotionRule(string promotionID, ref DataGrid dgData)
        {
            // The cast fails unless the grid is bound directly to a DataSet. Its first table must
            // have the GUID, fchrPromotionID, fbitEndPromotion, fchrItemID, flotQuantity and
            // fchrItemName columns, and for dynamic combos also flotQuotePrice and flotrealprice.
            DataSet ds = (DataSet)dgData.DataSource;
            DataTable dtItem = ds.Tables[0];

            // A null id becomes an empty string, so the query finds no row and the method throws
            // below.
            DataSet dsPromotion = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
                "SELECT fnarPromotionName, ISNULL(fbitIsDynamic,0) AS fbitIsDynamic, ISNULL(flotPrice,0) AS flotPrice FROM Promotion WHERE fchrPromotionID=@id",
                new SqlParameter("@id", promotionID ?? ""));
            if (dsPromotion.Tables[0].Rows.Count == 0)
            {
                throw new Exception(string.Format("组合促销[{0}]不存在！", promotionID));
            }
            DataRow promotion = dsPromotion.Tables[0].Rows[0];
            // A NULL fintQuantity counts as one unit per combo for that team.
            DataTable dtDetail = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
                "SELECT fchrItemID, fintTeamNum, ISNULL(fintQuantity,1) AS fintQuantity FROM PromotionDetail WHERE fchrPromotionID=@id",
                new SqlParameter("@id", promotionID ?? "")).Tables[0];

            // 组合中尚未结束的商品行
            List<DataRow> lines = new List<DataRow>();
            foreach (DataRow row in dtItem.Rows)
            {
                // Rows already closed by an earlier successful check (fbitEndPromotion true) are
                // skipped, so each call judges only the rows entered since then.
                if (Tools.GetStringColumnValue(row["GUID"]).Length > 0
                    && Tools.GetStringColumnValue(row["fchrPromotionID"]) == promotionID
                    && !Tools.GetBoolColumnValue(row["fbitEndPromotion"]))
                {
                    lines.Add(row);
                }
            }
            if (lines.Count == 0)
            {
                RetailMessageBox.ShowWarning(string.Format("组合促销[{0}]还没有录入商品！", promotion["fnarPromotionName"]));
                return false;
            }

            // 每个成员项（fintTeamNum）需要的数量与录入的数量
            Dictionary<string, double> need = new Dictionary<string, double>();
            Dictionary<string, double> have = new Dictionary<string, double>();
            foreach (DataRow detail in dtDetail.Rows)
            {
                string team = Tools.GetStringColumnValue(detail["fintTeamNum"]);
                // Only the first detail row of a team sets that team's quantity. Further rows of
                // the same team list alternative items, and any of them counts toward the team.
                if (!need.ContainsKey(team))
                {
                    need[team] = Tools.GetDblColumnValue(detail["fintQuantity"]);
                    have[team] = 0;
                }
            }
            foreach (DataRow line in lines)
            {
                string team = null;
                // An item listed under several teams counts only toward the team of the first
                // matching detail row.
                foreach (DataRow detail in dtDetail.Rows)
                {
                    if (Tools.GetStringColumnValue(detail["fchrItemID"]) == Tools.GetStringColumnValue(line["fchrItemID"]))
                    {
                        team = Tools.GetStringColumnValue(detail["fintTeamNum"]);
                        break;
                    }
                }
                if (team == null)
                {
                    RetailMessageBox.ShowWarning(string.Format("商品[{0}]不属于组合促销[{1}]！", line["fchrItemName"], promotion["fnarPromotionName"]));
                    return false;
                }
                have[team] += Tools.GetDblColumnValue(line["flotQuantity"]);
            }

            // 组合个数：各成员项可组成的整组数中最小的，各成员项都须正好用完
            double groupCount = double.MaxValue;
            foreach (string team in need.Keys)
            {
                // Example: need {1:2, 2:1} and have {1:4, 2:2} give floors of 2 and 2, so
                // groupCount is 2. A team whose need is 0 or less yields 0 and fails the check
                // below.
                double count = need[team] > 0 ? Math.Floor(have[team] / need[team]) : 0;
                groupCount = Math.Min(groupCount, count);
            }
            // need.Count is 0 when the promotion has no detail rows, and groupCount then stays at
            // MaxValue; both cases are rejected.
            if (need.Count == 0 || groupCount < 1 || groupCount == double.MaxValue)
            {
                RetailMessageBox.ShowWarning(string.Format("录入的商品不足一个组合促销[{0}]！", promotion["fnarPromotionName"]));
                return false;
            }
            foreach (string team in need.Keys)
            {
                // Leftovers are rejected. With have {1:5, 2:2}, groupCount is still 2, but team 1
                // holds 5 instead of 4, so the warning asks for 4. The tolerance absorbs
                // floating-point error in sums of decimal quantities.
                if (Math.Abs(have[team] - need[team] * groupCount) > 0.000001)
                {
                    RetailMessageBox.ShowWarning(string.Format("组合促销[{0}]第{1}项的数量应为{2}！", promotion["fnarPromotionName"], team, need[team] * groupCount));
                    return false;
                }
            }

            // 动态组合：组合价按零售金额比例分摊为各行的分摊价，尾差计入最后一行
            if (Tools.GetBoolColumnValue(promotion["fbitIsDynamic"]))
            {
                // Example: a combo price of 90 with groupCount 1 gives a total of 90.
                double total = Tools.GetDblColumnValue(promotion["flotPrice"]) * groupCount;
                double quoteTotal = 0;
                foreach (DataRow line in lines)
                {
                    quoteTotal += Tools.GetDblColumnValue(line["flotQuotePrice"]) * Tools.GetDblColumnValue(line["flotQuantity"]);
                }
                double assigned = 0;
                for (int i = 0; i < lines.Count; i++)
                {
                    double quantity = Tools.GetDblColumnValue(lines[i]["flotQuantity"]);
                    double money;
                    if (i == lines.Count - 1)
                    {
                        money = total - assigned;
                    }
                    else
                    {
                        // Example: line A has quote 30 and quantity 2, line B has quote 40 and
                        // quantity 1, so quoteTotal is 100. A gets round(90×60/100, 2) = 54. B is
                        // last and gets 90 − 54 = 36, so rounding never pulls the shares off the
                        // total.
                        money = quoteTotal == 0 ? 0 : Math.Round(total * Tools.GetDblColumnValue(lines[i]["flotQuotePrice"]) * quantity / quoteTotal, 2);
                    }
                    assigned += money;
                    // Stored per unit: A's 54 over 2 units is 27. A zero-quantity line gets 0
                    // rather than a division by zero.
                    lines[i]["flotrealprice"] = quantity == 0 ? 0 : money / quantity;
                }
            }

            // The last open row in table order closes the combo, so the next call skips all of
            // these rows.
            DataRow last = lines[lines.Count - 1];
            last["fbitEndPromotion"] = true;
            // fintGroupCount is written only when the bill table has that column.
            if (last.Table.Columns.Contains("fintGroupCount"))
            {
                last["fintGroupCount"] = (int)groupCount;
            }
            return true;
        }
    }
}
