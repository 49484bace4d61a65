// SQL Server stand-in: runs T-SQL statements one by one, as SQL Server's batch rules have it:
// variables and control flow here, queries and data changes on PostgreSQL.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using Npgsql;

namespace SqlServerStandIn.Engine
{
    /// <summary>
    /// Runs parsed T-SQL batches statement by statement. Control flow, variables, cursors and error
    /// handling are kept in the session, while queries, data changes and most expressions are
    /// translated and sent to PostgreSQL. Errors travel as TsqlException. RunStatement reports
    /// them, lets them rise into an enclosing TRY, or turns them into a BatchAbort that
    /// ExecuteBatch swallows. Flow values carry BREAK, CONTINUE, RETURN and GOTO up through nested
    /// statement lists. Several SQL Server statements and SET options are accepted here but have no
    /// effect.
    /// </summary>
    internal enum Flow
    {
        Next,
        Break,
        Continue,
        Return,
        Goto,
    }

    /// <summary>Ends the whole batch (SQL Server's batch-aborting errors), after its error went to the client.</summary>
    internal sealed class BatchAbort : Exception
    {
    }

    internal sealed partial class Session
    {
        private int tryDepth;
        private string gotoLabel;

        private static readonly System.Collections.Concurrent.ConcurrentDictionary<string, TSqlScript> parsed = new System.Collections.Concurrent.ConcurrentDictionary<string, TSqlScript>(StringComparer.Ordinal);

        /// <summary>Parses a batch (the program sends the same texts again and again: parsed once).</summary>
        public static TSqlScript Parse(string sql)
        {
            if (parsed.TryGetValue(sql, out var known))
            {
                return known;
            }
            var script = ParseText(sql);
            if (parsed.Count > 5000)
            {
                parsed.Clear();
            }
            parsed[sql] = script;
            return script;
        }

        private static TSqlScript ParseText(string sql)
        {
            var parser = new TSql110Parser(true);
            var script = (TSqlScript)parser.Parse(new StringReader(sql), out IList<ParseError> errors);
            if (errors.Count > 0)
            {
                var old = new TSql80Parser(true);
                var second = (TSqlScript)old.Parse(new StringReader(sql), out IList<ParseError> errors80);
                if (errors80.Count == 0)
                {
                    return second;
                }
                var e = errors[0];
                // Error 102 in SQL Server reads "Incorrect syntax near '…'." and quotes the
                // offending token; this stub's message instead gives the parser's line and its own
                // message text.
                throw new TsqlException(102, 15, "Incorrect syntax near line " + e.Line + ": " + e.Message) { Line = e.Line };
            }
            return script;
        }

        /// <summary>Runs a batch the client sent.</summary>
        public void ExecuteBatch(string sql, Scope scope = null)
        {
            scope ??= new Scope();
            TSqlScript script;
            try
            {
                script = Parse(sql);
            }
            catch (TsqlException e)
            {
                Reply.Message(e, true);
                Reply.Done(null, 0, true);
                return;
            }
            try
            {
                foreach (var batch in script.Batches)
                {
                    Run(batch.Statements, scope);
                }
            }
            catch (BatchAbort)
            {
            }
            finally
            {
                EndScope(scope);
            }
        }

        /// <summary>Drops what a scope made for itself (table variables, a procedure's #tables).</summary>
        public void EndScope(Scope scope)
        {
            foreach (var table in scope.TempTables)
            {
                try
                {
                    PgNonQuery("DROP TABLE IF EXISTS " + Catalog.Quote(table.ToLowerInvariant()));
                }
                catch (PgError)
                {
                }
            }
            scope.TempTables.Clear();
        }

        public Flow Run(IList<TSqlStatement> statements, Scope scope)
        {
            for (int i = 0; i < statements.Count; i++)
            {
                var flow = RunStatement(statements[i], scope);
                if (flow == Flow.Goto)
                {
                    int target = -1;
                    for (int j = 0; j < statements.Count; j++)
                    {
                        if (statements[j] is LabelStatement l && string.Equals(l.Value.TrimEnd(':'), gotoLabel, StringComparison.OrdinalIgnoreCase))
                        {
                            target = j;
                        }
                    }
                    if (target < 0)
                    {
                        return flow;
                    }
                    i = target;
                    continue;
                }
                if (flow != Flow.Next)
                {
                    return flow;
                }
            }
            return Flow.Next;
        }

        private Flow RunStatement(TSqlStatement s, Scope scope)
        {
            currentStatement = s;
            try
            {
                var flow = Dispatch(s, scope);
                LastError = 0;
                return flow;
            }
            catch (TsqlException e)
            {
                if (e.Line == 0)
                {
                    e.Line = s.StartLine;
                }
                e.Procedure ??= scope.ProcName;
                LastError = e.Number;
                if (tryDepth > 0 && e.Severity > 10)
                {
                    throw;
                }
                Reply.Message(e, e.Severity > 10);
                if (e.Severity <= 10)
                {
                    return Flow.Next;
                }
                Reply.Done(null, 0, true);
                if (XactAbort && InTransaction)
                {
                    RollbackTransaction(null);
                    throw new BatchAbort();
                }
                if (e.AbortsBatch)
                {
                    throw new BatchAbort();
                }
                return Flow.Next;
            }
        }

        private Flow Dispatch(TSqlStatement s, Scope scope)
        {
            if (FmtOnly && !(s is PredicateSetStatement) && !(s is SelectStatement))
            {
                return Flow.Next;
            }
            switch (s)
            {
                case SelectStatement select:
                    return Select(select, scope);
                case InsertStatement insert:
                    return Insert(insert, scope);
                case UpdateStatement update:
                    return Update(update, scope);
                case DeleteStatement delete:
                    return Delete(delete, scope);
                case DeclareVariableStatement declare:
                    foreach (var d in declare.Declarations)
                    {
                        var v = scope.Declare(d.VariableName.Value, Translator.TypeOf(d.DataType));
                        if (d.Value != null)
                        {
                            v.Value = Evaluate(d.Value, v.Type, scope);
                        }
                    }
                    return Flow.Next;
                case DeclareTableVariableStatement table:
                    {
                        string name = scope.DeclareTableVariable(table.Body.VariableName.Value);
                        CreateTable(new SchemaObjectName { Identifiers = { new Identifier { Value = name } } }, table.Body.Definition, scope);
                        return Flow.Next;
                    }
                case SetVariableStatement set:
                    {
                        if (set.CursorDefinition != null)
                        {
                            // SQL Server accepts SET @cursorVariable = CURSOR FOR …; this stub
                            // rejects every cursor-variable assignment as not supported.
                            throw TsqlException.NotSupported("cursor variables");
                        }
                        var v = scope.Variable(set.Variable.Name);
                        var value = set.AssignmentKind == AssignmentKind.Equals
                            ? Evaluate(set.Expression, v.Type, scope)
                            : Evaluate(new CompoundAssignment(set.AssignmentKind, set.Variable, set.Expression), v.Type, scope);
                        v.Value = value;
                        RowCount = 1;
                        return Flow.Next;
                    }
                case IfStatement iff:
                    if (Test(iff.Predicate, scope))
                    {
                        return RunStatement(iff.ThenStatement, scope);
                    }
                    return iff.ElseStatement != null ? RunStatement(iff.ElseStatement, scope) : Flow.Next;
                case WhileStatement loop:
                    while (Test(loop.Predicate, scope))
                    {
                        var flow = RunStatement(loop.Statement, scope);
                        if (flow == Flow.Break)
                        {
                            break;
                        }
                        if (flow == Flow.Return || flow == Flow.Goto)
                        {
                            return flow;
                        }
                    }
                    return Flow.Next;
                case BeginEndBlockStatement block:
                    return Run(block.StatementList.Statements, scope);
                case BreakStatement _:
                    return Flow.Break;
                case ContinueStatement _:
                    return Flow.Continue;
                case ReturnStatement ret:
                    scope.ReturnValue = ret.Expression == null ? 0 : Convert.ToInt32(Evaluate(ret.Expression, SqlType.Int, scope) ?? 0, CultureInfo.InvariantCulture);
                    return Flow.Return;
                case GoToStatement go:
                    gotoLabel = go.LabelName.Value;
                    return Flow.Goto;
                case LabelStatement _:
                    return Flow.Next;
                case TryCatchStatement tc:
                    return TryCatch(tc, scope);
                case BeginTransactionStatement _:
                    BeginTransaction(null);
                    return Flow.Next;
                case CommitTransactionStatement _:
                    CommitTransaction();
                    return Flow.Next;
                case RollbackTransactionStatement rollback:
                    RollbackTransaction(NameOf(rollback.Name, scope));
                    return Flow.Next;
                case SaveTransactionStatement save:
                    SaveTransaction(NameOf(save.Name, scope));
                    return Flow.Next;
                case ExecuteStatement exec:
                    return Execute(exec.ExecuteSpecification, scope, null);
                case PrintStatement print:
                    Reply.Message(new TsqlException(0, 0, Convert.ToString(Evaluate(print.Expression, SqlType.NVarCharMax, scope), CultureInfo.InvariantCulture)), false);
                    return Flow.Next;
                case RaiseErrorStatement raise:
                    RaiseError(raise, scope);
                    return Flow.Next;
                case ThrowStatement t:
                    if (t.ErrorNumber == null)
                    {
                        if (scope.Caught != null)
                        {
                            throw scope.Caught;
                        }
                        throw new TsqlException(10704, 16, "To rethrow an error, a THROW statement must be used inside a CATCH block.");
                    }
                    throw new TsqlException(Convert.ToInt32(Evaluate(t.ErrorNumber, SqlType.Int, scope), CultureInfo.InvariantCulture), 16,
                        Convert.ToString(Evaluate(t.Message, SqlType.NVarCharMax, scope), CultureInfo.InvariantCulture), true,
                        (byte)Convert.ToInt32(Evaluate(t.State, SqlType.Int, scope), CultureInfo.InvariantCulture));
                case UseStatement use:
                    {
                        string old = Database;
                        Use(use.DatabaseName.Value);
                        Reply.EnvChange(1, Database, old);
                        Reply.Message(new TsqlException(5701, 0, "Changed database context to '" + Database + "'."), false);
                        return Flow.Next;
                    }
                case PredicateSetStatement set:
                    SetOptions(set);
                    return Flow.Next;
                case SetIdentityInsertStatement identity:
                    {
                        string table = new Translator(this, scope).ObjectName(identity.Table);
                        if (identity.IsOn) IdentityInsert.Add(table); else IdentityInsert.Remove(table);
                        return Flow.Next;
                    }
                case SetTransactionIsolationLevelStatement iso:
                    switch (iso.Level)
                    {
                        case Microsoft.SqlServer.TransactSql.ScriptDom.IsolationLevel.Serializable: IsolationLevel = "SERIALIZABLE"; break;
                        case Microsoft.SqlServer.TransactSql.ScriptDom.IsolationLevel.RepeatableRead:
                        case Microsoft.SqlServer.TransactSql.ScriptDom.IsolationLevel.Snapshot: IsolationLevel = "REPEATABLE READ"; break;
                        // READ UNCOMMITTED and READ COMMITTED both leave the level unset here, so
                        // PostgreSQL's default applies. In SQL Server, READ UNCOMMITTED lets a
                        // session read other sessions' uncommitted changes, which never happens in
                        // this stub.
                        default: IsolationLevel = null; break;
                    }
                    return Flow.Next;
                case SetRowCountStatement rc:
                    RowCountLimit = Convert.ToInt32(Evaluate(rc.NumberRows, SqlType.Int, scope), CultureInfo.InvariantCulture);
                    return Flow.Next;
                case SetCommandStatement general:
                    foreach (var c in general.Commands.OfType<GeneralSetCommand>())
                    {
                        if (c.CommandType == GeneralSetCommandType.DateFormat)
                        {
                            string f = Convert.ToString(c.Parameter is ColumnReferenceExpression cr ? cr.MultiPartIdentifier.Identifiers[0].Value : Evaluate(c.Parameter, SqlType.NVarChar4000, scope), CultureInfo.InvariantCulture).ToUpperInvariant();
                            // SQL Server knows six DATEFORMAT orders (mdy, dmy, ymd, ydm, myd,
                            // dym). This stub looks only at the first letter, so ydm acts as ymd,
                            // dym acts as dmy and myd acts as mdy.
                            PgNonQuery("SELECT set_config('DateStyle', $1, false)", "ISO, " + (f.StartsWith("D", StringComparison.Ordinal) ? "DMY" : f.StartsWith("Y", StringComparison.Ordinal) ? "YMD" : "MDY"));
                        }
                    }
                    return Flow.Next;
                // In SQL Server, each of these statements changes state: GRANT, DENY and REVOKE
                // change permissions, EXECUTE AS and SETUSER switch the security context, and the
                // SET options change the session. This stub accepts them and does nothing.
                case SetTextSizeStatement _:
                case SetStatisticsStatement _:
                case SetErrorLevelStatement _:
                case ReconfigureStatement _:
                case CheckpointStatement _:
                case SetUserStatement _:
                case ExecuteAsStatement _:
                case RevertStatement _:
                case GrantStatement _:
                case DenyStatement _:
                case RevokeStatement _:
                case UpdateStatisticsStatement _:
                    return Flow.Next;
                case WaitForStatement wait:
                    // Only WAITFOR DELAY waits in this stub. WAITFOR TIME, which in SQL Server
                    // blocks until that clock time, returns at once here.
                    if (wait.WaitForOption == WaitForOption.Delay)
                    {
                        var text = Convert.ToString(Evaluate(wait.Parameter, SqlType.NVarChar4000, scope), CultureInfo.InvariantCulture);
                        Thread.Sleep(TimeSpan.Parse(text, CultureInfo.InvariantCulture));
                    }
                    return Flow.Next;
                case DeclareCursorStatement dc:
                    cursors[dc.Name.Value] = new Cursor { Select = dc.CursorDefinition.Select, Scope = scope };
                    return Flow.Next;
                case OpenCursorStatement open:
                    OpenCursor(CursorOf(open.Cursor));
                    return Flow.Next;
                case FetchCursorStatement fetch:
                    Fetch(fetch, scope);
                    return Flow.Next;
                case CloseCursorStatement close:
                    CursorOf(close.Cursor).Rows = null;
                    return Flow.Next;
                case DeallocateCursorStatement deallocate:
                    // SQL Server raises error 16916 when DEALLOCATE names a cursor that does not
                    // exist; this stub removes the name silently, whether or not it exists.
                    cursors.Remove(deallocate.Cursor.Name.Value);
                    return Flow.Next;
                default:
                    return Ddl(s, scope);
            }
        }

        private string NameOf(IdentifierOrValueExpression name, Scope scope)
        {
            if (name == null)
            {
                return null;
            }
            if (name.ValueExpression != null)
            {
                return Convert.ToString(Evaluate(name.ValueExpression, SqlType.NVarChar4000, scope), CultureInfo.InvariantCulture);
            }
            return name.Value;
        }

        private void SetOptions(PredicateSetStatement set)
        {
            // Only NOCOUNT, XACT_ABORT and FMTONLY are kept. Other options in the same statement,
            // such as ANSI_NULLS or QUOTED_IDENTIFIER, change SQL Server's behaviour but are
            // ignored here.
            var o = set.Options;
            if ((o & Microsoft.SqlServer.TransactSql.ScriptDom.SetOptions.NoCount) != 0)
            {
                NoCount = set.IsOn;
            }
            if ((o & Microsoft.SqlServer.TransactSql.ScriptDom.SetOptions.XactAbort) != 0)
            {
                XactAbort = set.IsOn;
            }
            if ((o & Microsoft.SqlServer.TransactSql.ScriptDom.SetOptions.FmtOnly) != 0)
            {
                FmtOnly = set.IsOn;
            }
        }

        private Flow TryCatch(TryCatchStatement tc, Scope scope)
        {
            tryDepth++;
            bool inTry = true;
            try
            {
                return Run(tc.TryStatements.Statements, scope);
            }
            catch (TsqlException e)
            {
                tryDepth--;
                inTry = false;
                var previous = scope.Caught;
                scope.Caught = e;
                LastError = e.Number;
                try
                {
                    return Run(tc.CatchStatements.Statements, scope);
                }
                finally
                {
                    scope.Caught = previous;
                }
            }
            finally
            {
                if (inTry)
                {
                    tryDepth--;
                }
            }
        }

        private void RaiseError(RaiseErrorStatement raise, Scope scope)
        {
            object first = Evaluate(raise.FirstParameter, null, scope);
            int severity = Convert.ToInt32(Evaluate(raise.SecondParameter, SqlType.Int, scope), CultureInfo.InvariantCulture);
            int state = Convert.ToInt32(Evaluate(raise.ThirdParameter, SqlType.Int, scope), CultureInfo.InvariantCulture);
            int number = 50000;
            string message;
            if (first is int || first is long || first is decimal)
            {
                number = Convert.ToInt32(first, CultureInfo.InvariantCulture);
                // SQL Server takes the text of a numbered RAISERROR message from sys.messages;
                // this stub never looks the number up and always writes "Error N.".
                message = "Error " + number + ".";
            }
            else
            {
                var args = raise.OptionalParameters.Select(p => Evaluate(p, null, scope)).ToList();
                message = FormatMessage(Convert.ToString(first, CultureInfo.InvariantCulture), args);
            }
            // Severities from 20 to 25 are fatal in SQL Server and close the connection. This stub
            // clamps the severity to 0–25 and then treats any value above 10 the same way, so the
            // connection stays open.
            var e = new TsqlException(number, (byte)Math.Max(0, Math.Min(severity, 25)), message, false, (byte)Math.Max(0, Math.Min(state, 255)));
            if (severity <= 10)
            {
                Reply.Message(e, false);
                return;
            }
            throw e;
        }

        /// <summary>RAISERROR's printf-like message: %s, %d, %i, %u, %x with optional width flags.</summary>
        private static string FormatMessage(string format, List<object> args)
        {
            var sb = new StringBuilder();
            int arg = 0;
            for (int i = 0; i < format.Length; i++)
            {
                char c = format[i];
                if (c != '%' || i + 1 >= format.Length)
                {
                    sb.Append(c);
                    continue;
                }
                if (format[i + 1] == '%')
                {
                    sb.Append('%');
                    i++;
                    continue;
                }
                int j = i + 1;
                while (j < format.Length && "-+ #0123456789.*lhI".IndexOf(format[j]) >= 0)
                {
                    j++;
                }
                if (j < format.Length && "sdiuoxX".IndexOf(format[j]) >= 0)
                {
                    object value = arg < args.Count ? args[arg++] : null;
                    // The flags, width and precision matched above are skipped, and every value is
                    // written as invariant text. In SQL Server, %x gives hexadecimal and a width
                    // pads the value; here, for example, RAISERROR('%5x', 16, 1, 255) yields
                    // "255".
                    sb.Append(value == null ? "(null)" : Convert.ToString(value, CultureInfo.InvariantCulture));
                    i = j;
                }
                else
                {
                    sb.Append(c);
                }
            }
            return sb.ToString();
        }

        // ------------------------------------------------------------ expressions and conditions

        /// <summary>SET @x += y and the like, as one expression.</summary>
        private sealed class CompoundAssignment : ScalarExpression
        {
            public readonly AssignmentKind Kind;
            public readonly VariableReference Target;
            public readonly ScalarExpression Value;

            public CompoundAssignment(AssignmentKind kind, VariableReference target, ScalarExpression value)
            {
                Kind = kind;
                Target = target;
                Value = value;
            }
        }

        /// <summary>The value of an expression, converted to the given type as an assignment converts it.</summary>
        public object Evaluate(ScalarExpression e, SqlType type, Scope scope)
        {
            if (e == null)
            {
                return null;
            }
            if (TryEvaluateHere(e, scope, out object quick, out SqlType quickType) && (type == null || SameKind(quickType, type)))
            {
                return Fit(quick, type);
            }
            object result = null;
            Execute(scope, t =>
            {
                string sql = e is CompoundAssignment c
                    ? Translator.Compound(c.Kind, t.Expr(c.Target), t.Expr(c.Value))
                    : t.Expr(e);
                if (type != null)
                {
                    sql = Translator.ConvertSql(type, false, sql);
                }
                return "SELECT " + sql;
            }, r =>
            {
                if (r.Read())
                {
                    result = r.IsDBNull(0) ? null : ReadValue(r, 0);
                }
            });
            return Fit(result, type);
        }

        private static bool SameKind(SqlType a, SqlType b)
        {
            if (a == null)
            {
                return true;
            }
            if (a.IsString && b.IsString) return true;
            if (a.IsInteger && b.IsInteger) return true;
            return a.Kind == b.Kind;
        }

        /// <summary>Literals, variables and @@values need no trip to PostgreSQL.</summary>
        private bool TryEvaluateHere(ScalarExpression e, Scope scope, out object value, out SqlType type)
        {
            value = null;
            type = null;
            switch (e)
            {
                case NullLiteral _:
                    return true;
                case StringLiteral s:
                    value = s.Value;
                    type = SqlType.NVarCharMax;
                    return true;
                case IntegerLiteral i when int.TryParse(i.Value, NumberStyles.Integer, CultureInfo.InvariantCulture, out int n):
                    value = n;
                    type = SqlType.Int;
                    return true;
                case VariableReference v:
                    {
                        var variable = scope.Variable(v.Name);
                        value = variable.Value;
                        type = variable.Type;
                        return true;
                    }
                case GlobalVariableExpression g:
                    switch (g.Name.ToUpperInvariant())
                    {
                        case "@@ROWCOUNT": value = RowCount; type = SqlType.Int; return true;
                        case "@@ERROR": value = LastError; type = SqlType.Int; return true;
                        case "@@TRANCOUNT": value = TranCount; type = SqlType.Int; return true;
                        case "@@FETCH_STATUS": value = FetchStatus; type = SqlType.Int; return true;
                        case "@@IDENTITY": value = LastIdentity; type = SqlType.Identity; return true;
                    }
                    return false;
                case FunctionCall f when f.FunctionName.Value.Equals("SCOPE_IDENTITY", StringComparison.OrdinalIgnoreCase) && f.Parameters.Count == 0:
                    value = scope.ScopeIdentity;
                    type = SqlType.Identity;
                    return true;
                case ParenthesisExpression p:
                    return TryEvaluateHere(p.Expression, scope, out value, out type);
                default:
                    return false;
            }
        }

        /// <summary>A value put into a variable of the given type (strings cut to the declared length).</summary>
        private static object Fit(object value, SqlType type)
        {
            if (value == null || type == null)
            {
                return value;
            }
            try
            {
                switch (type.Kind)
                {
                    case SqlTypeKind.Int: return Convert.ToInt32(value is string s1 ? decimal.Parse(s1, CultureInfo.InvariantCulture) : value is bool b1 ? (b1 ? 1 : 0) : value, CultureInfo.InvariantCulture);
                    case SqlTypeKind.BigInt: return Convert.ToInt64(value is bool b2 ? (b2 ? 1 : 0) : value, CultureInfo.InvariantCulture);
                    case SqlTypeKind.SmallInt:
                    case SqlTypeKind.TinyInt: return Convert.ToInt16(value is bool b3 ? (b3 ? 1 : 0) : value, CultureInfo.InvariantCulture);
                    case SqlTypeKind.Bit:
                        if (value is bool b4) return (short)(b4 ? 1 : 0);
                        if (value is string s4) return (short)(s4.Equals("true", StringComparison.OrdinalIgnoreCase) || (decimal.TryParse(s4, NumberStyles.Any, CultureInfo.InvariantCulture, out var d4) && d4 != 0) ? 1 : 0);
                        return (short)(Convert.ToDecimal(value, CultureInfo.InvariantCulture) != 0 ? 1 : 0);
                    case SqlTypeKind.Decimal:
                    case SqlTypeKind.Money:
                    case SqlTypeKind.SmallMoney:
                        {
                            decimal d = Convert.ToDecimal(value, CultureInfo.InvariantCulture);
                            int scale = type.Kind == SqlTypeKind.Decimal ? type.Scale : 4;
                            return Math.Round(d, Math.Min(scale, 28), MidpointRounding.AwayFromZero);
                        }
                    case SqlTypeKind.Float: return Convert.ToDouble(value, CultureInfo.InvariantCulture);
                    case SqlTypeKind.Real: return Convert.ToSingle(value, CultureInfo.InvariantCulture);
                    case SqlTypeKind.UniqueIdentifier: return value is Guid ? value : Guid.Parse(value.ToString());
                    case SqlTypeKind.DateTime:
                    case SqlTypeKind.SmallDateTime:
                    case SqlTypeKind.DateTime2:
                    case SqlTypeKind.Date:
                        return value is DateTime ? value : value;
                    default:
                        if (type.IsString)
                        {
                            string s = value as string ?? Tds.TdsWriter.ToText(value);
                            return type.Length > 0 && s.Length > type.Length ? s.Substring(0, type.Length) : s;
                        }
                        return value;
                }
            }
            catch (FormatException)
            {
                throw new TsqlException(245, 16, "Conversion failed when converting the value '" + value + "' to data type " + type + ".");
            }
        }

        public bool Test(BooleanExpression condition, Scope scope)
        {
            if (TryTestHere(condition, scope, out bool quick))
            {
                return quick;
            }
            bool result = false;
            Execute(scope, t => "SELECT CASE WHEN " + t.Cond(condition) + " THEN 1 ELSE 0 END", r =>
            {
                if (r.Read())
                {
                    result = r.GetInt32(0) == 1;
                }
            });
            return result;
        }

        /// <summary>Comparisons of variables and literals, tested without PostgreSQL.</summary>
        private bool TryTestHere(BooleanExpression c, Scope scope, out bool result)
        {
            result = false;
            switch (c)
            {
                case BooleanParenthesisExpression p:
                    return TryTestHere(p.Expression, scope, out result);
                case BooleanNotExpression n:
                    if (TryTestHere(n.Expression, scope, out bool inner))
                    {
                        // A comparison with NULL is tested as false, so NOT turns it into true. In
                        // SQL Server under ANSI_NULLS, NOT of UNKNOWN stays UNKNOWN: IF NOT (@x =
                        // 1) with @x NULL takes the ELSE branch there, but the THEN branch here.
                        result = !inner;
                        return true;
                    }
                    return false;
                case BooleanIsNullExpression isNull:
                    if (TryEvaluateHere(isNull.Expression, scope, out object v, out _))
                    {
                        result = (v == null) != isNull.IsNot;
                        return true;
                    }
                    return false;
                case BooleanComparisonExpression cmp:
                    {
                        if (!TryEvaluateHere(cmp.FirstExpression, scope, out object a, out SqlType ta) || !TryEvaluateHere(cmp.SecondExpression, scope, out object b, out SqlType tb))
                        {
                            return false;
                        }
                        if (a == null || b == null)
                        {
                            result = false;
                            return true;
                        }
                        int order;
                        if (IsNumber(a) && IsNumber(b))
                        {
                            order = Convert.ToDecimal(a, CultureInfo.InvariantCulture).CompareTo(Convert.ToDecimal(b, CultureInfo.InvariantCulture));
                        }
                        else if (a is string sa && b is string sb)
                        {
                            // This stub always compares ordinally and ignores case, whatever the
                            // collation. Under case-sensitive or accent-insensitive collations,
                            // SQL Server can therefore reach a different result; the
                            // trailing-space trimming matches SQL Server's padding rule.
                            order = string.Compare(sa.TrimEnd(' '), sb.TrimEnd(' '), StringComparison.OrdinalIgnoreCase);
                        }
                        else
                        {
                            return false;
                        }
                        switch (cmp.ComparisonType)
                        {
                            case BooleanComparisonType.Equals: result = order == 0; break;
                            case BooleanComparisonType.NotEqualToBrackets:
                            case BooleanComparisonType.NotEqualToExclamation: result = order != 0; break;
                            case BooleanComparisonType.GreaterThan: result = order > 0; break;
                            case BooleanComparisonType.LessThan: result = order < 0; break;
                            case BooleanComparisonType.GreaterThanOrEqualTo:
                            case BooleanComparisonType.NotLessThan: result = order >= 0; break;
                            case BooleanComparisonType.LessThanOrEqualTo:
                            case BooleanComparisonType.NotGreaterThan: result = order <= 0; break;
                            default: return false;
                        }
                        return true;
                    }
                case BooleanBinaryExpression bin:
                    {
                        if (!TryTestHere(bin.FirstExpression, scope, out bool l) || !TryTestHere(bin.SecondExpression, scope, out bool r))
                        {
                            return false;
                        }
                        result = bin.BinaryExpressionType == BooleanBinaryExpressionType.And ? l && r : l || r;
                        return true;
                    }
                default:
                    return false;
            }
        }

        private static bool IsNumber(object o)
        {
            return o is int || o is long || o is short || o is byte || o is decimal || o is double || o is float;
        }

        // ------------------------------------------------------------ SELECT

        private Flow Select(SelectStatement s, Scope scope)
        {
            if (s.Into != null)
            {
                return SelectInto(s, scope);
            }
            if (s.QueryExpression is QuerySpecification spec && spec.SelectElements.Any(e => e is SelectSetVariable))
            {
                return SelectAssign(s, spec, scope);
            }
            var names = new List<OutputName>();
            PgResult result = null;
            Execute(scope, t =>
            {
                names.Clear();
                return t.Select(s, s.QueryExpression, names);
            }, r => result = ReadResult(r, !FmtOnly), FmtOnly ? CommandBehavior.SchemaOnly : CommandBehavior.Default, true);
            int count = SendResult(result, names);
            RowCount = count;
            Reply.Done(count, 0xC1, false);
            return Flow.Next;
        }

        private Flow SelectAssign(SelectStatement s, QuerySpecification spec, Scope scope)
        {
            var targets = new List<VariableReference>();
            var values = new List<object[]>();
            if (spec.FromClause == null && spec.WhereClause == null)
            {
                // SELECT @a = x, @b = y: each value as SET computes it.
                foreach (SelectSetVariable e in spec.SelectElements)
                {
                    var v = scope.Variable(e.Variable.Name);
                    v.Value = e.AssignmentKind == AssignmentKind.Equals ? Evaluate(e.Expression, v.Type, scope) : Evaluate(new CompoundAssignment(e.AssignmentKind, e.Variable, e.Expression), v.Type, scope);
                }
                RowCount = 1;
                return Flow.Next;
            }
            Execute(scope, t =>
            {
                targets.Clear();
                return t.With(s) + t.AssignmentQuery(spec, targets);
            }, r =>
            {
                while (r.Read())
                {
                    var row = new object[r.FieldCount];
                    for (int i = 0; i < row.Length; i++)
                    {
                        row[i] = r.IsDBNull(i) ? null : ReadValue(r, i);
                    }
                    values.Add(row);
                }
            });
            if (values.Count > 0)
            {
                var last = values[values.Count - 1];
                for (int i = 0; i < targets.Count; i++)
                {
                    var v = scope.Variable(targets[i].Name);
                    v.Value = Fit(last[i], v.Type);
                }
            }
            RowCount = values.Count;
            return Flow.Next;
        }

        private Flow SelectInto(SelectStatement s, Scope scope)
        {
            var names = new List<OutputName>();
            var t0 = new Translator(this, scope);
            string target = t0.ObjectName(s.Into);
            bool temp = s.Into.BaseIdentifier.Value.StartsWith("#", StringComparison.Ordinal);
            int count = Execute(scope, t =>
            {
                names.Clear();
                return "CREATE " + (temp ? "TEMP " : "") + "TABLE " + target + " AS " + t.Select(s, s.QueryExpression, names);
            }, null);
            if (temp && scope.InProcedure)
            {
                scope.TempTables.Add(s.Into.BaseIdentifier.Value);
            }
            // Text columns become citext, and each column keeps the name the query gave it.
            var info = Catalog.Table(target);
            if (info != null)
            {
                var sql = new StringBuilder();
                for (int i = 0; i < info.Columns.Count; i++)
                {
                    var c = info.Columns[i];
                    string written = i < names.Count && !names.Any(n => n.Star) && !string.IsNullOrEmpty(names[i].Name) ? names[i].Name : c.PgName;
                    if (c.Type.Kind == SqlTypeKind.NVarChar && c.Type.Length < 0)
                    {
                        sql.Append("ALTER TABLE ").Append(target).Append(" ALTER COLUMN ").Append(Catalog.Quote(c.PgName)).Append(" TYPE citext;");
                    }
                    sql.Append("COMMENT ON COLUMN ").Append(target).Append('.').Append(Catalog.Quote(c.PgName)).Append(" IS ").Append(Translator.Literal(written + "\t" + c.Type)).Append(';');
                }
                if (!temp)
                {
                    sql.Append("COMMENT ON TABLE ").Append(target).Append(" IS ").Append(Translator.Literal(s.Into.BaseIdentifier.Value)).Append(';');
                }
                PgNonQuery("DO " + Translator.Literal("BEGIN " + sql + " END"));
                Catalog.Changed();
            }
            RowCount = count;
            Reply.Done(count, 0xC1, false);
            return Flow.Next;
        }

        // ------------------------------------------------------------ INSERT, UPDATE, DELETE

        private string TargetName(TableReference target, Translator t)
        {
            switch (target)
            {
                case NamedTableReference n: return t.ObjectName(n.SchemaObject);
                case VariableTableReference v: return t.TableVariable(v.Variable.Name);
                default: throw TsqlException.NotSupported("the target " + Translator.Text(target));
            }
        }

        private Flow Insert(InsertStatement s, Scope scope)
        {
            var spec = s.InsertSpecification;
            if (spec.InsertSource is ExecuteInsertSource exec)
            {
                return InsertExec(spec, exec, scope);
            }
            var probe = new Translator(this, scope);
            string target = TargetName(spec.Target, probe);
            var info = Catalog.Table(target);
            var identity = info?.IdentityColumn;
            List<string> columns;
            bool explicitIdentity = false;
            if (spec.Columns.Count > 0)
            {
                columns = spec.Columns.Select(c => Translator.Id(c.MultiPartIdentifier.Identifiers.Last().Value)).ToList();
                explicitIdentity = identity != null && spec.Columns.Any(c => string.Equals(c.MultiPartIdentifier.Identifiers.Last().Value, identity.PgName, StringComparison.OrdinalIgnoreCase));
            }
            else if (info != null && info.Columns.Any(c => c.Identity || c.Computed))
            {
                bool keep = IdentityInsert.Contains(target);
                columns = info.Columns.Where(c => !c.Computed && (!c.Identity || keep)).Select(c => Catalog.Quote(c.PgName)).ToList();
                explicitIdentity = keep;
            }
            else
            {
                columns = null;
            }
            var outputNames = new List<OutputName>();
            PgResult output = null;
            object lastIdentity = null;
            int count = Execute(scope, t =>
            {
                var sb = new StringBuilder(t.With(s));
                sb.Append("INSERT INTO ").Append(target);
                if (columns != null)
                {
                    sb.Append(" (").Append(string.Join(", ", columns)).Append(')');
                }
                switch (spec.InsertSource)
                {
                    case ValuesInsertSource values when values.IsDefaultValues:
                        sb.Append(" DEFAULT VALUES");
                        break;
                    case ValuesInsertSource values:
                        sb.Append(" VALUES ").Append(string.Join(", ", values.RowValues.Select(r => "(" + string.Join(", ", r.ColumnValues.Select(t.Expr)) + ")")));
                        break;
                    case SelectInsertSource select:
                        sb.Append(' ').Append(t.Query(select.Select, null, false));
                        break;
                }
                outputNames.Clear();
                if (spec.OutputClause != null)
                {
                    sb.Append(" RETURNING ").Append(Returning(spec.OutputClause, t, outputNames));
                }
                else if (identity != null)
                {
                    sb.Append(" RETURNING ").Append(Catalog.Quote(identity.PgName));
                }
                return sb.ToString();
            }, r =>
            {
                if (spec.OutputClause != null)
                {
                    output = ReadResult(r);
                    return;
                }
                if (identity != null)
                {
                    while (r.Read())
                    {
                        lastIdentity = r.GetValue(0);
                    }
                }
            });
            if (identity != null && explicitIdentity)
            {
                PgNonQuery("SELECT setval(pg_get_serial_sequence($1, $2), greatest((SELECT max(" + Catalog.Quote(identity.PgName) + ") FROM " + target + "), 1))",
                    Catalog.Quote(info.Schema) + "." + Catalog.Quote(info.PgName), identity.PgName);
            }
            else if (lastIdentity != null)
            {
                scope.ScopeIdentity = System.Convert.ToDecimal(lastIdentity, CultureInfo.InvariantCulture);
                LastIdentity = scope.ScopeIdentity;
            }
            if (output != null)
            {
                SendResult(output, outputNames);
                Reply.Done(count, 0xC1, false);
            }
            RowCount = count;
            Reply.Done(NoCount ? null : count, 0xC3, false);
            FireTriggers(info, TriggerActionType.Insert, scope);
            RowCount = count;
            return Flow.Next;
        }

        /// <summary>OUTPUT INSERTED.x, DELETED.y as PostgreSQL's RETURNING (new and old values of the row).</summary>
        private static string Returning(OutputClause output, Translator t, List<OutputName> names)
        {
            var parts = new List<string>();
            foreach (var e in output.SelectColumns)
            {
                if (e is SelectStarExpression)
                {
                    parts.Add("*");
                    names.Add(new OutputName { Star = true });
                    continue;
                }
                var scalar = (SelectScalarExpression)e;
                string alias = scalar.ColumnName?.Value;
                if (scalar.Expression is ColumnReferenceExpression c && c.MultiPartIdentifier != null)
                {
                    var ids = c.MultiPartIdentifier.Identifiers;
                    string column = ids.Last().Value;
                    alias ??= column;
                    parts.Add(c.ColumnType == ColumnType.Wildcard ? "*" : Translator.Id(column));
                    names.Add(c.ColumnType == ColumnType.Wildcard ? new OutputName { Star = true } : new OutputName { Name = alias });
                    continue;
                }
                parts.Add(t.Expr(scalar.Expression));
                names.Add(new OutputName { Name = alias ?? "" });
            }
            return string.Join(", ", parts);
        }

        /// <summary>UPDATE ... FROM and DELETE ... FROM: the target table found among the FROM tables.</summary>
        private static NamedTableReference FindTarget(FromClause from, TableReference target)
        {
            if (from == null || !(target is NamedTableReference named))
            {
                return null;
            }
            string name = named.SchemaObject.BaseIdentifier.Value;
            bool single = named.SchemaObject.Count == 1;
            var all = new List<NamedTableReference>();
            void Walk(TableReference t)
            {
                switch (t)
                {
                    case NamedTableReference n: all.Add(n); break;
                    case JoinTableReference j: Walk(j.FirstTableReference); Walk(j.SecondTableReference); break;
                    case JoinParenthesisTableReference p: Walk(p.Join); break;
                }
            }
            foreach (var t in from.TableReferences)
            {
                Walk(t);
            }
            var byAlias = all.FirstOrDefault(n => single && n.Alias != null && string.Equals(n.Alias.Value, name, StringComparison.OrdinalIgnoreCase));
            if (byAlias != null)
            {
                return byAlias;
            }
            return all.FirstOrDefault(n => n.Alias == null && string.Equals(n.SchemaObject.BaseIdentifier.Value, name, StringComparison.OrdinalIgnoreCase))
                ?? all.FirstOrDefault(n => string.Equals(n.SchemaObject.BaseIdentifier.Value, name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>The table an UPDATE or DELETE changes (for its triggers); null when it has none.</summary>
        private TableInfo ChangedTable(FromClause from, TableReference target, Scope scope)
        {
            var t = new Translator(this, scope);
            var found = FindTarget(from, target);
            var info = Catalog.Table(found != null ? t.ObjectName(found.SchemaObject) : TargetName(target, t));
            return info != null && info.HasTriggers ? info : null;
        }

        private Flow Update(UpdateStatement s, Scope scope)
        {
            var spec = s.UpdateSpecification;
            if (spec.WhereClause?.Cursor != null)
            {
                // SQL Server supports positioned updates through a cursor; this stub rejects them.
                throw TsqlException.NotSupported("UPDATE ... WHERE CURRENT OF");
            }
            var outputNames = new List<OutputName>();
            PgResult output = null;
            int count = Execute(scope, t =>
            {
                var sb = new StringBuilder(t.With(s)).Append("UPDATE ");
                var found = FindTarget(spec.FromClause, spec.Target);
                string selfJoin = null;
                if (found != null)
                {
                    sb.Append(t.ObjectName(found.SchemaObject)).Append(" AS tds_target");
                    selfJoin = "tds_target.ctid = " + (found.Alias != null ? Translator.Id(found.Alias.Value) : Translator.Id(found.SchemaObject.BaseIdentifier.Value)) + ".ctid";
                }
                else
                {
                    sb.Append(TargetName(spec.Target, t));
                }
                sb.Append(" SET ");
                var sets = new List<string>();
                foreach (var clause in spec.SetClauses)
                {
                    if (!(clause is AssignmentSetClause a) || a.Column == null)
                    {
                        throw TsqlException.NotSupported("the SET clause " + Translator.Text(clause));
                    }
                    string column = Translator.Id(a.Column.MultiPartIdentifier.Identifiers.Last().Value);
                    string value = t.Expr(a.NewValue);
                    if (a.AssignmentKind != AssignmentKind.Equals)
                    {
                        value = Translator.Compound(a.AssignmentKind, t.Expr(a.Column), value);
                    }
                    sets.Add(column + " = " + value);
                }
                sb.Append(string.Join(", ", sets));
                if (spec.FromClause != null)
                {
                    sb.Append(" FROM ").Append(t.From(spec.FromClause));
                }
                var where = new List<string>();
                if (selfJoin != null)
                {
                    where.Add(selfJoin);
                }
                if (spec.WhereClause != null)
                {
                    where.Add("(" + t.Cond(spec.WhereClause.SearchCondition) + ")");
                }
                if (spec.TopRowFilter != null)
                {
                    string table = found != null ? "tds_target" : TargetName(spec.Target, t);
                    where.Add(table + ".ctid IN (SELECT ctid FROM " + TargetName(spec.Target, t) + t.Top(spec.TopRowFilter, false) + ")");
                }
                if (where.Count > 0)
                {
                    sb.Append(" WHERE ").Append(string.Join(" AND ", where));
                }
                outputNames.Clear();
                if (spec.OutputClause != null)
                {
                    sb.Append(" RETURNING ").Append(Returning(spec.OutputClause, t, outputNames));
                }
                return sb.ToString();
            }, spec.OutputClause == null ? (Action<NpgsqlDataReader>)null : r => output = ReadResult(r));
            if (output != null)
            {
                SendResult(output, outputNames);
                Reply.Done(count, 0xC1, false);
            }
            RowCount = count;
            Reply.Done(NoCount ? null : count, 0xC5, false);
            FireTriggers(ChangedTable(spec.FromClause, spec.Target, scope), TriggerActionType.Update, scope);
            RowCount = count;
            return Flow.Next;
        }

        private Flow Delete(DeleteStatement s, Scope scope)
        {
            var spec = s.DeleteSpecification;
            var outputNames = new List<OutputName>();
            PgResult output = null;
            int count = Execute(scope, t =>
            {
                var sb = new StringBuilder(t.With(s)).Append("DELETE FROM ");
                var found = FindTarget(spec.FromClause, spec.Target);
                var where = new List<string>();
                if (spec.FromClause != null && found != null)
                {
                    sb.Append(t.ObjectName(found.SchemaObject)).Append(" AS tds_target USING ").Append(t.From(spec.FromClause));
                    where.Add("tds_target.ctid = " + (found.Alias != null ? Translator.Id(found.Alias.Value) : Translator.Id(found.SchemaObject.BaseIdentifier.Value)) + ".ctid");
                }
                else
                {
                    sb.Append(TargetName(spec.Target, t));
                    if (spec.FromClause != null)
                    {
                        sb.Append(" USING ").Append(t.From(spec.FromClause));
                    }
                }
                if (spec.WhereClause != null)
                {
                    if (spec.WhereClause.Cursor != null)
                    {
                        // Positioned deletes through a cursor are likewise supported by SQL Server
                        // and rejected here.
                        throw TsqlException.NotSupported("DELETE ... WHERE CURRENT OF");
                    }
                    where.Add("(" + t.Cond(spec.WhereClause.SearchCondition) + ")");
                }
                if (spec.TopRowFilter != null)
                {
                    string table = found != null && spec.FromClause != null ? "tds_target" : TargetName(spec.Target, t);
                    where.Add(table + ".ctid IN (SELECT ctid FROM " + TargetName(spec.Target, t) + t.Top(spec.TopRowFilter, false) + ")");
                }
                if (where.Count > 0)
                {
                    sb.Append(" WHERE ").Append(string.Join(" AND ", where));
                }
                outputNames.Clear();
                if (spec.OutputClause != null)
                {
                    sb.Append(" RETURNING ").Append(Returning(spec.OutputClause, t, outputNames));
                }
                return sb.ToString();
            }, spec.OutputClause == null ? (Action<NpgsqlDataReader>)null : r => output = ReadResult(r));
            if (output != null)
            {
                SendResult(output, outputNames);
                Reply.Done(count, 0xC1, false);
            }
            RowCount = count;
            Reply.Done(NoCount ? null : count, 0xC4, false);
            FireTriggers(ChangedTable(spec.FromClause, spec.Target, scope), TriggerActionType.Delete, scope);
            RowCount = count;
            return Flow.Next;
        }

        // ------------------------------------------------------------ cursors

        private Cursor CursorOf(CursorId id)
        {
            string name = id.Name.Value;
            if (!cursors.TryGetValue(name, out var c))
            {
                throw new TsqlException(16916, 16, "A cursor with the name '" + name + "' does not exist.");
            }
            return c;
        }

        private void OpenCursor(Cursor c)
        {
            var rows = new List<object[]>();
            Execute(c.Scope, t => t.Select(c.Select, c.Select.QueryExpression, null), r =>
            {
                while (r.Read())
                {
                    var row = new object[r.FieldCount];
                    for (int i = 0; i < row.Length; i++)
                    {
                        row[i] = r.IsDBNull(i) ? null : ReadValue(r, i);
                    }
                    rows.Add(row);
                }
            });
            c.Rows = rows;
            c.Position = -1;
        }

        private void Fetch(FetchCursorStatement fetch, Scope scope)
        {
            var c = CursorOf(fetch.Cursor);
            if (c.Rows == null)
            {
                throw new TsqlException(16917, 16, "Cursor is not open.");
            }
            var orientation = fetch.FetchType?.Orientation ?? FetchOrientation.Next;
            switch (orientation)
            {
                case FetchOrientation.First: c.Position = 0; break;
                case FetchOrientation.Last: c.Position = c.Rows.Count - 1; break;
                case FetchOrientation.Prior: c.Position--; break;
                // FETCH ABSOLUTE n and FETCH RELATIVE n fall into this default case and move one
                // row forward. In SQL Server, they jump to row n, or n rows from the current one.
                default: c.Position++; break;
            }
            if (c.Position < 0 || c.Position >= c.Rows.Count)
            {
                c.Position = Math.Max(-1, Math.Min(c.Position, c.Rows.Count));
                FetchStatus = -1;
                return;
            }
            FetchStatus = 0;
            var row = c.Rows[c.Position];
            // SQL Server raises error 16924 when the INTO list and the cursor's columns differ in
            // count, and a FETCH without INTO sends the row to the client as a result set. This
            // stub fills only as many variables as both sides have, and without INTO it sends
            // nothing.
            for (int i = 0; i < fetch.IntoVariables.Count && i < row.Length; i++)
            {
                var v = scope.Variable(fetch.IntoVariables[i].Name);
                v.Value = Fit(row[i], v.Type);
            }
        }
    }
}
