/*
 * Saves one form document in a single transaction and reports back through its ref arguments. Save
 * parses InXml, finds the Data element and gets the connection string from the login component. It
 * then reads the template's sections and saves the head row with SaveRow. For each detail section
 * it deletes the head's stored rows, inserts the posted ones, and commits. Every failure sets
 * ErrDesc, and the return value is null in every case. SaveRow learns each table's columns through
 * Columns and converts each field's text with Value before building a parameterised INSERT or
 * UPDATE.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace UFIDA.U8.DRP.Lib.Business.U8DRP_Template
{
    /// <summary>
    /// Saves a form's XML into the login's back-office database. The form is
    /// &lt;Data MainID='template'&gt;&lt;Head&gt;&lt;Row&gt;&lt;field Value='...'/&gt;...&lt;/Row&gt;&lt;/Head&gt;
    /// &lt;Section&gt;&lt;Row&gt;...&lt;/Row&gt;...&lt;/Section&gt;&lt;/Data&gt;; the template's rows in TemplateTable
    /// name the table and key field of its Head and of each detail section. A head row with an
    /// empty key is inserted under a new GUID, one with a key replaces the stored row's fields; the
    /// detail rows of a section replace the stored ones of that head. Fields that are not columns of
    /// the table are left out. OutXml is the form with its keys filled in.
    /// </summary>
    [ProgId("U8DRP_Template.SaveC")]
    [ComVisible(true)]
    public class SaveC
    {
        /// <summary>
        /// One TemplateTable row: the table a section is stored in and its key column.
        /// </summary>
        class Section
        {
            public string TableName;
            public string KeyField;
        }

        public object Save(string UserInfo, object InXml, ref object OutXml, ref object ErrDesc)
        {
            ErrDesc = "";
            XmlDocument form = new XmlDocument();
            try
            {
                form.LoadXml(Conversions.ToString(InXml));
            }
            catch (XmlException)
            {
                ErrDesc = "传入的参数错误！";
                return null;
            }
            // Data may be the root element or a direct child of it.
            XmlElement data = form.DocumentElement.Name == "Data" ? form.DocumentElement : (XmlElement)form.DocumentElement.SelectSingleNode("Data");
            if (data == null)
            {
                ErrDesc = "传入的参数错误！";
                return null;
            }
            try
            {
                object[] args = new object[] { UserInfo, "", "", ErrDesc };
                bool[] copyBack = new bool[] { false, false, false, true };
                string connectionString = Conversions.ToString(NewLateBinding.LateGet(Interaction.CreateObject("U8DRP_LoginInfo.LoginInfoC", ""), null, "getConn_NET", args, null, null, copyBack));
                // The binder reports through copyBack whether the callee's ref error text was
                // written back; any non-empty text ends the save.
                if (copyBack[3]) ErrDesc = args[3];
                if (Conversions.ToString(ErrDesc) != "") return null;
                using (SqlConnection connection = new SqlConnection(connectionString))
                {
                    connection.Open();
                    // A return before Commit, or an exception, leaves the transaction uncommitted,
                    // and disposing it rolls back every statement run so far.
                    using (SqlTransaction transaction = connection.BeginTransaction())
                    {
                        // Section names match without case; a missing MainID attribute reads as an
                        // empty string.
                        Dictionary<string, Section> sections = ReadTemplate(connection, transaction, data.GetAttribute("MainID"));
                        Section head;
                        if (!sections.TryGetValue("Head", out head))
                        {
                            ErrDesc = "找不到单据模板：" + data.GetAttribute("MainID");
                            return null;
                        }
                        // Only the first Head/Row is saved.
                        XmlElement headRow = (XmlElement)data.SelectSingleNode("Head/Row");
                        if (headRow == null)
                        {
                            ErrDesc = "传入的参数错误！";
                            return null;
                        }
                        string key = SaveRow(connection, transaction, head, headRow, null, null, true);
                        foreach (XmlNode node in data.ChildNodes)
                        {
                            Section detail;
                            if (node.Name == "Head" || !sections.TryGetValue(node.Name, out detail)) continue;
                            // The detail table must have a column named like the head's key field.
                            // If two elements name the same section, only the rows of the last one
                            // remain, since its delete removes the rows just inserted.
                            Execute(connection, transaction, "DELETE FROM [" + detail.TableName + "] WHERE [" + head.KeyField + "]=@key", new SqlParameter("@key", key));
                            foreach (XmlNode row in node.SelectNodes("Row"))
                            {
                                // Detail rows are inserted, never updated, and take the head's key
                                // in the parent column.
                                SaveRow(connection, transaction, detail, (XmlElement)row, head.KeyField, key, false);
                            }
                        }
                        transaction.Commit();
                    }
                }
                // Set only after the commit; it carries any GUIDs written into empty key fields.
                OutXml = data.OuterXml;
            }
            catch (Exception ex)
            {
                // OutXml keeps its old value, and the transaction has already rolled back on
                // disposal.
                ErrDesc = ex.Message;
            }
            return null;
        }

        static Dictionary<string, Section> ReadTemplate(SqlConnection connection, SqlTransaction transaction, string mainID)
        {
            Dictionary<string, Section> sections = new Dictionary<string, Section>(StringComparer.OrdinalIgnoreCase);
            using (SqlCommand command = new SqlCommand("SELECT fchrSection, fchrTableName, fchrKeyField FROM TemplateTable WHERE fchrMainID=@id", connection, transaction))
            {
                command.Parameters.AddWithValue("@id", mainID ?? "");
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // A later row with the same section name replaces the earlier one.
                        sections[reader.GetString(0)] = new Section { TableName = reader.GetString(1), KeyField = reader.GetString(2) };
                    }
                }
            }
            return sections;
        }

        /// <summary>Inserts or (for a head row with a stored key) updates one row; returns its key.</summary>
        static string SaveRow(SqlConnection connection, SqlTransaction transaction, Section section, XmlElement row, string parentField, string parentKey, bool update)
        {
            // Read for every row, so a section with many rows queries the schema once per row.
            Dictionary<string, Type> columns = Columns(connection, transaction, section.TableName);
            XmlElement keyNode = (XmlElement)row.SelectSingleNode(section.KeyField);
            string key = keyNode == null ? "" : keyNode.GetAttribute("Value");
            bool exists = false;
            // An empty or missing key gets a new GUID, written into the form so OutXml returns it;
            // exists stays false and the row is inserted.
            if (key == "")
            {
                key = Guid.NewGuid().ToString();
                if (keyNode == null)
                {
                    keyNode = row.OwnerDocument.CreateElement(section.KeyField);
                    row.AppendChild(keyNode);
                }
                keyNode.SetAttribute("Value", key);
            }
            else if (update)
            {
                using (SqlCommand command = new SqlCommand("SELECT COUNT(*) FROM [" + section.TableName + "] WHERE [" + section.KeyField + "]=@key", connection, transaction))
                {
                    command.Parameters.AddWithValue("@key", key);
                    exists = Convert.ToInt32(command.ExecuteScalar()) > 0;
                }
            }

            List<string> names = new List<string>();
            List<SqlParameter> values = new List<SqlParameter>();
            foreach (XmlNode field in row.ChildNodes)
            {
                XmlElement element = field as XmlElement;
                // A field is kept only when it is an element named like a column, is its first
                // occurrence, and is not the parent column. Parameters are numbered in field
                // order, e.g. fields cName then iQty become @p0 and @p1. The key field, being a
                // column, goes in as well.
                if (element == null || !columns.ContainsKey(element.Name) || names.Contains(element.Name) || element.Name == parentField) continue;
                names.Add(element.Name);
                values.Add(new SqlParameter("@p" + values.Count, Value(columns[element.Name], element.GetAttribute("Value"))));
            }
            // The parent key is added last, so any value the row gives for that column is ignored;
            // with two fields before it, it becomes @p2.
            if (parentField != null && columns.ContainsKey(parentField))
            {
                names.Add(parentField);
                values.Add(new SqlParameter("@p" + values.Count, parentKey));
            }

            StringBuilder sql = new StringBuilder();
            // Builds e.g. UPDATE [T] SET [a]=@p0,[b]=@p1 WHERE [K]=@key; columns missing from the
            // row keep their stored values.
            if (exists)
            {
                sql.Append("UPDATE [" + section.TableName + "] SET ");
                for (int i = 0; i < names.Count; i++)
                {
                    sql.Append(i == 0 ? "" : ",").Append("[" + names[i] + "]=@p" + i);
                }
                sql.Append(" WHERE [" + section.KeyField + "]=@key");
                values.Add(new SqlParameter("@key", key));
            }
            else
            {
                // Builds e.g. INSERT INTO [T] ([a],[b]) VALUES (@p0,@p1); columns missing from the
                // row get their defaults or Null.
                sql.Append("INSERT INTO [" + section.TableName + "] (");
                for (int i = 0; i < names.Count; i++)
                {
                    sql.Append(i == 0 ? "" : ",").Append("[" + names[i] + "]");
                }
                sql.Append(") VALUES (");
                for (int i = 0; i < names.Count; i++)
                {
                    sql.Append(i == 0 ? "" : ",").Append("@p" + i);
                }
                sql.Append(")");
            }
            Execute(connection, transaction, sql.ToString(), values.ToArray());
            return key;
        }

        /// <summary>The field's text as the column takes it: "" is Null except in a text column.</summary>
        static object Value(Type type, string text)
        {
            if (type == typeof(string)) return text;
            if (text == "") return DBNull.Value;
            // Only "1" and "true" in any case give true; any other text gives false.
            if (type == typeof(bool)) return text == "1" || string.Equals(text, "true", StringComparison.OrdinalIgnoreCase);
            if (type == typeof(Guid)) return new Guid(text);
            // Other types parse culture-invariantly, e.g. "12.5" becomes 12.5 in a decimal column.
            // Text that does not parse throws, and Save rolls the whole form back.
            return Convert.ChangeType(text, type, System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>The table's columns and their types, names compared without case.</summary>
        static Dictionary<string, Type> Columns(SqlConnection connection, SqlTransaction transaction, string table)
        {
            Dictionary<string, Type> columns = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase);
            // WHERE 1=0 returns no rows but still gives the column names and their .NET types,
            // e.g. uniqueidentifier as Guid and bit as Boolean.
            using (SqlCommand command = new SqlCommand("SELECT * FROM [" + table + "] WHERE 1=0", connection, transaction))
            using (SqlDataReader reader = command.ExecuteReader())
            {
                for (int i = 0; i < reader.FieldCount; i++)
                {
                    columns[reader.GetName(i)] = reader.GetFieldType(i);
                }
            }
            return columns;
        }

        static void Execute(SqlConnection connection, SqlTransaction transaction, string sql, params SqlParameter[] parameters)
        {
            // Every command is given the transaction, which SqlClient requires on a connection
            // with a pending local transaction.
            using (SqlCommand command = new SqlCommand(sql, connection, transaction))
            {
                command.Parameters.AddRange(parameters);
                command.ExecuteNonQuery();
            }
        }
    }
}
