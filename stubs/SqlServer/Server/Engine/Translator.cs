// SQL Server stand-in: translates T-SQL queries and expressions (ScriptDom's tree) into PostgreSQL
// SQL. Variables become typed parameters ($1, $2...) or, inside functions, PL/pgSQL variables.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using Npgsql;
using NpgsqlTypes;

namespace SqlServerStandIn.Engine
{
    /// <summary>The name (and, where the query fixes it, the type) of a result column as T-SQL gives it.</summary>
    internal sealed class OutputName
    {
        public string Name;
        public bool Star;
        public SqlType Type;
    }

    internal sealed partial class Translator
    {
        private readonly Session session;
        private readonly Scope scope;
        public readonly List<NpgsqlParameter> Parameters = new List<NpgsqlParameter>();
        /// <summary>Inside a function body: variables are PL/pgSQL variables named as in T-SQL.</summary>
        public bool Plpgsql;
        /// <summary>Variables written as this SQL instead (a function's parameters while its result is described).</summary>
        public Dictionary<string, string> Substitutes;
        /// <summary>Strings go as citext instead of untyped (used when PostgreSQL cannot infer a type).</summary>
        public bool TypedStrings;
        /// <summary>A table is read WITH (NOLOCK).</summary>
        public bool NoLock;
        private readonly HashSet<string> cteNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        public Translator(Session session, Scope scope)
        {
            this.session = session;
            this.scope = scope;
        }

        // ------------------------------------------------------------ names

        public static string Id(string name)
        {
            return "\"" + (name ?? "").ToLowerInvariant().Replace("\"", "\"\"") + "\"";
        }

        public static string Literal(string value)
        {
            return "'" + (value ?? "").Replace("'", "''") + "'";
        }

        public string DbSchema(string database)
        {
            return session.DatabaseSchema(database);
        }

        /// <summary>A table, view or function name: db.dbo.x is schema db, sys.x and INFORMATION_SCHEMA.x views of the database.</summary>
        public string ObjectName(SchemaObjectName name)
        {
            string baseName = name.BaseIdentifier.Value;
            if (baseName.StartsWith("#", StringComparison.Ordinal))
            {
                return Id(baseName);
            }
            string schema = name.SchemaIdentifier?.Value;
            string db = name.DatabaseIdentifier?.Value;
            if (name.Count == 1 && scope.TriggerInserted != null)
            {
                if (baseName.Equals("inserted", StringComparison.OrdinalIgnoreCase))
                {
                    return "pg_temp." + Catalog.Quote(scope.TriggerInserted);
                }
                if (baseName.Equals("deleted", StringComparison.OrdinalIgnoreCase))
                {
                    return "pg_temp." + Catalog.Quote(scope.TriggerDeleted);
                }
            }
            if (!string.IsNullOrEmpty(schema) && (schema.Equals("sys", StringComparison.OrdinalIgnoreCase) || schema.Equals("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase)))
            {
                baseName = schema + "." + baseName;
            }
            if (!string.IsNullOrEmpty(db))
            {
                return Id(DbSchema(db)) + "." + Id(baseName);
            }
            if (cteNames.Contains(baseName))
            {
                return Id(baseName);
            }
            return Id(baseName);
        }

        public string TableVariable(string name)
        {
            return Id(scope.TableVariable(name));
        }

        // ------------------------------------------------------------ parameters

        public string Param(object value, SqlType type)
        {
            var p = new NpgsqlParameter();
            SetParameter(p, value, type, TypedStrings);
            Parameters.Add(p);
            return "$" + Parameters.Count.ToString(CultureInfo.InvariantCulture);
        }

        public static void SetParameter(NpgsqlParameter p, object value, SqlType type, bool typedStrings)
        {
            bool isNull = value == null || value is DBNull;
            switch (type.Kind)
            {
                case SqlTypeKind.Int:
                    p.NpgsqlDbType = NpgsqlDbType.Integer;
                    p.Value = isNull ? DBNull.Value : System.Convert.ToInt32(value is bool b1 ? (b1 ? 1 : 0) : value, CultureInfo.InvariantCulture);
                    return;
                case SqlTypeKind.BigInt:
                    p.NpgsqlDbType = NpgsqlDbType.Bigint;
                    p.Value = isNull ? DBNull.Value : System.Convert.ToInt64(value, CultureInfo.InvariantCulture);
                    return;
                case SqlTypeKind.SmallInt:
                case SqlTypeKind.TinyInt:
                case SqlTypeKind.Bit:
                    p.NpgsqlDbType = NpgsqlDbType.Smallint;
                    p.Value = isNull ? DBNull.Value : (object)ToSmallInt(value);
                    return;
                case SqlTypeKind.Decimal:
                case SqlTypeKind.Money:
                case SqlTypeKind.SmallMoney:
                    p.NpgsqlDbType = NpgsqlDbType.Numeric;
                    p.Value = isNull ? DBNull.Value : System.Convert.ToDecimal(value, CultureInfo.InvariantCulture);
                    return;
                case SqlTypeKind.Float:
                    p.NpgsqlDbType = NpgsqlDbType.Double;
                    p.Value = isNull ? DBNull.Value : System.Convert.ToDouble(value, CultureInfo.InvariantCulture);
                    return;
                case SqlTypeKind.Real:
                    p.NpgsqlDbType = NpgsqlDbType.Real;
                    p.Value = isNull ? DBNull.Value : System.Convert.ToSingle(value, CultureInfo.InvariantCulture);
                    return;
                case SqlTypeKind.DateTime:
                case SqlTypeKind.SmallDateTime:
                case SqlTypeKind.DateTime2:
                    p.NpgsqlDbType = NpgsqlDbType.Timestamp;
                    p.Value = isNull ? DBNull.Value : DateTime.SpecifyKind(Tds.TdsWriter.ToDateTime(value), DateTimeKind.Unspecified);
                    return;
                case SqlTypeKind.Date:
                    p.NpgsqlDbType = NpgsqlDbType.Date;
                    p.Value = isNull ? DBNull.Value : DateTime.SpecifyKind(Tds.TdsWriter.ToDateTime(value).Date, DateTimeKind.Unspecified);
                    return;
                case SqlTypeKind.Time:
                    p.NpgsqlDbType = NpgsqlDbType.Time;
                    p.Value = isNull ? DBNull.Value : value is TimeSpan ts ? ts : Tds.TdsWriter.ToDateTime(value).TimeOfDay;
                    return;
                case SqlTypeKind.DateTimeOffset:
                    p.NpgsqlDbType = NpgsqlDbType.TimestampTz;
                    p.Value = isNull ? DBNull.Value : value is DateTimeOffset o ? o.ToUniversalTime() : new DateTimeOffset(Tds.TdsWriter.ToDateTime(value)).ToUniversalTime();
                    return;
                case SqlTypeKind.UniqueIdentifier:
                    p.NpgsqlDbType = NpgsqlDbType.Uuid;
                    p.Value = isNull ? DBNull.Value : value is Guid g ? g : Guid.Parse(value.ToString());
                    return;
                case SqlTypeKind.Binary:
                case SqlTypeKind.VarBinary:
                case SqlTypeKind.Image:
                case SqlTypeKind.Timestamp:
                    p.NpgsqlDbType = NpgsqlDbType.Bytea;
                    p.Value = isNull ? DBNull.Value : value as byte[] ?? Encoding.Unicode.GetBytes(value.ToString());
                    return;
                default:
                    if (typedStrings)
                    {
                        p.NpgsqlDbType = NpgsqlDbType.Citext;
                    }
                    else
                    {
                        p.NpgsqlDbType = NpgsqlDbType.Unknown;
                    }
                    p.Value = isNull ? DBNull.Value : Tds.TdsWriter.ToText(value);
                    return;
            }
        }

        private static short ToSmallInt(object value)
        {
            if (value is bool b)
            {
                return (short)(b ? 1 : 0);
            }
            if (value is string s)
            {
                if (s.Equals("true", StringComparison.OrdinalIgnoreCase)) return 1;
                if (s.Equals("false", StringComparison.OrdinalIgnoreCase)) return 0;
            }
            return System.Convert.ToInt16(value, CultureInfo.InvariantCulture);
        }

        // ------------------------------------------------------------ types

        public static SqlType TypeOf(DataTypeReference type)
        {
            if (type is SqlDataTypeReference sql)
            {
                string name = sql.SqlDataTypeOption.ToString().ToLowerInvariant();
                switch (sql.SqlDataTypeOption)
                {
                    case SqlDataTypeOption.Decimal: name = "decimal"; break;
                    case SqlDataTypeOption.Numeric: name = "numeric"; break;
                    case SqlDataTypeOption.DateTime2: name = "datetime2"; break;
                    case SqlDataTypeOption.DateTimeOffset: name = "datetimeoffset"; break;
                    case SqlDataTypeOption.SmallDateTime: name = "smalldatetime"; break;
                    case SqlDataTypeOption.UniqueIdentifier: name = "uniqueidentifier"; break;
                    case SqlDataTypeOption.Sql_Variant: name = "sql_variant"; break;
                    case SqlDataTypeOption.Rowversion: name = "rowversion"; break;
                }
                if (sql.Parameters.Count > 0)
                {
                    name += "(" + string.Join(",", sql.Parameters.Select(p => p is MaxLiteral ? "max" : p.Value)) + ")";
                }
                return SqlType.Parse(name) ?? throw TsqlException.NotSupported("the type " + name);
            }
            if (type is XmlDataTypeReference)
            {
                return new SqlType(SqlTypeKind.Xml, -1);
            }
            string user = type.Name.BaseIdentifier.Value;
            return SqlType.Parse(user) ?? throw new TsqlException(2715, 16, "Column, parameter, or variable: Cannot find data type " + user + ".");
        }

        // ------------------------------------------------------------ expressions

        public string Expr(ScalarExpression e)
        {
            switch (e)
            {
                case null:
                    return "NULL";
                case IntegerLiteral i:
                    return i.Value;
                case NumericLiteral n:
                    return n.Value;
                case RealLiteral r:
                    return "CAST(" + r.Value + " AS double precision)";
                case MoneyLiteral m:
                    return m.Value.TrimStart('$', '¥', '￥');
                case StringLiteral s:
                    return Literal(s.Value);
                case NullLiteral _:
                    return "NULL";
                case BinaryLiteral b:
                    return "'\\x" + b.Value.Substring(2) + "'::bytea";
                case DefaultLiteral _:
                    return "DEFAULT";
                case VariableReference v:
                    return Variable(v.Name);
                case GlobalVariableExpression g:
                    return GlobalVariable(g.Name);
                case ColumnReferenceExpression c:
                    return Column(c);
                case ParenthesisExpression p:
                    return "(" + Expr(p.Expression) + ")";
                case UnaryExpression u:
                    switch (u.UnaryExpressionType)
                    {
                        case UnaryExpressionType.Negative: return "-" + Expr(u.Expression);
                        case UnaryExpressionType.BitwiseNot: return "~" + Expr(u.Expression);
                        default: return Expr(u.Expression);
                    }
                case BinaryExpression b:
                    return Binary(b);
                case ScalarSubquery q:
                    return Subquery(q);
                case FunctionCall f:
                    return Function(f);
                case LeftFunctionCall l:
                    return "tds.left(" + Expr(l.Parameters[0]) + ", " + Expr(l.Parameters[1]) + ")";
                case RightFunctionCall r:
                    return "tds.right(" + Expr(r.Parameters[0]) + ", " + Expr(r.Parameters[1]) + ")";
                case CastCall c:
                    return Convert(c.DataType, c.Parameter, null);
                case ConvertCall c:
                    return Convert(c.DataType, c.Parameter, c.Style);
                case TryCastCall c:
                    return Convert(c.DataType, c.Parameter, null);
                case TryConvertCall c:
                    return Convert(c.DataType, c.Parameter, c.Style);
                case CoalesceExpression c:
                    return "coalesce(" + string.Join(", ", c.Expressions.Select(Expr)) + ")";
                case NullIfExpression n:
                    return "nullif(" + Expr(n.FirstExpression) + ", " + Expr(n.SecondExpression) + ")";
                case IIfCall i:
                    return "CASE WHEN " + Cond(i.Predicate) + " THEN " + Expr(i.ThenExpression) + " ELSE " + Expr(i.ElseExpression) + " END";
                case SearchedCaseExpression c:
                    {
                        var sb = new StringBuilder("CASE");
                        foreach (var w in c.WhenClauses)
                        {
                            sb.Append(" WHEN ").Append(Cond(w.WhenExpression)).Append(" THEN ").Append(Expr(w.ThenExpression));
                        }
                        if (c.ElseExpression != null)
                        {
                            sb.Append(" ELSE ").Append(Expr(c.ElseExpression));
                        }
                        return sb.Append(" END").ToString();
                    }
                case SimpleCaseExpression c:
                    {
                        var sb = new StringBuilder("CASE ").Append(Expr(c.InputExpression));
                        foreach (var w in c.WhenClauses)
                        {
                            sb.Append(" WHEN ").Append(Expr(w.WhenExpression)).Append(" THEN ").Append(Expr(w.ThenExpression));
                        }
                        if (c.ElseExpression != null)
                        {
                            sb.Append(" ELSE ").Append(Expr(c.ElseExpression));
                        }
                        return sb.Append(" END").ToString();
                    }
                case ParameterlessCall p:
                    switch (p.ParameterlessCallType)
                    {
                        case ParameterlessCallType.CurrentTimestamp: return "tds.getdate()";
                        default: return Literal(session.UserName);
                    }
                case IdentityFunctionCall _:
                    // IDENTITY(type, seed, increment) numbers rows from 1 in steps of 1 here,
                    // ignoring the seed and increment that SQL Server applies in SELECT INTO.
                    return "row_number() OVER ()";
                default:
                    throw TsqlException.NotSupported("the expression " + e.GetType().Name + " (" + Text(e) + ")");
            }
        }

        public static string Text(TSqlFragment f)
        {
            if (f == null || f.ScriptTokenStream == null || f.FirstTokenIndex < 0)
            {
                return f?.GetType().Name ?? "";
            }
            var sb = new StringBuilder();
            for (int i = f.FirstTokenIndex; i <= f.LastTokenIndex && i < f.ScriptTokenStream.Count; i++)
            {
                sb.Append(f.ScriptTokenStream[i].Text);
            }
            string s = sb.ToString();
            return s.Length > 200 ? s.Substring(0, 200) + "..." : s;
        }

        private string Variable(string name)
        {
            if (Substitutes != null && Substitutes.TryGetValue(name, out var substitute))
            {
                return substitute;
            }
            if (Plpgsql)
            {
                return Id(name);
            }
            var v = scope.Variable(name);
            return Param(v.Value, v.Type);
        }

        private string GlobalVariable(string name)
        {
            if (Plpgsql && name.Equals("@@FETCH_STATUS", StringComparison.OrdinalIgnoreCase))
            {
                return "\"tds$fetch\"";
            }
            switch (name.ToUpperInvariant())
            {
                case "@@IDENTITY": return Param(session.LastIdentity, SqlType.Identity);
                case "@@ROWCOUNT": return Param(session.RowCount, SqlType.Int);
                case "@@ERROR": return Param(session.LastError, SqlType.Int);
                case "@@TRANCOUNT": return Param(session.TranCount, SqlType.Int);
                case "@@FETCH_STATUS": return Param(session.FetchStatus, SqlType.Int);
                case "@@SPID": return Param(session.Spid, SqlType.SmallInt);
                case "@@VERSION": return Param(session.Server.Version, SqlType.NVarChar4000);
                case "@@SERVERNAME": return Param(session.Server.Name, SqlType.NVarChar4000);
                case "@@SERVICENAME": return Literal("MSSQLSERVER");
                // @@LANGUAGE is always us_english and @@DATEFIRST always 7 in this stub, whereas
                // SQL Server reports the values that SET LANGUAGE and SET DATEFIRST give the
                // session.
                case "@@LANGUAGE": return Literal("us_english");
                case "@@DATEFIRST": return "7";
                case "@@MAX_PRECISION": return "38";
                case "@@NESTLEVEL": return Param(scope.NestLevel, SqlType.Int);
                case "@@PROCID": return Param(scope.ProcId, SqlType.Int);
                // @@DBTS is one fixed value in this stub; SQL Server returns the database's
                // current rowversion, which grows as rows with rowversion columns are changed.
                case "@@DBTS": return "'\\x0000000000000001'::bytea";
                default: throw TsqlException.NotSupported("the global variable " + name);
            }
        }

        private string Column(ColumnReferenceExpression c)
        {
            if (c.ColumnType == ColumnType.Wildcard)
            {
                if (c.MultiPartIdentifier == null || c.MultiPartIdentifier.Count == 0)
                {
                    return "*";
                }
                return Qualifier(c.MultiPartIdentifier.Identifiers.Take(c.MultiPartIdentifier.Count).ToList()) + ".*";
            }
            if (c.MultiPartIdentifier == null)
            {
                throw TsqlException.NotSupported("the column reference " + Text(c));
            }
            var parts = c.MultiPartIdentifier.Identifiers;
            string column = parts[parts.Count - 1].Value;
            if (parts.Count == 1)
            {
                return Id(column);
            }
            return Qualifier(parts.Take(parts.Count - 1).ToList()) + "." + Id(column);
        }

        /// <summary>The table part of a column reference: its last name (or the table variable it names).</summary>
        private string Qualifier(IList<Identifier> parts)
        {
            string last = parts[parts.Count - 1].Value;
            if (last.StartsWith("@", StringComparison.Ordinal))
            {
                return TableVariable(last);
            }
            return Id(last);
        }

        private string Binary(BinaryExpression b)
        {
            string l = Expr(b.FirstExpression);
            string r = Expr(b.SecondExpression);
            switch (b.BinaryExpressionType)
            {
                case BinaryExpressionType.Add:
                    // String + string is concatenation; tds's + operators on text do it, and for
                    // literals the form is fixed here so that '1' + '2' stays text.
                    if (IsStringLiteral(b.FirstExpression) && IsStringLiteral(b.SecondExpression))
                    {
                        return l + " || " + r;
                    }
                    return l + " + " + r;
                case BinaryExpressionType.Subtract: return l + " - " + r;
                case BinaryExpressionType.Multiply: return l + " * " + r;
                case BinaryExpressionType.Divide: return l + " / " + r;
                case BinaryExpressionType.Modulo: return l + " % " + r;
                case BinaryExpressionType.BitwiseAnd: return l + " & " + r;
                case BinaryExpressionType.BitwiseOr: return l + " | " + r;
                case BinaryExpressionType.BitwiseXor: return l + " # " + r;
                default: throw TsqlException.NotSupported("the operator " + b.BinaryExpressionType);
            }
        }

        /// <summary>
        /// A side of a comparison; '' compared with a column or a function's value is '' in that value's type,
        /// as SQL Server converts it (1900-01-01 for a date, 0 for a number).
        /// </summary>
        private string BlankAs(ScalarExpression e, ScalarExpression other)
        {
            return e is StringLiteral s && s.Value.Length == 0 && (other is ColumnReferenceExpression || other is FunctionCall)
                ? "tds.blank_of(" + Expr(other) + ")" : Expr(e);
        }

        private static bool IsStringLiteral(ScalarExpression e)
        {
            while (e is ParenthesisExpression p)
            {
                e = p.Expression;
            }
            return e is StringLiteral;
        }

        private string Subquery(ScalarSubquery q)
        {
            return "(" + Query(q.QueryExpression, null, true) + ")";
        }

        // ------------------------------------------------------------ CAST and CONVERT

        /// <summary>CAST/CONVERT: T-SQL's conversions (a fraction cut off, dates by style, strings 30 long when no length is given).</summary>
        public string Convert(DataTypeReference dataType, ScalarExpression value, ScalarExpression style)
        {
            SqlType type = TypeOf(dataType);
            bool lengthless = dataType is SqlDataTypeReference sd && sd.Parameters.Count == 0;
            if (value is NullLiteral)
            {
                return "CAST(NULL AS " + type.PgType + ")";
            }
            return ConvertSql(type, lengthless, Expr(value), style == null ? "0" : Expr(style));
        }

        public static string ConvertSql(SqlType type, bool lengthless, string v, string s = "0")
        {
            switch (type.Kind)
            {
                case SqlTypeKind.Char:
                case SqlTypeKind.VarChar:
                case SqlTypeKind.NChar:
                case SqlTypeKind.NVarChar:
                case SqlTypeKind.SysName:
                    {
                        int length = lengthless ? 30 : type.Length;
                        return length < 0 ? "CAST(tds.text_of(" + v + ", " + s + ") AS citext)"
                            : "CAST(left(tds.text_of(" + v + ", " + s + "), " + length + ") AS citext)";
                    }
                case SqlTypeKind.Text:
                case SqlTypeKind.NText:
                case SqlTypeKind.Xml:
                case SqlTypeKind.SqlVariant:
                    return "CAST(tds.text_of(" + v + ", " + s + ") AS citext)";
                case SqlTypeKind.Int:
                case SqlTypeKind.BigInt:
                case SqlTypeKind.SmallInt:
                case SqlTypeKind.TinyInt:
                    return "CAST(tds.whole(" + v + ") AS " + type.PgType + ")";
                case SqlTypeKind.Bit:
                    return "tds.bit_of(" + v + ")";
                case SqlTypeKind.Decimal:
                case SqlTypeKind.Money:
                case SqlTypeKind.SmallMoney:
                    return "CAST(tds.decimal_of(" + v + ") AS " + type.PgType + ")";
                case SqlTypeKind.Float:
                case SqlTypeKind.Real:
                    return "CAST(tds.float_of(" + v + ") AS " + type.PgType + ")";
                case SqlTypeKind.DateTime:
                case SqlTypeKind.SmallDateTime:
                case SqlTypeKind.DateTime2:
                    return "CAST(tds.datetime_of(" + v + ", " + s + ") AS " + type.PgType + ")";
                case SqlTypeKind.Date:
                    return "CAST(tds.datetime_of(" + v + ", " + s + ") AS date)";
                case SqlTypeKind.Time:
                    return "CAST(tds.datetime_of(" + v + ", " + s + ") AS time)";
                case SqlTypeKind.UniqueIdentifier:
                    return "CAST(CAST(" + v + " AS text) AS uuid)";
                default:
                    return "CAST(" + v + " AS " + type.PgType + ")";
            }
        }

        // ------------------------------------------------------------ functions

        private static readonly HashSet<string> DatePartFunctions = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "DATEADD", "DATEDIFF", "DATEPART", "DATENAME", "DATEDIFF_BIG" };

        private string Args(FunctionCall f, int skip = 0)
        {
            return string.Join(", ", f.Parameters.Skip(skip).Select(Expr));
        }

        private string Function(FunctionCall f)
        {
            string name = f.FunctionName.Value.ToUpperInvariant();
            if (f.CallTarget is MultiPartIdentifierCallTarget target)
            {
                // dbo.f(...) or db.dbo.f(...): a user function of that database.
                var ids = target.MultiPartIdentifier.Identifiers;
                string db = ids.Count >= 2 && !string.IsNullOrEmpty(ids[0].Value) ? ids[0].Value : null;
                string fn = Id(f.FunctionName.Value) + "(" + UserArgs(db, f.FunctionName.Value, f.Parameters) + ")";
                return db != null ? Id(DbSchema(db)) + "." + fn : fn;
            }
            string over = f.OverClause == null ? "" : " " + Over(f.OverClause);
            string distinct = f.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "";
            if (DatePartFunctions.Contains(name))
            {
                string part = DatePart(f.Parameters[0]);
                string rest = Args(f, 1);
                switch (name)
                {
                    case "DATEADD":
                        return "tds.dateadd(" + part + ", " + Expr(f.Parameters[1]) + ", " + DateArg(f.Parameters[2]) + ")";
                    case "DATEDIFF":
                    case "DATEDIFF_BIG":
                        return "tds.datediff(" + part + ", " + DateArg(f.Parameters[1]) + ", " + DateArg(f.Parameters[2]) + ")";
                    case "DATEPART":
                        return "tds.datepart(" + part + ", " + DateArg(f.Parameters[1]) + ")";
                    default:
                        return "tds.datename(" + part + ", " + DateArg(f.Parameters[1]) + ")";
                }
            }
            switch (name)
            {
                case "ISNULL":
                    {
                        // ISNULL gives the type of its first argument: a literal second argument is read in that type.
                        string first = Expr(f.Parameters[0]);
                        var second = f.Parameters[1];
                        while (second is ParenthesisExpression p)
                        {
                            second = p.Expression;
                        }
                        string literal = second is StringLiteral sl ? sl.Value
                            : second is IntegerLiteral il ? il.Value
                            : second is NumericLiteral nl ? nl.Value
                            : second is UnaryExpression u && u.UnaryExpressionType == UnaryExpressionType.Negative && (u.Expression is IntegerLiteral || u.Expression is NumericLiteral) ? "-" + ((Literal)u.Expression).Value
                            : null;
                        var head = f.Parameters[0];
                        while (head is ParenthesisExpression hp)
                        {
                            head = hp.Expression;
                        }
                        bool untyped = head is Literal || head is VariableReference v && !Plpgsql && Substitutes == null && scope.Variable(v.Name).Type.IsString;
                        if (literal != null && !untyped)
                        {
                            return "coalesce(" + first + ", tds.as_type_of(" + Literal(literal) + ", " + first + "))";
                        }
                        return "coalesce(" + first + ", " + Expr(f.Parameters[1]) + ")";
                    }
                case "GETDATE":
                case "SYSDATETIME":
                case "CURRENT_TIMESTAMP":
                    return "tds.getdate()";
                case "GETUTCDATE":
                case "SYSUTCDATETIME":
                    return "tds.getutcdate()";
                case "NEWID":
                case "NEWSEQUENTIALID":
                    // NEWSEQUENTIALID gives a random uuid just like NEWID here, so the values do
                    // not increase as SQL Server's do. SQL Server also allows NEWSEQUENTIALID only
                    // in a DEFAULT constraint, which this code does not check.
                    return "gen_random_uuid()";
                case "COUNT":
                    return "CAST(count(" + distinct + (f.Parameters.Count == 0 || IsStar(f.Parameters[0]) ? "*" : Args(f)) + ")" + over + " AS integer)";
                case "COUNT_BIG":
                    return "count(" + distinct + (f.Parameters.Count == 0 || IsStar(f.Parameters[0]) ? "*" : Args(f)) + ")" + over;
                case "SUM":
                    return "tds.tsum(" + distinct + Args(f) + ")" + over;
                case "AVG":
                    return "tds.tavg(" + distinct + Args(f) + ")" + over;
                case "MIN":
                case "MAX":
                    return name.ToLowerInvariant() + "(" + distinct + Args(f) + ")" + over;
                case "STDEV": return "stddev_samp(" + distinct + Args(f) + ")" + over;
                case "STDEVP": return "stddev_pop(" + distinct + Args(f) + ")" + over;
                case "VAR": return "var_samp(" + distinct + Args(f) + ")" + over;
                case "VARP": return "var_pop(" + distinct + Args(f) + ")" + over;
                case "ROW_NUMBER":
                case "RANK":
                case "DENSE_RANK":
                case "NTILE":
                case "LAG":
                case "LEAD":
                case "FIRST_VALUE":
                case "LAST_VALUE":
                    return name.ToLowerInvariant() + "(" + Args(f) + ")" + over;
                case "LEN":
                case "DATALENGTH":
                case "CHARINDEX":
                case "PATINDEX":
                case "REPLICATE":
                case "SPACE":
                case "STUFF":
                case "REPLACE":
                case "QUOTENAME":
                case "ISNUMERIC":
                case "ISDATE":
                case "STR":
                case "SQUARE":
                case "YEAR":
                case "MONTH":
                case "DAY":
                case "EOMONTH":
                case "LTRIM":
                case "RTRIM":
                case "TRIM":
                case "UPPER":
                case "LOWER":
                case "SUBSTRING":
                case "CHAR":
                case "DB_NAME":
                case "DB_ID":
                case "OBJECT_ID":
                case "OBJECT_NAME":
                case "OBJECTPROPERTY":
                case "COL_LENGTH":
                case "DATABASEPROPERTYEX":
                    if (name == "YEAR" || name == "MONTH" || name == "DAY" || name == "EOMONTH")
                    {
                        return "tds." + name.ToLowerInvariant() + "(" + DateArg(f.Parameters[0]) + ")";
                    }
                    return "tds." + name.ToLowerInvariant() + "(" + Args(f) + ")";
                case "ROUND":
                    return "tds.round(" + Args(f) + ")";
                case "NCHAR":
                    return "chr(" + Args(f) + ")";
                case "UNICODE":
                    return "ascii(" + Args(f) + ")";
                case "REVERSE":
                    return "reverse(" + Args(f) + ")";
                case "LOG":
                    return f.Parameters.Count == 2 ? "log(" + Expr(f.Parameters[1]) + ", " + Expr(f.Parameters[0]) + ")" : "ln(" + Args(f) + ")";
                case "LOG10":
                    return "log(" + Args(f) + ")";
                case "RAND":
                    // RAND ignores any seed argument in this stub, so RAND(seed) does not give the
                    // repeatable value it gives in SQL Server.
                    return "random()";
                case "CEILING":
                case "FLOOR":
                case "ABS":
                case "SIGN":
                case "SQRT":
                case "POWER":
                case "EXP":
                case "PI":
                case "ASCII":
                case "CONCAT":
                case "SIN":
                case "COS":
                case "TAN":
                    return name.ToLowerInvariant() + "(" + Args(f) + ")";
                case "CHECKSUM":
                case "BINARY_CHECKSUM":
                    // CHECKSUM and BINARY_CHECKSUM hash the arguments' concatenated text with
                    // hashtext, so their numbers differ from SQL Server's. CHECKSUM(*) hashes the
                    // empty string instead of the row's columns, which gives every row the same
                    // value.
                    return "hashtext(concat(" + (f.Parameters.Count == 0 || IsStar(f.Parameters[0]) ? "''" : Args(f)) + "))";
                case "SCOPE_IDENTITY":
                    return Param(scope.ScopeIdentity, SqlType.Identity);
                case "IDENT_CURRENT":
                    return "tds.ident_current(" + Args(f) + ")";
                case "ERROR_MESSAGE": return Param(scope.Caught?.Message, SqlType.NVarChar4000);
                case "ERROR_NUMBER": return Param(scope.Caught?.Number, SqlType.Int);
                case "ERROR_SEVERITY": return Param(scope.Caught == null ? (object)null : (int)scope.Caught.Severity, SqlType.Int);
                case "ERROR_STATE": return Param(scope.Caught == null ? (object)null : (int)scope.Caught.State, SqlType.Int);
                case "ERROR_LINE": return Param(scope.Caught?.Line, SqlType.Int);
                case "ERROR_PROCEDURE": return Param(scope.Caught?.Procedure, SqlType.NVarChar4000);
                case "HOST_NAME": return Param(session.HostName, SqlType.NVarChar4000);
                case "APP_NAME": return Param(session.AppName, SqlType.NVarChar4000);
                case "SUSER_SNAME":
                case "SUSER_NAME":
                case "USER_NAME":
                case "SYSTEM_USER":
                case "CURRENT_USER":
                case "SESSION_USER":
                    // USER_NAME ignores its argument and always gives dbo, whereas SQL Server
                    // returns the database user name for the given id.
                    return Param(name == "USER_NAME" ? "dbo" : session.UserName, SqlType.NVarChar4000);
                case "SERVERPROPERTY":
                    return ServerProperty(f.Parameters[0]);
                case "@@VERSION":
                    return Param(session.Server.Version, SqlType.NVarChar4000);
                default:
                    return Id(f.FunctionName.Value) + "(" + distinct + Args(f) + ")" + over;
            }
        }

        /// <summary>Arguments of a user function, each converted to its parameter's declared type.</summary>
        public string UserArgs(string db, string function, IList<ScalarExpression> args)
        {
            var types = session.FunctionParameters(DbSchema(db ?? session.Database), function);
            return string.Join(", ", args.Select((a, i) => types != null && i < types.Count && !(a is DefaultLiteral) ? ConvertSql(types[i], false, Expr(a)) : Expr(a)));
        }

        private static bool IsStar(ScalarExpression e)
        {
            return e is ColumnReferenceExpression c && c.ColumnType == ColumnType.Wildcard;
        }

        private string DatePart(ScalarExpression e)
        {
            if (e is ColumnReferenceExpression c && c.MultiPartIdentifier?.Count == 1)
            {
                return Literal(c.MultiPartIdentifier.Identifiers[0].Value);
            }
            if (e is StringLiteral s)
            {
                return Literal(s.Value);
            }
            if (e is IdentifierLiteral id)
            {
                return Literal(id.Value);
            }
            return Expr(e);
        }

        /// <summary>A date argument: a string literal is read as a T-SQL date string.</summary>
        private string DateArg(ScalarExpression e)
        {
            if (IsStringLiteral(e) || e is IntegerLiteral)
            {
                return "tds.datetime_of(" + Expr(e) + ")";
            }
            return Expr(e);
        }

        private string ServerProperty(ScalarExpression e)
        {
            string prop = e is StringLiteral s ? s.Value : "";
            object value;
            switch (prop.ToLowerInvariant())
            {
                // SERVERPROPERTY comes back as nvarchar text for every property here, whereas SQL
                // Server returns a sql_variant of the property's own type (an int for
                // EngineEdition). ProductLevel, Edition, Collation and the Is... flags are fixed
                // values rather than the instance's real settings.
                case "productversion": value = session.Server.ProductVersion; break;
                case "productlevel": value = "RTM"; break;
                case "edition": value = "Express Edition (stand-in)"; break;
                case "enginedition": value = 4; break;
                case "machinename":
                case "servername": value = session.Server.Name; break;
                case "instancename": value = null; break;
                case "collation": value = "Chinese_PRC_CI_AS"; break;
                case "issingleuser": value = 0; break;
                case "isintegratedsecurityonly": value = 0; break;
                case "isclustered": value = 0; break;
                case "isfulltextinstalled": value = 0; break;
                default: value = null; break;
            }
            return Param(value?.ToString(), SqlType.NVarChar4000);
        }

        private string Over(OverClause o)
        {
            var parts = new List<string>();
            if (o.Partitions.Count > 0)
            {
                parts.Add("PARTITION BY " + string.Join(", ", o.Partitions.Select(Expr)));
            }
            if (o.OrderByClause != null)
            {
                parts.Add(OrderBy(o.OrderByClause));
            }
            if (o.WindowFrameClause != null)
            {
                parts.Add(Text(o.WindowFrameClause));
            }
            return "OVER (" + string.Join(" ", parts) + ")";
        }

        public string OrderBy(OrderByClause o, IList<SelectElement> select = null)
        {
            return "ORDER BY " + string.Join(", ", o.OrderByElements.Select(e =>
                Expr(e.Expression) + (e.SortOrder == SortOrder.Descending ? " DESC NULLS LAST" : " NULLS FIRST")));
        }

        // ------------------------------------------------------------ conditions

        public string Cond(BooleanExpression b)
        {
            switch (b)
            {
                case BooleanComparisonExpression c:
                    return Compare(BlankAs(c.FirstExpression, c.SecondExpression), c.ComparisonType, BlankAs(c.SecondExpression, c.FirstExpression));
                case BooleanBinaryExpression bb:
                    return Cond(bb.FirstExpression) + (bb.BinaryExpressionType == BooleanBinaryExpressionType.And ? " AND " : " OR ") + Cond(bb.SecondExpression);
                case BooleanNotExpression n:
                    return "NOT " + Cond(n.Expression);
                case BooleanParenthesisExpression p:
                    return "(" + Cond(p.Expression) + ")";
                case BooleanIsNullExpression n:
                    return Expr(n.Expression) + (n.IsNot ? " IS NOT NULL" : " IS NULL");
                case LikePredicate l:
                    return Like(l);
                case InPredicate i:
                    {
                        string left = Expr(i.Expression);
                        string list = i.Subquery != null ? Query(i.Subquery.QueryExpression, null, true) : string.Join(", ", i.Values.Select(Expr));
                        return left + (i.NotDefined ? " NOT IN (" : " IN (") + list + ")";
                    }
                case ExistsPredicate x:
                    return "EXISTS (" + Query(x.Subquery.QueryExpression, null, true) + ")";
                case BooleanTernaryExpression t:
                    return Expr(t.FirstExpression) + (t.TernaryExpressionType == BooleanTernaryExpressionType.NotBetween ? " NOT BETWEEN " : " BETWEEN ")
                        + Expr(t.SecondExpression) + " AND " + Expr(t.ThirdExpression);
                case SubqueryComparisonPredicate s:
                    {
                        string quantifier = s.SubqueryComparisonPredicateType == SubqueryComparisonPredicateType.All ? " ALL " : " ANY ";
                        return Compare(Expr(s.Expression), s.ComparisonType, quantifier + "(" + Query(s.Subquery.QueryExpression, null, true) + ")");
                    }
                default:
                    throw TsqlException.NotSupported("the condition " + b.GetType().Name + " (" + Text(b) + ")");
            }
        }

        private static string Compare(string l, BooleanComparisonType type, string r)
        {
            switch (type)
            {
                case BooleanComparisonType.Equals: return l + " = " + r;
                case BooleanComparisonType.GreaterThan: return l + " > " + r;
                case BooleanComparisonType.LessThan: return l + " < " + r;
                case BooleanComparisonType.GreaterThanOrEqualTo: return l + " >= " + r;
                case BooleanComparisonType.LessThanOrEqualTo: return l + " <= " + r;
                case BooleanComparisonType.NotEqualToBrackets:
                case BooleanComparisonType.NotEqualToExclamation: return l + " <> " + r;
                case BooleanComparisonType.NotLessThan: return l + " >= " + r;
                case BooleanComparisonType.NotGreaterThan: return l + " <= " + r;
                default: throw TsqlException.NotSupported("the comparison " + type);
            }
        }

        private string Like(LikePredicate l)
        {
            string left = Expr(l.FirstExpression);
            // A pattern with [...] character classes is matched as a regular expression; others as LIKE
            // without an escape character, as T-SQL has none unless ESCAPE names one.
            if (l.SecondExpression is StringLiteral s && s.Value.Contains('[') && l.EscapeExpression == null)
            {
                return (l.NotDefined ? "NOT " : "") + "tds.like(" + left + ", " + Literal(s.Value) + ")";
            }
            // Bracket classes are honoured only for a literal pattern without ESCAPE. A pattern
            // from a variable or a column, or any pattern with ESCAPE, goes to plain LIKE, where [
            // is an ordinary character, unlike SQL Server, which reads [...] classes in any
            // pattern.
            string right = Expr(l.SecondExpression);
            string escape = l.EscapeExpression == null ? "''" : Expr(l.EscapeExpression);
            return left + (l.NotDefined ? " NOT LIKE " : " LIKE ") + right + " ESCAPE " + escape;
        }
    }
}
