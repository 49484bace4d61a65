/*
 * Saves a till's deposit voucher or deposit adjustment from its XML in one SQL transaction,
 * replacing any stored voucher with the same id. The two public calls differ only in the table,
 * the id columns and the procedure name they pass to SaveVouch. SaveVouch deletes the old detail
 * and head rows, inserts the head, then inserts each detail row tied to the head's id. Insert maps
 * each row's attributes onto the table's columns by reading the table's schema first, and Run
 * executes one parameterised statement.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Xml;
using Microsoft.VisualBasic.CompilerServices;
using UFIDA.U8.DRP.Lib.Base.Common.UData;

namespace U860RM_Public.U860RM_Public
{
    /// <summary>
    /// The deposit calls of the head office's Deposit handler: a till's deposit voucher (goods a
    /// member leaves at the store, or takes back) and a deposit adjustment are saved as the till
    /// sends them, &lt;data&gt;&lt;Head&gt;&lt;Row .../&gt;&lt;/Head&gt;&lt;Detail&gt;&lt;Row .../&gt;...&lt;/Detail&gt;&lt;/data&gt;:
    /// the head row into DepositVouch (DepositAdjust), each detail row into DepositVouchDetail
    /// (DepositAdjustDetail), in the columns the tables have. Saving a voucher again replaces it.
    /// </summary>
    public partial class ClsDeposit
    {
        public object SaveDepositVouch(string connstring, string inXML, ref object outXml, ref object ErrDesc)
        {
            return SaveVouch(connstring, inXML, ref outXml, ref ErrDesc, "DepositVouch", "fchrDepositID", "fchrDepositDetailID", "SaveDepositVouch");
        }

        public object SaveDepositAdjust(string connstring, string inXML, ref object outXml, ref object ErrDesc)
        {
            return SaveVouch(connstring, inXML, ref outXml, ref ErrDesc, "DepositAdjust", "fchrDepositAdjustID", "fchrDepositAdjustDetailID", "SaveDepositAdjust");
        }

        private object SaveVouch(string connstring, string inXML, ref object outXml, ref object ErrDesc, string table, string idColumn, string detailIDColumn, string procedure)
        {
            SqlConnection Cnn = null;
            ErrDesc = "";
            outXml = "";
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(inXML);
                // A request without data/Head/Row leaves head null, so GetAttribute throws and the
                // call ends in the catch with the exception's text in ErrDesc.
                XmlElement head = (XmlElement)doc.SelectSingleNode("data/Head/Row");
                string id = head.GetAttribute(idColumn);
                Cnn = UDataProvider.GetConnection(connstring);
                UDataProvider.OpenConnection(ref Cnn);
                using (SqlTransaction transaction = Cnn.BeginTransaction())
                {
                    // Details are deleted before their head, and both are deleted before any
                    // insert, so saving the same id again leaves only the rows of this request.
                    Run(Cnn, transaction, "delete from " + table + "Detail where " + idColumn + "=@id", new Dictionary<string, object> { { "@id", id } });
                    Run(Cnn, transaction, "delete from " + table + " where " + idColumn + "=@id", new Dictionary<string, object> { { "@id", id } });
                    Insert(Cnn, transaction, table, head);
                    foreach (XmlElement row in doc.SelectNodes("data/Detail/Row"))
                    {
                        // Each detail row is stamped with the head's id and a fresh GUID as its
                        // own id, overwriting any values the till sent for these two columns.
                        row.SetAttribute(idColumn, id);
                        row.SetAttribute(detailIDColumn, Guid.NewGuid().ToString());
                        Insert(Cnn, transaction, table + "Detail", row);
                    }
                    // Any exception before this point leaves the transaction uncommitted, and
                    // disposing it as the using block ends rolls the whole voucher back.
                    transaction.Commit();
                }
                UDataProvider.CloseConnection(ref Cnn);
                SetComplete();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                UDataProvider.CloseConnection(ref Cnn);
                // ErrDesc always takes the exception's message here, because nothing earlier in
                // this method sets an error text.
                ErrDesc = ex.Message;
                string RaiseError_varErrDesc = myUnhandledError;
                string RaiseError_strProcedureName = procedure + " Function";
                UDRP_Helpers.RaiseError(ref RaiseError_varErrDesc, ref RaiseError_strProcedureName);
                SetAbort();
                ProjectData.ClearProjectError();
            }
            return null;
        }

        /// <summary>A row's attributes into the columns of the table that have their names, as the columns' types; an empty value is NULL.</summary>
        private static void Insert(SqlConnection cnn, SqlTransaction transaction, string table, XmlElement row)
        {
            // The top 0 select returns no rows but fills the DataTable with the table's column
            // names and .NET types. These decide which attributes are stored and how each is
            // converted.
            SqlCommand schema = new SqlCommand("select top 0 * from " + table, cnn, transaction);
            DataTable columns = new DataTable();
            new SqlDataAdapter(schema).Fill(columns);
            List<string> names = new List<string>();
            Dictionary<string, object> values = new Dictionary<string, object>();
            foreach (XmlAttribute attribute in row.Attributes)
            {
                // Attributes that name no column are skipped. Contains matches names ignoring
                // case, and the statement uses the column's own spelling.
                if (!columns.Columns.Contains(attribute.Name)) continue;
                DataColumn column = columns.Columns[attribute.Name];
                names.Add(column.ColumnName);
                object value = DBNull.Value;
                if (attribute.Value != "")
                {
                    // For a bit column only 1 or true (in any case) give true, and anything else
                    // gives false. Other types convert with the invariant culture, so 12.5 becomes
                    // decimal 12.5 whatever the server's locale. A value that does not convert
                    // throws into SaveVouch's catch.
                    value = column.DataType == typeof(bool) ? attribute.Value == "1" || string.Equals(attribute.Value, "true", StringComparison.OrdinalIgnoreCase)
                        : Convert.ChangeType(attribute.Value, column.DataType, CultureInfo.InvariantCulture);
                }
                // Parameters are named by position, @p0, @p1 and so on, in the same order as
                // names, so the column list and the value list line up.
                values.Add("@p" + values.Count, value);
            }
            List<string> parameters = new List<string>(values.Keys);
            Run(cnn, transaction, "insert into " + table + " (" + string.Join(",", names.ToArray()) + ") values (" + string.Join(",", parameters.ToArray()) + ")", values);
        }

        private static void Run(SqlConnection cnn, SqlTransaction transaction, string sql, Dictionary<string, object> values)
        {
            SqlCommand command = new SqlCommand(sql, cnn, transaction);
            foreach (KeyValuePair<string, object> value in values)
            {
                command.Parameters.AddWithValue(value.Key, value.Value);
            }
            command.ExecuteNonQuery();
        }
    }
}
