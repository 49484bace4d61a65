/*
 * Reads retail settlement and sales-voucher data through Utility.SqlAccess.FillDataset, building
 * each SQL statement as text from caller-supplied IDs. A single ID is quoted after
 * EscapeSqlLiteral doubles its apostrophes. A comma-separated ID list goes through BuildSqlInList,
 * which splits it and re-quotes each item for an IN clause. The detail methods return a DataSet
 * with a "Main" table of voucher headers and a "Detail" table of item lines. No state is kept
 * between calls.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using System.Data;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Components;
using UFIDA.Retail.Report;
using UFIDA.Retail.VipDoWith;
using UFIDA.Retail.Utility;
using UFIDA.Retail.DataAccess;

namespace UFIDA.Retail.GatheringReceipt
{
    public class clsGatheringReceipt
    {
        public clsGatheringReceipt()
        {
           
        }

        /// <summary>
        /// 根据结算方式ID传出所选结算方式的小票界面设置信息
        /// </summary>
        public string GetUserInterfaceFromSettlement(string strCnn, string strSettlementID)
        {
            DataSet dsSettlement = new DataSet("tmp");
            Utility.SqlAccess.FillDataset(strCnn, CommandType.Text, "Select isnull(varUserInterface,'')" +
                " from settlestyle where fchrSettleID='" + EscapeSqlLiteral(strSettlementID) + "'", dsSettlement, "Settle");
            // isnull turns a NULL setting into an empty string. If no settlement row matches,
            // Rows[0] throws IndexOutOfRangeException.
            string strTmp = dsSettlement.Tables[0].Rows[0][0].ToString();
            dsSettlement = null;
            return strTmp;
        }

        /// <summary>
        /// Both queries filter on the same voucher ID, so "Detail" holds only the lines of the
        /// header in "Main".
        /// </summary>
        public DataSet GetRetailDetail(string strCnn, string strRetailID)
        {
            DataSet dsTmp = new DataSet("SalesData");
            Utility.SqlAccess.FillDataset(strCnn, CommandType.Text, "select fchrCode as 单据号,fbitNegative as 是否退货," +
                "fchrMaker as 操作员 from retailvouch where fchrretailvouchid ='" + EscapeSqlLiteral(strRetailID) + "'", dsTmp, "Main");
            Utility.SqlAccess.FillDataset(strCnn, CommandType.Text, "Select item.fchritemname as 品名,varInvDefine1 as 编码,flotquantity as 数量,flotprice as 单价,flotmoney as 金额" +
                " from retailvouchdetail inner join item on retailvouchdetail.fchritemid=item.fchritemid" +
                " where fchrretailvouchid ='" + EscapeSqlLiteral(strRetailID) + "'", dsTmp, "Detail");
            return dsTmp;
        }

        /// <summary>
        /// Returns the same two tables as GetRetailDetail, but across several vouchers; for example
        /// "a,'b'" matches vouchers a and b.
        /// </summary>
        public DataSet GetRetailDetailForOwe(string strCnn, string strRetailID)
        {
            DataSet dsTmp = new DataSet("SalesData");
            string strIdList = BuildSqlInList(strRetailID);
            Utility.SqlAccess.FillDataset(strCnn, CommandType.Text, "select fchrCode as 单据号,fbitNegative as 是否退货," +
                "fchrMaker as 操作员 from retailvouch where fchrretailvouchid IN (" + strIdList + ")", dsTmp, "Main");
            Utility.SqlAccess.FillDataset(strCnn, CommandType.Text, "Select item.fchritemname as 品名,varInvDefine1 as 编码,flotquantity as 数量,flotprice as 单价,flotmoney as 金额" +
                " from retailvouchdetail inner join item on retailvouchdetail.fchritemid=item.fchritemid" +
                " where fchrretailvouchid IN (" + strIdList + ")", dsTmp, "Detail");
            return dsTmp;
        }

        private static string EscapeSqlLiteral(string strValue)
        {
            // Null becomes an empty literal, and O'Neil becomes O''Neil.
            return (strValue ?? string.Empty).Replace("'", "''");
        }

        /// <summary>
        /// Splits on commas outside quotes. A quoted item may contain commas and uses '' for an
        /// apostrophe; unquoted items are trimmed. Each item is then quoted again. For example, "
        /// 'a,b''c' x, d " becomes 'a,b''c','d'. Empty or whitespace-only input returns an empty
        /// string, and an empty field such as ",," yields ''.
        /// </summary>
        private static string BuildSqlInList(string strValues)
        {
            List<string> items = new List<string>();
            string s = strValues ?? string.Empty;
            int i = 0;
            while (i < s.Length)
            {
                while (i < s.Length && char.IsWhiteSpace(s[i])) i++;
                if (i >= s.Length) break;
                StringBuilder sb = new StringBuilder();
                if (s[i] == '\'')
                {
                    i++;
                    while (i < s.Length)
                    {
                        if (s[i] == '\'')
                        {
                            if (i + 1 < s.Length && s[i + 1] == '\'')
                            {
                                sb.Append('\'');
                                i += 2;
                                continue;
                            }
                            i++;
                            break;
                        }
                        sb.Append(s[i]);
                        i++;
                    }
                    while (i < s.Length && s[i] != ',') i++;
                    items.Add("'" + EscapeSqlLiteral(sb.ToString()) + "'");
                }
                else
                {
                    while (i < s.Length && s[i] != ',')
                    {
                        sb.Append(s[i]);
                        i++;
                    }
                    items.Add("'" + EscapeSqlLiteral(sb.ToString().Trim()) + "'");
                }
                // Steps past the comma, or past the end on the last item.
                i++;
            }
            return string.Join(",", items);
        }
    }
}
