// SQL Server stand-in: an error as SQL Server reports it (number, severity, state, text), and the
// mapping of PostgreSQL's errors onto SQL Server's numbers.
using System;
using System.Text.RegularExpressions;
using Npgsql;

namespace SqlServerStandIn.Engine
{
    internal sealed class TsqlException : Exception
    {
        public readonly int Number;
        public readonly byte Severity;
        public readonly byte State;
        /// <summary>True when SQL Server ends the whole batch on this error, false when only the statement.</summary>
        public readonly bool AbortsBatch;
        public string Procedure;
        public int Line;

        public TsqlException(int number, byte severity, string message, bool abortsBatch = true, byte state = 1)
            : base(message)
        {
            Number = number;
            Severity = severity;
            State = state;
            AbortsBatch = abortsBatch;
        }

        public static TsqlException Syntax(string near)
        {
            return new TsqlException(102, 15, "Incorrect syntax near '" + near + "'.");
        }

        public static TsqlException NotSupported(string what)
        {
            return new TsqlException(40000, 16, "The SQL Server stand-in does not support " + what + ".");
        }

        private static readonly Regex Relation = new Regex("relation \"(?:[^\"]*\\.)?([^\"]+)\" does not exist");
        private static readonly Regex Column = new Regex("column \"?([^\" ]+)\"? (?:of relation \"[^\"]+\" )?does not exist");
        private static readonly Regex FunctionName = new Regex("function ([^\\(]+)\\(");

        /// <summary>The SQL Server error for a PostgreSQL error.</summary>
        public static TsqlException FromPostgres(PostgresException e, Catalog catalog)
        {
            string table = e.TableName ?? "";
            switch (e.SqlState)
            {
                case "23505":
                    {
                        bool index = catalog != null && catalog.IsPlainIndex(e.SchemaName, e.ConstraintName);
                        string key = KeyValue(e.Detail);
                        // The object name always starts with dbo., whatever schema the PostgreSQL
                        // error names, while SQL Server gives the table's own schema in this
                        // message.
                        string obj = "dbo." + catalog?.WrittenTableName(e.SchemaName, table);
                        if (index)
                        {
                            return new TsqlException(2601, 14, "Cannot insert duplicate key row in object '" + obj + "' with unique index '" + catalog.WrittenIndexName(e.ConstraintName) + "'. The duplicate key value is (" + key + ").", false);
                        }
                        return new TsqlException(2627, 14, "Violation of " + (catalog != null && catalog.IsPrimaryKey(e.SchemaName, e.ConstraintName) ? "PRIMARY KEY" : "UNIQUE KEY") + " constraint '" + e.ConstraintName + "'. Cannot insert duplicate key in object '" + obj + "'. The duplicate key value is (" + key + ").", false);
                    }
                case "23503":
                    return new TsqlException(547, 16, "The statement conflicted with the FOREIGN KEY constraint \"" + e.ConstraintName + "\". The conflict occurred in table \"dbo." + table + "\".", false);
                case "23514":
                    return new TsqlException(547, 16, "The statement conflicted with the CHECK constraint \"" + e.ConstraintName + "\". The conflict occurred in table \"dbo." + table + "\".", false);
                case "23502":
                    // This text always ends in INSERT fails, even when an UPDATE set the NULL,
                    // whereas SQL Server names the statement that failed there.
                    return new TsqlException(515, 16, "Cannot insert the value NULL into column '" + e.ColumnName + "', table '" + table + "'; column does not allow nulls. INSERT fails.", false);
                case "22012":
                    return new TsqlException(8134, 16, "Divide by zero error encountered.", false);
                case "22001":
                    return new TsqlException(8152, 16, "String or binary data would be truncated.", false);
                case "22003":
                    return new TsqlException(8115, 16, "Arithmetic overflow error converting expression to data type. " + e.MessageText, false);
                case "22P02":
                case "22007":
                case "22008":
                    return new TsqlException(245, 16, "Conversion failed: " + e.MessageText);
                case "42P01":
                    {
                        var m = Relation.Match(e.MessageText);
                        return new TsqlException(208, 16, "Invalid object name '" + (m.Success ? m.Groups[1].Value : e.MessageText) + "'.");
                    }
                case "42703":
                    {
                        var m = Column.Match(e.MessageText);
                        return new TsqlException(207, 16, "Invalid column name '" + (m.Success ? m.Groups[1].Value.Split('.')[^1] : e.MessageText) + "'.");
                    }
                case "42P07":
                    return new TsqlException(2714, 16, "There is already an object named '" + table + "' in the database. " + e.MessageText);
                case "42701":
                    return new TsqlException(2705, 16, "Column names in each table must be unique. " + e.MessageText);
                case "42702":
                    return new TsqlException(209, 16, "Ambiguous column name. " + e.MessageText);
                case "42883":
                    {
                        var m = FunctionName.Match(e.MessageText);
                        if (m.Success && e.MessageText.StartsWith("function", StringComparison.Ordinal))
                        {
                            return new TsqlException(195, 15, "'" + m.Groups[1].Value + "' is not a recognized built-in function name. " + e.MessageText);
                        }
                        return new TsqlException(402, 16, "The data types are incompatible: " + e.MessageText);
                    }
                case "42804":
                    return new TsqlException(206, 16, "Operand type clash: " + e.MessageText);
                case "40P01":
                    // Unlike SQL Server's message, this text leaves out the process ID of the
                    // deadlock victim.
                    return new TsqlException(1205, 13, "Transaction was deadlocked on lock resources with another process and has been chosen as the deadlock victim. Rerun the transaction.");
                case "57014":
                    return new TsqlException(3617, 11, "The query was canceled.");
                case "2BP01":
                    return new TsqlException(3729, 16, "Cannot drop the object because other objects depend on it. " + e.MessageText);
                default:
                    // Every unmapped PostgreSQL error becomes number 50000 with its text, detail
                    // and SQLSTATE appended; SQL Server itself uses 50000 only for RAISERROR
                    // messages given as text.
                    return new TsqlException(50000 + 0, 16, e.MessageText + (e.Detail != null ? " " + e.Detail : "") + " [PostgreSQL " + e.SqlState + "]");
            }
        }

        private static string KeyValue(string detail)
        {
            if (detail == null)
            {
                return "";
            }
            var m = Regex.Match(detail, @"\)=\((.*)\) already exists");
            return m.Success ? m.Groups[1].Value : detail;
        }
    }
}
