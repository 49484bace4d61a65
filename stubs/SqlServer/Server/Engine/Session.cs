// SQL Server stand-in: one client connection's session on PostgreSQL: its current database, its
// transaction, its settings, and the running of statements on its own PostgreSQL connection.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using Npgsql;
using NpgsqlTypes;

namespace SqlServerStandIn.Engine
{
    internal sealed partial class Session : IDisposable
    {
        public readonly Server Server;
        public readonly NpgsqlConnection Pg;
        public readonly Catalog Catalog;
        public IReply Reply;

        public string Database;
        public string UserName;
        public string HostName;
        public string AppName;
        public readonly int Spid;
        /// <summary>Held while the session runs a client's request.</summary>
        public readonly object Busy = new object();

        public object LastIdentity;
        public int RowCount;
        public int LastError;
        public int FetchStatus = -1;
        public int TranCount;
        public bool NoCount;
        public bool XactAbort;
        public bool FmtOnly;
        public int RowCountLimit;
        public string IsolationLevel;
        private long transactionId;
        private bool savepointPending;
        public readonly HashSet<string> IdentityInsert = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, Cursor> cursors = new Dictionary<string, Cursor>(StringComparer.OrdinalIgnoreCase);
        /// <summary>How deep in procedure calls the session runs (0 in a plain batch).</summary>
        public int Depth;

        public Session(Server server, int spid, string login, string database)
        {
            Server = server;
            Spid = spid;
            UserName = login;
            Pg = new NpgsqlConnection(server.PgConnectionString);
            Pg.Open();
            Catalog = new Catalog(this);
            Use(database);
            server.Sessions[spid] = this;
        }

        public void Dispose()
        {
            Server.Sessions.TryRemove(Spid, out _);
            Pg.Dispose();
        }

        public bool InTransaction => TranCount > 0;
        public byte[] TransactionDescriptor => TranCount > 0 ? BitConverter.GetBytes(transactionId) : new byte[8];

        // ------------------------------------------------------------ databases

        public string DatabaseSchema(string database)
        {
            if (database.Equals("tempdb", StringComparison.OrdinalIgnoreCase))
            {
                return "pg_temp";
            }
            return Server.Schema(database) ?? database.ToLowerInvariant();
        }

        public void Use(string database)
        {
            string schema = Server.Schema(database);
            if (schema == null)
            {
                throw new TsqlException(911, 16, "Database '" + database + "' does not exist. Make sure that the name is entered correctly.");
            }
            PgNonQuery("SELECT set_config('search_path', $1, false)", Catalog.Quote(schema) + ", tds, public");
            Database = Server.DatabaseName(database);
        }

        /// <summary>Puts a pooled connection back as a new one: no transaction, no temporary tables, the login's database.</summary>
        public void Reset(string database)
        {
            if (TranCount > 0)
            {
                TranCount = 0;
                savepoints.Clear();
                savepointPending = false;
                PgRaw("ROLLBACK");
            }
            PgNonQuery("DISCARD TEMP");
            cursors.Clear();
            IdentityInsert.Clear();
            NoCount = false;
            XactAbort = false;
            FmtOnly = false;
            RowCountLimit = 0;
            LastIdentity = null;
            Use(database);
        }

        // ------------------------------------------------------------ PostgreSQL

        public NpgsqlCommand PgCommand(string sql)
        {
            return new NpgsqlCommand(sql, Pg);
        }

        private static NpgsqlParameter Untyped(object value)
        {
            if (value is string s)
            {
                return new NpgsqlParameter { Value = s, NpgsqlDbType = NpgsqlDbType.Text };
            }
            return new NpgsqlParameter { Value = value ?? DBNull.Value };
        }

        public object PgScalar(string sql, params object[] args)
        {
            object result = null;
            Run(sql, args.Select(Untyped).ToList(), r =>
            {
                if (r.Read())
                {
                    result = r.IsDBNull(0) ? null : r.GetValue(0);
                }
            });
            return result;
        }

        public int PgNonQuery(string sql, params object[] args)
        {
            return Run(sql, args.Select(Untyped).ToList(), null);
        }

        /// <summary>
        /// Runs one PostgreSQL statement. In a transaction it runs behind a savepoint, so that a failed
        /// statement leaves the transaction usable, as a statement error in SQL Server does.
        /// </summary>
        public int Run(string sql, List<NpgsqlParameter> parameters, Action<NpgsqlDataReader> read, CommandBehavior behavior = CommandBehavior.Default)
        {
            if (Server.Trace)
            {
                Console.Error.WriteLine("[" + Spid + "] " + sql);
            }
            using (var batch = new NpgsqlBatch(Pg))
            {
                bool guarded = InTransaction;
                if (guarded)
                {
                    if (savepointPending)
                    {
                        batch.BatchCommands.Add(new NpgsqlBatchCommand("RELEASE SAVEPOINT tds_statement"));
                    }
                    batch.BatchCommands.Add(new NpgsqlBatchCommand("SAVEPOINT tds_statement"));
                    savepointPending = false;
                }
                var command = new NpgsqlBatchCommand(sql);
                foreach (var p in parameters)
                {
                    command.Parameters.Add(p);
                }
                batch.BatchCommands.Add(command);
                try
                {
                    using (var reader = batch.ExecuteReader(behavior))
                    {
                        if (read != null)
                        {
                            read(reader);
                        }
                        while (reader.NextResult())
                        {
                        }
                    }
                    if (guarded)
                    {
                        savepointPending = true;
                    }
                    return command.RecordsAffected;
                }
                catch (PostgresException e)
                {
                    if (guarded)
                    {
                        using (var undo = new NpgsqlCommand("ROLLBACK TO SAVEPOINT tds_statement", Pg))
                        {
                            undo.ExecuteNonQuery();
                        }
                        savepointPending = true;
                    }
                    throw new PgError(e);
                }
            }
        }

        /// <summary>A PostgreSQL error still to be mapped (the caller may retry with typed parameters first).</summary>
        internal sealed class PgError : Exception
        {
            public readonly PostgresException Error;

            public PgError(PostgresException error) : base(error.MessageText, error)
            {
                Error = error;
            }
        }

        /// <summary>Translates and runs a statement; when PostgreSQL cannot tell an untyped string's type, runs it again with strings typed.</summary>
        public int Execute(Scope scope, Func<Translator, string> build, Action<NpgsqlDataReader> read, CommandBehavior behavior = CommandBehavior.Default, bool dirty = false)
        {
            var t = new Translator(this, scope);
            string sql = build(t);
            try
            {
                return RunRead(t, sql, read, behavior, dirty);
            }
            catch (PgError e) when (e.Error.SqlState == "42P18" || e.Error.SqlState == "42P08" || e.Error.SqlState == "42725" || e.Error.SqlState == "42883")
            {
                if (!t.Parameters.Any(p => p.NpgsqlDbType == NpgsqlDbType.Unknown))
                {
                    throw Map(e);
                }
                t = new Translator(this, scope) { TypedStrings = true };
                sql = build(t);
                try
                {
                    return RunRead(t, sql, read, behavior, dirty);
                }
                catch (PgError e2)
                {
                    throw Map(e2);
                }
            }
            catch (PgError e)
            {
                throw Map(e);
            }
        }

        /// <summary>
        /// Runs a translated statement. A query (dirty) that reads WITH (NOLOCK) outside a transaction sees in SQL Server
        /// the rows that another connection's open transaction has written; PostgreSQL reads no uncommitted rows, so
        /// such a query runs on the connection of the one other session of this database that holds an open
        /// transaction and is idle.
        /// </summary>
        private int RunRead(Translator t, string sql, Action<NpgsqlDataReader> read, CommandBehavior behavior, bool dirty)
        {
            var owners = dirty && t.NoLock && !InTransaction
                ? Server.Sessions.Values.Where(s => s != this && s.InTransaction && s.Database == Database).Take(2).ToList() : null;
            if (owners != null && owners.Count == 1 && Monitor.TryEnter(owners[0].Busy))
            {
                try
                {
                    return owners[0].Run(sql, t.Parameters, read, behavior);
                }
                finally
                {
                    Monitor.Exit(owners[0].Busy);
                }
            }
            return Run(sql, t.Parameters, read, behavior);
        }

        public TsqlException Map(PgError e)
        {
            var mapped = TsqlException.FromPostgres(e.Error, Catalog);
            if ((mapped.Number == 208 || mapped.Number == 207) && currentStatement?.ScriptTokenStream != null)
            {
                // The name as the statement wrote it, not as PostgreSQL folded it.
                int start = mapped.Message.IndexOf('\'') + 1;
                int end = mapped.Message.IndexOf('\'', start);
                string name = end > start ? mapped.Message.Substring(start, end - start) : null;
                for (int i = currentStatement.FirstTokenIndex; name != null && i <= currentStatement.LastTokenIndex; i++)
                {
                    string text = currentStatement.ScriptTokenStream[i].Text.Trim('[', ']', '"');
                    if (string.Equals(text, name, StringComparison.OrdinalIgnoreCase))
                    {
                        return new TsqlException(mapped.Number, mapped.Severity, mapped.Message.Replace("'" + name + "'", "'" + text + "'"), mapped.AbortsBatch);
                    }
                }
            }
            return mapped;
        }

        private TSqlStatement currentStatement;

        // ------------------------------------------------------------ results

        /// <summary>A PostgreSQL result read whole, so that the catalog can be asked about it afterwards.</summary>
        internal sealed class PgResult
        {
            public IReadOnlyList<Npgsql.Schema.NpgsqlDbColumn> Schema;
            public readonly List<object[]> Rows = new List<object[]>();
        }

        public PgResult ReadResult(NpgsqlDataReader r, bool rows = true)
        {
            var result = new PgResult { Schema = r.GetColumnSchema() };
            int limit = RowCountLimit > 0 ? RowCountLimit : int.MaxValue;
            while (rows && result.Rows.Count < limit && r.Read())
            {
                var row = new object[r.FieldCount];
                for (int i = 0; i < row.Length; i++)
                {
                    row[i] = r.IsDBNull(i) ? null : ReadValue(r, i);
                }
                result.Rows.Add(row);
            }
            return result;
        }

        /// <summary>Sends a PostgreSQL result to the client with the names and types T-SQL gives them.</summary>
        public int SendResult(PgResult result, List<OutputName> names)
        {
            var columns = Describe(result.Schema, names);
            FitTypes(columns, result.Rows);
            Reply.Columns(columns);
            foreach (var row in result.Rows)
            {
                Reply.Row(row);
            }
            return result.Rows.Count;
        }

        /// <summary>The result's columns with the names and types T-SQL gives them.</summary>
        public List<ResultColumn> Describe(IReadOnlyList<Npgsql.Schema.NpgsqlDbColumn> schema, List<OutputName> names)
        {
            var columns = new List<ResultColumn>();
            int stars = names?.Count(n => n.Star) ?? 0;
            int starWidth = names == null ? 0 : schema.Count - (names.Count - stars);
            int nameIndex = 0;
            int inStar = 0;
            for (int i = 0; i < schema.Count; i++)
            {
                var column = schema[i];
                OutputName hint = null;
                if (names != null && stars <= 1 && nameIndex < names.Count)
                {
                    hint = names[nameIndex];
                    if (hint.Star)
                    {
                        inStar++;
                        if (inStar >= starWidth)
                        {
                            nameIndex++;
                            inStar = 0;
                        }
                        hint = null;
                    }
                    else
                    {
                        nameIndex++;
                    }
                }
                ColumnInfo info = null;
                if (column.TableOID != 0 && column.ColumnAttributeNumber.HasValue)
                {
                    info = Catalog.Table(column.TableOID)?.Columns.Find(c => c.Attnum == column.ColumnAttributeNumber.Value);
                }
                var rc = new ResultColumn
                {
                    Name = hint != null ? hint.Name : info?.Name ?? column.ColumnName,
                    Type = hint?.Type ?? info?.Type ?? SqlType.FromPg(column.DataTypeName, column.NumericPrecision ?? 0, column.NumericScale ?? 0),
                    Identity = info != null && info.Identity,
                    PgName = column.ColumnName,
                };
                if (rc.Name == "?column?")
                {
                    rc.Name = "";
                }
                columns.Add(rc);
            }
            return columns;
        }

        private static object ReadValue(NpgsqlDataReader r, int i)
        {
            try
            {
                object v = r.GetValue(i);
                if (v is DateOnly d)
                {
                    return d.ToDateTime(TimeOnly.MinValue);
                }
                if (v is TimeOnly t)
                {
                    return t.ToTimeSpan();
                }
                if (v is Array && !(v is byte[]))
                {
                    return string.Join(",", ((Array)v).Cast<object>());
                }
                return v;
            }
            catch (InvalidCastException)
            {
                return r.GetFieldValue<string>(i);
            }
            catch (OverflowException)
            {
                return r.GetFieldValue<string>(i);
            }
        }

        /// <summary>Types that PostgreSQL leaves open (numeric scale, text length) are fixed by the values sent.</summary>
        private static void FitTypes(List<ResultColumn> columns, List<object[]> rows)
        {
            for (int c = 0; c < columns.Count; c++)
            {
                var t = columns[c].Type;
                if (t.Kind == SqlTypeKind.Decimal && t.Scale == 255)
                {
                    int scale = 0;
                    int digits = 1;
                    foreach (var row in rows)
                    {
                        if (row[c] is decimal d)
                        {
                            scale = Math.Max(scale, d.Scale);
                            digits = Math.Max(digits, decimal.Truncate(Math.Abs(d)).ToString(CultureInfo.InvariantCulture).Length);
                        }
                    }
                    scale = Math.Min(scale, 38 - digits);
                    columns[c].Type = new SqlType(SqlTypeKind.Decimal, 0, 38, (byte)Math.Max(scale, 0));
                }
                else if (t.Kind == SqlTypeKind.NVarChar && t.Length < 0 && ReferenceEquals(t, SqlType.NVarCharMax))
                {
                    int max = 1;
                    foreach (var row in rows)
                    {
                        if (row[c] is string s)
                        {
                            max = Math.Max(max, s.Length);
                        }
                    }
                    columns[c].Type = max <= 4000 ? SqlType.NVarChar4000 : SqlType.NVarCharMax;
                }
                if (t.Kind == SqlTypeKind.Decimal || t.Kind == SqlTypeKind.Money)
                {
                    for (int i = 0; i < rows.Count; i++)
                    {
                        if (rows[i][c] is string s)
                        {
                            rows[i][c] = decimal.Parse(s, CultureInfo.InvariantCulture);
                        }
                    }
                }
            }
        }

        // ------------------------------------------------------------ transactions

        public void BeginTransaction(string name)
        {
            // The name argument is not used. SQL Server records the outermost transaction's name,
            // and a later ROLLBACK TRANSACTION with that name rolls the whole transaction back.
            if (TranCount == 0)
            {
                PgRaw("BEGIN" + (IsolationLevel != null ? " ISOLATION LEVEL " + IsolationLevel : ""));
                transactionId = Server.NextTransactionId();
                TranCount = 1;
                savepointPending = false;
                Reply?.EnvChangeBinary(8, TransactionDescriptor, null);
            }
            else
            {
                TranCount++;
            }
        }

        public void CommitTransaction()
        {
            if (TranCount == 0)
            {
                throw new TsqlException(3902, 16, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.", false);
            }
            if (TranCount == 1)
            {
                var old = TransactionDescriptor;
                TranCount = 0;
                try
                {
                    PgRaw("COMMIT");
                }
                catch (PostgresException e)
                {
                    Reply?.EnvChangeBinary(10, null, old);
                    throw TsqlException.FromPostgres(e, Catalog);
                }
                Reply?.EnvChangeBinary(9, null, old);
            }
            else
            {
                TranCount--;
            }
        }

        public void RollbackTransaction(string savepoint)
        {
            if (TranCount == 0)
            {
                throw new TsqlException(3903, 16, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.", false);
            }
            if (!string.IsNullOrEmpty(savepoint) && savepoints.Contains(savepoint))
            {
                // This also ends the statement savepoint above the user's.
                PgRaw("ROLLBACK TO SAVEPOINT " + Catalog.Quote("user_" + savepoint.ToLowerInvariant()));
                savepointPending = false;
                return;
            }
            // A name that is not one of this session's savepoints also ends up here and rolls back
            // the whole transaction. SQL Server does this only for the outermost transaction's
            // name and raises error 6401 for a name it does not know.
            var old = TransactionDescriptor;
            TranCount = 0;
            savepoints.Clear();
            savepointPending = false;
            PgRaw("ROLLBACK");
            Reply?.EnvChangeBinary(10, null, old);
        }

        private readonly HashSet<string> savepoints = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        public void SaveTransaction(string name)
        {
            if (TranCount == 0)
            {
                throw new TsqlException(628, 16, "Cannot issue SAVE TRANSACTION when there is no active transaction.", false);
            }
            if (savepointPending)
            {
                // Released first: releasing it later would release the user's savepoint with it.
                PgRaw("RELEASE SAVEPOINT tds_statement");
                savepointPending = false;
            }
            PgRaw("SAVEPOINT " + Catalog.Quote("user_" + (name ?? "").ToLowerInvariant()));
            savepoints.Add(name ?? "");
        }

        private void PgRaw(string sql)
        {
            if (Server.Trace)
            {
                Console.Error.WriteLine("[" + Spid + "] " + sql);
            }
            using (var cmd = new NpgsqlCommand(sql, Pg))
            {
                cmd.ExecuteNonQuery();
            }
        }

        // ------------------------------------------------------------ cursors

        internal sealed class Cursor
        {
            public SelectStatement Select;
            public List<object[]> Rows;
            public int Position;
            public Scope Scope;
        }
    }
}
