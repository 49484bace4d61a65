/*
 * Event handlers for retail document forms that read and adjust the detail grid's DTDetail table
 * or the header controls. They recompute line amounts from quantity and price, cap outbound
 * quantities at the notified quantity, validate a VIP code against its card class, type and point
 * rule, rewrite the list's XML filter, and look up stock on hand for each line. Each public
 * handler takes the sender and ExternalMethodCallArgs and finds its form either from the sender or
 * from args.HandleEvent.SourceForm. The grid-based handlers then locate the grid by the control
 * name NAME382. SQL is built as text, with each value passed through EscapeSqlValue. Every public
 * handler wraps its body in a catch that discards exceptions, so a failure keeps any changes
 * already made and shows no message.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Text;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// Holds no state; every handler resolves its form, grid and text boxes again on each call, so
    /// the handlers can run in any order.
    /// </summary>
    public class CheckSetout
    {
        /// <summary>
        /// Recomputes flotMoney for the grid's current row only, as flotQuantity times the price
        /// column, in single precision.
        /// </summary>
        public void UpDateDataGridFchrMoney(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                Control control = sender as Control;
                Form form = control.FindForm();

                ExUltraGrid dg = HandleEventHelper.FindControl("NAME382", form) as ExUltraGrid;
                DataSet dataset = dg.DataSource as DataSet;
                DataTable dt = dataset.Tables["DTDetail"];

                // The price column is flotQuotePrice when present, otherwise 零售价; an empty name
                // means neither exists, and the check below returns without changes.
                string  Field = "";
                if (dt.Columns.Contains("flotQuotePrice"))
                   Field = "flotQuotePrice";
                else if (dt.Columns.Contains("零售价"))
                   Field = "零售价";

                if (!(dt.Columns.Contains("flotMoney") && dt.Columns.Contains("flotQuantity") && Field!=""))
                    return;

                // Counts rows still held in the table with state Deleted, and adds that count to
                // the grid's current row index to choose a table row.
                int iCount = 0;

                foreach (DataRow dr in dt.Rows)
                {
                    if (dr.RowState == System.Data.DataRowState.Deleted)
                        iCount++;
                }

                // Example: with current index 2 and one deleted row, table row 3 is updated; an
                // index past the end throws, and the catch below swallows it.
                int irow = dg.CurrentRowIndex + iCount;
                // DBNull converts to an empty string, so a row missing either the quantity or the
                // price keeps its old amount.
                if ((dt.Rows[irow]["flotQuantity"].ToString() != "") && (dt.Rows[irow][Field].ToString() != ""))
                {
                    // Example: quantity 3 and price 2.5 store 7.5.
                    dt.Rows[irow]["flotMoney"] = Convert.ToSingle(dt.Rows[irow]["flotQuantity"]) * Convert.ToSingle(dt.Rows[irow][Field]);
                }

            }
            catch
            {
            }

        }

        /// <summary>
        /// Walks every non-deleted row, and where flotOldQuantity is non-zero and flotquantity
        /// exceeds it, shows the error and resets flotquantity to flotOldQuantity; a zero old
        /// quantity means no cap.
        /// </summary>
        public void CheckQuantity(object sender, ExternalMethodCallArgs args)
        {

            try
            {
                Control control = sender as Control;
                Form form = control.FindForm();

                ExUltraGrid dg = HandleEventHelper.FindControl("NAME382", form) as ExUltraGrid;
                DataSet dataset = dg.DataSource as DataSet;
                DataTable dt = dataset.Tables["DTDetail"];

                if (!dt.Columns.Contains("flotQuotePrice"))
                {
                    dt.Columns.Contains("零售价");
                }

                // Returns unless both the notified-quantity and the entered-quantity columns
                // exist.
                if (!(dt.Columns.Contains("flotOldQuantity") && dt.Columns.Contains("flotquantity")))
                    return;

                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    if (dt.Rows[i].RowState != DataRowState.Deleted)
                    {
                        // Example: old quantity 5 with entered 7 shows the message and stores 5;
                        // an entered value of 5 or less passes. The message appears once for each
                        // offending row.
                        if (Tools.GetDblColumnValue(dt.Rows[i]["flotOldQuantity"]) != 0 && (Tools.GetDblColumnValue(dt.Rows[i]["flotquantity"]) > Tools.GetDblColumnValue(dt.Rows[i]["flotOldQuantity"])))
                        {
                            RetailMessageBox.ShowError("出库数量不能大于出库通知数量!");
                            dt.Rows[i]["flotquantity"] = Tools.GetDblColumnValue(dt.Rows[i]["flotOldQuantity"]);
                        }
                    }
                }
            }
            catch
            {

            }
        }

        /// <summary>
        /// Applies the same cap as CheckQuantity to the single-record detail form's text boxes,
        /// only when the parent window title contains the store-stock outbound title in either of
        /// its two written forms.
        /// </summary>
        public void CheckDetailQuantity(object sender, ExternalMethodCallArgs args)
        {

            try
            {
                Control control = sender as Control;
                Form form = control.FindForm();


                // The as-cast yields null for a form that is not a frmDetail; the resulting
                // exception is swallowed, so nothing is checked.
                if ((form as frmDetail).MyParent.Text.Contains("店存出库单") || (form as frmDetail).MyParent.Text.Contains("店存出庫單"))
                {
                    ExTextBox bitConsult = HandleEventHelper.FindControl("fbitConsult", form) as ExTextBox;
                    ExTextBox tbQuantity = HandleEventHelper.FindControl("flotQuantity", form) as ExTextBox;
                    ExTextBox tbOldQuantity = HandleEventHelper.FindControl("flotOldQuantity", form) as ExTextBox;

                    // After the error, the quantity box shows the notified quantity copied from
                    // tbOldQuantity.
                    if (Tools.GetDblColumnValue(tbOldQuantity.ControlValue) != 0 && (Tools.GetDblColumnValue(tbQuantity.ControlValue) > Tools.GetDblColumnValue(tbOldQuantity.ControlValue)))
                    {
                        RetailMessageBox.ShowError("出库数量不能大于出库通知数量!");
                        tbQuantity.ControlValue = tbOldQuantity.ControlValue;
                    }
                }
            }
            catch
            {

            }
        }

        /// <summary>
        /// Validates the VIP code typed into the sender box and, on success, fills the card class
        /// name and id boxes. Each failure clears the code and the class name, returns focus to the
        /// code box and shows its own warning resource.
        /// </summary>
        public void CheckVipCode(object sender, ExternalMethodCallArgs args)
        {

            try
            {
                ExTextBox tb=sender as ExTextBox;
                ExTextBox tbname =  HandleEventHelper.FindControl("fchrVIPCardClassName", tb.FindForm()) as ExTextBox;
                ExTextBox tbid = HandleEventHelper.FindControl("fchrVIPCardClassID", tb.FindForm()) as ExTextBox;


                // A blank code clears only the class name; the class id box keeps its value.
                if(tb.ControlValue.Trim()=="")
                {
                    tbname.ControlValue = "";
                    return;
                }
                string vipcode=tb.ControlValue.Trim();

                // Runs two statements in one batch. Result table 0 is the card class reached from
                // the code through VipCodeCollate and VipConsumer, and table 1 holds exact matches
                // of the code itself; the table indexes used below depend on this order.
                StringBuilder sb = new StringBuilder();
                sb.Append(" Select fchrVIPCardClassName,fchrVIPCardClassID,fchrVipCardTypeID,fchrAddPointRuleID from VIPCardClass where fchrVIPCardClassID in( ");
                sb.Append(" Select fchrVIPCardClassID From VipConsumer Where fchrVipConsumerId ");
                sb.Append(" In(Select fchrVipConsumerId From VipCodeCollate Where fchrVipCode ");
                sb.AppendFormat(" ='{0}'));", EscapeSqlValue(vipcode));
                sb.AppendFormat(" SELECT fchrvipcode FROM VipCodeCollate where fchrvipcode='{0}';", EscapeSqlValue(vipcode));


                DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sb.ToString());
                // An unknown code is checked before a missing card class, so each case gets its
                // own message.
                if (ds.Tables[1].Rows.Count == 0)
                {
                    tb.ControlValue = "";
                    tbname.ControlValue = "";
                    tb.Focus();
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0024);
                    return;
                }

                if (ds.Tables[0].Rows.Count <= 0)
                {
                    tb.ControlValue = "";
                    tbname.ControlValue = "";
                    tb.Focus();
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0025);
                    return;
                }

                // Only the first class row is used when several match.
                string typeid = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrVipCardTypeID"]);
                string ruleid = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrAddPointRuleID"]);


                // Second batch: table 0 is the card type's discount rate, table 1 its special
                // discount rows, and table 2 the point-adding rule.
                sb = new StringBuilder();
                sb.AppendFormat("select fdecvipdiscountrate from vipcardtype where fchrVipCardTypeID='{0}';", EscapeSqlValue(typeid));
                sb.AppendFormat("select fdecVIPSpecialDiscountRate from VIPCardTypeDetail where fchrVipCardTypeID='{0}';", EscapeSqlValue(typeid));
                sb.AppendFormat("select * from VIPCardAddPointRule where fchrAddPointRuleID='{0}';", EscapeSqlValue(ruleid));

                DataSet ds2 = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sb.ToString());

                // A type with no special discount rows needs a type row with a non-empty discount
                // rate; a type that has special rows skips this check.
                if (ds2.Tables[1].Rows.Count == 0)
                {
                    if (ds2.Tables[0].Rows.Count == 0)
                    {
                        tb.ControlValue = "";
                        tbname.ControlValue = "";
                        tb.Focus();
                        RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0026);
                        return;
                    }

                    if (ds2.Tables[0].Rows[0][0].ToString().Equals(""))
                    {
                        tb.ControlValue = "";
                        tbname.ControlValue = "";
                        tb.Focus();
                        RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0026);
                        return;
                    }
                }

                // The point rule row is required in every case.
                if (ds2.Tables[2].Rows.Count == 0)
                {
                    tb.ControlValue = "";
                    tbname.ControlValue = "";
                    tb.Focus();
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0027);
                    return;
                }

                // Both values come from the class row of the first batch, not from the second
                // batch.
                tbname.ControlValue = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrVIPCardClassName"]);
                tbid.ControlValue = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrVIPCardClassID"]);
            }
            catch
            {

            }
        }

        /// <summary>
        /// Recomputes flotMoney for every non-deleted row in single precision, unlike
        /// UpDateDataGridFchrMoney, which touches only the current row.
        /// </summary>
        public void CountDataGridFchrMoney(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                Control control = sender as Control;
                Form form = null;

                // When the sender's runtime type is CommandButton, the button sits two parent
                // levels below a frmDetail, and the grid is found on that form's MyParent;
                // otherwise the event's SourceForm is used.
                if (sender.GetType().ToString() == "UFIDA.Retail.Components.CommandButton")
                {
                    form = (control.Parent.Parent as frmDetail).MyParent;
                }
                else
                {
                    form = args.HandleEvent.SourceForm;
                }


                ExUltraGrid dg = HandleEventHelper.FindControl("NAME382", form) as ExUltraGrid;
                DataSet dataset = dg.DataSource as DataSet;
                DataTable dt = dataset.Tables["DTDetail"];

                string Field = "";
                if (dt.Columns.Contains("flotQuotePrice"))
                    Field = "flotQuotePrice";
                else if (dt.Columns.Contains("零售价"))
                    Field = "零售价";

                if (!(dt.Columns.Contains("flotMoney") && dt.Columns.Contains("flotQuantity") && Field != ""))
                    return;

                foreach (DataRow dr in dt.Rows)
                {
                    if (dr.RowState != DataRowState.Deleted)
                    {
                        // Rows with an empty quantity or price keep their previous amount; for
                        // example, quantity 3 and price 2.5 give 7.5.
                        if ((dr["flotQuantity"].ToString() != "") && (dr[Field].ToString() != ""))
                        {
                            dr["flotMoney"] = Convert.ToSingle(dr["flotQuantity"]) * Convert.ToSingle(dr[Field]);
                        }
                    }
                }
            }
            catch
            {

            }
        }

        /// <summary>
        /// Rewrites the list form's WhereAs filter XML. The item-category node and the
        /// fchrItemCDef11 to fchrItemCDef16 nodes become InincludedSQL elements that carry SQL
        /// predicates, and every other Node is copied through unchanged.
        /// </summary>
        public void ChangeItemTypeSearchText(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                frmQuery query = sender as frmQuery;
                frmList list = query.InitForm.MainForm as frmList;

                // There is nothing to rewrite when the list has no filter.
                string oldValue = list.WhereAs;
                if (string.IsNullOrEmpty(oldValue))
                    return;

                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(oldValue);

                StringBuilder newValue = new StringBuilder();
                newValue.Append("<Where>");
                // Only the Node children of the root Where element are read; anything else under
                // Where is left out of the rebuilt XML.
                XmlNodeList xnodes = xmlDoc.SelectNodes("Where/Node");

                string tempValue = string.Empty;
                foreach (XmlNode xnode in xnodes)
                {
                    // Name, Value and Value1 are read directly. A missing attribute throws, and
                    // because WhereAs is assigned only after the loop, the filter then stays as it
                    // was.
                    string column = xnode.Attributes["Name"].Value;

                    switch (column)
                    {
                        // The selected category expands into an OR list in parentheses; an empty
                        // expansion drops the condition entirely.
                        case "存货分类id":
                            tempValue = BuildSearchText(xnode.Attributes["Value"].Value);
                            if (!tempValue.Equals(string.Empty))
                                newValue.Append(string.Format("<InincludedSQL Value=\"({0})\" />", tempValue));
                            break;


                        case "fchrItemCDef11":
                        case "fchrItemCDef12":
                        case "fchrItemCDef13":
                        case "fchrItemCDef14":
                            // Both bounds give BETWEEN, and a single bound gives >= or <=. The
                            // operators are written as XML entities so the predicate can sit in an
                            // attribute value. Example: Value A and Value1 C on fchrItemCDef11
                            // give (  fchrItemCDef11 between 'A' and 'C').
                            if (!string.IsNullOrEmpty(xnode.Attributes["Value"].Value) &&
                                 !string.IsNullOrEmpty(xnode.Attributes["Value1"].Value))
                                tempValue = "  " + xnode.Attributes["Name"].Value + " between '" + EscapeSqlValue(xnode.Attributes["Value"].Value) + "' and '" +
                                        EscapeSqlValue(xnode.Attributes["Value1"].Value) + "'";
                            else
                            {
                                if (!string.IsNullOrEmpty(xnode.Attributes["Value"].Value))
                                    tempValue = "  " + xnode.Attributes["Name"].Value + "&gt;='" + EscapeSqlValue(xnode.Attributes["Value"].Value) + "'";
                                else if (!string.IsNullOrEmpty(xnode.Attributes["Value1"].Value))
                                    tempValue = "  " + xnode.Attributes["Name"].Value + "&lt;='" + EscapeSqlValue(xnode.Attributes["Value1"].Value) + "'";
                            }

                            newValue.Append(string.Format("<InincludedSQL Value=\"({0})\" />", tempValue));
                            break;

                        case "fchrItemCDef15":
                        case "fchrItemCDef16":
                            // Uses the same bound logic, but the column is converted with style
                            // 121 and cut to ten characters, yyyy-mm-dd, so only the date part is
                            // compared, as text.
                            if (!string.IsNullOrEmpty(xnode.Attributes["Value"].Value) &&
                                 !string.IsNullOrEmpty(xnode.Attributes["Value1"].Value))
                                tempValue = "  convert(varchar(10)," + xnode.Attributes["Name"].Value + ",121) between '" + EscapeSqlValue(xnode.Attributes["Value"].Value) + "' and '" +
                                        EscapeSqlValue(xnode.Attributes["Value1"].Value) + "'";
                            else
                            {
                                if (!string.IsNullOrEmpty(xnode.Attributes["Value"].Value))
                                    tempValue = "  convert(varchar(10)," + xnode.Attributes["Name"].Value + ",121)&gt;='" + EscapeSqlValue(xnode.Attributes["Value"].Value) + "'";
                                else if (!string.IsNullOrEmpty(xnode.Attributes["Value1"].Value))
                                    tempValue = "  convert(varchar(10)," + xnode.Attributes["Name"].Value + ",121)&lt;='" + EscapeSqlValue(xnode.Attributes["Value1"].Value) + "'";
                            }
                            newValue.Append(string.Format("<InincludedSQL Value=\"({0})\" />", tempValue));
                            break;

                        default:
                            // OuterXml keeps the node's markup and attribute escaping as they
                            // were.
                            newValue.Append(xnode.OuterXml);
                            break;
                    }
                }

                newValue.Append("</Where>");
                list.WhereAs = newValue.ToString();
            }
            catch
            {

            }
        }

        /// <summary>
        /// Looks up the category code for itemTypeId, then collects every category whose code
        /// begins with that code, itself included, and joins their ids with OR. For example, code
        /// 01 matches 01 and 0101 and gives fchrItemTypeId='X' or fchrItemTypeId='Y'. It returns
        /// empty when the id is unknown or on any exception, and the caller then adds no condition.
        /// </summary>
        private string BuildSearchText(string itemTypeId)
        {
            try
            {
                string sql = string.Format("select fchrItemType from itemType where fchrItemTypeId='{0}'", EscapeSqlValue(itemTypeId));
                DataTable tableItemType = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                if (tableItemType != null && tableItemType.Rows.Count > 0)
                {
                    StringBuilder sb = new StringBuilder();
                    sql = string.Format("select fchrItemTypeId from itemType where fchrItemType like '{0}%'", EscapeSqlValue(tableItemType.Rows[0]["fchrItemType"].ToString()));
                    DataTable tableChildrens = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                    if (tableChildrens != null)
                    {
                        foreach (DataRow row in tableChildrens.Rows)
                        {
                            // The first id is written without a leading or.
                            if (sb.Length > 0)
                                sb.Append(string.Format(" or fchrItemTypeId='{0}'", EscapeSqlValue(row["fchrItemTypeId"].ToString())));
                            else
                                sb.Append(string.Format("fchrItemTypeId='{0}'", EscapeSqlValue(row["fchrItemTypeId"].ToString())));
                        }
                    }

                    return sb.ToString();
                }
                else
                    return string.Empty;
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Doubles every single quote so the value stays inside a quoted SQL literal, for example
        /// it's becomes it''s. Null comes back as null, which string.Format renders as empty.
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            if (value == null)
                return value;
            return value.Replace("'", "''");
        }

        /// <summary>
        /// Recomputes flotMoney for all non-deleted rows in decimal arithmetic, then has the
        /// handler refresh the totals.
        /// </summary>
        public void UpDateMoney(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                Control control = sender as Control;
                Form form = control.FindForm();

                ExUltraGrid dg = HandleEventHelper.FindControl("NAME382", form) as ExUltraGrid;
                DataSet dataset = dg.DataSource as DataSet;
                DataTable dt = dataset.Tables["DTDetail"];

                string Field = "";
                if (dt.Columns.Contains("flotQuotePrice"))
                    Field = "flotQuotePrice";
                else if (dt.Columns.Contains("零售价"))
                    Field = "零售价";

                if (!(dt.Columns.Contains("flotMoney") && dt.Columns.Contains("flotQuantity") && Field != ""))
                    return;

                foreach (DataRow dr in dt.Rows)
                {
                    if (dr.RowState != System.Data.DataRowState.Deleted &&
                        dr["flotQuantity"].ToString() != "" && dr[Field].ToString() != "")
                    {
                        // Decimal keeps 3 × 2.5 = 7.5 exact. Convert.ToDecimal throws on
                        // non-numeric text, which stops the loop with earlier rows already
                        // updated.
                        dr["flotMoney"] = decimal.Multiply(Convert.ToDecimal(dr["flotQuantity"]), Convert.ToDecimal(dr[Field]));
                    }
                }

                // Runs only after every row is updated, so the totals include the new amounts; it
                // is skipped if any earlier step throws.
                args.HandleEvent.UpdateTotal(null, null);
            }
            catch
            {

            }
        }
        /// <summary>
        /// For each non-deleted row with an item id, sums the stock of that item for the same ten
        /// free attributes into flotStockQuantity, and sets empty out and required quantities to
        /// zero. One query runs for each row.
        /// </summary>
        public void GetStockQuantity(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                Control control = sender as Control;
                Form form = null;

                if (sender.GetType().ToString() == "UFIDA.Retail.Components.CommandButton")
                {
                    form = (control.Parent.Parent as frmDetail).MyParent;
                }
                else
                {
                    form = args.HandleEvent.SourceForm;
                }


                ExUltraGrid dg = HandleEventHelper.FindControl("NAME382", form) as ExUltraGrid;
                DataSet dataset = dg.DataSource as DataSet;
                DataTable dt = dataset.Tables["DTDetail"];

                foreach (DataRow dr in dt.Rows)
                {
                    if (dr.RowState != DataRowState.Deleted && !dr["fchritemid"].ToString().Equals(""))
                    {
                        // The free attributes are compared with isnull(...,'') in the database,
                        // and a DBNull in the row becomes an empty string, so an attribute missing
                        // on both sides still matches.
                        string strSQL = string.Format("select sum(isnull(flotQuantity,0)) as flotQuantity from itemstocks where fchrItemID='{0}' and isnull(fchrFree1,'')='{1}' and isnull(fchrFree2,'')='{2}' and isnull(fchrFree3,'')='{3}' and isnull(fchrFree4,'')='{4}' and isnull(fchrFree5,'')='{5}' and isnull(fchrFree6,'')='{6}' and isnull(fchrFree7,'')='{7}' and isnull(fchrFree8,'')='{8}' and isnull(fchrFree9,'')='{9}' and isnull(fchrFree10,'')='{10}'", EscapeSqlValue(dr["fchritemid"].ToString()),
                        EscapeSqlValue(dr["fchrFree1"].ToString()), EscapeSqlValue(dr["fchrFree2"].ToString()), EscapeSqlValue(dr["fchrFree3"].ToString()), EscapeSqlValue(dr["fchrFree4"].ToString()), EscapeSqlValue(dr["fchrFree5"].ToString()), EscapeSqlValue(dr["fchrFree6"].ToString()), EscapeSqlValue(dr["fchrFree7"].ToString()), EscapeSqlValue(dr["fchrFree8"].ToString()), EscapeSqlValue(dr["fchrFree9"].ToString()), EscapeSqlValue(dr["fchrFree10"].ToString()));

                        DataTable dttmp = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSQL);

                        // An aggregate without GROUP BY returns one row even when nothing matches,
                        // with a NULL sum; the zero branch below runs only when the call returns
                        // null or an empty table.
                        if (dttmp != null && dttmp.Rows.Count > 0)
                        {
                            if (!(dt.Columns.Contains("flotRate")))
                                dr["flotStockQuantity"] = dttmp.Rows[0]["flotQuantity"];
                            else
                            {
                                // When the row's unit differs from fchrRMUnitID and the rate is
                                // non-zero, the sum is multiplied by flotRate; for example, 24
                                // with rate 0.5 stores 12. Otherwise the raw sum is stored.
                                if (Tools.GetStringColumnValue(dr["fchrUnitID"]) != Tools.GetStringColumnValue(dr["fchrRMUnitID"]) &&
                                    Tools.GetDblColumnValue(dr["flotRate"]) != 0)
                                {
                                    dr["flotStockQuantity"] = Tools.GetDblColumnValue(dttmp.Rows[0]["flotQuantity"]) *
                                                              Tools.GetDblColumnValue(dr["flotRate"]);
                                }
                                else
                                    dr["flotStockQuantity"] = dttmp.Rows[0]["flotQuantity"];
                            }
                        }
                        else
                            dr["flotStockQuantity"] = 0;

                        // flotRequiredQuantity is set to zero only if that column exists in the
                        // table.
                        if (dr["flotOutQuantity"].ToString().Equals(""))
                            dr["flotOutQuantity"] = 0;

                        if (dt.Columns.Contains("flotRequiredQuantity") && dr["flotRequiredQuantity"].ToString().Equals(""))
                            dr["flotRequiredQuantity"] = 0;
                    }
                }
            }
            catch
            {

            }
        }
    }
}
