// SQL Server stand-in: tables, indexes, views, procedures, functions and databases. Each column
// keeps its T-SQL name and type in its PostgreSQL comment ("Name<tab>nvarchar(50)"), each table
// and index its written name, so that results and catalog queries give them back as T-SQL wrote them.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn.Engine
{
    internal sealed partial class Session
    {
        private Flow Ddl(TSqlStatement s, Scope scope)
        {
            switch (s)
            {
                case CreateTableStatement create:
                    if (create.SelectStatement != null || create.Definition == null)
                    {
                        throw TsqlException.NotSupported("CREATE TABLE AS");
                    }
                    CreateTable(create.SchemaObjectName, create.Definition, scope);
                    return Flow.Next;
                case AlterTableAddTableElementStatement add:
                    AlterTableAdd(add, scope);
                    return Flow.Next;
                case AlterTableAlterColumnStatement alter:
                    AlterColumn(alter, scope);
                    return Flow.Next;
                case AlterTableDropTableElementStatement drop:
                    AlterTableDrop(drop, scope);
                    return Flow.Next;
                // These are accepted and change nothing. CHECK/NOCHECK CONSTRAINT and DISABLE
                // TRIGGER leave constraints and triggers on, ALTER TABLE ... SET changes no
                // option, and ALTER INDEX neither rebuilds nor disables an index. SQL Server
                // carries each of these out.
                case AlterTableConstraintModificationStatement _:
                case AlterTableSetStatement _:
                case AlterTableTriggerModificationStatement _:
                case AlterIndexStatement _:
                    return Flow.Next;
                case DropTableStatement drop:
                    DropObjects(drop.Objects, drop.IsIfExists, "TABLE", scope);
                    return Flow.Next;
                case DropViewStatement drop:
                    DropObjects(drop.Objects, drop.IsIfExists, "VIEW", scope);
                    return Flow.Next;
                case DropProcedureStatement drop:
                    foreach (var o in drop.Objects)
                    {
                        DropModule(o, drop.IsIfExists, "P", scope);
                    }
                    return Flow.Next;
                case DropFunctionStatement drop:
                    foreach (var o in drop.Objects)
                    {
                        DropModule(o, drop.IsIfExists, "FN", scope);
                    }
                    return Flow.Next;
                case DropTriggerStatement drop:
                    foreach (var o in drop.Objects)
                    {
                        DropModule(o, drop.IsIfExists, "TR", scope);
                    }
                    return Flow.Next;
                case DropIndexStatement drop:
                    DropIndex(drop, scope);
                    return Flow.Next;
                case CreateIndexStatement index:
                    CreateIndex(index, scope);
                    return Flow.Next;
                case ViewStatementBody view:
                    CreateView(view, scope);
                    return Flow.Next;
                case ProcedureStatementBody proc:
                    StoreModule(proc.ProcedureReference.Name, "P", proc, !(proc is CreateProcedureStatement));
                    return Flow.Next;
                case FunctionStatementBody function:
                    CreateFunction(function, scope);
                    return Flow.Next;
                case CreateDatabaseStatement db:
                    CreateDatabase(db.DatabaseName.Value);
                    return Flow.Next;
                case DropDatabaseStatement drop:
                    foreach (var db in drop.Databases)
                    {
                        DropDatabase(db.Value, drop.IsIfExists);
                    }
                    return Flow.Next;
                case AlterDatabaseStatement alter:
                    AlterDatabase(alter);
                    return Flow.Next;
                case TruncateTableStatement truncate:
                    Execute(scope, t => "TRUNCATE TABLE " + t.ObjectName(truncate.TableName) + " RESTART IDENTITY", null);
                    return Flow.Next;
                case BackupDatabaseStatement backup:
                    Backup(backup, scope);
                    return Flow.Next;
                case BackupTransactionLogStatement log:
                    // BACKUP LOG only sends this severity-0 message and writes nothing. SQL Server
                    // backs the log up, or raises an error under the simple recovery model.
                    Reply.Message(new TsqlException(4035, 0, "BACKUP LOG: the stand-in keeps no separate transaction log for database '" + NameOf(log.DatabaseName, scope) + "'; nothing to back up."), false);
                    return Flow.Next;
                case RestoreStatement restore:
                    Restore(restore, scope);
                    return Flow.Next;
                case DbccStatement dbcc:
                    Dbcc(dbcc, scope);
                    return Flow.Next;
                case InsertBulkStatement bulk:
                    PrepareBulk(bulk, scope);
                    return Flow.Next;
                case CreateLoginStatement login:
                    CreateLogin(login, scope);
                    return Flow.Next;
                // These statements are accepted and change nothing. CREATE SCHEMA makes no schema,
                // statistics are neither made nor dropped, ALTER LOGIN keeps the old password, and
                // DROP LOGIN leaves the row in tds.logins, so Server.CheckLogin still lets that
                // login in. SQL Server carries each of them out.
                case CreateUserStatement _:
                case AlterLoginStatement _:
                case DropLoginStatement _:
                case DropUserStatement _:
                case CreateSchemaStatement _:
                case CreateStatisticsStatement _:
                case DropStatisticsStatement _:
                    return Flow.Next;
                case TriggerStatementBody trigger:
                    CreateTrigger(trigger, scope);
                    return Flow.Next;
                default:
                    throw TsqlException.NotSupported("the statement " + s.GetType().Name.Replace("Statement", "") + " (" + Translator.Text(s) + ")");
            }
        }

        /// <summary>Runs statements as one (a PL/pgSQL block), so a failure leaves nothing half done.</summary>
        private void Atomic(List<string> statements)
        {
            if (statements.Count == 0)
            {
                return;
            }
            string body = string.Join(";\n", statements);
            PgNonQuery(statements.Count == 1 ? body : "DO $tds$ BEGIN " + body + "; END $tds$");
            Catalog.Changed();
        }

        private static string Comment(string written, SqlType type)
        {
            return Translator.Literal(written + "\t" + type);
        }

        // ------------------------------------------------------------ tables

        public void CreateTable(SchemaObjectName name, TableDefinition definition, Scope scope)
        {
            var t = new Translator(this, scope);
            string baseName = name.BaseIdentifier.Value;
            bool temp = baseName.StartsWith("#", StringComparison.Ordinal);
            string table = t.ObjectName(name);
            var parts = new List<string>();
            var after = new List<string>();
            foreach (var c in definition.ColumnDefinitions)
            {
                parts.Add(ColumnSql(c, t, table, after));
            }
            foreach (var constraint in definition.TableConstraints)
            {
                parts.Add(ConstraintSql(constraint, t, table, after));
            }
            var statements = new List<string>
            {
                "CREATE " + (temp ? "TEMP " : "") + "TABLE " + table + " (" + string.Join(", ", parts) + ")",
            };
            statements.AddRange(after);
            if (!temp)
            {
                statements.Add("COMMENT ON TABLE " + table + " IS " + Translator.Literal(baseName));
            }
            foreach (var index in definition.Indexes)
            {
                statements.Add(IndexSql(index.Name.Value, name, index.Unique, index.Columns, t, statements));
            }
            Atomic(statements);
            if (temp && scope.InProcedure && !scope.TempTables.Contains(baseName))
            {
                scope.TempTables.Add(baseName);
            }
        }

        private string ColumnSql(ColumnDefinition c, Translator t, string table, List<string> after)
        {
            string column = Translator.Id(c.ColumnIdentifier.Value);
            if (c.ComputedColumnExpression != null)
            {
                // Computed columns are refused here, though SQL Server allows them.
                throw TsqlException.NotSupported("computed columns (" + c.ColumnIdentifier.Value + ")");
            }
            var type = Translator.TypeOf(c.DataType);
            // An identity is an integer in PostgreSQL; decimal(p,0) identities become bigint (the comment keeps the type).
            var sb = new StringBuilder(column).Append(' ').Append(c.IdentityOptions != null && type.Kind == SqlTypeKind.Decimal ? "bigint" : type.PgType);
            if (c.IdentityOptions != null)
            {
                string seed = c.IdentityOptions.IdentitySeed == null ? "1" : t.Expr(c.IdentityOptions.IdentitySeed);
                string increment = c.IdentityOptions.IdentityIncrement == null ? "1" : t.Expr(c.IdentityOptions.IdentityIncrement);
                sb.Append(" GENERATED BY DEFAULT AS IDENTITY (START WITH ").Append(seed).Append(" INCREMENT BY ").Append(increment).Append(')');
            }
            if (c.DefaultConstraint != null)
            {
                sb.Append(" DEFAULT ").Append(DefaultSql(c.DefaultConstraint.Expression, type, t));
                if (c.DefaultConstraint.ConstraintIdentifier != null)
                {
                    after.Add(RecordDefault(c.DefaultConstraint.ConstraintIdentifier.Value, table, c.ColumnIdentifier.Value));
                }
            }
            foreach (var constraint in c.Constraints)
            {
                switch (constraint)
                {
                    case NullableConstraintDefinition n:
                        sb.Append(n.Nullable ? " NULL" : " NOT NULL");
                        break;
                    case UniqueConstraintDefinition u:
                        if (u.ConstraintIdentifier != null)
                        {
                            sb.Append(" CONSTRAINT ").Append(Translator.Id(u.ConstraintIdentifier.Value));
                        }
                        sb.Append(u.IsPrimaryKey ? " PRIMARY KEY" : " UNIQUE");
                        break;
                    case DefaultConstraintDefinition d:
                        sb.Append(" DEFAULT ").Append(DefaultSql(d.Expression, type, t));
                        if (d.ConstraintIdentifier != null)
                        {
                            after.Add(RecordDefault(d.ConstraintIdentifier.Value, table, c.ColumnIdentifier.Value));
                        }
                        break;
                    case ForeignKeyConstraintDefinition f:
                        if (f.ConstraintIdentifier != null)
                        {
                            sb.Append(" CONSTRAINT ").Append(Translator.Id(f.ConstraintIdentifier.Value));
                        }
                        sb.Append(" REFERENCES ").Append(t.ObjectName(f.ReferenceTableName));
                        if (f.ReferencedTableColumns.Count > 0)
                        {
                            sb.Append(" (").Append(string.Join(", ", f.ReferencedTableColumns.Select(x => Translator.Id(x.Value)))).Append(')');
                        }
                        sb.Append(Actions(f));
                        break;
                    case CheckConstraintDefinition ck:
                        if (ck.ConstraintIdentifier != null)
                        {
                            sb.Append(" CONSTRAINT ").Append(Translator.Id(ck.ConstraintIdentifier.Value));
                        }
                        sb.Append(" CHECK (").Append(t.Cond(ck.CheckCondition)).Append(')');
                        break;
                }
            }
            after.Add("COMMENT ON COLUMN " + table + "." + column + " IS " + Comment(c.ColumnIdentifier.Value, type));
            return sb.ToString();
        }

        private static string Actions(ForeignKeyConstraintDefinition f)
        {
            string Action(DeleteUpdateAction a)
            {
                switch (a)
                {
                    case DeleteUpdateAction.Cascade: return "CASCADE";
                    case DeleteUpdateAction.SetNull: return "SET NULL";
                    case DeleteUpdateAction.SetDefault: return "SET DEFAULT";
                    default: return null;
                }
            }
            string d = Action(f.DeleteAction);
            string u = Action(f.UpdateAction);
            return (d != null ? " ON DELETE " + d : "") + (u != null ? " ON UPDATE " + u : "");
        }

        /// <summary>A default as PostgreSQL stores it: converted to the column's type as SQL Server converts on insert.</summary>
        private static string DefaultSql(ScalarExpression e, SqlType type, Translator t)
        {
            while (e is ParenthesisExpression p)
            {
                e = p.Expression;
            }
            if (e is NullLiteral)
            {
                return "NULL";
            }
            return Translator.ConvertSql(type, false, t.Expr(e));
        }

        private string RecordDefault(string name, string table, string column)
        {
            string schema = table.Contains("\".\"") ? table.Substring(0, table.IndexOf("\".\"", StringComparison.Ordinal) + 1) : Catalog.Quote(DatabaseSchema(Database));
            return "INSERT INTO " + schema + ".\"tds$defaults\" (name, table_name, column_name) VALUES (" + Translator.Literal(name) + ", " + Translator.Literal(table) + ", " + Translator.Literal(column.ToLowerInvariant()) + ") ON CONFLICT (name) DO UPDATE SET table_name = excluded.table_name, column_name = excluded.column_name";
        }

        private string ConstraintSql(ConstraintDefinition constraint, Translator t, string table, List<string> after)
        {
            string name = constraint.ConstraintIdentifier != null ? "CONSTRAINT " + Translator.Id(constraint.ConstraintIdentifier.Value) + " " : "";
            switch (constraint)
            {
                case UniqueConstraintDefinition u:
                    return name + (u.IsPrimaryKey ? "PRIMARY KEY (" : "UNIQUE (") + string.Join(", ", u.Columns.Select(c => Translator.Id(c.Column.MultiPartIdentifier.Identifiers.Last().Value))) + ")";
                case ForeignKeyConstraintDefinition f:
                    return name + "FOREIGN KEY (" + string.Join(", ", f.Columns.Select(c => Translator.Id(c.Value))) + ") REFERENCES " + t.ObjectName(f.ReferenceTableName)
                        + (f.ReferencedTableColumns.Count > 0 ? " (" + string.Join(", ", f.ReferencedTableColumns.Select(c => Translator.Id(c.Value))) + ")" : "") + Actions(f);
                case CheckConstraintDefinition ck:
                    return name + "CHECK (" + t.Cond(ck.CheckCondition) + ")";
                default:
                    throw TsqlException.NotSupported("the constraint " + Translator.Text(constraint));
            }
        }

        private void AlterTableAdd(AlterTableAddTableElementStatement add, Scope scope)
        {
            var t = new Translator(this, scope);
            string table = t.ObjectName(add.SchemaObjectName);
            var statements = new List<string>();
            var after = new List<string>();
            foreach (var c in add.Definition.ColumnDefinitions)
            {
                statements.Add("ALTER TABLE " + table + " ADD COLUMN " + ColumnSql(c, t, table, after));
            }
            foreach (var constraint in add.Definition.TableConstraints)
            {
                if (constraint is DefaultConstraintDefinition d)
                {
                    var info = Catalog.Table(table) ?? throw new TsqlException(4902, 16, "Cannot find the object \"" + add.SchemaObjectName.BaseIdentifier.Value + "\" because it does not exist or you do not have permissions.");
                    var column = info.Column(d.Column.Value) ?? throw new TsqlException(1752, 16, "Column '" + d.Column.Value + "' in table '" + info.Name + "' is invalid for creating a default constraint.");
                    statements.Add("ALTER TABLE " + table + " ALTER COLUMN " + Catalog.Quote(column.PgName) + " SET DEFAULT " + DefaultSql(d.Expression, column.Type, t));
                    if (d.ConstraintIdentifier != null)
                    {
                        statements.Add(RecordDefault(d.ConstraintIdentifier.Value, table, column.PgName));
                    }
                    continue;
                }
                statements.Add("ALTER TABLE " + table + " ADD " + ConstraintSql(constraint, t, table, after));
            }
            foreach (var index in add.Definition.Indexes)
            {
                statements.Add(IndexSql(index.Name.Value, add.SchemaObjectName, index.Unique, index.Columns, t, statements));
            }
            statements.AddRange(after);
            Atomic(statements);
        }

        private void AlterColumn(AlterTableAlterColumnStatement alter, Scope scope)
        {
            var t = new Translator(this, scope);
            string table = t.ObjectName(alter.SchemaObjectName);
            var info = Catalog.Table(table) ?? throw new TsqlException(4902, 16, "Cannot find the object \"" + alter.SchemaObjectName.BaseIdentifier.Value + "\" because it does not exist or you do not have permissions.");
            var column = info.Column(alter.ColumnIdentifier.Value) ?? throw new TsqlException(4924, 16, "ALTER TABLE ALTER COLUMN failed because column '" + alter.ColumnIdentifier.Value + "' does not exist in table '" + info.Name + "'.");
            string col = Catalog.Quote(column.PgName);
            var statements = new List<string>();
            List<(uint oid, string name, string definition, string comment)> views = null;
            if (alter.DataType != null)
            {
                var type = Translator.TypeOf(alter.DataType);
                if (type.PgType != Catalog.FromFormatType(type.PgType).PgType || column.Type.PgType != type.PgType)
                {
                    statements.Add("ALTER TABLE " + table + " ALTER COLUMN " + col + " TYPE " + type.PgType + " USING " + Translator.ConvertSql(type, false, col));
                }
                statements.Add("COMMENT ON COLUMN " + table + "." + col + " IS " + Comment(column.Name, type));
                statements = AroundDependentViews(info.Oid, statements, out views);
                bool inKey = Convert.ToInt64(PgScalar("SELECT count(*) FROM pg_index i WHERE i.indrelid = $1 AND i.indisprimary AND $2 = ANY(i.indkey)", (long)info.Oid, (long)column.Attnum)) > 0;
                if (alter.AlterTableAlterColumnOption == AlterTableAlterColumnOption.NotNull)
                {
                    statements.Add("ALTER TABLE " + table + " ALTER COLUMN " + col + " SET NOT NULL");
                }
                else if (!inKey)
                {
                    statements.Add("ALTER TABLE " + table + " ALTER COLUMN " + col + " DROP NOT NULL");
                }
            }
            Atomic(statements);
            if (views != null && views.Count > 0)
            {
                // The views made again take the types their queries have now.
                var comments = new List<string>();
                foreach (var v in views)
                {
                    PgResult probe = null;
                    Run(v.definition.TrimEnd(';', ' ', '\n'), new List<Npgsql.NpgsqlParameter>(), r => probe = ReadResult(r, false), System.Data.CommandBehavior.SchemaOnly);
                    var described = Describe(probe.Schema, null);
                    var info2 = Catalog.Table(v.name);
                    for (int i = 0; info2 != null && i < info2.Columns.Count && i < described.Count; i++)
                    {
                        comments.Add("COMMENT ON COLUMN " + v.name + "." + Catalog.Quote(info2.Columns[i].PgName) + " IS " + Comment(info2.Columns[i].Name, described[i].Type));
                    }
                }
                Atomic(comments);
            }
        }

        /// <summary>
        /// SQL Server lets a column change under the views that read it; PostgreSQL does not. The views
        /// that depend on the table are dropped before the change and made again after it, comments and all.
        /// </summary>
        private List<string> AroundDependentViews(uint table, List<string> statements, out List<(uint oid, string name, string definition, string comment)> views)
        {
            views = new List<(uint oid, string name, string definition, string comment)>();
            var found = views;
            Run(@"WITH RECURSIVE dep(oid) AS (
                    SELECT DISTINCT r.ev_class FROM pg_depend d JOIN pg_rewrite r ON r.oid = d.objid
                    WHERE d.refobjid = $1 AND d.classid = 'pg_rewrite'::regclass AND r.ev_class <> $1
                    UNION
                    SELECT r.ev_class FROM dep JOIN pg_depend d ON d.refobjid = dep.oid AND d.classid = 'pg_rewrite'::regclass
                    JOIN pg_rewrite r ON r.oid = d.objid WHERE r.ev_class <> dep.oid)
                SELECT c.oid, quote_ident(n.nspname) || '.' || quote_ident(c.relname), pg_get_viewdef(c.oid), obj_description(c.oid, 'pg_class')
                FROM dep JOIN pg_class c ON c.oid = dep.oid JOIN pg_namespace n ON n.oid = c.relnamespace WHERE c.relkind = 'v' ORDER BY c.oid",
                new List<Npgsql.NpgsqlParameter> { new Npgsql.NpgsqlParameter { Value = table, NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Oid } }, r =>
            {
                while (r.Read())
                {
                    found.Add(((uint)r.GetValue(0), r.GetString(1), r.GetString(2), r.IsDBNull(3) ? null : r.GetString(3)));
                }
            });
            if (views.Count == 0)
            {
                return statements;
            }
            var result = new List<string>();
            foreach (var v in Enumerable.Reverse(views))
            {
                result.Add("DROP VIEW IF EXISTS " + v.name);
            }
            result.AddRange(statements);
            foreach (var v in views)
            {
                result.Add("CREATE VIEW " + v.name + " AS " + v.definition.TrimEnd(';', ' ', '\n'));
                if (v.comment != null)
                {
                    result.Add("COMMENT ON VIEW " + v.name + " IS " + Translator.Literal(v.comment));
                }
                var info = Catalog.Table(v.oid);
                foreach (var c in info?.Columns ?? new List<ColumnInfo>())
                {
                    result.Add("COMMENT ON COLUMN " + v.name + "." + Catalog.Quote(c.PgName) + " IS " + Comment(c.Name, c.Type));
                }
            }
            return result;
        }

        private void AlterTableDrop(AlterTableDropTableElementStatement drop, Scope scope)
        {
            var t = new Translator(this, scope);
            string table = t.ObjectName(drop.SchemaObjectName);
            string schema = SchemaOf(drop.SchemaObjectName);
            var statements = new List<string>();
            foreach (var e in drop.AlterTableDropTableElements)
            {
                string name = e.Name.Value;
                switch (e.TableElementType)
                {
                    case TableElementType.Column:
                        // PostgreSQL drops the column together with its default and with the
                        // indexes and table constraints that use it, but refuses without CASCADE
                        // when a view or foreign key depends on it. SQL Server is the other way
                        // round: it refuses while an index or constraint uses the column, and it
                        // lets a non-schema-bound view break.
                        statements.Add("ALTER TABLE " + table + " DROP COLUMN " + (e.IsIfExists ? "IF EXISTS " : "") + Translator.Id(name));
                        break;
                    case TableElementType.Index:
                        statements.Add("DROP INDEX " + (e.IsIfExists ? "IF EXISTS " : "") + Catalog.Quote(schema) + "." + Catalog.Quote(IndexName(drop.SchemaObjectName.BaseIdentifier.Value, name)));
                        break;
                    default:
                        {
                            object column = PgScalar("SELECT column_name FROM " + Catalog.Quote(schema) + ".\"tds$defaults\" WHERE name = $1", name);
                            if (column != null)
                            {
                                statements.Add("ALTER TABLE " + table + " ALTER COLUMN " + Catalog.Quote((string)column) + " DROP DEFAULT");
                                statements.Add("DELETE FROM " + Catalog.Quote(schema) + ".\"tds$defaults\" WHERE name = " + Translator.Literal(name));
                            }
                            else
                            {
                                statements.Add("ALTER TABLE " + table + " DROP CONSTRAINT " + (e.IsIfExists ? "IF EXISTS " : "") + Translator.Id(name));
                            }
                            break;
                        }
                }
            }
            Atomic(statements);
        }

        /// <summary>The PostgreSQL schema an object name lives in (its database's, or the session's temporary one).</summary>
        private string SchemaOf(SchemaObjectName name)
        {
            if (name.BaseIdentifier.Value.StartsWith("#", StringComparison.Ordinal))
            {
                return "pg_temp";
            }
            string db = name.DatabaseIdentifier?.Value;
            return DatabaseSchema(string.IsNullOrEmpty(db) ? Database : db);
        }

        private void DropObjects(IList<SchemaObjectName> objects, bool ifExists, string kind, Scope scope)
        {
            var t = new Translator(this, scope);
            foreach (var o in objects)
            {
                string table = t.ObjectName(o);
                if (ifExists || kind == "TABLE" && o.BaseIdentifier.Value.StartsWith("#", StringComparison.Ordinal))
                {
                    if (Catalog.Table(table) == null)
                    {
                        if (ifExists)
                        {
                            continue;
                        }
                    }
                }
                try
                {
                    // DROP is sent without CASCADE, so PostgreSQL refuses to drop a table or view
                    // that another view reads. SQL Server drops it and leaves such a
                    // non-schema-bound view to fail when it is used.
                    Atomic(new List<string> { "DROP " + kind + " " + table });
                }
                catch (PgError e) when (e.Error.SqlState == "42P01")
                {
                    throw new TsqlException(3701, 11, "Cannot drop the " + kind.ToLowerInvariant() + " '" + o.BaseIdentifier.Value + "', because it does not exist or you do not have permission.", false);
                }
                catch (PgError e)
                {
                    throw Map(e);
                }
                scope.TempTables.Remove(o.BaseIdentifier.Value);
            }
        }

        // ------------------------------------------------------------ indexes

        /// <summary>Index names are per table in SQL Server, per schema in PostgreSQL: table$index (hashed when too long).</summary>
        public static string IndexName(string table, string index)
        {
            string name = (table + "$" + index).ToLowerInvariant();
            if (Encoding.UTF8.GetByteCount(name) <= 63)
            {
                return name;
            }
            string hash = Convert.ToHexString(SHA1.HashData(Encoding.UTF8.GetBytes(name))).Substring(0, 10).ToLowerInvariant();
            var sb = new StringBuilder();
            foreach (char ch in name)
            {
                if (Encoding.UTF8.GetByteCount(sb.ToString() + ch) > 50)
                {
                    break;
                }
                sb.Append(ch);
            }
            return sb + "$" + hash;
        }

        private string IndexSql(string index, SchemaObjectName table, bool unique, IList<ColumnWithSortOrder> columns, Translator t, List<string> statements)
        {
            string pgName = IndexName(table.BaseIdentifier.Value, index);
            statements.Add("COMMENT ON INDEX " + Catalog.Quote(SchemaOf(table)) + "." + Catalog.Quote(pgName) + " IS " + Translator.Literal(index));
            return "CREATE " + (unique ? "UNIQUE " : "") + "INDEX " + Catalog.Quote(pgName) + " ON " + t.ObjectName(table)
                + " (" + string.Join(", ", columns.Select(c => Translator.Id(c.Column.MultiPartIdentifier.Identifiers.Last().Value) + (c.SortOrder == SortOrder.Descending ? " DESC" : ""))) + ")";
        }

        private void CreateIndex(CreateIndexStatement index, Scope scope)
        {
            var t = new Translator(this, scope);
            var statements = new List<string>();
            string create = IndexSql(index.Name.Value, index.OnName, index.Unique, index.Columns, t, statements);
            if (index.IncludeColumns.Count > 0)
            {
                create += " INCLUDE (" + string.Join(", ", index.IncludeColumns.Select(c => Translator.Id(c.MultiPartIdentifier.Identifiers.Last().Value))) + ")";
            }
            if (index.FilterPredicate != null)
            {
                create += " WHERE " + t.Cond(index.FilterPredicate);
            }
            // The COMMENT that IndexSql added goes after the CREATE.
            statements.Insert(0, create);
            Atomic(statements);
        }

        private void DropIndex(DropIndexStatement drop, Scope scope)
        {
            foreach (var clause in drop.DropIndexClauses)
            {
                string table;
                string index;
                SchemaObjectName on;
                if (clause is DropIndexClause d)
                {
                    on = d.Object;
                    index = d.Index.Value;
                }
                else
                {
                    var b = (BackwardsCompatibleDropIndexClause)clause;
                    on = new SchemaObjectName();
                    foreach (var id in b.Index.Identifiers.Take(b.Index.Identifiers.Count - 1))
                    {
                        on.Identifiers.Add(id);
                    }
                    index = b.Index.Identifiers.Last().Value;
                }
                table = on.BaseIdentifier.Value;
                Atomic(new List<string> { "DROP INDEX " + (drop.IsIfExists ? "IF EXISTS " : "") + Catalog.Quote(SchemaOf(on)) + "." + Catalog.Quote(IndexName(table, index)) });
            }
        }

        // ------------------------------------------------------------ views

        private void CreateView(ViewStatementBody view, Scope scope)
        {
            var t = new Translator(this, scope);
            string name = t.ObjectName(view.SchemaObjectName);
            var names = new List<OutputName>();
            string select = t.Select(view.SelectStatement, view.SelectStatement.QueryExpression, names);
            if (t.Parameters.Count > 0)
            {
                throw new TsqlException(4513, 16, "A view cannot use variables.");
            }
            // The view's columns take the names and types that the query's result has.
            PgResult probe = null;
            Run(select, new List<Npgsql.NpgsqlParameter>(), r => probe = ReadResult(r, false), System.Data.CommandBehavior.SchemaOnly);
            var columns = Describe(probe.Schema, names);
            if (view.Columns.Count > 0)
            {
                for (int i = 0; i < columns.Count && i < view.Columns.Count; i++)
                {
                    columns[i].Name = view.Columns[i].Value;
                }
            }
            var statements = new List<string>();
            if (!(view is CreateViewStatement))
            {
                // ALTER VIEW and CREATE OR ALTER VIEW drop the view and make it again. A plain
                // ALTER of a view that does not exist makes it, where SQL Server raises an error.
                // The drop has no CASCADE, so it fails when another view reads this one, while SQL
                // Server alters the view in place.
                statements.Add("DROP VIEW IF EXISTS " + name);
            }
            string columnList = view.Columns.Count > 0 ? " (" + string.Join(", ", view.Columns.Select(c => Translator.Id(c.Value))) + ")" : "";
            statements.Add("CREATE VIEW " + name + columnList + " AS " + select);
            statements.Add("COMMENT ON VIEW " + name + " IS " + Translator.Literal(view.SchemaObjectName.BaseIdentifier.Value));
            for (int i = 0; i < columns.Count; i++)
            {
                string pgName = view.Columns.Count > i ? view.Columns[i].Value.ToLowerInvariant() : columns[i].PgName;
                statements.Add("COMMENT ON COLUMN " + name + "." + Catalog.Quote(pgName) + " IS " + Comment(string.IsNullOrEmpty(columns[i].Name) ? pgName : columns[i].Name, columns[i].Type));
            }
            Atomic(statements);
        }

        // ------------------------------------------------------------ procedures and functions

        private string ModulesTable(SchemaObjectName name)
        {
            return Catalog.Quote(SchemaOf(name)) + ".\"tds$modules\"";
        }

        public static string FullText(TSqlFragment f)
        {
            var sb = new StringBuilder();
            for (int i = f.FirstTokenIndex; i <= f.LastTokenIndex; i++)
            {
                sb.Append(f.ScriptTokenStream[i].Text);
            }
            return sb.ToString();
        }

        private void StoreModule(SchemaObjectName name, string type, TSqlStatement statement, bool replace)
        {
            string table = ModulesTable(name);
            string text = FullText(statement);
            object existing = PgScalar("SELECT id FROM " + table + " WHERE name = $1", name.BaseIdentifier.Value);
            if (existing != null && !replace)
            {
                throw new TsqlException(2714, 16, "There is already an object named '" + name.BaseIdentifier.Value + "' in the database.");
            }
            // Only ALTER PROCEDURE of a missing name is refused. An ALTER TRIGGER for a trigger
            // not yet stored is stored as new, where SQL Server raises an error.
            if (existing == null && statement is AlterProcedureStatement)
            {
                throw new TsqlException(208, 16, "Invalid object name '" + name.BaseIdentifier.Value + "'.");
            }
            if (existing == null)
            {
                PgNonQuery("INSERT INTO " + table + " (name, type, definition) VALUES ($1, $2, $3)", name.BaseIdentifier.Value, type, text);
            }
            else
            {
                PgNonQuery("UPDATE " + table + " SET definition = $2, type = $3 WHERE name = $1", name.BaseIdentifier.Value, text, type);
            }
            Server.Modules.Clear();
            Catalog.Changed();
        }

        private void DropModule(SchemaObjectName name, bool ifExists, string kind, Scope scope)
        {
            string table = ModulesTable(name);
            TableInfo triggered = null;
            if (kind == "TR" && FindModule(SchemaOf(name), name.BaseIdentifier.Value)?.Statement is TriggerStatementBody trigger)
            {
                triggered = Catalog.Table(new Translator(this, scope).ObjectName(trigger.TriggerObject.Name));
            }
            int n = PgNonQuery("DELETE FROM " + table + " WHERE name = $1", name.BaseIdentifier.Value);
            if (kind == "FN")
            {
                string schema = SchemaOf(name);
                PgNonQuery("DO $tds$ DECLARE f regprocedure; BEGIN FOR f IN SELECT p.oid::regprocedure FROM pg_proc p WHERE p.pronamespace = "
                    + Translator.Literal(schema) + "::regnamespace AND p.proname = " + Translator.Literal(name.BaseIdentifier.Value.ToLowerInvariant())
                    + " LOOP EXECUTE 'DROP FUNCTION ' || f; END LOOP; END $tds$");
            }
            Server.Modules.Clear();
            Catalog.Changed();
            if (triggered != null && TriggersOf(triggered).Count == 0)
            {
                // No T-SQL trigger is left on the table: its rows need not be kept any more.
                Atomic(new List<string>
                {
                    "DROP TRIGGER IF EXISTS tds_capture_insert ON " + Catalog.Quote(triggered.Schema) + "." + Catalog.Quote(triggered.PgName),
                    "DROP TRIGGER IF EXISTS tds_capture_update ON " + Catalog.Quote(triggered.Schema) + "." + Catalog.Quote(triggered.PgName),
                    "DROP TRIGGER IF EXISTS tds_capture_delete ON " + Catalog.Quote(triggered.Schema) + "." + Catalog.Quote(triggered.PgName),
                });
            }
            if (n == 0 && !ifExists)
            {
                throw new TsqlException(3701, 11, "Cannot drop the " + (kind == "P" ? "procedure" : kind == "TR" ? "trigger" : "function") + " '" + name.BaseIdentifier.Value + "', because it does not exist or you do not have permission.", false);
            }
        }

        // ------------------------------------------------------------ triggers

        /// <summary>
        /// A trigger is kept as T-SQL and run by the stand-in after each statement that changes its
        /// table; PostgreSQL statement triggers on the table keep the statement's rows for it.
        /// </summary>
        private void CreateTrigger(TriggerStatementBody trigger, Scope scope)
        {
            // SQL Server allows INSTEAD OF triggers on tables and views; here they are refused.
            if (trigger.TriggerType == TriggerType.InsteadOf)
            {
                throw TsqlException.NotSupported("INSTEAD OF triggers");
            }
            // Triggers on the database or server, such as DDL and logon triggers, exist in SQL
            // Server but are refused here.
            if (trigger.TriggerObject?.Name == null)
            {
                throw TsqlException.NotSupported("database and server triggers");
            }
            var t = new Translator(this, scope);
            string table = t.ObjectName(trigger.TriggerObject.Name);
            var info = Catalog.Table(table) ?? throw new TsqlException(8197, 16, "The object '" + trigger.TriggerObject.Name.BaseIdentifier.Value + "' does not exist or is invalid for this operation.");
            StoreModule(trigger.Name, "TR", trigger, !(trigger is CreateTriggerStatement));
            var statements = new List<string>();
            foreach (var (op, referencing) in new[] { ("INSERT", "NEW TABLE AS tds_new"), ("UPDATE", "OLD TABLE AS tds_old NEW TABLE AS tds_new"), ("DELETE", "OLD TABLE AS tds_old") })
            {
                string name = "tds_capture_" + op.ToLowerInvariant();
                statements.Add("IF NOT EXISTS (SELECT 1 FROM pg_trigger WHERE tgrelid = " + info.Oid + " AND tgname = '" + name + "') THEN CREATE TRIGGER " + name
                    + " AFTER " + op + " ON " + Catalog.Quote(info.Schema) + "." + Catalog.Quote(info.PgName) + " REFERENCING " + referencing
                    + " FOR EACH STATEMENT EXECUTE FUNCTION tds.capture(); END IF");
            }
            Atomic(new List<string> { "DO $tds$ BEGIN " + string.Join("; ", statements) + "; END $tds$" });
        }

        private readonly Dictionary<uint, List<(Module module, TriggerStatementBody body)>> triggers = new Dictionary<uint, List<(Module, TriggerStatementBody)>>();
        private int triggersSeen = -1;
        private readonly HashSet<uint> firing = new HashSet<uint>();

        private List<(Module module, TriggerStatementBody body)> TriggersOf(TableInfo info)
        {
            if (triggersSeen != Catalog.Version)
            {
                triggers.Clear();
                triggersSeen = Catalog.Version;
            }
            if (triggers.TryGetValue(info.Oid, out var list))
            {
                return list;
            }
            list = new List<(Module, TriggerStatementBody)>();
            var names = new List<string>();
            Run("SELECT name::text FROM " + Catalog.Quote(info.Schema) + ".\"tds$modules\" WHERE type = 'TR'", new List<Npgsql.NpgsqlParameter>(), r =>
            {
                while (r.Read())
                {
                    names.Add(r.GetString(0));
                }
            });
            foreach (var name in names)
            {
                var module = FindModule(info.Schema, name);
                if (module?.Statement is TriggerStatementBody body
                    && (string.Equals(body.TriggerObject.Name.BaseIdentifier.Value, info.Name, StringComparison.OrdinalIgnoreCase)
                        || string.Equals(body.TriggerObject.Name.BaseIdentifier.Value, info.PgName, StringComparison.OrdinalIgnoreCase)))
                {
                    list.Add((module, body));
                }
            }
            triggers[info.Oid] = list;
            return list;
        }

        /// <summary>Runs the table's T-SQL triggers for a statement that changed it (inserted and deleted hold its rows).</summary>
        private void FireTriggers(TableInfo info, TriggerActionType action, Scope caller)
        {
            if (info == null || !info.HasTriggers)
            {
                return;
            }
            string inserted = "tds$ins$" + info.Oid;
            string deleted = "tds$del$" + info.Oid;
            // The table stays in the set for the whole run of its triggers. So a change that
            // reaches this table again through another table's trigger is skipped too. In SQL
            // Server, RECURSIVE_TRIGGERS OFF stops only direct recursion, and indirect recursion
            // still fires while the nested triggers server option is on.
            bool first = firing.Add(info.Oid);
            try
            {
                // A trigger's own changes to its table do not fire it again (RECURSIVE_TRIGGERS is off).
                if (!first)
                {
                    return;
                }
                foreach (var (module, body) in TriggersOf(info))
                {
                    if (!body.TriggerActions.Any(a => a.TriggerActionType == action))
                    {
                        continue;
                    }
                    var scope = new Scope { InProcedure = true, NestLevel = caller.NestLevel + 1, ProcName = module.Name, ProcId = module.Id, TriggerInserted = inserted, TriggerDeleted = deleted };
                    Depth++;
                    try
                    {
                        Run(body.StatementList.Statements, scope);
                    }
                    finally
                    {
                        Depth--;
                        EndScope(scope);
                    }
                }
            }
            finally
            {
                if (first)
                {
                    firing.Remove(info.Oid);
                    PgNonQuery("DO $tds$ BEGIN IF to_regclass('pg_temp." + inserted + "') IS NOT NULL THEN TRUNCATE pg_temp.\"" + inserted + "\", pg_temp.\"" + deleted + "\"; END IF; END $tds$");
                }
            }
        }

        // ------------------------------------------------------------ databases

        public void CreateDatabase(string name)
        {
            if (Server.Schema(name) != null)
            {
                throw new TsqlException(1801, 16, "Database '" + name + "' already exists. Choose a different database name.");
            }
            string lower = name.ToLowerInvariant();
            // These names are refused here. SQL Server accepts public, tds, information_schema and
            // names starting with pg_ as database names.
            if (lower == "public" || lower == "tds" || lower == "information_schema" || lower.StartsWith("pg_", StringComparison.Ordinal) || lower == "tempdb")
            {
                throw new TsqlException(1801, 16, "The database name '" + name + "' is reserved by the SQL Server stand-in.");
            }
            PgNonQuery("SELECT tds.create_database($1)", name);
            Server.ReloadDatabases(Pg);
            Catalog.Changed();
        }

        public void DropDatabase(string name, bool ifExists)
        {
            string schema = Server.Schema(name);
            if (schema == null)
            {
                if (ifExists)
                {
                    return;
                }
                throw new TsqlException(3701, 11, "Cannot drop the database '" + name + "', because it does not exist or you do not have permission.", false);
            }
            // Only this session's current database (and master) is checked. SQL Server refuses
            // with this error while any connection uses the database, but here a database that
            // another session is using can be dropped.
            if (string.Equals(name, Database, StringComparison.OrdinalIgnoreCase) || name.Equals("master", StringComparison.OrdinalIgnoreCase))
            {
                throw new TsqlException(3702, 16, "Cannot drop database \"" + name + "\" because it is currently in use.");
            }
            Atomic(new List<string>
            {
                "DROP SCHEMA " + Catalog.Quote(schema) + " CASCADE",
                "DELETE FROM tds.databases WHERE name = " + Translator.Literal(name),
            });
            Server.ReloadDatabases(Pg);
            Server.Modules.Clear();
        }

        private void AlterDatabase(AlterDatabaseStatement alter)
        {
            string name = alter.UseCurrent ? Database : alter.DatabaseName.Value;
            if (Server.Schema(name) == null)
            {
                throw new TsqlException(5011, 14, "User does not have permission to alter database '" + name + "', the database does not exist, or the database is not in a state that allows access checks.");
            }
            if (alter is AlterDatabaseModifyNameStatement rename)
            {
                string newName = rename.NewDatabaseName.Value;
                Atomic(new List<string>
                {
                    "ALTER SCHEMA " + Catalog.Quote(Server.Schema(name)) + " RENAME TO " + Catalog.Quote(newName.ToLowerInvariant()),
                    "UPDATE tds.databases SET name = " + Translator.Literal(newName) + ", schema_name = " + Translator.Literal(newName.ToLowerInvariant()) + " WHERE name = " + Translator.Literal(name),
                    "PERFORM tds.create_catalog_views(" + Translator.Literal(newName.ToLowerInvariant()) + ")",
                });
                Server.ReloadDatabases(Pg);
                return;
            }
            if (!(alter is AlterDatabaseSetStatement set))
            {
                // File, log and collation changes: PostgreSQL keeps no per-database files to change.
                return;
            }
            foreach (var option in set.Options)
            {
                string column = null;
                string value = null;
                switch (option)
                {
                    case RecoveryDatabaseOption r:
                        column = "recovery";
                        value = r.Value == RecoveryDatabaseOptionKind.Simple ? "SIMPLE" : r.Value == RecoveryDatabaseOptionKind.BulkLogged ? "BULK_LOGGED" : "FULL";
                        break;
                    default:
                        switch (option.OptionKind)
                        {
                            case DatabaseOptionKind.SingleUser: column = "user_access"; value = "SINGLE_USER"; break;
                            case DatabaseOptionKind.MultiUser: column = "user_access"; value = "MULTI_USER"; break;
                            case DatabaseOptionKind.RestrictedUser: column = "user_access"; value = "RESTRICTED_USER"; break;
                            case DatabaseOptionKind.Online: column = "state"; value = "ONLINE"; break;
                            case DatabaseOptionKind.Offline: column = "state"; value = "OFFLINE"; break;
                            case DatabaseOptionKind.Emergency: column = "state"; value = "EMERGENCY"; break;
                        }
                        break;
                }
                // Only recovery, user access and state options are recorded, in tds.databases.
                // Every other option, such as READ_ONLY or a compatibility level, is accepted and
                // has no effect, while SQL Server applies it.
                if (column != null)
                {
                    PgNonQuery("UPDATE tds.databases SET " + column + " = $1 WHERE name = $2", value, name);
                }
            }
        }
    }
}
