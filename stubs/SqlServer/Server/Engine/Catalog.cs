// SQL Server stand-in: what a session knows of tables, columns, databases and modules, read from
// PostgreSQL's catalog and kept until a DDL statement (in any session) changes it.
using System;
using System.Collections.Generic;
using System.Threading;
using Npgsql;

namespace SqlServerStandIn.Engine
{
    internal sealed class ColumnInfo
    {
        public int Attnum;
        public string PgName;
        public string Name;
        public SqlType Type;
        public bool Identity;
        public bool NotNull;
        public bool Computed;
    }

    internal sealed class TableInfo
    {
        public uint Oid;
        public string Schema;
        public string PgName;
        public string Name;
        public char Kind;
        /// <summary>T-SQL triggers are on this table (PostgreSQL keeps the rows of each change for them).</summary>
        public bool HasTriggers;
        public readonly List<ColumnInfo> Columns = new List<ColumnInfo>();

        public ColumnInfo IdentityColumn => Columns.Find(c => c.Identity);

        public ColumnInfo Column(string name)
        {
            return Columns.Find(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase) || string.Equals(c.PgName, name, StringComparison.OrdinalIgnoreCase));
        }
    }

    internal sealed class Catalog
    {
        /// <summary>Raised by every DDL statement; a session's cache older than this is dropped.</summary>
        private static int version;
        private int seen = -1;
        private readonly Session session;
        private readonly Dictionary<uint, TableInfo> byOid = new Dictionary<uint, TableInfo>();
        private readonly Dictionary<string, uint> byName = new Dictionary<string, uint>(StringComparer.OrdinalIgnoreCase);

        public Catalog(Session session)
        {
            this.session = session;
        }

        public static int Version => Volatile.Read(ref version);

        public static void Changed()
        {
            Interlocked.Increment(ref version);
        }

        private void Check()
        {
            int v = Volatile.Read(ref version);
            if (v != seen)
            {
                byOid.Clear();
                byName.Clear();
                seen = v;
            }
        }

        /// <summary>A table or view by its PostgreSQL name as the translator writes it ("schema"."name" or "name").</summary>
        public TableInfo Table(string qualifiedPgName)
        {
            Check();
            if (!byName.TryGetValue(qualifiedPgName, out uint oid))
            {
                object o = session.PgScalar("SELECT to_regclass($1)::oid", qualifiedPgName);
                if (o == null || o is DBNull)
                {
                    return null;
                }
                oid = (uint)o;
                if (!qualifiedPgName.StartsWith("\"#", StringComparison.Ordinal))
                {
                    byName[qualifiedPgName] = oid;
                }
            }
            return Table(oid);
        }

        public TableInfo Table(uint oid)
        {
            Check();
            if (byOid.TryGetValue(oid, out var info))
            {
                return info;
            }
            info = null;
            using (var cmd = session.PgCommand(@"SELECT c.oid, c.relkind, obj_description(c.oid, 'pg_class'), n.nspname, c.relname,
                    a.attnum, a.attname, col_description(c.oid, a.attnum), a.attidentity, format_type(a.atttypid, a.atttypmod), a.attnotnull, a.attgenerated,
                    EXISTS (SELECT 1 FROM pg_trigger t WHERE t.tgrelid = c.oid AND t.tgname LIKE 'tds_capture%')
                FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
                JOIN pg_attribute a ON a.attrelid = c.oid AND a.attnum > 0 AND NOT a.attisdropped
                WHERE c.oid = $1 ORDER BY a.attnum"))
            {
                cmd.Parameters.Add(new NpgsqlParameter { Value = oid, NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Oid });
                using (var r = cmd.ExecuteReader())
                {
                    while (r.Read())
                    {
                        if (info == null)
                        {
                            info = new TableInfo
                            {
                                Oid = oid,
                                Kind = r.GetChar(1),
                                Name = r.IsDBNull(2) ? r.GetString(4) : r.GetString(2),
                                Schema = r.GetString(3),
                                PgName = r.GetString(4),
                                HasTriggers = r.GetBoolean(12),
                            };
                        }
                        string comment = r.IsDBNull(7) ? null : r.GetString(7);
                        var column = new ColumnInfo
                        {
                            Attnum = r.GetInt16(5),
                            PgName = r.GetString(6),
                            Identity = r.GetChar(8) != '\0',
                            NotNull = r.GetBoolean(10),
                            Computed = r.GetChar(11) != '\0',
                        };
                        ParseComment(comment, column.PgName, r.GetString(9), out column.Name, out column.Type);
                        info.Columns.Add(column);
                    }
                }
            }
            if (info != null)
            {
                byOid[oid] = info;
            }
            return info;
        }

        public static void ParseComment(string comment, string pgName, string pgType, out string name, out SqlType type)
        {
            name = pgName;
            type = null;
            if (!string.IsNullOrEmpty(comment))
            {
                int tab = comment.IndexOf('\t');
                name = tab < 0 ? comment : comment.Substring(0, tab);
                if (tab >= 0)
                {
                    type = SqlType.Parse(comment.Substring(tab + 1));
                }
            }
            if (type == null)
            {
                type = FromFormatType(pgType);
            }
        }

        /// <summary>
        /// PostgreSQL's own type names lose detail here. Character types of any length read as
        /// nvarchar(max), and a timestamp without time zone reads as datetime, while SQL Server
        /// reports each column's declared type, such as varchar(20) or datetime2.
        /// </summary>
        public static SqlType FromFormatType(string formatType)
        {
            int paren = formatType.IndexOf('(');
            string baseName = paren < 0 ? formatType : formatType.Substring(0, paren);
            if (baseName == "numeric" && paren > 0)
            {
                var parts = formatType.Substring(paren + 1).TrimEnd(')').Split(',');
                return new SqlType(SqlTypeKind.Decimal, 0, byte.Parse(parts[0]), parts.Length > 1 ? byte.Parse(parts[1]) : (byte)0);
            }
            if (baseName.StartsWith("timestamp", StringComparison.Ordinal))
            {
                return formatType.Contains("with time zone") ? new SqlType(SqlTypeKind.DateTimeOffset) : SqlType.DateTime;
            }
            if (baseName == "character varying" || baseName == "character")
            {
                return SqlType.NVarCharMax;
            }
            return SqlType.FromPg(baseName.Trim(), 0, 0);
        }

        public bool IsPlainIndex(string schema, string name)
        {
            if (name == null)
            {
                return false;
            }
            // schema is not used. A constraint of this name in any PostgreSQL schema makes the
            // index count as not plain, while SQL Server keeps constraint names unique only within
            // their schema.
            object o = session.PgScalar("SELECT count(*) FROM pg_constraint WHERE conname = $1", name);
            return Convert.ToInt64(o) == 0;
        }

        public bool IsPrimaryKey(string schema, string name)
        {
            // schema is ignored here too. A primary key of this name in any schema gives true, and
            // a null name is looked up as the empty string.
            object o = session.PgScalar("SELECT count(*) FROM pg_constraint WHERE conname = $1 AND contype = 'p'", name ?? "");
            return Convert.ToInt64(o) > 0;
        }

        public string WrittenTableName(string schema, string table)
        {
            if (string.IsNullOrEmpty(table))
            {
                return table;
            }
            object o = session.PgScalar("SELECT obj_description(to_regclass($1)::oid, 'pg_class')", Quote(schema) + "." + Quote(table));
            return o as string ?? table;
        }

        public string WrittenIndexName(string index)
        {
            object o = session.PgScalar("SELECT obj_description(c.oid, 'pg_class') FROM pg_class c WHERE c.relname = $1 LIMIT 1", index ?? "");
            return o as string ?? index;
        }

        public static string Quote(string identifier)
        {
            return "\"" + (identifier ?? "").Replace("\"", "\"\"") + "\"";
        }
    }
}
