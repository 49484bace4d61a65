// SQL Server stand-in: T-SQL user functions become PostgreSQL functions, so that queries can call
// them: scalar functions as PL/pgSQL, inline table-valued functions as SQL functions.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn.Engine
{
    internal sealed partial class Session
    {
        private void CreateFunction(FunctionStatementBody f, Scope scope)
        {
            string schema = SchemaOf(f.Name);
            string name = Catalog.Quote(schema) + "." + Translator.Id(f.Name.BaseIdentifier.Value);
            var parameters = f.Parameters.Select(p => (p.VariableName.Value, Translator.TypeOf(p.DataType))).ToList();
            string signature = "(" + string.Join(", ", parameters.Select(p => Translator.Id(p.Item1) + " " + p.Item2.PgType)) + ")";
            string create;
            string kind;
            switch (f.ReturnType)
            {
                case ScalarFunctionReturnType scalar:
                    {
                        var returns = Translator.TypeOf(scalar.DataType);
                        var body = new Plpgsql(this, parameters, returns);
                        string code = body.Translate(f.StatementList.Statements);
                        create = "CREATE FUNCTION " + name + signature + " RETURNS " + returns.PgType + " LANGUAGE plpgsql AS $tdsfn$ " + code + " $tdsfn$";
                        kind = "FN";
                        break;
                    }
                case SelectFunctionReturnType select:
                    {
                        var t = new Translator(this, new Scope()) { Plpgsql = true };
                        string query = t.Select(select.SelectStatement, select.SelectStatement.QueryExpression, null);
                        var describe = new Translator(this, new Scope()) { Plpgsql = true, Substitutes = parameters.ToDictionary(p => p.Item1, p => "CAST(NULL AS " + p.Item2.PgType + ")", StringComparer.OrdinalIgnoreCase) };
                        string probe = describe.Select(select.SelectStatement, select.SelectStatement.QueryExpression, null);
                        var names = new List<OutputName>();
                        List<ResultColumn> columns = null;
                        try
                        {
                            PgResult described = null;
                            Run(probe, new List<Npgsql.NpgsqlParameter>(), r => described = ReadResult(r, false), System.Data.CommandBehavior.SchemaOnly);
                            columns = Describe(described.Schema, names);
                        }
                        catch (PgError e)
                        {
                            throw Map(e);
                        }
                        string table = string.Join(", ", columns.Select(c => Catalog.Quote(c.PgName) + " " + c.Type.PgType));
                        create = "CREATE FUNCTION " + name + signature + " RETURNS TABLE (" + table + ") LANGUAGE sql AS $tdsfn$ " + query + " $tdsfn$";
                        kind = "IF";
                        break;
                    }
                default:
                    // SQL Server accepts multi-statement table-valued functions, which declare a
                    // table variable as their result and fill it in the body. This stub rejects
                    // them with a not-supported error.
                    throw TsqlException.NotSupported("multi-statement table-valued functions");
            }
            bool replace = !(f is CreateFunctionStatement);
            if (replace)
            {
                DropModule(f.Name, true, "FN", scope);
            }
            StoreModule(f.Name, kind, f, false);
            try
            {
                Atomic(new List<string> { create });
            }
            catch (PgError e)
            {
                PgNonQuery("DELETE FROM " + ModulesTable(f.Name) + " WHERE name = $1", f.Name.BaseIdentifier.Value);
                Server.Modules.Clear();
                throw Map(e);
            }
        }

        /// <summary>The declared parameter types of a user function, so a call converts its arguments as T-SQL does.</summary>
        public List<SqlType> FunctionParameters(string schema, string name)
        {
            var module = FindModule(schema, name);
            if (module?.Statement is FunctionStatementBody f)
            {
                return f.Parameters.Select(p => Translator.TypeOf(p.DataType)).ToList();
            }
            return null;
        }

        /// <summary>Writes a T-SQL function body as PL/pgSQL.</summary>
        private sealed class Plpgsql
        {
            private readonly Session session;
            private readonly Dictionary<string, SqlType> variables = new Dictionary<string, SqlType>(StringComparer.OrdinalIgnoreCase);
            private readonly Dictionary<string, SelectStatement> cursors = new Dictionary<string, SelectStatement>(StringComparer.OrdinalIgnoreCase);
            private readonly SqlType returns;
            private readonly StringBuilder declarations = new StringBuilder();
            private int rows;

            public Plpgsql(Session session, List<(string, SqlType)> parameters, SqlType returns)
            {
                this.session = session;
                this.returns = returns;
                foreach (var (name, type) in parameters)
                {
                    variables[name] = type;
                }
            }

            private Translator T() => new Translator(session, new Scope()) { Plpgsql = true };

            public string Translate(IList<TSqlStatement> statements)
            {
                var body = new StringBuilder();
                foreach (var s in statements)
                {
                    Statement(s, body);
                }
                // The trailing RETURN NULL lets a scalar body whose last statement is not RETURN
                // still compile. When control runs off the end, the function yields NULL. SQL
                // Server instead refuses such a function when it is created, with error 455.
                return "DECLARE \"tds$fetch\" integer := -1; " + declarations + "BEGIN " + body + " RETURN NULL; END";
            }

            private string Assign(string variable, ScalarExpression value, Translator t)
            {
                var type = variables.TryGetValue(variable, out var vt) ? vt : throw new TsqlException(137, 15, "Must declare the scalar variable \"" + variable + "\".");
                return Translator.Id(variable) + " := " + Translator.ConvertSql(type, false, t.Expr(value)) + "; ";
            }

            private void Statement(TSqlStatement s, StringBuilder sb)
            {
                var t = T();
                switch (s)
                {
                    case DeclareVariableStatement d:
                        foreach (var e in d.Declarations)
                        {
                            var type = Translator.TypeOf(e.DataType);
                            variables[e.VariableName.Value] = type;
                            declarations.Append(Translator.Id(e.VariableName.Value)).Append(' ').Append(type.PgType).Append("; ");
                            if (e.Value != null)
                            {
                                sb.Append(Assign(e.VariableName.Value, e.Value, t));
                            }
                        }
                        break;
                    case SetVariableStatement set:
                        if (set.AssignmentKind != AssignmentKind.Equals)
                        {
                            var type = variables[set.Variable.Name];
                            sb.Append(Translator.Id(set.Variable.Name)).Append(" := ")
                              .Append(Translator.ConvertSql(type, false, Translator.Compound(set.AssignmentKind, Translator.Id(set.Variable.Name), t.Expr(set.Expression)))).Append("; ");
                        }
                        else
                        {
                            sb.Append(Assign(set.Variable.Name, set.Expression, t));
                        }
                        break;
                    case SelectStatement select when select.QueryExpression is QuerySpecification spec && spec.SelectElements.All(e => e is SelectSetVariable):
                        {
                            // T-SQL keeps the variables when no row comes; PL/pgSQL's SELECT INTO would set them to NULL.
                            var targets = new List<VariableReference>();
                            string query = t.With(select) + t.AssignmentQuery(spec, targets);
                            string record = "\"tds$row" + (++rows) + "\"";
                            declarations.Append(record).Append(" record; ");
                            sb.Append("SELECT * INTO ").Append(record).Append(" FROM (").Append(query).Append(") AS tds$q(")
                              .Append(string.Join(", ", Enumerable.Range(0, targets.Count).Select(i => "c" + i))).Append("); IF FOUND THEN ");
                            for (int i = 0; i < targets.Count; i++)
                            {
                                var type = variables[targets[i].Name];
                                sb.Append(Translator.Id(targets[i].Name)).Append(" := ").Append(Translator.ConvertSql(type, false, record + ".c" + i)).Append("; ");
                            }
                            sb.Append("END IF; ");
                            break;
                        }
                    case IfStatement iff:
                        sb.Append("IF ").Append(t.Cond(iff.Predicate)).Append(" THEN ");
                        Statement(iff.ThenStatement, sb);
                        if (iff.ElseStatement != null)
                        {
                            sb.Append("ELSE ");
                            Statement(iff.ElseStatement, sb);
                        }
                        sb.Append("END IF; ");
                        break;
                    case WhileStatement loop:
                        sb.Append("WHILE ").Append(t.Cond(loop.Predicate)).Append(" LOOP ");
                        Statement(loop.Statement, sb);
                        sb.Append("END LOOP; ");
                        break;
                    case BeginEndBlockStatement block:
                        foreach (var inner in block.StatementList.Statements)
                        {
                            Statement(inner, sb);
                        }
                        break;
                    case ReturnStatement ret:
                        sb.Append("RETURN ").Append(ret.Expression == null ? "NULL" : Translator.ConvertSql(returns, false, t.Expr(ret.Expression))).Append("; ");
                        break;
                    case BreakStatement _:
                        sb.Append("EXIT; ");
                        break;
                    case ContinueStatement _:
                        sb.Append("CONTINUE; ");
                        break;
                    case DeclareCursorStatement dc:
                        cursors[dc.Name.Value] = dc.CursorDefinition.Select;
                        declarations.Append(Translator.Id(dc.Name.Value)).Append(" refcursor; ");
                        break;
                    case OpenCursorStatement open:
                        {
                            var select = cursors[open.Cursor.Name.Value];
                            sb.Append("OPEN ").Append(Translator.Id(open.Cursor.Name.Value)).Append(" FOR ").Append(t.Select(select, select.QueryExpression, null)).Append("; ");
                            break;
                        }
                    case FetchCursorStatement fetch:
                        sb.Append("FETCH ").Append(Translator.Id(fetch.Cursor.Name.Value));
                        if (fetch.IntoVariables.Count > 0)
                        {
                            sb.Append(" INTO ").Append(string.Join(", ", fetch.IntoVariables.Select(v => Translator.Id(v.Name))));
                        }
                        sb.Append("; \"tds$fetch\" := CASE WHEN FOUND THEN 0 ELSE -1 END; ");
                        break;
                    case CloseCursorStatement close:
                        sb.Append("CLOSE ").Append(Translator.Id(close.Cursor.Name.Value)).Append("; ");
                        break;
                    case DeallocateCursorStatement _:
                    // SET option statements are dropped without a trace here. SQL Server rejects a
                    // SET ON/OFF inside a function as an invalid use of a side-effecting operator.
                    case PredicateSetStatement _:
                        break;
                    default:
                        // Statements not handled above end in a not-supported error. This includes
                        // a DECLARE of a table variable, which SQL Server accepts inside a
                        // function.
                        throw TsqlException.NotSupported("the statement " + s.GetType().Name.Replace("Statement", "") + " in a function");
                }
            }
        }
    }
}
