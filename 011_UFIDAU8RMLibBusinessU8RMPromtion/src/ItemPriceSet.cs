/*
 * Adds one item at one price to several retail price lists in a single SQL batch, and reports
 * which of those lists already held the item. The root element of innerxml supplies the item ID,
 * the price and a comma-separated list of quote IDs. The method returns a SubCond element whose
 * ErrDesc attribute holds either the names of the lists that were skipped or an exception message.
 */
using System;
using System.Xml;
using System.Data;
using System.Globalization;
using System.EnterpriseServices;
using System.Runtime.InteropServices;
using UFIDA.U8.DRP.Lib.Base.ComPlus;

using System.Data.SqlClient;

namespace UFIDA.U8.RM.Lib.Business.U8RM_PromtionNet
{
    [Transaction(TransactionOption.NotSupported)]
    [ProgId("U8RM_PromtionNet.ItemPriceSet")]
    [Guid("7C528C06-113C-4B3F-3697-9E77FECB3B53")]
    [ComVisible(true)]
    public class ItemPriceSet : U8DRP_ComPlusBase, IItemPriceSet
    {

        /// <summary>
        /// 批量申请商品价格
        /// </summary>
        /// <param name="userinfo"></param>
        /// <param name="innerxml"></param>
        /// <param name="error"></param>
        /// <returns></returns>
        public string ItemPriceapply(string userinfo, string innerxml, ref string error)
        {
            XmlDocument tempDoc1 = new XmlDocument();
            error = "";

            // Parsing runs before the try block, so malformed innerxml throws to the caller
            // instead of being reported in ErrDesc.
            tempDoc1.LoadXml(innerxml);


            string strItemID = tempDoc1.DocumentElement.GetAttribute("fchrItemID");
            string strprice = tempDoc1.DocumentElement.GetAttribute("fchrPrice");
            // A missing or empty fchrPrice attribute is priced as zero rather than failing the
            // decimal conversion.
            if (string.IsNullOrEmpty(strprice))
            {
                strprice = "0";
            }
            string strQuoteID = tempDoc1.DocumentElement.GetAttribute("fchrQuoteID");



            try
            {
                strItemID = strItemID.Replace("'", "''");
                // Round-tripping through decimal with the invariant culture keeps a dot separator
                // in the SQL text, so "12.50" stays "12.50". Non-numeric text throws
                // FormatException and ends up in error.
                strprice = Convert.ToDecimal(strprice, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
                strQuoteID = strQuoteID.Replace("'", "''");
                // Turns a,b into ('a','b') for both IN clauses below.
                strQuoteID = strQuoteID.Replace(",", "','");
                strQuoteID = "('" + strQuoteID + "')";

                DBHelp dBHelp = new DBHelp();
                //插入价格表商品
                string strSql = "   create table #t(fchrQuoteID uniqueidentifier)  insert into #t  select fchrQuoteID from  RetailPriceDetail with(nolock) where [fchrItemID]='" + strItemID + "' and fchrQuoteID in " + strQuoteID;
                strSql = strSql + "group by fchrQuoteID  ";
                strSql = strSql + " INSERT INTO [dbo].[RetailPriceDetail]([fchrdetailID],[fchrItemID],[flotRetailPrice] ,[fchrQuoteID],[fchrAccountID],[fdtmTimeStamp],[fbitSpecial]\r\n                   ,[flotVipPrice1],[flotVipPrice2],[flotVipPrice3] ,[flotVipPrice4] ,[flotVipPrice5] ,[flotVipPrice6],[fbitExport] ,[fdtmLastModifyTime])";
                strSql = strSql + "select NEWID(),'" + strItemID + "'," + strprice + ",r.fchrQuoteID,r.fchrAccountID,GETDATE(),0," + strprice + ",\r\n                    " + strprice + "," + strprice + "," + strprice + "," + strprice + "," + strprice + ", 0,getdate() from RetailPrice r with(nolock) left join #t " +
                    " on r.fchrQuoteID=#t.fchrQuoteID where #t.fchrQuoteID is null and r.fchrQuoteID in " + strQuoteID;

                // This select is the batch's only row-returning statement, so the first table
                // holds the names of the skipped lists.
                strSql = strSql + " select fchrQuoteName from  RetailPrice r with(nolock) inner join #t  on r.fchrQuoteID=#t.fchrQuoteID ";

                strSql = strSql + " drop table #t";


                DataSet dtBlur = dBHelp.ExecBackDataSet(strSql, userinfo);
                if (dtBlur != null && dtBlur.Tables[0] != null && dtBlur.Tables[0].Rows.Count > 0)
                {
                    error = "以下价格表已存在该商品：\r\n";
                    for (int i = 0; i < dtBlur.Tables[0].Rows.Count; i++)
                    {
                        error = error + "[" + dtBlur.Tables[0].Rows[i]["fchrQuoteName"].ToString() + "] ";
                        error = error + "\r\n";
                    }
                }
            }
            catch (Exception ex)
            {

                error = ex.Message;
            }
            // When no list already held the item, ErrDesc is empty.
            return "<SubCond ErrDesc='" + error + "' />";
        }
    }
}
