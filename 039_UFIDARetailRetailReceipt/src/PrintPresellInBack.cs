/*
 * Two print handlers that may switch the print-template names on the config node's next sibling
 * from the "Back" names to the normal names before printing, depending on the voucher behind a
 * code shown on the main form. PrintPresellReceipt reaches the retail voucher through the
 * gathering voucher whose fchrcode matches. PrintPresellPayMent looks up the retail voucher by its
 * own fchrcode. Each handler runs two scalar queries on a connection built from the SysConn
 * parameter: one for fintpresellstate and one for fchrretailvouchrelatingid. Only attribute values
 * that equal an exact "Back" name are rewritten, and any exception ends the handler silently,
 * keeping whatever renames were already made.
 */
using UFIDA.Retail.Components;
using System.Data;
using UFIDA.Retail.Utility;
using System.Data.SqlClient;
using UFIDA.Retail.Common;
using System.Windows.Forms;

namespace UFIDA.Retail.RetailReceipt
{
    public class PrintPresellInBack
    {
        /// <summary>
        /// Reads the code from the label-type control found under "退款单号". It renames all six
        /// template pairs when the presell state is "6". It renames only the receipt pair when a
        /// relating id exists and ReceiveMethod is 2.
        /// </summary>
        public void PrintPresellReceipt(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                string strCode = HandleEventHelper.GetControlValues(HandleEvent.FindControl("退款单号", args.HandleEvent.GetMainForm(sender)), "ExLabel"); 
                // The subquery can match more than one retail voucher. Only the scalar result
                // decides the branch.
                string sql = string.Format(@"select fintpresellstate from retailvouch WITH(NOLOCK)  where fchrretailvouchid in (select fchrretailvouchid from gatheringvouch WITH(NOLOCK)  where fchrcode='{0}')", EscapeSql(strCode));
                // The same connection object serves both queries in this method.
                SqlConnection conn = new SqlConnection(((object)SysPara.GetSysPara("SysConn")).ToString());
                object obj = SqlAccess.ExecuteScalar(conn, CommandType.Text, sql);
                // The value is compared through ToString, so a numeric 6 and the text "6" both
                // match. A null result, meaning no row, skips the block.
                if (obj != null && obj.ToString() == "6")
                {
                    // Each check tests one attribute on its own. For example, Pos
                    // "LSDBackPrintReceipt" with Common "X" becomes Pos "LSDPrintReceipt" with
                    // Common "X" unchanged. A missing attribute throws, and the empty catch then
                    // ends the handler.
                    if (args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value == "LSDBackPrintPayment")
                    {
                        args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value = "LSDPrintPayment";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value == "LSDBackPrintPayment_C")
                    {
                        args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value = "LSDPrintPayment_C";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value == "LSDBackPrintReceipt")
                    {
                        args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value = "LSDPrintReceipt";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value == "LSDBackPrintReceipt_C")
                    {
                        args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value = "LSDPrintReceipt_C";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value == "LSDBackPrintReceiptWithoutPayment")
                    {
                        args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value = "LSDPrintReceiptWithoutPayment";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value == "LSDBackPrintReceiptWithoutPayment_C")
                    {
                        args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value = "LSDPrintReceiptWithoutPayment_C";
                    }
                }

                // Second lookup on the same voucher. A non-empty relating id triggers this branch
                // regardless of the presell state.
                sql = string.Format(@"select fchrretailvouchrelatingid from retailvouch WITH(NOLOCK)  where fchrretailvouchid in (select fchrretailvouchid from gatheringvouch WITH(NOLOCK)  where fchrcode='{0}')", EscapeSql(strCode));
                obj = SqlAccess.ExecuteScalar(conn, CommandType.Text, sql);
                // Short-circuit evaluation means the ReceiveMethod parameter is read only when a
                // non-empty relating id was found.
                if (obj != null && obj.ToString() != string.Empty && GetReceiveMethod() == 2)
                {
                    // This branch touches only the receipt names. Payment and WithoutPayment names
                    // stay as they are, unless the state branch above already renamed them.
                    if (args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value == "LSDBackPrintReceipt")
                    {
                        args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value = "LSDPrintReceipt";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value == "LSDBackPrintReceipt_C")
                    {
                        args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value = "LSDPrintReceipt_C";
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Convert.ToInt32 of a null object yields 0, which never equals 2. Text that is not
        /// numeric throws, and the caller's catch absorbs it.
        /// </summary>
        private int GetReceiveMethod()
        {
            return System.Convert.ToInt32((object)SysPara.GetSysPara("ReceiveMethod"));
        }

        /// <summary>
        /// Doubles each single quote so the code stays inside the quoted SQL literal, for example
        /// O'Neil becomes O''Neil. A null stays null, which string.Format renders as empty, so the
        /// query compares against ''.
        /// </summary>
        private static string EscapeSql(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Reads the code from the label-type control found under "单据号" and queries retailvouch by
        /// that code directly, with no gathering-voucher subquery.
        /// </summary>
        public void PrintPresellPayMent(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                string strCode = HandleEventHelper.GetControlValues(HandleEvent.FindControl("单据号", args.HandleEvent.GetMainForm(sender)), "ExLabel");
                string sql = string.Format(@"select fintpresellstate from retailvouch WITH(NOLOCK)  where fchrcode='{0}'", EscapeSql(strCode));
                SqlConnection conn = new SqlConnection(((object)SysPara.GetSysPara("SysConn")).ToString());
                object obj = SqlAccess.ExecuteScalar(conn, CommandType.Text, sql);
                // The same "6" test and the same six renames as the receipt handler.
                if (obj != null && obj.ToString() == "6")
                {

                    if (args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value == "LSDBackPrintPayment")
                    {
                        args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value = "LSDPrintPayment";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value == "LSDBackPrintPayment_C")
                    {
                        args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value = "LSDPrintPayment_C";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value == "LSDBackPrintReceipt")
                    {
                        args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value = "LSDPrintReceipt";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value == "LSDBackPrintReceipt_C")
                    {
                        args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value = "LSDPrintReceipt_C";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value == "LSDBackPrintReceiptWithoutPayment")
                    {
                        args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value = "LSDPrintReceiptWithoutPayment";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value == "LSDBackPrintReceiptWithoutPayment_C")
                    {
                        args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value = "LSDPrintReceiptWithoutPayment_C";
                    }
                }

                // The relating-id branch here does not check ReceiveMethod.
                sql = string.Format(@"select fchrretailvouchrelatingid from retailvouch WITH(NOLOCK)  where fchrcode='{0}'", EscapeSql(strCode));
                obj = SqlAccess.ExecuteScalar(conn, CommandType.Text, sql);
                // Renames all six names, not only the receipt pair. When the state branch has
                // already run, nothing matches the "Back" names any more, so a second pass changes
                // nothing.
                if (obj != null && obj.ToString() != string.Empty)
                {
                    if (args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value == "LSDBackPrintPayment")
                    {
                        args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value = "LSDPrintPayment";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value == "LSDBackPrintPayment_C")
                    {
                        args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value = "LSDPrintPayment_C";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value == "LSDBackPrintReceipt")
                    {
                        args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value = "LSDPrintReceipt";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value == "LSDBackPrintReceipt_C")
                    {
                        args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value = "LSDPrintReceipt_C";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value == "LSDBackPrintReceiptWithoutPayment")
                    {
                        args.ConfigNode.NextSibling.Attributes["PosPrintTemplateName"].Value = "LSDPrintReceiptWithoutPayment";
                    }
                    if (args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value == "LSDBackPrintReceiptWithoutPayment_C")
                    {
                        args.ConfigNode.NextSibling.Attributes["CommonPrintTemplateName"].Value = "LSDPrintReceiptWithoutPayment_C";
                    }
                }
            }
            catch
            {
            }
        }
    }
}
