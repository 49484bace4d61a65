// SQL Server stand-in: translation of SELECT queries, FROM clauses and joins.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn.Engine
{
    internal sealed partial class Translator
    {
        /// <summary>A whole SELECT statement (with its CTEs); names gets the T-SQL names of its result columns.</summary>
        public string Select(StatementWithCtesAndXmlNamespaces statement, QueryExpression query, List<OutputName> names)
        {
            return With(statement) + Query(query, names, false);
        }

        public string With(StatementWithCtesAndXmlNamespaces statement)
        {
            var ctes = statement?.WithCtesAndXmlNamespaces?.CommonTableExpressions;
            if (ctes == null || ctes.Count == 0)
            {
                return "";
            }
            foreach (var cte in ctes)
            {
                cteNames.Add(cte.ExpressionName.Value);
            }
            bool recursive = ctes.Any(c => References(c.QueryExpression, c.ExpressionName.Value));
            var sb = new StringBuilder(recursive ? "WITH RECURSIVE " : "WITH ");
            for (int i = 0; i < ctes.Count; i++)
            {
                var cte = ctes[i];
                if (i > 0)
                {
                    sb.Append(", ");
                }
                sb.Append(Id(cte.ExpressionName.Value));
                if (cte.Columns.Count > 0)
                {
                    sb.Append(" (").Append(string.Join(", ", cte.Columns.Select(c => Id(c.Value)))).Append(')');
                }
                sb.Append(" AS (").Append(Query(cte.QueryExpression, null, true)).Append(')');
            }
            return sb.Append(' ').ToString();
        }

        private static bool References(TSqlFragment fragment, string table)
        {
            var finder = new TableFinder(table);
            fragment.Accept(finder);
            return finder.Found;
        }

        private sealed class TableFinder : TSqlFragmentVisitor
        {
            private readonly string table;
            public bool Found;

            public TableFinder(string table)
            {
                this.table = table;
            }

            public override void Visit(NamedTableReference node)
            {
                if (string.Equals(node.SchemaObject.BaseIdentifier.Value, table, StringComparison.OrdinalIgnoreCase))
                {
                    Found = true;
                }
            }
        }

        public string Query(QueryExpression q, List<OutputName> names, bool subquery)
        {
            switch (q)
            {
                case QuerySpecification spec:
                    return Specification(spec, names, spec.OrderByClause, spec.OffsetClause);
                case BinaryQueryExpression b:
                    {
                        string op;
                        switch (b.BinaryQueryExpressionType)
                        {
                            case BinaryQueryExpressionType.Union: op = b.All ? " UNION ALL " : " UNION "; break;
                            case BinaryQueryExpressionType.Except: op = b.All ? " EXCEPT ALL " : " EXCEPT "; break;
                            default: op = b.All ? " INTERSECT ALL " : " INTERSECT "; break;
                        }
                        string sql = Branch(b.FirstQueryExpression, names) + op + Branch(b.SecondQueryExpression, null);
                        return sql + Tail(b.OrderByClause, b.OffsetClause, null);
                    }
                case QueryParenthesisExpression p:
                    return "(" + Query(p.QueryExpression, names, true) + ")" + Tail(p.OrderByClause, p.OffsetClause, null);
                default:
                    throw TsqlException.NotSupported("the query " + q.GetType().Name);
            }
        }

        private string Branch(QueryExpression q, List<OutputName> names)
        {
            string sql = Query(q, names, true);
            bool needsParens = q is QuerySpecification s && (s.TopRowFilter != null || s.OrderByClause != null);
            return needsParens ? "(" + sql + ")" : sql;
        }

        private string Tail(OrderByClause orderBy, OffsetClause offset, TopRowFilter top)
        {
            var sb = new StringBuilder();
            if (orderBy != null)
            {
                sb.Append(' ').Append(OrderBy(orderBy));
            }
            if (offset != null)
            {
                sb.Append(" OFFSET ").Append(Expr(offset.OffsetExpression)).Append(" ROWS");
                if (offset.FetchExpression != null)
                {
                    sb.Append(" FETCH NEXT ").Append(Expr(offset.FetchExpression)).Append(" ROWS ONLY");
                }
            }
            if (top != null)
            {
                sb.Append(Top(top, orderBy != null));
            }
            return sb.ToString();
        }

        public string Top(TopRowFilter top, bool ordered)
        {
            // TOP n PERCENT is accepted in this stub only as 100 PERCENT, which is dropped; any
            // other percentage throws not supported, unlike SQL Server, which returns that share
            // of the rows.
            if (top.Percent)
            {
                var value = top.Expression is ParenthesisExpression p ? p.Expression : top.Expression;
                if (value is IntegerLiteral i && i.Value == "100")
                {
                    return "";
                }
                throw TsqlException.NotSupported("TOP ... PERCENT");
            }
            if (top.WithTies && ordered)
            {
                return " FETCH FIRST (" + Expr(top.Expression) + ") ROWS WITH TIES";
            }
            // TOP n WITH TIES without an ORDER BY falls through to a plain LIMIT here, unlike SQL
            // Server, which rejects WITH TIES when there is no ORDER BY.
            return " LIMIT (" + Expr(top.Expression) + ")";
        }

        private string Specification(QuerySpecification s, List<OutputName> names, OrderByClause orderBy, OffsetClause offset)
        {
            if (s.ForClause is XmlForClause xml)
            {
                return XmlPath(s, xml);
            }
            // FOR JSON and every other FOR clause except BROWSE, READ ONLY and UPDATE throw not
            // supported in this stub, while SQL Server returns JSON text for FOR JSON.
            if (s.ForClause != null && !(s.ForClause is BrowseForClause) && !(s.ForClause is ReadOnlyForClause) && !(s.ForClause is UpdateForClause))
            {
                throw TsqlException.NotSupported(Text(s.ForClause));
            }
            var sb = new StringBuilder("SELECT ");
            if (s.UniqueRowFilter == UniqueRowFilter.Distinct)
            {
                sb.Append("DISTINCT ");
            }
            if (names != null)
            {
                fromTables = Tables(s.FromClause);
            }
            sb.Append(SelectList(s.SelectElements, names));
            AppendFromWhere(sb, s);
            sb.Append(Tail(orderBy, offset, s.TopRowFilter));
            return sb.ToString();
        }

        private void AppendFromWhere(StringBuilder sb, QuerySpecification s)
        {
            if (s.FromClause != null)
            {
                sb.Append(" FROM ").Append(From(s.FromClause));
            }
            if (s.WhereClause != null)
            {
                sb.Append(" WHERE ").Append(Cond(s.WhereClause.SearchCondition));
            }
            if (s.GroupByClause != null)
            {
                sb.Append(" GROUP BY ").Append(string.Join(", ", s.GroupByClause.GroupingSpecifications.Select(Grouping)));
            }
            if (s.HavingClause != null)
            {
                sb.Append(" HAVING ").Append(Cond(s.HavingClause.SearchCondition));
            }
        }

        private string Grouping(GroupingSpecification g)
        {
            switch (g)
            {
                case ExpressionGroupingSpecification e: return Expr(e.Expression);
                case RollupGroupingSpecification r: return "ROLLUP (" + string.Join(", ", r.Arguments.Select(Grouping)) + ")";
                case CubeGroupingSpecification c: return "CUBE (" + string.Join(", ", c.Arguments.Select(Grouping)) + ")";
                case CompositeGroupingSpecification c: return "(" + string.Join(", ", c.Items.Select(Grouping)) + ")";
                // GROUP BY GROUPING SETS lands here and throws not supported in this stub, whereas
                // SQL Server accepts grouping sets.
                default: throw TsqlException.NotSupported("GROUP BY " + Text(g));
            }
        }

        /// <summary>SELECT ... FOR XML PATH(''): the rows' values joined into one string, as T-SQL builds lists with it.</summary>
        private string XmlPath(QuerySpecification s, XmlForClause xml)
        {
            var path = xml.Options.FirstOrDefault(o => o.OptionKind == XmlForClauseOptions.Path);
            // Only FOR XML PATH with exactly one scalar column is handled; the RAW, AUTO and
            // EXPLICIT modes and PATH queries with several columns throw not supported in this
            // stub, though SQL Server accepts all of them.
            if (path == null || s.SelectElements.Count != 1 || !(s.SelectElements[0] is SelectScalarExpression element))
            {
                throw TsqlException.NotSupported(Text(xml));
            }
            string alias = element.ColumnName?.Value;
            string value = "CAST(" + Expr(element.Expression) + " AS text)";
            value = "replace(replace(replace(" + value + ", '&', '&amp;'), '<', '&lt;'), '>', '&gt;')";
            if (!string.IsNullOrEmpty(alias) && alias != "text()")
            {
                value = "'<" + alias.Replace("'", "''") + ">' || " + value + " || '</" + alias.Replace("'", "''") + ">'";
            }
            string row = path.Value is StringLiteral p && p.Value.Length > 0 ? p.Value : null;
            if (row != null)
            {
                value = "'<" + row + ">' || " + value + " || '</" + row + ">'";
            }
            var sb = new StringBuilder("SELECT CAST(string_agg(").Append(value).Append(", ''");
            if (s.OrderByClause != null)
            {
                sb.Append(' ').Append(OrderBy(s.OrderByClause));
            }
            sb.Append(") AS citext)");
            AppendFromWhere(sb, s);
            return sb.ToString();
        }

        private string SelectList(IList<SelectElement> elements, List<OutputName> names)
        {
            var parts = new List<string>();
            foreach (var e in elements)
            {
                switch (e)
                {
                    case SelectStarExpression star:
                        if (star.Qualifier == null || star.Qualifier.Count == 0)
                        {
                            parts.Add("*");
                        }
                        else
                        {
                            parts.Add(Qualifier(star.Qualifier.Identifiers) + ".*");
                        }
                        names?.Add(new OutputName { Star = true });
                        break;
                    case SelectScalarExpression scalar:
                        {
                            string alias = scalar.ColumnName?.Value;
                            string sql = Expr(scalar.Expression);
                            if (!string.IsNullOrEmpty(alias))
                            {
                                sql += " AS " + Id(alias);
                            }
                            else if (scalar.Expression is ColumnReferenceExpression c && c.MultiPartIdentifier != null)
                            {
                                alias = c.MultiPartIdentifier.Identifiers[c.MultiPartIdentifier.Count - 1].Value;
                            }
                            names?.Add(new OutputName { Name = alias ?? "", Type = names == null ? null : TypeHint(scalar.Expression) });
                            parts.Add(sql);
                            break;
                        }
                    case SelectSetVariable assign:
                        throw new TsqlException(141, 15, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.");
                    default:
                        throw TsqlException.NotSupported(Text(e));
                }
            }
            return string.Join(", ", parts);
        }

        /// <summary>The tables of a FROM clause by the names a column reference qualifies them with.</summary>
        private List<(string name, TableInfo table)> fromTables;

        private List<(string, TableInfo)> Tables(FromClause from)
        {
            var list = new List<(string, TableInfo)>();
            void Walk(TableReference t)
            {
                switch (t)
                {
                    case NamedTableReference n when !cteNames.Contains(n.SchemaObject.BaseIdentifier.Value):
                        {
                            var info = session.Catalog.Table(ObjectName(n.SchemaObject));
                            if (info != null)
                            {
                                list.Add((n.Alias?.Value ?? n.SchemaObject.BaseIdentifier.Value, info));
                            }
                            break;
                        }
                    case JoinTableReference j:
                        Walk(j.FirstTableReference);
                        Walk(j.SecondTableReference);
                        break;
                    case JoinParenthesisTableReference p:
                        Walk(p.Join);
                        break;
                }
            }
            if (from != null)
            {
                foreach (var t in from.TableReferences)
                {
                    Walk(t);
                }
            }
            return list;
        }

        /// <summary>The T-SQL type of a result column where the expression fixes it and PostgreSQL's type would differ.</summary>
        private SqlType TypeHint(ScalarExpression e)
        {
            while (e is ParenthesisExpression p)
            {
                e = p.Expression;
            }
            switch (e)
            {
                case CastCall c when !IsLengthlessString(c.DataType):
                    return TypeOf(c.DataType);
                case ConvertCall c when !IsLengthlessString(c.DataType):
                    return TypeOf(c.DataType);
                case FunctionCall f when f.FunctionName.Value.Equals("ISNULL", StringComparison.OrdinalIgnoreCase) && f.Parameters.Count > 0:
                    return TypeHint(f.Parameters[0]);
                case SearchedCaseExpression c:
                    return CaseHint(c.WhenClauses.Select(w => w.ThenExpression), c.ElseExpression);
                case SimpleCaseExpression c:
                    return CaseHint(c.WhenClauses.Select(w => w.ThenExpression), c.ElseExpression);
                case ColumnReferenceExpression c when c.MultiPartIdentifier != null && fromTables != null && c.ColumnType == ColumnType.Regular:
                    {
                        var ids = c.MultiPartIdentifier.Identifiers;
                        string column = ids[ids.Count - 1].Value;
                        string qualifier = ids.Count > 1 ? ids[ids.Count - 2].Value : null;
                        var matches = fromTables.Where(t => qualifier == null || string.Equals(t.name, qualifier, StringComparison.OrdinalIgnoreCase))
                            .Select(t => t.table.Column(column)).Where(x => x != null).ToList();
                        return matches.Count == 1 ? matches[0].Type : null;
                    }
                default:
                    return null;
            }
        }

        /// <summary>A CASE has the type of its results where they all have one (a NULL result takes any type).</summary>
        private SqlType CaseHint(IEnumerable<ScalarExpression> results, ScalarExpression otherwise)
        {
            var hints = results.Concat(new[] { otherwise }).Where(r => r != null && !(r is NullLiteral)).Select(TypeHint).ToList();
            return hints.Count > 0 && hints.All(h => h != null && h.ToString() == hints[0].ToString()) ? hints[0] : null;
        }

        private static bool IsLengthlessString(DataTypeReference d)
        {
            return d is SqlDataTypeReference s && s.Parameters.Count == 0 && (TypeOf(d)?.IsString ?? false);
        }

        /// <summary>
        /// SELECT @s = @s + x FROM ...: T-SQL adds each row's x in turn. The rows are numbered in the
        /// query's order and added up by string_agg (strings) or sum (numbers); the other variables
        /// get the last row's values. One row always comes back: with no rows, each variable keeps its value.
        /// </summary>
        private string AccumulatingQuery(QuerySpecification s, List<VariableReference> targets)
        {
            var inner = new List<string>();
            var outer = new List<string>();
            for (int i = 0; i < s.SelectElements.Count; i++)
            {
                var assign = (SelectSetVariable)s.SelectElements[i];
                targets.Add(assign.Variable);
                var rest = Accumulated(assign);
                string current = Variable(assign.Variable.Name);
                if (rest == null)
                {
                    string value = Expr(assign.Expression);
                    if (assign.AssignmentKind != AssignmentKind.Equals)
                    {
                        value = Compound(assign.AssignmentKind, current, value);
                    }
                    inner.Add(value + " AS c" + i);
                    outer.Add("CASE WHEN count(*) = 0 THEN " + current + " ELSE (array_agg(c" + i + " ORDER BY tds_rn DESC))[1] END");
                    continue;
                }
                inner.Add(Expr(rest) + " AS c" + i);
                bool text = Plpgsql || scope.Variable(assign.Variable.Name).Type.IsString;
                string again = Variable(assign.Variable.Name);
                outer.Add(text
                    ? "CASE WHEN count(*) = 0 THEN " + current + " WHEN bool_or(c" + i + " IS NULL) OR " + again + " IS NULL THEN NULL ELSE " + Variable(assign.Variable.Name) + " || string_agg(CAST(c" + i + " AS text), '' ORDER BY tds_rn) END"
                    : "CASE WHEN count(*) = 0 THEN " + current + " ELSE " + again + " + sum(c" + i + ") END");
            }
            var sb = new StringBuilder("SELECT ").Append(string.Join(", ", inner));
            sb.Append(", row_number() OVER (").Append(s.OrderByClause != null ? OrderBy(s.OrderByClause) : "").Append(") AS tds_rn");
            AppendFromWhere(sb, s);
            return "SELECT " + string.Join(", ", outer) + " FROM (" + sb + ") tds_rows";
        }

        /// <summary>What an assignment adds to its own variable (@v = @v + a + b gives a + b), or null.</summary>
        private static ScalarExpression Accumulated(SelectSetVariable assign)
        {
            if (assign.AssignmentKind == AssignmentKind.AddEquals)
            {
                return assign.Expression;
            }
            var e = assign.Expression;
            while (e is ParenthesisExpression p)
            {
                e = p.Expression;
            }
            ScalarExpression Strip(ScalarExpression x)
            {
                if (x is BinaryExpression b && b.BinaryExpressionType == BinaryExpressionType.Add)
                {
                    if (b.FirstExpression is VariableReference v && string.Equals(v.Name, assign.Variable.Name, StringComparison.OrdinalIgnoreCase))
                    {
                        return b.SecondExpression;
                    }
                    var first = Strip(b.FirstExpression);
                    return first == null ? null : new BinaryExpression { BinaryExpressionType = BinaryExpressionType.Add, FirstExpression = first, SecondExpression = b.SecondExpression };
                }
                return null;
            }
            return assign.Expression is BinaryExpression ? Strip(e) : null;
        }

        /// <summary>The columns of a SELECT that assigns variables (SELECT @a = x, @b = y FROM ...), in order.</summary>
        public string AssignmentQuery(QuerySpecification s, List<VariableReference> targets)
        {
            if (s.FromClause != null && s.SelectElements.OfType<SelectSetVariable>().Any(a => Accumulated(a) != null))
            {
                return AccumulatingQuery(s, targets);
            }
            var sb = new StringBuilder("SELECT ");
            if (s.UniqueRowFilter == UniqueRowFilter.Distinct)
            {
                sb.Append("DISTINCT ");
            }
            var parts = new List<string>();
            foreach (var e in s.SelectElements)
            {
                if (!(e is SelectSetVariable assign))
                {
                    throw new TsqlException(141, 15, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.");
                }
                targets.Add(assign.Variable);
                string value = Expr(assign.Expression);
                if (assign.AssignmentKind != AssignmentKind.Equals)
                {
                    value = Compound(assign.AssignmentKind, Variable(assign.Variable.Name), value);
                }
                parts.Add(value);
            }
            sb.Append(string.Join(", ", parts));
            AppendFromWhere(sb, s);
            sb.Append(Tail(s.OrderByClause, s.OffsetClause, s.TopRowFilter));
            return sb.ToString();
        }

        public static string Compound(AssignmentKind kind, string current, string value)
        {
            switch (kind)
            {
                case AssignmentKind.AddEquals: return current + " + " + value;
                case AssignmentKind.SubtractEquals: return current + " - " + value;
                case AssignmentKind.MultiplyEquals: return current + " * " + value;
                case AssignmentKind.DivideEquals: return current + " / " + value;
                case AssignmentKind.ModEquals: return current + " % " + value;
                case AssignmentKind.BitwiseAndEquals: return current + " & " + value;
                case AssignmentKind.BitwiseOrEquals: return current + " | " + value;
                case AssignmentKind.BitwiseXorEquals: return current + " # " + value;
                default: return value;
            }
        }

        // ------------------------------------------------------------ FROM

        public string From(FromClause f)
        {
            return string.Join(", ", f.TableReferences.Select(TableRef));
        }

        public string TableRef(TableReference t)
        {
            switch (t)
            {
                case NamedTableReference n:
                    // Of all table hints only NOLOCK has an effect in this stub, by setting
                    // NoLock; the others, such as UPDLOCK or HOLDLOCK, are dropped from the
                    // output, whereas SQL Server applies their locking.
                    NoLock |= n.TableHints.Any(h => h.HintKind == TableHintKind.NoLock);
                    return ObjectName(n.SchemaObject) + Alias(n.Alias);
                case QualifiedJoin j:
                    {
                        string kind;
                        switch (j.QualifiedJoinType)
                        {
                            case QualifiedJoinType.LeftOuter: kind = " LEFT JOIN "; break;
                            case QualifiedJoinType.RightOuter: kind = " RIGHT JOIN "; break;
                            case QualifiedJoinType.FullOuter: kind = " FULL JOIN "; break;
                            default: kind = " JOIN "; break;
                        }
                        return TableRef(j.FirstTableReference) + kind + TableRef(j.SecondTableReference) + " ON " + Cond(j.SearchCondition);
                    }
                case UnqualifiedJoin u:
                    switch (u.UnqualifiedJoinType)
                    {
                        case UnqualifiedJoinType.CrossApply:
                            return TableRef(u.FirstTableReference) + " CROSS JOIN LATERAL " + TableRef(u.SecondTableReference);
                        case UnqualifiedJoinType.OuterApply:
                            return TableRef(u.FirstTableReference) + " LEFT JOIN LATERAL " + TableRef(u.SecondTableReference) + " ON true";
                        default:
                            return TableRef(u.FirstTableReference) + " CROSS JOIN " + TableRef(u.SecondTableReference);
                    }
                case JoinParenthesisTableReference p:
                    return "(" + TableRef(p.Join) + ")";
                case QueryDerivedTable d:
                    return "(" + Query(d.QueryExpression, null, true) + ")" + Alias(d.Alias) + Columns(d.Columns);
                case VariableTableReference v:
                    return TableVariable(v.Variable.Name) + (v.Alias == null ? "" : Alias(v.Alias));
                case SchemaObjectFunctionTableReference f:
                    return ObjectName(f.SchemaObject) + "(" + UserArgs(f.SchemaObject.DatabaseIdentifier?.Value, f.SchemaObject.BaseIdentifier.Value, f.Parameters) + ")" + Alias(f.Alias) + Columns(f.Columns);
                case InlineDerivedTable v:
                    return "(VALUES " + string.Join(", ", v.RowValues.Select(r => "(" + string.Join(", ", r.ColumnValues.Select(Expr)) + ")")) + ")" + Alias(v.Alias) + Columns(v.Columns);
                default:
                    throw TsqlException.NotSupported("the table source " + Text(t));
            }
        }

        private static string Alias(Identifier alias)
        {
            return alias == null ? "" : " AS " + Id(alias.Value);
        }

        private static string Columns(IList<Identifier> columns)
        {
            return columns == null || columns.Count == 0 ? "" : " (" + string.Join(", ", columns.Select(c => Id(c.Value))) + ")";
        }
    }
}
