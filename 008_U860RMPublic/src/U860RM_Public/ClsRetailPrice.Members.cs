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
                ADODB.Recordset rs = Conn.Execute("SELECT TOP 1 fchrItemID FROM RetailPriceDetail WITH(NOLOCK) WHERE fchrAccountID='" + SqlText(AccountID)
                    + "' AND fchrQuoteID='" + SqlText(RetailPriceID) + "' AND fchrItemID='" + SqlText(ItemID) + "'");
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
