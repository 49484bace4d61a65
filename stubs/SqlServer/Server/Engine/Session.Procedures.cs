// SQL Server stand-in: EXEC of stored procedures (kept as T-SQL and run here), dynamic SQL,
// sp_executesql, and T-SQL functions made into PL/pgSQL functions.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn.Engine
{
    /// <summary>One argument of a procedure call (from EXEC or from an RPC).</summary>
    internal sealed class Argument
    {
        public string Name;
        public object Value;
        public SqlType Type;
        public bool Output;
        public bool Default;
        public object OutValue;
        public SqlType OutType;
    }

    internal sealed partial class Session
    {
        private Flow Execute(ExecuteSpecification spec, Scope scope, IReply capture)
        {
            switch (spec.ExecutableEntity)
            {
                case ExecutableStringList list:
                    {
                        var text = new StringBuilder();
                        foreach (var part in list.Strings)
                        {
                            text.Append(Convert.ToString(Evaluate(part, null, scope), CultureInfo.InvariantCulture));
                        }
                        if (list.Parameters.Count > 0)
                        {
                            // EXEC of a string with trailing arguments is refused here. SQL Server
                            // accepts those arguments for a pass-through EXEC (...) AT a linked
                            // server.
                            throw TsqlException.NotSupported("EXEC (...) with parameters");
                        }
                        RunDynamic(text.ToString(), new Scope { NestLevel = scope.NestLevel + 1, InProcedure = true }, capture);
                        return Flow.Next;
                    }
                case ExecutableProcedureReference p:
                    {
                        SchemaObjectName name = p.ProcedureReference.ProcedureReference?.Name;
                        if (name == null)
                        {
                            string text = Convert.ToString(Evaluate(p.ProcedureReference.ProcedureVariable, null, scope), CultureInfo.InvariantCulture);
                            name = ParseName(text);
                        }
                        var args = new List<Argument>();
                        foreach (var a in p.Parameters)
                        {
                            object value = null;
                            SqlType type = null;
                            bool isDefault = a.ParameterValue is DefaultLiteral;
                            if (!isDefault)
                            {
                                if (a.ParameterValue is VariableReference v)
                                {
                                    var variable = scope.Variable(v.Name);
                                    value = variable.Value;
                                    type = variable.Type;
                                }
                                else if (a.ParameterValue is ColumnReferenceExpression c && c.MultiPartIdentifier?.Count == 1)
                                {
                                    // EXEC p abc: a bare word is a string.
                                    value = c.MultiPartIdentifier.Identifiers[0].Value;
                                    type = SqlType.NVarChar4000;
                                }
                                else
                                {
                                    value = Evaluate(a.ParameterValue, null, scope);
                                    type = TypeOfValue(value);
                                }
                            }
                            args.Add(new Argument { Name = a.Variable?.Name, Value = value, Type = type ?? TypeOfValue(value), Output = a.IsOutput, Default = isDefault });
                        }
                        var previous = Reply;
                        if (capture != null)
                        {
                            Reply = capture;
                        }
                        int status;
                        try
                        {
                            status = CallProcedure(name, args, scope, false);
                        }
                        finally
                        {
                            Reply = previous;
                        }
                        if (spec.Variable != null)
                        {
                            scope.Variable(spec.Variable.Name).Value = status;
                        }
                        for (int i = 0; i < p.Parameters.Count; i++)
                        {
                            if (p.Parameters[i].IsOutput && p.Parameters[i].ParameterValue is VariableReference v)
                            {
                                var variable = scope.Variable(v.Name);
                                variable.Value = Coerce(args[i].OutValue, variable.Type);
                            }
                        }
                        return Flow.Next;
                    }
                default:
                    throw TsqlException.NotSupported("EXEC of " + spec.ExecutableEntity.GetType().Name);
            }
        }

        public static SqlType TypeOfValue(object value)
        {
            switch (value)
            {
                case null: return SqlType.NVarChar4000;
                case int _: return SqlType.Int;
                case long _: return SqlType.BigInt;
                case short _: return SqlType.SmallInt;
                case byte _: return new SqlType(SqlTypeKind.TinyInt);
                case bool _: return SqlType.Bit;
                case decimal d: return new SqlType(SqlTypeKind.Decimal, 0, 38, (byte)d.Scale);
                case double _: return SqlType.Float;
                case float _: return new SqlType(SqlTypeKind.Real);
                case DateTime _: return SqlType.DateTime;
                case DateTimeOffset _: return new SqlType(SqlTypeKind.DateTimeOffset);
                case TimeSpan _: return new SqlType(SqlTypeKind.Time);
                case Guid _: return SqlType.Guid;
                case byte[] _: return SqlType.VarBinaryMax;
                default: return SqlType.NVarCharMax;
            }
        }

        /// <summary>A value converted to a declared type; what C# cannot convert goes through PostgreSQL.</summary>
        public object Coerce(object value, SqlType type)
        {
            if (value == null || type == null)
            {
                return value;
            }
            if (value is string && (type.IsDate || type.Kind == SqlTypeKind.Time))
            {
                object result = null;
                Run("SELECT " + Translator.ConvertSql(type, false, "$1"), new List<Npgsql.NpgsqlParameter> { new Npgsql.NpgsqlParameter { Value = value, NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Text } }, r =>
                {
                    if (r.Read())
                    {
                        result = r.IsDBNull(0) ? null : ReadValue(r, 0);
                    }
                });
                return result;
            }
            return Fit(value, type);
        }

        public static SchemaObjectName ParseName(string text)
        {
            var name = new SchemaObjectName();
            foreach (var part in SplitName(text))
            {
                name.Identifiers.Add(new Identifier { Value = part });
            }
            return name;
        }

        /// <summary>The parts of "[db].[dbo].[name]" or "db..name".</summary>
        public static List<string> SplitName(string text)
        {
            var parts = new List<string>();
            var sb = new StringBuilder();
            bool quoted = false;
            char close = ']';
            for (int i = 0; i < text.Length; i++)
            {
                char c = text[i];
                if (quoted)
                {
                    if (c == close)
                    {
                        if (i + 1 < text.Length && text[i + 1] == close)
                        {
                            sb.Append(c);
                            i++;
                        }
                        else
                        {
                            quoted = false;
                        }
                    }
                    else
                    {
                        sb.Append(c);
                    }
                }
                else if (c == '[' || c == '"')
                {
                    quoted = true;
                    close = c == '[' ? ']' : '"';
                }
                else if (c == '.')
                {
                    parts.Add(sb.ToString());
                    sb.Clear();
                }
                else if (!char.IsWhiteSpace(c))
                {
                    sb.Append(c);
                }
            }
            parts.Add(sb.ToString());
            return parts;
        }

        private void RunDynamic(string sql, Scope scope, IReply capture)
        {
            var script = Parse(sql);
            var previous = Reply;
            if (capture != null)
            {
                Reply = capture;
            }
            try
            {
                foreach (var batch in script.Batches)
                {
                    Run(batch.Statements, scope);
                }
            }
            finally
            {
                Reply = previous;
                EndScope(scope);
            }
        }

        // ------------------------------------------------------------ modules

        public Module FindModule(string schema, string name)
        {
            string key = schema + "." + name;
            if (Server.Modules.TryGetValue(key, out var m))
            {
                return m;
            }
            Module found = null;
            try
            {
                Run("SELECT id, name::text, type::text, definition FROM " + Catalog.Quote(schema) + ".\"tds$modules\" WHERE name = $1",
                    new List<Npgsql.NpgsqlParameter> { new Npgsql.NpgsqlParameter { Value = name, NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Text } }, r =>
                {
                    if (r.Read())
                    {
                        found = new Module { Id = r.GetInt32(0), Name = r.GetString(1), Type = r.GetString(2).Trim(), Definition = r.GetString(3) };
                    }
                });
            }
            catch (PgError)
            {
                return null;
            }
            if (found == null)
            {
                return null;
            }
            var script = Parse(found.Definition);
            found.Statement = script.Batches.SelectMany(b => b.Statements).First();
            Server.Modules[key] = found;
            return found;
        }

        /// <summary>Runs a procedure; returns its RETURN value. rpc: called by the client's RPC (the caller sends the procedure's end tokens).</summary>
        public int CallProcedure(SchemaObjectName name, List<Argument> args, Scope caller, bool rpc)
        {
            string procName = name.BaseIdentifier.Value;
            string db = name.DatabaseIdentifier?.Value;
            string schema = DatabaseSchema(string.IsNullOrEmpty(db) ? Database : db);
            var module = FindModule(schema, procName);
            if (module == null || module.Type != "P")
            {
                if (SystemProcedure(procName, args, caller, out int systemStatus))
                {
                    if (!rpc && Depth == 0)
                    {
                        Reply.ProcedureDone(systemStatus);
                    }
                    return systemStatus;
                }
                throw new TsqlException(2812, 16, "Could not find stored procedure '" + procName + "'.");
            }
            var body = (ProcedureStatementBodyBase)module.Statement;
            var scope = new Scope { InProcedure = true, NestLevel = caller.NestLevel + 1, ProcName = module.Name, ProcId = module.Id };
            var outputs = new List<(Argument arg, string variable)>();
            for (int i = 0; i < body.Parameters.Count; i++)
            {
                var p = (ProcedureParameter)body.Parameters[i];
                string pname = p.VariableName.Value;
                var type = Translator.TypeOf(p.DataType);
                var arg = args.FirstOrDefault(a => a.Name != null && string.Equals(a.Name, pname, StringComparison.OrdinalIgnoreCase));
                // Named and positional arguments are matched freely here. SQL Server raises error
                // 119 once a positional argument follows a named one.
                if (arg == null && i < args.Count && args[i].Name == null)
                {
                    arg = args[i];
                }
                object value;
                if (arg == null || arg.Default)
                {
                    if (p.Value == null)
                    {
                        throw new TsqlException(201, 16, "Procedure or function '" + module.Name + "' expects parameter '" + pname + "', which was not supplied.", false);
                    }
                    value = Evaluate(p.Value, type, scope);
                }
                else
                {
                    value = Coerce(arg.Value, type);
                }
                scope.Declare(pname, type, value);
                // An argument marked OUTPUT for a parameter not declared OUTPUT is quietly treated
                // as input-only. SQL Server raises error 8162 in that case.
                if (arg != null && arg.Output && p.Modifier == ParameterModifier.Output)
                {
                    outputs.Add((arg, pname));
                }
            }
            // Only extra named arguments are caught. Surplus positional arguments beyond the
            // declared parameters are ignored, where SQL Server raises error 8144 for too many
            // arguments.
            if (args.Any(a => a.Name != null && !body.Parameters.Any(p => string.Equals(((ProcedureParameter)p).VariableName.Value, a.Name, StringComparison.OrdinalIgnoreCase))))
            {
                var extra = args.First(a => a.Name != null && !body.Parameters.Any(p => string.Equals(((ProcedureParameter)p).VariableName.Value, a.Name, StringComparison.OrdinalIgnoreCase)));
                throw new TsqlException(8145, 16, extra.Name + " is not a parameter for procedure " + module.Name + ".", false);
            }
            string oldDatabase = Database;
            bool switched = !string.IsNullOrEmpty(db) && !string.Equals(Server.Schema(db), Server.Schema(Database), StringComparison.Ordinal);
            if (switched)
            {
                Use(db);
            }
            Depth++;
            try
            {
                Run(body.StatementList?.Statements ?? new List<TSqlStatement>(), scope);
            }
            finally
            {
                Depth--;
                EndScope(scope);
                if (switched)
                {
                    Use(oldDatabase);
                }
            }
            foreach (var (arg, variable) in outputs)
            {
                var v = scope.Variable(variable);
                arg.OutValue = v.Value;
                arg.OutType = v.Type;
            }
            int status = scope.ReturnValue ?? 0;
            if (!rpc && Depth == 0)
            {
                Reply.ProcedureDone(status);
            }
            return status;
        }

        /// <summary>sp_executesql: the statement runs in a scope of its own with the declared parameters.</summary>
        public void ExecuteSql(string statement, string declarations, List<Argument> args, Scope caller)
        {
            // Like a procedure, sp_executesql drops the #tables its statement made when it ends.
            var scope = new Scope { NestLevel = caller.NestLevel + 1, InProcedure = true };
            var outputs = new List<(Argument, string)>();
            if (!string.IsNullOrWhiteSpace(declarations))
            {
                var proc = (ProcedureStatementBodyBase)Parse("CREATE PROCEDURE tds_sp_executesql " + declarations + " AS RETURN").Batches[0].Statements[0];
                for (int i = 0; i < proc.Parameters.Count; i++)
                {
                    var p = (ProcedureParameter)proc.Parameters[i];
                    var type = Translator.TypeOf(p.DataType);
                    var arg = args.FirstOrDefault(a => a.Name != null && string.Equals(a.Name, p.VariableName.Value, StringComparison.OrdinalIgnoreCase));
                    if (arg == null && i < args.Count && args[i].Name == null)
                    {
                        arg = args[i];
                    }
                    object value = arg == null || arg.Default ? (p.Value != null ? Evaluate(p.Value, type, scope) : null) : Coerce(arg.Value, type);
                    if (arg == null && p.Value == null)
                    {
                        throw new TsqlException(8178, 16, "The parameterized query '(" + declarations + ")' expects the parameter '" + p.VariableName.Value + "', which was not supplied.", false);
                    }
                    scope.Declare(p.VariableName.Value, type, value);
                    if (arg != null && arg.Output)
                    {
                        outputs.Add((arg, p.VariableName.Value));
                    }
                }
            }
            var script = Parse(statement);
            try
            {
                foreach (var batch in script.Batches)
                {
                    Run(batch.Statements, scope);
                }
            }
            finally
            {
                EndScope(scope);
            }
            foreach (var (arg, variable) in outputs)
            {
                var v = scope.Variable(variable);
                arg.OutValue = v.Value;
                arg.OutType = v.Type;
            }
        }

        // ------------------------------------------------------------ INSERT ... EXEC

        private sealed class Capture : IReply
        {
            public readonly List<object[]> Rows = new List<object[]>();
            public List<ResultColumn> Columns;
            private readonly IReply client;

            public Capture(IReply client)
            {
                this.client = client;
            }

            void IReply.Columns(List<ResultColumn> columns) => Columns ??= columns;
            void IReply.Row(object[] values) => Rows.Add(values);
            void IReply.Done(long? count, byte command, bool error) { }
            void IReply.Message(TsqlException message, bool error) => client.Message(message, error);
            void IReply.ProcedureDone(int status) { }
            void IReply.EnvChange(byte type, string newValue, string oldValue) => client.EnvChange(type, newValue, oldValue);
            void IReply.EnvChangeBinary(byte type, byte[] newValue, byte[] oldValue) => client.EnvChangeBinary(type, newValue, oldValue);
        }

        private Flow InsertExec(InsertSpecification spec, ExecuteInsertSource source, Scope scope)
        {
            var capture = new Capture(Reply);
            int depth = Depth;
            Depth = Math.Max(Depth, 1);
            try
            {
                Execute(source.Execute, scope, capture);
            }
            finally
            {
                Depth = depth;
            }
            var t0 = new Translator(this, scope);
            string target = TargetName(spec.Target, t0);
            string columns = spec.Columns.Count > 0 ? " (" + string.Join(", ", spec.Columns.Select(c => Translator.Id(c.MultiPartIdentifier.Identifiers.Last().Value))) + ")" : "";
            int count = InsertRows(target, columns, capture.Columns?.Select(c => c.Type).ToList(), capture.Rows, scope);
            RowCount = count;
            Reply.Done(NoCount ? null : count, 0xC3, false);
            FireTriggers(Catalog.Table(target), TriggerActionType.Insert, scope);
            RowCount = count;
            return Flow.Next;
        }

        /// <summary>Inserts rows of values as parameters, a thousand rows a statement.</summary>
        public int InsertRows(string target, string columns, List<SqlType> types, List<object[]> rows, Scope scope)
        {
            int count = 0;
            for (int start = 0; start < rows.Count; start += 1000)
            {
                var chunk = rows.Skip(start).Take(1000).ToList();
                count += Execute(scope, t =>
                {
                    var sb = new StringBuilder("INSERT INTO ").Append(target).Append(columns).Append(" VALUES ");
                    for (int r = 0; r < chunk.Count; r++)
                    {
                        if (r > 0)
                        {
                            sb.Append(", ");
                        }
                        sb.Append('(');
                        for (int c = 0; c < chunk[r].Length; c++)
                        {
                            if (c > 0)
                            {
                                sb.Append(", ");
                            }
                            sb.Append(t.Param(chunk[r][c], types?[c] ?? TypeOfValue(chunk[r][c])));
                        }
                        sb.Append(')');
                    }
                    return sb.ToString();
                }, null);
            }
            return count;
        }
    }
}
