/*
 * Checks through ADO whether RetailPriceDetail already holds a line for the item in that price
 * list; the positional parameters bind in the order account, quote, item. An error also returns
 * false, so a caller can tell not found from failed only by strErr.
 */
using System;

namespace U860RM_Public.U860RM_Public
{
    public partial class ClsRetailPrice
    {
        /// <summary>Whether the item already has a line in the retail price list.</summary>
        private bool IsExistInRP(ADODB.Connection Conn, string AccountID, string RetailPriceID, string ItemID, ref string strErr)
        {
            try
            {
                ADODB.Command command = new ADODB.Command();
                command.let_ActiveConnection(Conn);
                command.CommandText = "SELECT TOP 1 fchrItemID FROM RetailPriceDetail WITH(NOLOCK) WHERE fchrAccountID=? AND fchrQuoteID=? AND fchrItemID=?";
                object recordsAffected;
                ADODB.Recordset rs = command.Execute(out recordsAffected, new object[] { AccountID, RetailPriceID, ItemID });
                return !rs.EOF;
            }
            catch (Exception ex)
            {
                strErr = ex.Message;
                return false;
            }
        }
    }
}
