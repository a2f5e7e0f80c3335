// Stand-in for SQL Server: evaluates the simple expressions of control of flow (variables, literals,
// arithmetic, comparisons) without a round trip to PostgreSQL, with the same T-SQL rules.
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServer;

static class Local
{
    public static bool TryEval(Session s, ScalarExpression e, out object v, out SqlType t)
    {
        v = null; t = null;
        switch (e)
        {
            case Literal lit when lit is IntegerLiteral or NumericLiteral or StringLiteral or NullLiteral or RealLiteral:
                {
                    var x = new Tr(s).X(lit, null);
                    v = x.Lit; t = x.T;
                    return true;
                }
            case VariableReference vr: { var var = s.Var(vr.Name); v = var.Value; t = var.Type; return true; }
            case GlobalVariableExpression g: { var (gt, f) = s.Global(g.Name.ToUpperInvariant()); v = f(); t = gt; return true; }
            case ParenthesisExpression p: return TryEval(s, p.Expression, out v, out t);
            case UnaryExpression u when u.UnaryExpressionType == UnaryExpressionType.Negative:
                if (!TryEval(s, u.Expression, out var a, out t) || !t.IsNumber) return false;
                v = a switch { DBNull => a, int i => -i, long l => -l, short sh => (short)-sh, byte b => -b, decimal d => -d, double f => -f, float f => -f, _ => null };
                return v != null;
            case BinaryExpression b:
                {
                    if (!TryEval(s, b.FirstExpression, out var l, out var lt) || !TryEval(s, b.SecondExpression, out var r, out var rt)) return false;
                    if (b.BinaryExpressionType == BinaryExpressionType.Add && (lt.IsString || lt.IsNull) && (rt.IsString || rt.IsNull) && !(lt.IsNull && rt.IsNull))
                    {
                        int len = lt.Len < 0 || rt.Len < 0 ? -1 : lt.Len + rt.Len;
                        t = new SqlType(lt.IsUnicode || rt.IsUnicode ? TK.NVarChar : TK.VarChar, len > 8000 ? -1 : len);
                        v = Conv.IsNull(l) || Conv.IsNull(r) ? DBNull.Value : (string)l + (string)r;
                        return true;
                    }
                    if (!(lt.IsNumber || lt.IsNull) || !(rt.IsNumber || rt.IsNull)) return false;
                    if (b.BinaryExpressionType is not (BinaryExpressionType.Add or BinaryExpressionType.Subtract or BinaryExpressionType.Multiply or BinaryExpressionType.Divide or BinaryExpressionType.Modulo)) return false;
                    t = Tr.ArithType(b.BinaryExpressionType, lt.IsNull ? rt : lt, rt.IsNull ? lt : rt);
                    if (t.Kind == TK.Bit) t = SqlType.Int;
                    if (Conv.IsNull(l) || Conv.IsNull(r)) { v = DBNull.Value; return true; }
                    try { v = Arith(b.BinaryExpressionType, l, r, t); return true; }
                    catch (OverflowException) { return false; }
                }
            default: return false;
        }
    }

    static object Arith(BinaryExpressionType op, object l, object r, SqlType t)
    {
        if (t.IsInteger)
        {
            long a = Conv.ToInteger(l), b = Conv.ToInteger(r);
            if (b == 0 && op is BinaryExpressionType.Divide or BinaryExpressionType.Modulo) throw new SqlError(8134, "Divide by zero error encountered.");
            long x = op switch
            {
                BinaryExpressionType.Add => checked(a + b), BinaryExpressionType.Subtract => checked(a - b),
                BinaryExpressionType.Multiply => checked(a * b), BinaryExpressionType.Divide => a / b, _ => a % b
            };
            if (t.Kind == TK.Int && x is > int.MaxValue or < int.MinValue) throw new SqlError(8115, "Arithmetic overflow error converting expression to data type int.");
            return Conv.To(x, t);
        }
        if (t.Kind is TK.Float or TK.Real)
        {
            double a = Convert.ToDouble(l is bool bl ? (bl ? 1 : 0) : l), b = Convert.ToDouble(r is bool br ? (br ? 1 : 0) : r);
            if (b == 0 && op is BinaryExpressionType.Divide or BinaryExpressionType.Modulo) throw new SqlError(8134, "Divide by zero error encountered.");
            // Modulo of float or real operands gives a value here; SQL Server rejects the %
            // operator with float or real operands.
            double x = op switch
            {
                BinaryExpressionType.Add => a + b, BinaryExpressionType.Subtract => a - b,
                BinaryExpressionType.Multiply => a * b, BinaryExpressionType.Divide => a / b, _ => a % b
            };
            return t.Kind == TK.Real ? (float)x : x;
        }
        decimal da = Conv.ToDecimal(l), db = Conv.ToDecimal(r);
        if (db == 0 && op is BinaryExpressionType.Divide or BinaryExpressionType.Modulo) throw new SqlError(8134, "Divide by zero error encountered.");
        decimal d = op switch
        {
            BinaryExpressionType.Add => da + db, BinaryExpressionType.Subtract => da - db,
            BinaryExpressionType.Multiply => da * db, BinaryExpressionType.Divide => da / db, _ => da % db
        };
        return Conv.SetScale(d, t.PS.s);
    }

    /// <summary>Three-valued result of a simple condition; false when the condition needs PostgreSQL.</summary>
    public static bool TryCond(Session s, BooleanExpression b, out bool? r)
    {
        r = null;
        switch (b)
        {
            case BooleanParenthesisExpression p: return TryCond(s, p.Expression, out r);
            case BooleanNotExpression n:
                if (!TryCond(s, n.Expression, out var x)) return false;
                r = x.HasValue ? !x.Value : null;
                return true;
            case BooleanBinaryExpression bb:
                {
                    if (!TryCond(s, bb.FirstExpression, out var a) || !TryCond(s, bb.SecondExpression, out var c)) return false;
                    if (bb.BinaryExpressionType == BooleanBinaryExpressionType.And)
                        r = a == false || c == false ? false : a == true && c == true ? true : null;
                    else
                        r = a == true || c == true ? true : a == false && c == false ? false : null;
                    return true;
                }
            case BooleanIsNullExpression isn:
                if (!TryEval(s, isn.Expression, out var v, out _)) return false;
                r = Conv.IsNull(v) != isn.IsNot;
                return true;
            case BooleanComparisonExpression c:
                {
                    if (!TryEval(s, c.FirstExpression, out var l, out var lt) || !TryEval(s, c.SecondExpression, out var rv, out var rt)) return false;
                    if (Conv.IsNull(l) || Conv.IsNull(rv)) return lt.IsNull || rt.IsNull || Same(lt, rt) || Mixed(lt, rt);
                    if (!Same(lt, rt))
                    {
                        if (!Mixed(lt, rt)) return false;
                        if (lt.IsString) l = Conv.To(l, rt); else rv = Conv.To(rv, lt);
                    }
                    int k = Conv.Compare(l, rv);
                    r = c.ComparisonType switch
                    {
                        BooleanComparisonType.Equals => k == 0, BooleanComparisonType.GreaterThan => k > 0, BooleanComparisonType.LessThan => k < 0,
                        BooleanComparisonType.GreaterThanOrEqualTo or BooleanComparisonType.NotLessThan => k >= 0,
                        BooleanComparisonType.LessThanOrEqualTo or BooleanComparisonType.NotGreaterThan => k <= 0,
                        _ => k != 0
                    };
                    return true;
                }
            default: return false;
        }
    }

    static bool Same(SqlType a, SqlType b) => (a.IsString && b.IsString) || (a.IsNumber && b.IsNumber) || (a.IsDate && b.IsDate);
    static bool Mixed(SqlType a, SqlType b) => (a.IsString && (b.IsNumber || b.IsDate)) || (b.IsString && (a.IsNumber || a.IsDate));
}
