// Stand-in for SQL Server: translates T-SQL queries, DML and expressions (ScriptDom trees) into
// PostgreSQL SQL, keeping T-SQL's types, implicit conversions and case-insensitive text comparison.
using System.Globalization;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServer;

/// <summary>A translated expression: PostgreSQL text, T-SQL type, literal value, whether it reads columns, output name.</summary>
public sealed record E(string Sql, SqlType T, object Lit = null, bool HasCol = false, string Name = null)
{
    public override string ToString() => Sql;
}

public sealed record OutCol(string Name, SqlType Type);

/// <summary>A value bound at execution time as $n (a variable, @@FETCH_STATUS, a scalar function's result).</summary>
public sealed class Slot(SqlType type, Func<object> eval)
{
    public SqlType Type { get; } = type;
    public Func<object> Eval { get; } = eval;
}

/// <summary>A translated statement, ready to bind and run.</summary>
public sealed class Compiled
{
    public string Sql;
    public List<Slot> Slots = [];
    public List<OutCol> Columns;
}

public sealed class Source(string alias, List<ColumnInfo> cols, TableInfo table = null)
{
    public string Alias { get; } = alias;
    public List<ColumnInfo> Cols { get; } = cols;
    public TableInfo Table { get; } = table;
}

public sealed class Scope(Scope parent)
{
    public Scope Parent { get; } = parent;
    public List<Source> Sources { get; } = [];
}

public sealed class Tr(Session s)
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    readonly Session S = s;
    readonly List<Slot> slots = [];
    readonly Dictionary<string, int> slotOf = new(StringComparer.OrdinalIgnoreCase);

    public static string Q(string id) => "\"" + id.ToLowerInvariant().Replace("\"", "\"\"") + "\"";
    public static string Lit(string s) => "'" + s.Replace("'", "''") + "'";
    static SqlError Err(string m) => new(50000, m);

    Compiled Done(string sql, List<OutCol> cols = null) => new() { Sql = sql, Slots = slots, Columns = cols };

    // ---------- statements ----------
    public Compiled Query(QueryExpression q)
    {
        var (sql, cols) = QueryExpr(q, null, true);
        return Done(sql, cols);
    }

    public Compiled Scalars(IList<ScalarExpression> es)
    {
        var scope = new Scope(null);
        var parts = new List<string>(); var cols = new List<OutCol>();
        foreach (var e in es) { var x = X(e, scope); parts.Add(OutExpr(x)); cols.Add(new OutCol(x.Name ?? "", x.T.IsNull ? SqlType.Int : x.T)); }
        return Done("SELECT " + string.Join(", ", parts), cols);
    }

    public Compiled Select1(E e) => Done("SELECT " + OutExpr(e), [new OutCol("", e.T)]);

    public Compiled Condition(BooleanExpression b) => Done("SELECT " + B(b, new Scope(null)), [new OutCol("", SqlType.Bit)]);

    public Compiled Insert(InsertSpecification ins)
    {
        var t = TargetTable(ins.Target, out _);
        var cols = ins.Columns.Count > 0
            ? ins.Columns.Select(c => t.Find(c.MultiPartIdentifier.Identifiers[^1].Value) ?? throw new SqlError(207, $"Invalid column name '{c.MultiPartIdentifier.Identifiers[^1].Value}'.")).ToList()
            : t.Columns.Where(c => !c.Identity).ToList();
        var head = $"INSERT INTO {t.Pg} ({string.Join(", ", cols.Select(c => c.Pg))}) ";
        switch (ins.InsertSource)
        {
            case ValuesInsertSource v when v.IsDefaultValues: return Done($"INSERT INTO {t.Pg} DEFAULT VALUES");
            case ValuesInsertSource v:
                var rows = new List<string>();
                foreach (var row in v.RowValues)
                {
                    if (row.ColumnValues.Count != cols.Count) throw new SqlError(110, "There are fewer columns in the INSERT statement than values specified in the VALUES clause.");
                    rows.Add("(" + string.Join(", ", row.ColumnValues.Select((x, i) => x is DefaultLiteral ? "DEFAULT" : Assign(X(x, new Scope(null)), cols[i].Type))) + ")");
                }
                return Done(head + "VALUES " + string.Join(", ", rows));
            case SelectInsertSource sel:
                var (sql, oc) = QueryExpr(sel.Select, null, false);
                if (oc.Count != cols.Count) throw new SqlError(120, "The select list for the INSERT statement contains fewer or more items than the insert list.");
                var names = Enumerable.Range(1, oc.Count).Select(i => "c" + i).ToList();
                var conv = oc.Select((c, i) => Assign(new E("q." + names[i], c.Type, HasCol: true), cols[i].Type)).ToList();
                return Done(head + $"SELECT {string.Join(", ", conv)} FROM ({sql}) AS q({string.Join(", ", names)})");
            default: throw Err("INSERT source not supported by the stand-in");
        }
    }

    public Compiled Update(UpdateSpecification u)
    {
        var scope = new Scope(null);
        var (t, alias, from, join) = Target(u.Target, u.FromClause, scope, "__u");
        var sets = new List<string>();
        foreach (var sc in u.SetClauses)
        {
            if (sc is not AssignmentSetClause a || a.Column == null) throw Err("UPDATE that sets variables is not supported by the stand-in");
            var colName = a.Column.MultiPartIdentifier.Identifiers[^1].Value;
            var col = t.Find(colName) ?? throw new SqlError(207, $"Invalid column name '{colName}'.");
            var v = X(a.NewValue, scope);
            if (a.AssignmentKind != AssignmentKind.Equals) v = Arith(BinOp(a.AssignmentKind), new E($"{Q(alias)}.{col.Pg}", col.Type, null, true), v);
            sets.Add($"{col.Pg} = {Assign(v, col.Type)}");
        }
        var where = Where(u.WhereClause, scope, join);
        return Done(from == null ? $"UPDATE {t.Pg} AS {Q(alias)} SET {string.Join(", ", sets)}{where}"
            : $"UPDATE {t.Pg} AS \"__u\" SET {string.Join(", ", sets)} FROM {from}{where}");
    }

    static BinaryExpressionType BinOp(AssignmentKind k) => k switch
    {
        AssignmentKind.AddEquals => BinaryExpressionType.Add, AssignmentKind.SubtractEquals => BinaryExpressionType.Subtract,
        AssignmentKind.MultiplyEquals => BinaryExpressionType.Multiply, AssignmentKind.DivideEquals => BinaryExpressionType.Divide,
        _ => BinaryExpressionType.Modulo
    };

    public Compiled Delete(DeleteSpecification d)
    {
        var scope = new Scope(null);
        var (t, alias, from, join) = Target(d.Target, d.FromClause, scope, "__d");
        var where = Where(d.WhereClause, scope, join);
        return Done(from == null ? $"DELETE FROM {t.Pg} AS {Q(alias)}{where}" : $"DELETE FROM {t.Pg} AS \"__d\" USING {from}{where}");
    }

    string Where(WhereClause w, Scope scope, string join)
    {
        var c = w?.SearchCondition != null ? B(w.SearchCondition, scope) : null;
        return join != null && c != null ? $" WHERE {join} AND ({c})" : join != null ? " WHERE " + join : c != null ? " WHERE " + c : "";
    }

    TableInfo TargetTable(TableReference target, out string name)
    {
        var (t, _, _, _) = Target(target, null, new Scope(null), null);
        name = t.Name;
        return t;
    }

    /// <summary>The table an UPDATE/DELETE changes: the target may name a table or an alias of its FROM clause,
    /// where PostgreSQL needs the target once more, joined to its FROM row by ctid.</summary>
    (TableInfo, string alias, string from, string join) Target(TableReference target, FromClause fc, Scope scope, string me)
    {
        string name; TableInfo t = null;
        switch (target)
        {
            case NamedTableReference n: name = n.Alias?.Value ?? n.SchemaObject.BaseIdentifier.Value; t = S.FindTable(n.SchemaObject.BaseIdentifier.Value); break;
            case VariableTableReference v: name = v.Alias?.Value ?? v.Variable.Name; t = S.TableVar(v.Variable.Name); break;
            default: throw Err("DML target not supported by the stand-in");
        }
        if (fc == null)
        {
            if (t == null) throw new SqlError(208, $"Invalid object name '{name}'.");
            scope.Sources.Add(new Source(name, t.Columns, t));
            return (t, name, null, null);
        }
        var from = From(fc, scope);
        var src = scope.Sources.Find(x => x.Alias.Equals(name, StringComparison.OrdinalIgnoreCase))
            ?? (t != null ? scope.Sources.Find(x => x.Table == t) : null);
        if (src?.Table != null) return (src.Table, src.Alias, from, $"\"{me}\".ctid = {Q(src.Alias)}.ctid");
        if (t == null) throw new SqlError(208, $"Invalid object name '{name}'.");
        scope.Sources.Add(new Source(me, t.Columns, t));
        return (t, me, from, null);
    }

    // ---------- queries ----------
    public (string sql, List<OutCol> cols) QueryExpr(QueryExpression q, Scope parent, bool top)
    {
        switch (q)
        {
            case QuerySpecification qs: return Spec(qs, parent);
            case QueryParenthesisExpression p:
                {
                    var (sql, cols) = QueryExpr(p.QueryExpression, parent, top);
                    return ($"({sql})" + OrderAndOffset(p.OrderByClause, p.OffsetClause, cols, null), cols);
                }
            case BinaryQueryExpression b:
                {
                    var (l, lc) = QueryExpr(b.FirstQueryExpression, parent, false);
                    var (r, rc) = QueryExpr(b.SecondQueryExpression, parent, false);
                    if (lc.Count != rc.Count) throw new SqlError(205, "All queries combined using a UNION, INTERSECT or EXCEPT operator must have an equal number of expressions in their target lists.");
                    var cols = lc.Select((c, i) => new OutCol(c.Name, Unify(c.Type, rc[i].Type))).ToList();
                    l = Reshape(l, lc, cols); r = Reshape(r, rc, cols);
                    var op = b.BinaryQueryExpressionType switch
                    {
                        BinaryQueryExpressionType.Union => "UNION", BinaryQueryExpressionType.Except => "EXCEPT", _ => "INTERSECT"
                    } + (b.All ? " ALL" : "");
                    return ($"({l}) {op} ({r})" + OrderAndOffset(b.OrderByClause, b.OffsetClause, cols, null), cols);
                }
            default: throw Err("query form not supported by the stand-in");
        }
    }

    static SqlType Unify(SqlType a, SqlType b)
    {
        if (a.IsNull) return b;
        if (b.IsNull) return a;
        if (a.IsString && b.IsString)
        {
            int len = a.Len < 0 || b.Len < 0 ? -1 : Math.Max(a.Len, b.Len);
            return new SqlType(a.IsUnicode || b.IsUnicode ? TK.NVarChar : TK.VarChar, len);
        }
        if (a.Kind == TK.Decimal || b.Kind == TK.Decimal)
            if (a.IsExact && b.IsExact)
            {
                var (p1, s1) = a.PS; var (p2, s2) = b.PS;
                int sc = Math.Max(s1, s2);
                return SqlType.Dec(Math.Max(p1 - s1, p2 - s2) + sc, sc);
            }
        return SqlType.Higher(a, b);
    }

    static string Family(SqlType t) => t.IsString ? "s" : t.IsDate ? "d" : t.IsNull ? "n" : t.Kind is TK.Float or TK.Real ? "f" : t.IsInteger ? "i" : "x";

    string Reshape(string sql, List<OutCol> have, List<OutCol> want)
    {
        bool need = false;
        for (int i = 0; i < have.Count; i++)
            if (Family(have[i].Type) != Family(want[i].Type) && !(have[i].Type.IsNumber && want[i].Type.IsNumber && !want[i].Type.IsInteger)) need = true;
        if (!need) return sql;
        var names = Enumerable.Range(1, have.Count).Select(i => "c" + i).ToList();
        var conv = have.Select((c, i) => Cast(new E("q." + names[i], c.Type, HasCol: true), want[i].Type, -1) + " AS " + Q(want[i].Name == "" ? names[i] : want[i].Name));
        return $"SELECT {string.Join(", ", conv)} FROM ({sql}) AS q({string.Join(", ", names)})";
    }

    (string, List<OutCol>) Spec(QuerySpecification qs, Scope parent)
    {
        var scope = new Scope(parent);
        var from = qs.FromClause != null ? From(qs.FromClause, scope) : null;
        var items = new List<string>(); var cols = new List<OutCol>(); var exprs = new List<E>();
        foreach (var el in qs.SelectElements)
        {
            switch (el)
            {
                case SelectStarExpression star:
                    var q = star.Qualifier?.Identifiers;
                    var srcs = q == null ? scope.Sources : scope.Sources.Where(x => x.Alias.Equals(q[^1].Value, StringComparison.OrdinalIgnoreCase)).ToList();
                    if (srcs.Count == 0) throw new SqlError(107, $"The column prefix '{q?[^1].Value}' does not match with a table name or alias name used in the query.");
                    foreach (var src in srcs)
                        foreach (var c in src.Cols)
                        {
                            items.Add($"{Q(src.Alias)}.{c.Pg} AS {c.Pg}"); cols.Add(new OutCol(c.Name, c.Type)); exprs.Add(null);
                        }
                    break;
                case SelectScalarExpression sse:
                    {
                        var e = X(sse.Expression, scope);
                        var name = sse.ColumnName?.Value ?? e.Name ?? "";
                        items.Add(OutExpr(e) + (name != "" ? " AS " + Q(name) : ""));
                        cols.Add(new OutCol(name, e.T.IsNull ? SqlType.Int : e.T)); exprs.Add(e);
                        break;
                    }
                case SelectSetVariable ssv:
                    {
                        var e = X(ssv.Expression, scope);
                        if (ssv.AssignmentKind != AssignmentKind.Equals) e = Arith(BinOp(ssv.AssignmentKind), VarE(ssv.Variable.Name), e);
                        items.Add(OutExpr(e)); cols.Add(new OutCol(ssv.Variable.Name, e.T)); exprs.Add(e);
                        break;
                    }
            }
        }
        var sb = new System.Text.StringBuilder("SELECT ");
        if (qs.UniqueRowFilter == UniqueRowFilter.Distinct) sb.Append("DISTINCT ");
        sb.Append(string.Join(", ", items));
        if (from != null) sb.Append(" FROM ").Append(from);
        if (qs.WhereClause?.SearchCondition != null) sb.Append(" WHERE ").Append(B(qs.WhereClause.SearchCondition, scope));
        if (qs.GroupByClause != null)
        {
            var g = new List<string>();
            foreach (var gs in qs.GroupByClause.GroupingSpecifications)
                if (gs is ExpressionGroupingSpecification eg) g.Add(X(eg.Expression, scope).Sql);
                else throw Err("GROUP BY form not supported by the stand-in");
            sb.Append(" GROUP BY ").Append(string.Join(", ", g));
        }
        if (qs.HavingClause != null) sb.Append(" HAVING ").Append(B(qs.HavingClause.SearchCondition, scope));
        sb.Append(OrderAndOffset(qs.OrderByClause, qs.OffsetClause, cols, scope, exprs));
        // TOP ... WITH TIES is not checked here and becomes a plain LIMIT, so rows that tie with
        // the last returned row are dropped, while SQL Server returns them too.
        if (qs.TopRowFilter != null)
        {
            if (qs.TopRowFilter.Percent) throw Err("TOP PERCENT not supported by the stand-in");
            sb.Append(" LIMIT ").Append(Cast(X(qs.TopRowFilter.Expression, scope), SqlType.BigInt, -1));
        }
        return (sb.ToString(), cols);
    }

    string OrderAndOffset(OrderByClause ob, OffsetClause off, List<OutCol> cols, Scope scope, List<E> exprs = null)
    {
        var s = "";
        if (ob != null)
        {
            var parts = new List<string>();
            foreach (var el in ob.OrderByElements)
            {
                string x = null;
                var ex = el.Expression;
                if (ex is IntegerLiteral il) x = il.Value;
                else if (ex is ColumnReferenceExpression cr && cr.ColumnType == ColumnType.Regular)
                {
                    var ids = cr.MultiPartIdentifier.Identifiers;
                    int idx = -1;
                    if (ids.Count == 1 || scope == null) idx = cols.FindIndex(c => c.Name.Equals(ids[^1].Value, StringComparison.OrdinalIgnoreCase));
                    if (idx >= 0 && (scope == null || ids.Count == 1)) x = (idx + 1).ToString(Inv);
                }
                if (x == null)
                {
                    if (scope == null) throw new SqlError(104, "ORDER BY items must appear in the select list if the statement contains a UNION, INTERSECT or EXCEPT operator.");
                    var e = X(ex, scope);
                    int idx = exprs?.FindIndex(z => z != null && z.Sql == e.Sql) ?? -1;
                    x = idx >= 0 ? (idx + 1).ToString(Inv) : e.Sql;
                }
                parts.Add(x + (el.SortOrder == SortOrder.Descending ? " DESC" : "") + (el.SortOrder == SortOrder.Descending ? " NULLS LAST" : " NULLS FIRST"));
            }
            s += " ORDER BY " + string.Join(", ", parts);
        }
        if (off != null)
        {
            var sc = scope ?? new Scope(null);
            s += " OFFSET " + X(off.OffsetExpression, sc).Sql;
            if (off.FetchExpression != null) s += " LIMIT " + X(off.FetchExpression, sc).Sql;
        }
        return s;
    }

    /// <summary>An output expression: decimals are rounded to their T-SQL scale so that values keep it.</summary>
    static string OutExpr(E e) => e.T.Kind == TK.Decimal && !(e.Name != null && e.Sql.StartsWith('"')) ? $"round({e.Sql}, {e.T.Scale})" : e.Sql;

    string From(FromClause f, Scope scope) => string.Join(", ", f.TableReferences.Select(t => TableRef(t, scope)));

    string TableRef(TableReference t, Scope scope)
    {
        switch (t)
        {
            case NamedTableReference n:
                {
                    var name = n.SchemaObject.BaseIdentifier.Value;
                    var tab = S.FindTable(name) ?? throw new SqlError(208, $"Invalid object name '{name}'.");
                    var alias = n.Alias?.Value ?? name;
                    scope.Sources.Add(new Source(alias, tab.Columns, tab));
                    return $"{tab.Pg} AS {Q(alias)}";
                }
            case VariableTableReference v:
                {
                    var tab = S.TableVar(v.Variable.Name);
                    var alias = v.Alias?.Value ?? v.Variable.Name;
                    scope.Sources.Add(new Source(alias, tab.Columns, tab));
                    return $"{tab.Pg} AS {Q(alias)}";
                }
            case QualifiedJoin j:
                {
                    var l = TableRef(j.FirstTableReference, scope);
                    var r = TableRef(j.SecondTableReference, scope);
                    var kind = j.QualifiedJoinType switch
                    {
                        QualifiedJoinType.Inner => "INNER JOIN", QualifiedJoinType.LeftOuter => "LEFT JOIN",
                        QualifiedJoinType.RightOuter => "RIGHT JOIN", _ => "FULL JOIN"
                    };
                    return $"{l} {kind} {r} ON {B(j.SearchCondition, scope)}";
                }
            case UnqualifiedJoin u:
                {
                    var l = TableRef(u.FirstTableReference, scope);
                    var r = TableRef(u.SecondTableReference, scope);
                    return u.UnqualifiedJoinType switch
                    {
                        UnqualifiedJoinType.CrossJoin => $"{l} CROSS JOIN {r}",
                        UnqualifiedJoinType.CrossApply => $"{l} CROSS JOIN LATERAL {r}",
                        _ => $"{l} LEFT JOIN LATERAL {r} ON true"
                    };
                }
            case SchemaObjectFunctionTableReference fn:
                {
                    var m = S.UserFunction(fn.SchemaObject.BaseIdentifier.Value);
                    var tab = S.FunctionTable(m);
                    // The function runs once for each execution of the statement, before
                    // PostgreSQL reads any row, so its result cannot change from one outer row to
                    // the next; SQL Server evaluates a function under CROSS APPLY or OUTER APPLY
                    // for each outer row.
                    var args = fn.Parameters.ToList();
                    // The call fills the table when the statement's values are bound, before PostgreSQL reads it.
                    slots.Add(new Slot(SqlType.Int, () => S.CallFunction(m, args)));
                    var alias = fn.Alias?.Value ?? m.Name;
                    scope.Sources.Add(new Source(alias, tab.Columns, tab));
                    return $"{tab.Pg} AS {Q(alias)}";
                }
            case JoinParenthesisTableReference p: return "(" + TableRef(p.Join, scope) + ")";
            case QueryDerivedTable d:
                {
                    var (sql, cols) = QueryExpr(d.QueryExpression, scope.Parent, false);
                    var alias = d.Alias?.Value ?? throw new SqlError(102, "A derived table needs an alias.");
                    if (d.Columns.Count > 0) cols = cols.Select((c, i) => new OutCol(d.Columns[i].Value, c.Type)).ToList();
                    scope.Sources.Add(new Source(alias, cols.Select(c => new ColumnInfo(c.Name, c.Type)).ToList()));
                    var colList = d.Columns.Count > 0 ? "(" + string.Join(", ", d.Columns.Select(c => Q(c.Value))) + ")" : "";
                    return $"({sql}) AS {Q(alias)}{colList}";
                }
            default: throw Err($"FROM item {t.GetType().Name} not supported by the stand-in");
        }
    }

    // ---------- boolean expressions ----------
    public string B(BooleanExpression b, Scope sc)
    {
        switch (b)
        {
            case BooleanBinaryExpression bb:
                return $"({B(bb.FirstExpression, sc)} {(bb.BinaryExpressionType == BooleanBinaryExpressionType.And ? "AND" : "OR")} {B(bb.SecondExpression, sc)})";
            case BooleanNotExpression n: return $"(NOT {B(n.Expression, sc)})";
            case BooleanParenthesisExpression p: return $"({B(p.Expression, sc)})";
            case BooleanComparisonExpression c:
                return Cmp(X(c.FirstExpression, sc), c.ComparisonType switch
                {
                    BooleanComparisonType.Equals => "=", BooleanComparisonType.GreaterThan => ">", BooleanComparisonType.LessThan => "<",
                    BooleanComparisonType.GreaterThanOrEqualTo or BooleanComparisonType.NotLessThan => ">=",
                    BooleanComparisonType.LessThanOrEqualTo or BooleanComparisonType.NotGreaterThan => "<=",
                    _ => "<>"
                }, X(c.SecondExpression, sc));
            case BooleanIsNullExpression isn: return $"({X(isn.Expression, sc).Sql} IS {(isn.IsNot ? "NOT " : "")}NULL)";
            case BooleanTernaryExpression t:
                {
                    var x = X(t.FirstExpression, sc);
                    var r = $"({Cmp(x, ">=", X(t.SecondExpression, sc))} AND {Cmp(x, "<=", X(t.ThirdExpression, sc))})";
                    return t.TernaryExpressionType == BooleanTernaryExpressionType.NotBetween ? $"(NOT {r})" : r;
                }
            case LikePredicate l:
                {
                    // The pattern goes to PostgreSQL LIKE as it is, so SQL Server's bracket sets
                    // such as [a-c] or [^0-9] are not translated and match only literal bracket
                    // characters here.
                    var r = $"(upper({Str(X(l.FirstExpression, sc))}) LIKE upper({Str(X(l.SecondExpression, sc))})" +
                        (l.EscapeExpression != null ? $" ESCAPE {Str(X(l.EscapeExpression, sc))}" : "") + ")";
                    return l.NotDefined ? $"(NOT {r})" : r;
                }
            case ExistsPredicate ex: return $"EXISTS ({QueryExpr(ex.Subquery.QueryExpression, sc, false).sql})";
            case InPredicate ip:
                {
                    var x = X(ip.Expression, sc);
                    string r;
                    if (ip.Subquery != null)
                    {
                        var (sql, cols) = QueryExpr(ip.Subquery.QueryExpression, sc, false);
                        var inner = new E("q.c", cols[0].Type, HasCol: true);
                        var (lx, rx) = Comparable(x, inner);
                        r = lx == x.Sql && rx == "q.c" ? $"({x.Sql} IN ({sql}))" : $"({lx} IN (SELECT {rx} FROM ({sql}) AS q(c)))";
                    }
                    else r = "(" + string.Join(" OR ", ip.Values.Select(v => Cmp(x, "=", X(v, sc)))) + ")";
                    return ip.NotDefined ? $"(NOT {r})" : r;
                }
            case SubqueryComparisonPredicate sq:
                {
                    var x = X(sq.Expression, sc);
                    var (sql, cols) = QueryExpr(sq.Subquery.QueryExpression, sc, false);
                    var (lx, rx) = Comparable(x, new E("q.c", cols[0].Type, HasCol: true));
                    var op = sq.ComparisonType switch
                    {
                        BooleanComparisonType.Equals => "=", BooleanComparisonType.GreaterThan => ">", BooleanComparisonType.LessThan => "<",
                        BooleanComparisonType.GreaterThanOrEqualTo => ">=", BooleanComparisonType.LessThanOrEqualTo => "<=", _ => "<>"
                    };
                    return $"({lx} {op} {(sq.SubqueryComparisonPredicateType == SubqueryComparisonPredicateType.All ? "ALL" : "ANY")} (SELECT {rx} FROM ({sql}) AS q(c)))";
                }
            default: throw Err($"condition {b.GetType().Name} not supported by the stand-in");
        }
    }

    /// <summary>Both sides of a comparison made comparable the way T-SQL converts them.</summary>
    (string, string) Comparable(E l, E r)
    {
        if (l.T.IsNull || r.T.IsNull) return (l.Sql, r.Sql);
        if (l.T.IsString && r.T.IsString) return ($"upper(rtrim({l.Sql}))", $"upper(rtrim({r.Sql}))");
        if (l.T.IsDate || r.T.IsDate) return (DT(l, 0), DT(r, 0));
        if (l.T.IsString) return (Num(l, r.T), r.Sql);
        if (r.T.IsString) return (l.Sql, Num(r, l.T));
        return (l.Sql, r.Sql);
    }

    string Cmp(E l, string op, E r)
    {
        var (a, b) = Comparable(l, r);
        return $"({a} {op} {b})";
    }

    // ---------- scalar expressions ----------
    public E X(ScalarExpression e, Scope sc)
    {
        switch (e)
        {
            case IntegerLiteral i:
                {
                    var v = long.Parse(i.Value, Inv);
                    return v is >= int.MinValue and <= int.MaxValue ? new E(i.Value, SqlType.Int, (int)v) : new E(i.Value, SqlType.Dec(Math.Max(i.Value.Length, 1), 0), (decimal)v);
                }
            case NumericLiteral n:
                {
                    var d = decimal.Parse(n.Value, NumberStyles.Float, Inv);
                    var digits = n.Value.TrimStart('0', '-', '+');
                    int scale = n.Value.Contains('.') ? n.Value.Length - n.Value.IndexOf('.') - 1 : 0;
                    int prec = Math.Max(digits.Replace(".", "").Length, scale);
                    return new E($"{n.Value}::numeric", SqlType.Dec(Math.Max(prec, 1), scale), d);
                }
            case RealLiteral rl: return new E($"{rl.Value}::float8", SqlType.Float, double.Parse(rl.Value, Inv));
            case MoneyLiteral ml: return new E($"{ml.Value.TrimStart('$')}::numeric(19,4)", SqlType.Money, decimal.Parse(ml.Value.TrimStart('$'), Inv));
            case StringLiteral s:
                return new E(Lit(s.Value) + "::text", new SqlType(s.IsNational ? TK.NVarChar : TK.VarChar, Math.Max(s.Value.Length, 1)), s.Value);
            case NullLiteral: return new E("NULL", SqlType.Null, DBNull.Value);
            case DefaultLiteral: return new E("DEFAULT", SqlType.Null);
            case VariableReference v: return VarE(v.Name);
            case GlobalVariableExpression g: return GlobalE(g.Name);
            case ParenthesisExpression p: { var x = X(p.Expression, sc); return x with { Sql = "(" + x.Sql + ")", Name = null }; }
            case ColumnReferenceExpression c: return Column(c, sc);
            case UnaryExpression u:
                {
                    var x = X(u.Expression, sc);
                    if (x.T.IsString) x = new E(Num(x, SqlType.Dec(38, 10)), SqlType.Dec(38, 10), HasCol: x.HasCol);
                    return u.UnaryExpressionType switch
                    {
                        UnaryExpressionType.Negative => new E($"(-{x.Sql})", x.T, x.Lit is int iv ? -iv : x.Lit is decimal dv ? -dv : null, x.HasCol),
                        UnaryExpressionType.Positive => x with { Name = null },
                        _ => new E($"(~{x.Sql})", x.T, null, x.HasCol)
                    };
                }
            case BinaryExpression b: return Arith(b.BinaryExpressionType, X(b.FirstExpression, sc), X(b.SecondExpression, sc));
            case ScalarSubquery sq:
                {
                    var (sql, cols) = QueryExpr(sq.QueryExpression, sc, false);
                    if (cols.Count != 1) throw new SqlError(116, "Only one expression can be specified in the select list when the subquery is not introduced with EXISTS.");
                    return new E($"({sql})", cols[0].Type, HasCol: true);
                }
            case CastCall cc: { var t = SqlType.From(cc.DataType, true); var x = X(cc.Parameter, sc); return new E(Cast(x, t, -1), t, null, x.HasCol); }
            // TRY_CAST and TRY_CONVERT emit the same conversion as CAST and CONVERT, so a value
            // that does not fit raises the PostgreSQL cast error. For example, TRY_CAST(100000 AS
            // smallint) fails here, while SQL Server returns NULL.
            case TryCastCall tc: { var t = SqlType.From(tc.DataType, true); var x = X(tc.Parameter, sc); return new E(Cast(x, t, -1), t, null, x.HasCol); }
            case ConvertCall cv:
                {
                    var t = SqlType.From(cv.DataType, true); var x = X(cv.Parameter, sc);
                    int style = cv.Style != null ? (int)Conv.ToInteger(Const(X(cv.Style, sc))) : -1;
                    return new E(Cast(x, t, style), t, null, x.HasCol);
                }
            case TryConvertCall tcv:
                {
                    var t = SqlType.From(tcv.DataType, true); var x = X(tcv.Parameter, sc);
                    int style = tcv.Style != null ? (int)Conv.ToInteger(Const(X(tcv.Style, sc))) : -1;
                    return new E(Cast(x, t, style), t, null, x.HasCol);
                }
            case SearchedCaseExpression sce:
                {
                    var thens = sce.WhenClauses.Select(w => X(w.ThenExpression, sc)).ToList();
                    var els = sce.ElseExpression != null ? X(sce.ElseExpression, sc) : null;
                    var t = CaseType(thens, els);
                    var parts = sce.WhenClauses.Select((w, i) => $"WHEN {B(w.WhenExpression, sc)} THEN {Cast(thens[i], t, -1)}");
                    return new E($"(CASE {string.Join(" ", parts)}{(els != null ? " ELSE " + Cast(els, t, -1) : "")} END)", t, null, true);
                }
            case SimpleCaseExpression sce:
                {
                    var input = X(sce.InputExpression, sc);
                    var thens = sce.WhenClauses.Select(w => X(w.ThenExpression, sc)).ToList();
                    var els = sce.ElseExpression != null ? X(sce.ElseExpression, sc) : null;
                    var t = CaseType(thens, els);
                    var parts = sce.WhenClauses.Select((w, i) => $"WHEN {Cmp(input, "=", X(w.WhenExpression, sc))} THEN {Cast(thens[i], t, -1)}");
                    return new E($"(CASE {string.Join(" ", parts)}{(els != null ? " ELSE " + Cast(els, t, -1) : "")} END)", t, null, true);
                }
            case IIfCall iif:
                {
                    var a = X(iif.ThenExpression, sc); var b = X(iif.ElseExpression, sc);
                    var t = CaseType([a], b);
                    return new E($"(CASE WHEN {B(iif.Predicate, sc)} THEN {Cast(a, t, -1)} ELSE {Cast(b, t, -1)} END)", t, null, true);
                }
            case CoalesceExpression ce:
                {
                    var xs = ce.Expressions.Select(x => X(x, sc)).ToList();
                    var t = CaseType(xs, null);
                    return new E($"coalesce({string.Join(", ", xs.Select(x => Cast(x, t, -1)))})", t, null, xs.Any(x => x.HasCol));
                }
            case NullIfExpression ni:
                {
                    var a = X(ni.FirstExpression, sc); var b = X(ni.SecondExpression, sc);
                    return new E($"nullif({a.Sql}, {Cast(b, a.T, -1)})", a.T, null, a.HasCol || b.HasCol);
                }
            case LeftFunctionCall lf:
                {
                    var s = X(lf.Parameters[0], sc);
                    return new E($"left({Str(s)}, {Int(X(lf.Parameters[1], sc))})", StrType(s), null, s.HasCol);
                }
            case RightFunctionCall rf:
                {
                    var s = X(rf.Parameters[0], sc);
                    return new E($"right({Str(s)}, {Int(X(rf.Parameters[1], sc))})", StrType(s), null, s.HasCol);
                }
            // Any parameterless call other than CURRENT_TIMESTAMP, such as CURRENT_USER or
            // SYSTEM_USER, gives the fixed text 'dbo' here, while SQL Server returns the current
            // user or login name.
            case ParameterlessCall pc:
                return pc.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp
                    ? new E("tsql.getdate()", SqlType.DateTime) : new E("'dbo'::text", new SqlType(TK.NVarChar, 128), "dbo");
            case FunctionCall f: return Function(f, sc);
            default: throw Err($"expression {e.GetType().Name} not supported by the stand-in");
        }
    }

    static object Const(E e) => e.Lit ?? throw new SqlError(50000, "a constant is expected here");

    static SqlType CaseType(List<E> xs, E els)
    {
        var all = els != null ? xs.Append(els) : xs;
        SqlType t = SqlType.Null;
        foreach (var x in all) t = t.IsNull ? x.T : x.T.IsNull ? t : (t.IsString && x.T.IsString) || (t.IsExact && x.T.IsExact) ? Unify(t, x.T) : SqlType.Higher(t, x.T);
        return t;
    }

    public E VarE(string name)
    {
        var v = S.Var(name);
        if (!slotOf.TryGetValue(name, out var i))
        {
            slots.Add(new Slot(v.Type, () => v.Value));
            slotOf[name] = i = slots.Count;
        }
        return new E($"${i}::{v.Type.PgValue}", v.Type, null, false, null);
    }

    E GlobalE(string name)
    {
        var up = name.ToUpperInvariant();
        var (t, f) = S.Global(up);
        if (!slotOf.TryGetValue(up, out var i))
        {
            slots.Add(new Slot(t, f));
            slotOf[up] = i = slots.Count;
        }
        return new E($"${i}::{t.PgValue}", t);
    }

    E Column(ColumnReferenceExpression c, Scope sc)
    {
        if (c.ColumnType != ColumnType.Regular) throw Err("column form not supported by the stand-in");
        var ids = c.MultiPartIdentifier.Identifiers;
        var col = ids[^1].Value;
        var qual = ids.Count >= 2 ? ids[^2].Value : null;
        for (var s = sc; s != null; s = s.Parent)
            foreach (var src in s.Sources)
            {
                if (qual != null && !src.Alias.Equals(qual, StringComparison.OrdinalIgnoreCase)) continue;
                var ci = src.Cols.Find(x => x.Name.Equals(col, StringComparison.OrdinalIgnoreCase));
                if (ci != null) return new E($"{Q(src.Alias)}.{ci.Pg}", ci.Type, null, true, col);
                if (qual != null) throw new SqlError(207, $"Invalid column name '{col}'.");
            }
        if (qual != null) throw new SqlError(4104, $"The multi-part identifier \"{string.Join(".", ids.Select(x => x.Value))}\" could not be bound.");
        throw new SqlError(207, $"Invalid column name '{col}'.");
    }


    static SqlType StrType(E e) => e.T.IsString ? (e.T.Kind is TK.Char ? new SqlType(TK.VarChar, e.T.Len) : e.T.Kind is TK.NChar ? new SqlType(TK.NVarChar, e.T.Len) : e.T) : SqlType.VarChar30;

    public E Arith(BinaryExpressionType op, E l, E r)
    {
        bool hc = l.HasCol || r.HasCol;
        if (op == BinaryExpressionType.Add && (l.T.IsString || l.T.IsNull) && (r.T.IsString || r.T.IsNull) && !(l.T.IsNull && r.T.IsNull))
        {
            int len = l.T.Len < 0 || r.T.Len < 0 ? -1 : l.T.Len + r.T.Len;
            var t = new SqlType(l.T.IsUnicode || r.T.IsUnicode ? TK.NVarChar : TK.VarChar, len > 8000 ? -1 : len);
            return new E($"({Str(l)} || {Str(r)})", t, null, hc);
        }
        if (l.T.IsDate || r.T.IsDate)
        {
            if (op is BinaryExpressionType.Add or BinaryExpressionType.Subtract && l.T.IsDate && !r.T.IsDate)
                return new E($"({l.Sql} {(op == BinaryExpressionType.Add ? "+" : "-")} ({Num(r, SqlType.Float)}) * interval '1 day')", SqlType.DateTime, null, hc);
            if (op == BinaryExpressionType.Add && r.T.IsDate && !l.T.IsDate)
                return new E($"({r.Sql} + ({Num(l, SqlType.Float)}) * interval '1 day')", SqlType.DateTime, null, hc);
            if (op == BinaryExpressionType.Subtract && l.T.IsDate && r.T.IsDate)
                return new E($"(timestamp '1900-01-01' + ({l.Sql} - {r.Sql}))", SqlType.DateTime, null, hc);
            throw new SqlError(8117, "Operand data type datetime is invalid for this operator.");
        }
        var lt = l.T.IsString ? (r.T.IsNull ? SqlType.Dec(38, 10) : r.T) : l.T;
        var rt = r.T.IsString ? (l.T.IsNull ? SqlType.Dec(38, 10) : l.T) : r.T;
        var rtype = ArithType(op, lt.IsNull ? rt : lt, rt.IsNull ? lt : rt);
        var ls = l.T.IsString ? Num(l, lt) : l.Sql;
        var rs = r.T.IsString ? Num(r, rt) : r.Sql;
        if (rtype.Kind == TK.Bit) rtype = SqlType.Int;
        var o = op switch
        {
            BinaryExpressionType.Add => "+", BinaryExpressionType.Subtract => "-", BinaryExpressionType.Multiply => "*",
            BinaryExpressionType.Divide => "/", BinaryExpressionType.Modulo => "%", BinaryExpressionType.BitwiseAnd => "&",
            BinaryExpressionType.BitwiseOr => "|", _ => "#"
        };
        return new E($"({ls} {o} {rs})", rtype, null, hc);
    }

    public static SqlType ArithType(BinaryExpressionType op, SqlType a, SqlType b)
    {
        if (a.IsNull && b.IsNull) return SqlType.Int;
        if (a.Kind == TK.Float || b.Kind == TK.Float) return SqlType.Float;
        if (a.Kind == TK.Real || b.Kind == TK.Real) return SqlType.Real;
        if (a.IsInteger && b.IsInteger) return SqlType.Higher(SqlType.Higher(a, b), SqlType.Int).Kind == TK.BigInt ? SqlType.BigInt : SqlType.Int;
        if ((a.Kind == TK.Money || b.Kind == TK.Money) && a.Kind != TK.Decimal && b.Kind != TK.Decimal) return SqlType.Money;
        var (p1, s1) = a.PS; var (p2, s2) = b.PS;
        int p, s;
        switch (op)
        {
            case BinaryExpressionType.Add: case BinaryExpressionType.Subtract:
                s = Math.Max(s1, s2); p = Math.Max(p1 - s1, p2 - s2) + s + 1; break;
            case BinaryExpressionType.Multiply: p = p1 + p2 + 1; s = s1 + s2; break;
            case BinaryExpressionType.Divide: s = Math.Max(6, s1 + p2 + 1); p = p1 - s1 + s2 + s; break;
            default: s = Math.Max(s1, s2); p = Math.Min(p1 - s1, p2 - s2) + s; break;
        }
        if (p > 38)
        {
            int ip = p - s;
            s = ip >= 32 ? Math.Min(s, 6) : Math.Max(38 - ip, Math.Min(s, 6));
            p = 38;
        }
        return SqlType.Dec(p, s);
    }

    // ---------- conversions ----------
    /// <summary>Text of a value (T-SQL's implicit conversion to varchar).</summary>
    public string Str(E e) => e.T.IsString ? e.Sql : e.T.IsNull ? "NULL::text" : ToText(e, -1);

    string ToText(E e, int style)
    {
        if (e.T.IsDate) return $"tsql.dtstr({e.Sql}, {(style < 0 ? 0 : style)})";
        if (e.T.Kind is TK.Decimal) return $"round({e.Sql}, {e.T.Scale})::text";
        if (e.T.Kind is TK.Money) return $"round({e.Sql}, 2)::text";
        return $"({e.Sql})::text";
    }

    string Num(E e, SqlType target)
    {
        if (!e.T.IsString) return e.T.IsDate ? $"(extract(epoch FROM ({e.Sql}) - timestamp '1900-01-01') / 86400)" : e.Sql;
        if (e.Lit is string s)
            try
            {
                var v = Conv.To(s, target.IsInteger ? SqlType.BigInt : SqlType.Dec(38, 10));
                return target.IsInteger ? Convert.ToString(v, Inv) : Conv.ToDecimal(s).ToString(Inv) + "::numeric";
            }
            catch (SqlError) { }
        if (target.IsInteger) return $"tsql.toint({e.Sql})";
        if (target.Kind is TK.Float or TK.Real) return $"tsql.todec({e.Sql})::float8";
        return $"tsql.todec({e.Sql})";
    }

    string Int(E e) => e.T.IsInteger ? e.Sql : Cast(e, SqlType.Int, -1);

    string DT(E e, int style)
    {
        if (e.T.IsDate) return e.Sql;
        if (e.T.IsNull) return "NULL::timestamp";
        if (e.T.IsString)
        {
            if (e.Lit is string s)
                try { return $"timestamp '{Conv.ParseDate(s, style):yyyy-MM-dd HH:mm:ss.fff}'"; } catch (SqlError) { }
            return style > 0 ? $"tsql.todt({e.Sql}, {style})" : $"tsql.todt({e.Sql})";
        }
        return $"(timestamp '1900-01-01' + ({e.Sql}) * interval '1 day')";
    }

    /// <summary>CAST/CONVERT to a T-SQL type.</summary>
    public string Cast(E e, SqlType t, int style)
    {
        if (e.T.IsNull) return t.IsNull ? e.Sql : $"NULL::{t.Pg}";
        if (t.IsNull) return e.Sql;
        if (t.IsString)
        {
            var s = e.T.IsString ? e.Sql : ToText(e, style);
            if (t.Kind is TK.Char or TK.NChar && t.Len > 0) return $"rpad({s}, {t.Len})";
            if (t.Len > 0 && (!e.T.IsString || e.T.Len < 0 || e.T.Len > t.Len)) return $"left({s}, {t.Len})";
            return s;
        }
        if (t.IsDate) { var d = DT(e, style); return t.Kind == TK.Date ? $"({d})::date" : d; }
        if (t.Kind == TK.Bit)
            return e.T.IsString ? $"tsql.tobit({e.Sql})" : e.T.Kind == TK.Bit ? e.Sql : $"(CASE WHEN {e.Sql} IS NULL THEN NULL WHEN {e.Sql} <> 0 THEN 1 ELSE 0 END)::smallint";
        if (t.IsInteger)
        {
            if (e.T.IsString) return $"({Num(e, t)})::{t.Pg}";
            if (e.T.IsInteger) return e.T.Kind == t.Kind || (e.T.Pg == t.Pg) ? e.Sql : $"({e.Sql})::{t.Pg}";
            return $"trunc({Num(e, t)})::{t.Pg}";
        }
        if (t.Kind is TK.Float or TK.Real) return $"({Num(e, t)})::{t.Pg}";
        return $"({Num(e, t)})::{t.Pg}";
    }

    /// <summary>A value stored into a column or variable of type t (T-SQL's implicit assignment conversion).</summary>
    public string Assign(E e, SqlType t)
    {
        if (e.Sql == "DEFAULT") return "DEFAULT";
        if (e.T.IsNull) return $"NULL::{t.Pg}";
        if (t.IsString && e.T.IsString) return e.Sql;
        if (t.IsDate && e.T.IsDate) return t.Kind == TK.Date ? $"({e.Sql})::date" : e.Sql;
        if (t.IsNumber && e.T.IsNumber && !(t.IsInteger && !e.T.IsInteger) && t.Kind != TK.Bit) return e.Sql;
        if (t.IsString && e.T.IsNumber && e.T.Kind != TK.Float) return ToText(e, -1);
        return Cast(e, t, -1);
    }

    // ---------- functions ----------
    string Part(ScalarExpression p) => p switch
    {
        ColumnReferenceExpression c => c.MultiPartIdentifier.Identifiers[^1].Value,
        StringLiteral s => s.Value,
        IdentifierLiteral i => i.Value,
        _ => throw Err("date part expected")
    };

    E Function(FunctionCall f, Scope sc)
    {
        var name = f.FunctionName.Value.ToUpperInvariant();
        var ps = f.Parameters;
        if (f.CallTarget != null) return UserFunction(f, sc);
        List<E> A() => ps.Select(p => X(p, sc)).ToList();
        E R(string sql, SqlType t, IEnumerable<E> args) => new(sql, t, null, args.Any(a => a.HasCol));
        if (f.OverClause != null) return Window(f, sc);
        switch (name)
        {
            case "ISNULL":
                {
                    var a = A(); var t = a[0].T.IsNull ? a[1].T : a[0].T;
                    return R($"coalesce({Cast(a[0], t, -1)}, {Cast(a[1], t, -1)})", t, a);
                }
            // GETUTCDATE produces the same expression as GETDATE here, while SQL Server returns
            // UTC time for it. SYSDATETIME is typed datetime here, while SQL Server types it
            // datetime2(7).
            case "GETDATE": case "SYSDATETIME": case "GETUTCDATE": case "CURRENT_TIMESTAMP": return new E("tsql.getdate()", SqlType.DateTime);
            case "YEAR": case "MONTH": case "DAY":
                { var a = A(); return R($"extract({name.ToLowerInvariant()} FROM {DT(a[0], 0)})::int", SqlType.Int, a); }
            case "DATEPART": { var x = X(ps[1], sc); return R($"tsql.datepart({Lit(Part(ps[0]))}, {DT(x, 0)})", SqlType.Int, [x]); }
            case "DATENAME": { var x = X(ps[1], sc); return R($"tsql.datename({Lit(Part(ps[0]))}, {DT(x, 0)})", new SqlType(TK.NVarChar, 30), [x]); }
            case "DATEADD":
                {
                    var n = X(ps[1], sc); var d = X(ps[2], sc);
                    return R($"tsql.dateadd({Lit(Part(ps[0]))}, {Num(n, SqlType.Dec(38, 10))}, {DT(d, 0)})", d.T.Kind == TK.Date ? SqlType.Date : SqlType.DateTime, [n, d]);
                }
            case "DATEDIFF":
                {
                    var a = X(ps[1], sc); var b = X(ps[2], sc);
                    return R($"tsql.datediff({Lit(Part(ps[0]))}, {DT(a, 0)}, {DT(b, 0)})", SqlType.Int, [a, b]);
                }
            case "RTRIM": case "LTRIM": case "UPPER": case "LOWER":
                {
                    var a = A(); if (a[0].T.IsNull) return a[0];
                    return R($"{name.ToLowerInvariant()}({Str(a[0])})", StrType(a[0]), a);
                }
            case "TRIM": { var a = A(); return R($"btrim({Str(a[0])}, ' ')", StrType(a[0]), a); }
            case "SUBSTRING":
                {
                    var a = A();
                    return R($"substring({Str(a[0])} FROM {Int(a[1])} FOR {Int(a[2])})", StrType(a[0]), a);
                }
            case "LEN": { var a = A(); return R($"length(rtrim({Str(a[0])}))", SqlType.Int, a); }
            // This counts the UTF-8 bytes of the value's text form. SQL Server counts two bytes
            // per character for nvarchar ('abc' gives 6, not 3) and gives the storage size for
            // non-string values (4 for an int, not its number of digits).
            case "DATALENGTH": { var a = A(); return R($"octet_length({Str(a[0])})", SqlType.Int, a); }
            case "CHARINDEX":
                {
                    var a = A();
                    return R($"tsql.charindex({Str(a[0])}, {Str(a[1])}{(a.Count > 2 ? ", " + Int(a[2]) : "")})", SqlType.Int, a);
                }
            case "REPLACE": { var a = A(); return R($"tsql.replace({Str(a[0])}, {Str(a[1])}, {Str(a[2])})", new SqlType(a[0].T.IsUnicode ? TK.NVarChar : TK.VarChar, 8000), a); }
            case "REPLICATE": { var a = A(); return R($"repeat({Str(a[0])}, {Int(a[1])})", new SqlType(TK.VarChar, 8000), a); }
            case "SPACE": { var a = A(); return R($"repeat(' ', {Int(a[0])})", new SqlType(TK.VarChar, 8000), a); }
            case "REVERSE": { var a = A(); return R($"reverse({Str(a[0])})", StrType(a[0]), a); }
            case "STR":
                {
                    var a = A();
                    // Length and decimals must be literal constants here, since Const throws for
                    // anything without a literal value, such as a variable. SQL Server accepts any
                    // integer expression for both.
                    int len = a.Count > 1 ? (int)Conv.ToInteger(Const(a[1])) : 10, dec = a.Count > 2 ? (int)Conv.ToInteger(Const(a[2])) : 0;
                    return R($"tsql.str(({Num(a[0], SqlType.Float)})::numeric, {len}, {dec})", new SqlType(TK.VarChar, len), a);
                }
            case "ROUND":
                {
                    var a = A(); var x = a[0]; var n = Int(a[1]);
                    bool trunc = a.Count > 2 && !(a[2].Lit is int z && z == 0);
                    var fn = trunc ? "trunc" : "round";
                    if (x.T.IsString) x = new E(Num(x, SqlType.Float), SqlType.Float, null, x.HasCol);
                    if (x.T.Kind is TK.Float or TK.Real) return R($"{fn}(({x.Sql})::numeric, {n})::float8", SqlType.Float, a);
                    if (x.T.IsInteger) return R($"{fn}({x.Sql}, {n})::{(x.T.Kind == TK.BigInt ? "bigint" : "integer")}", x.T.Kind == TK.BigInt ? SqlType.BigInt : SqlType.Int, a);
                    var (p, s) = x.T.PS;
                    return R($"{fn}({x.Sql}, {n})", x.T.Kind == TK.Money ? SqlType.Money : SqlType.Dec(Math.Min(p + 1, 38), s), a);
                }
            case "ABS": case "CEILING": case "FLOOR": case "SIGN":
                {
                    var a = A(); var x = a[0];
                    if (x.T.IsString) x = new E(Num(x, SqlType.Float), SqlType.Float, null, x.HasCol);
                    var fn = name == "CEILING" ? "ceil" : name.ToLowerInvariant();
                    var t = name != "ABS" && x.T.Kind == TK.Decimal ? SqlType.Dec(x.T.Prec, 0) : x.T;
                    return R($"{fn}({x.Sql})", t, a);
                }
            case "POWER": { var a = A(); return R($"power({Num(a[0], SqlType.Float)}, {Num(a[1], SqlType.Float)})", a[0].T.IsNumber ? a[0].T : SqlType.Float, a); }
            case "SQRT": { var a = A(); return R($"sqrt(({Num(a[0], SqlType.Float)})::float8)", SqlType.Float, a); }
            case "COUNT": case "COUNT_BIG":
                {
                    var t = name == "COUNT" ? SqlType.Int : SqlType.BigInt;
                    if (ps.Count == 1 && ps[0] is ColumnReferenceExpression w && w.ColumnType == ColumnType.Wildcard)
                        return new E($"count(*)::{t.Pg}", t, null, true);
                    var a = A();
                    return new E($"count({(f.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "")}{a[0].Sql})::{t.Pg}", t, null, true);
                }
            case "SUM": case "AVG":
                {
                    var a = A(); var x = a[0];
                    var d = f.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "";
                    if (x.T.IsString) throw new SqlError(8117, $"Operand data type varchar is invalid for {name.ToLowerInvariant()} operator.");
                    if (x.T.IsInteger || x.T.IsNull)
                    {
                        var t = x.T.Kind == TK.BigInt ? SqlType.BigInt : SqlType.Int;
                        return new E(name == "SUM" ? $"sum({d}{x.Sql})::{t.Pg}" : $"trunc(avg({d}{x.Sql}))::{t.Pg}", t, null, true);
                    }
                    if (x.T.Kind is TK.Float or TK.Real) return new E($"{name.ToLowerInvariant()}({d}{x.Sql})::float8", SqlType.Float, null, true);
                    if (x.T.Kind == TK.Money) return new E($"{name.ToLowerInvariant()}({d}{x.Sql})", SqlType.Money, null, true);
                    var s = name == "SUM" ? x.T.Scale : Math.Max(x.T.Scale, 6);
                    return new E($"{name.ToLowerInvariant()}({d}{x.Sql})", SqlType.Dec(38, s), null, true);
                }
            case "MAX": case "MIN":
                { var a = A(); return new E($"{name.ToLowerInvariant()}({a[0].Sql})", a[0].T, null, true); }
            case "OBJECT_ID": { var a = A(); return R($"tsql.object_id({Str(a[0])})", SqlType.Int, a); }
            case "OBJECTPROPERTY": { var a = A(); return R($"tsql.objectproperty({Int(a[0])}, {Str(a[1])})", SqlType.Int, a); }
            // SQL Server's ISNUMERIC also returns 1 for strings this pattern rejects, such as a
            // lone '$', '+', '-' or '.'.
            case "ISNUMERIC":
                { var a = A(); return R($"(coalesce({Str(a[0])} ~ '^\\s*[+-]?(\\d+\\.?\\d*|\\.\\d+)([eE][+-]?\\d+)?\\s*$', false))::int", SqlType.Int, a); }
            // The pattern only checks that the text starts with three digit groups separated by
            // '/', '.' or '-'. SQL Server's ISDATE also accepts month names, as in 'Jan 1 2020',
            // and returns 0 for impossible dates such as '2020-13-45', which this pattern accepts.
            case "ISDATE":
                { var a = A(); return R($"(coalesce({Str(a[0])} ~ '^\\s*\\d{{1,4}}[/.-]\\d{{1,2}}[/.-]\\d{{1,4}}', false))::int", SqlType.Int, a); }
            // Arguments are ignored, so this always gives the current database's name. SQL
            // Server's DB_NAME(id) returns the name of the database with that id.
            case "DB_NAME": return new E(Lit(S.Database) + "::text", new SqlType(TK.NVarChar, 128));
            // These return the fixed text 'dbo' whatever the session is. SQL Server returns the
            // actual login, user, workstation or application name.
            case "USER_NAME": case "SUSER_NAME": case "SUSER_SNAME": case "HOST_NAME": case "APP_NAME": return new E("'dbo'::text", new SqlType(TK.NVarChar, 128));
            // The result is typed and compared as varchar(36) text. SQL Server returns
            // uniqueidentifier, which does not sort as text does.
            case "NEWID": return new E("gen_random_uuid()::text", new SqlType(TK.VarChar, 36));
            case "ERROR_MESSAGE": return GlobalE("ERROR_MESSAGE");
            case "ERROR_NUMBER": return GlobalE("@@ERROR");
            case "CONCAT":
                { var a = A(); return R("concat(" + string.Join(", ", a.Select(Str)) + ")", new SqlType(TK.VarChar, 8000), a); }
            default: throw new SqlError(195, $"'{f.FunctionName.Value}' is not a recognized built-in function name.");
        }
    }

    E Window(FunctionCall f, Scope sc)
    {
        var name = f.FunctionName.Value.ToUpperInvariant();
        var o = f.OverClause;
        var parts = new List<string>();
        if (o.Partitions.Count > 0) parts.Add("PARTITION BY " + string.Join(", ", o.Partitions.Select(p => X(p, sc).Sql)));
        // No NULLS clause is added inside OVER, so PostgreSQL's default applies: NULLs come last
        // in ascending order and first in descending order. This is the reverse of SQL Server and
        // differs from the main ORDER BY, which adds the clause.
        if (o.OrderByClause != null)
            parts.Add("ORDER BY " + string.Join(", ", o.OrderByClause.OrderByElements.Select(el => X(el.Expression, sc).Sql + (el.SortOrder == SortOrder.Descending ? " DESC" : ""))));
        var over = " OVER (" + string.Join(" ", parts) + ")";
        if (name is "ROW_NUMBER" or "RANK" or "DENSE_RANK") return new E($"{name.ToLowerInvariant()}(){over}", SqlType.BigInt, null, true);
        // The argument and any DISTINCT are ignored, and every row of the window is counted. SQL
        // Server's COUNT(col) OVER skips rows where col is NULL.
        if (name == "COUNT") return new E($"(count(*){over})::integer", SqlType.Int, null, true);
        var x = X(f.Parameters[0], sc);
        // A windowed SUM over bigint is typed int here and cast to integer, so totals beyond the
        // int range raise an error. SQL Server keeps bigint for a SUM over bigint.
        var t = name == "SUM" && x.T.IsInteger ? SqlType.Int : name == "SUM" && x.T.Kind == TK.Decimal ? SqlType.Dec(38, x.T.Scale) : x.T;
        return new E($"({name.ToLowerInvariant()}({x.Sql}){over})::{t.Pg}", t, null, true);
    }

    E UserFunction(FunctionCall f, Scope sc)
    {
        var m = S.UserFunction(f.FunctionName.Value);
        var args = f.Parameters.Select(p => X(p, sc)).ToList();
        if (args.Any(a => a.HasCol)) throw Err($"the stand-in runs {f.FunctionName.Value} only with variable or constant arguments");
        var rt = SqlType.From(((ScalarFunctionReturnType)((FunctionStatementBody)m.Def).ReturnType).DataType);
        var exprs = f.Parameters.ToList();
        slots.Add(new Slot(rt, () => S.CallFunction(m, exprs)));
        return new E($"${slots.Count}::{rt.PgValue}", rt);
    }
}
