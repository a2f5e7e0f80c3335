// Stand-in for SQL Server: one client session. It runs T-SQL batches: control of flow, variables, table
// variables, cursors, procedures and scalar functions here; queries and DML in PostgreSQL.
using IsolationLevel = System.Data.IsolationLevel;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using Npgsql;
using NpgsqlTypes;

namespace SqlServer;

/// <summary>Where results go: the TDS writer, or a script loader's console.</summary>
public interface ISink
{
    void Columns(List<OutCol> cols);
    void Row(List<OutCol> cols, object[] values);
    void Done(bool inProc, bool count, long rows, ushort curCmd);
    void Info(string message);
    void EnvChange(byte type, byte[] newValue, byte[] oldValue);
    bool Cancelled { get; }
}

public sealed class Var(SqlType type)
{
    public SqlType Type { get; } = type;
    public object Value = DBNull.Value;
}

sealed class Frame
{
    public readonly Dictionary<string, Var> Vars = new(StringComparer.OrdinalIgnoreCase);
    public readonly Dictionary<string, TableInfo> Tables = new(StringComparer.OrdinalIgnoreCase);
    public readonly Dictionary<TSqlFragment, Compiled> Cache = new(ReferenceEqualityComparer.Instance);
    public int Depth;
    public bool InProc;
    public object ReturnValue;
}

sealed class Cursor
{
    public QueryExpression Query;
    public List<object[]> Rows;
    public int Pos;
}

enum Flow { Next, Break, Continue, Return }

public sealed class Session : IDisposable
{
    public const ushort CmdSelect = 0xC1, CmdInsert = 0xC3, CmdDelete = 0xC4, CmdUpdate = 0xC5;
    public NpgsqlConnection Conn { get; }
    public string Database = "IntegracionContable";
    public int Spid { get; }
    NpgsqlTransaction tx;
    long txId;
    int tranCount;
    ISink Out;
    Frame F;
    readonly Dictionary<string, Cursor> cursors = new(StringComparer.OrdinalIgnoreCase);
    readonly List<string> tempTables = [];
    readonly Dictionary<string, TableInfo> hashTables = new(StringComparer.OrdinalIgnoreCase);
    int fetchStatus = -1, rowCount, errorNumber;
    string errorMessage;
    bool noCount;
    volatile NpgsqlCommand current;
    static int spids = 50;

    public Session(string pgConnString)
    {
        Conn = new NpgsqlConnection(pgConnString);
        Conn.Open();
        Spid = Interlocked.Increment(ref spids);
    }

    public void Dispose() => Conn.Dispose();
    public bool InTransaction => tx != null;
    public byte[] TxDescriptor => tx != null ? BitConverter.GetBytes(txId) : new byte[8];

    public void Attach(ISink sink) => Out = sink;
    public void Cancel() { try { current?.Cancel(); } catch { } }

    // ---------- transactions (TDS transaction-manager requests and T-SQL statements) ----------
    public void Begin(int isoLevel)
    {
        if (tx != null) { tranCount++; return; }
        // PostgreSQL runs READ UNCOMMITTED as READ COMMITTED, so the dirty reads SQL Server allows
        // at level 1 don't happen; snapshot (5) maps to RepeatableRead, PostgreSQL's snapshot
        // level.
        var level = isoLevel switch { 1 => IsolationLevel.ReadUncommitted, 3 => IsolationLevel.RepeatableRead, 4 => IsolationLevel.Serializable, 5 => IsolationLevel.RepeatableRead, _ => IsolationLevel.ReadCommitted };
        tx = Conn.BeginTransaction(level);
        txId++; tranCount = 1;
        Out?.EnvChange(8, BitConverter.GetBytes(txId), []);
    }

    public void Commit()
    {
        if (tx == null) throw new SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        if (--tranCount > 0) return;
        var id = BitConverter.GetBytes(txId);
        try { tx.Commit(); } catch (PostgresException e) { tx = null; throw Map(e); }
        finally { tx?.Dispose(); tx = null; }
        Out?.EnvChange(9, [], id);
    }

    public void Rollback()
    {
        if (tx == null) throw new SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        var id = BitConverter.GetBytes(txId);
        try { tx.Rollback(); } catch (Exception) { } finally { tx.Dispose(); tx = null; tranCount = 0; }
        Out?.EnvChange(10, [], id);
    }

    /// <summary>sp_reset_connection: a pooled connection starts clean.</summary>
    public void Reset()
    {
        if (tx != null) { try { tx.Rollback(); } catch { } tx.Dispose(); tx = null; tranCount = 0; }
        cursors.Clear(); hashTables.Clear(); noCount = false;
        using var cmd = new NpgsqlCommand("DISCARD TEMP", Conn);
        cmd.ExecuteNonQuery();
    }

    // ---------- batches ----------
    public static IList<TSqlStatement> Parse(string text)
    {
        var frag = new TSql160Parser(true).Parse(new StringReader(text), out var errs);
        // Every parse error is reported as number 102 with severity 15; SQL Server also uses other
        // numbers, such as 156 for a misplaced keyword.
        if (errs.Count > 0) throw new SqlError(errs[0].Number == 46010 ? 102 : 102, errs[0].Message, 15) { Line = errs[0].Line };
        return ((TSqlScript)frag).Batches.SelectMany(b => b.Statements).ToList();
    }

    /// <summary>Runs one batch; vars are sp_executesql's parameters. Errors end the batch and go to the sink.</summary>
    public void RunBatch(string text, ISink sink, Dictionary<string, Var> vars = null, bool inProc = false)
    {
        Out = sink;
        F = new Frame { InProc = inProc };
        if (vars != null) foreach (var v in vars) F.Vars[v.Key] = v.Value;
        var savepointTx = tx;
        try
        {
            var stmts = Parse(text);
            if (tx != null) tx.Save("__batch");
            Run(stmts);
        }
        catch (Exception ex)
        {
            var e = ex as SqlError ?? (ex is PostgresException pe ? Map(pe) : ex is OperationCanceledException or NpgsqlException { InnerException: TimeoutException } ? new SqlError(0, "Operation cancelled by user.") : new SqlError(50000, ex.Message));
            // On any error, all work the batch did inside the open transaction is undone back to
            // the savepoint; SQL Server by default (XACT_ABORT off) undoes only the failing
            // statement.
            if (tx != null && tx == savepointTx) try { tx.Rollback("__batch"); } catch (Exception) { }
            errorNumber = e.Number; errorMessage = e.Message;
            Console.Error.WriteLine($"error {e.Number} (line {e.Line}): {e.Message}\n  in batch: {(text.Length > 3000 ? text[..3000] + "..." : text)}");
            throw e;
        }
        finally
        {
            DropTemp();
            Out = sink;
        }
    }

    void DropTemp()
    {
        if (tempTables.Count == 0) return;
        try
        {
            using var cmd = new NpgsqlCommand("DROP TABLE IF EXISTS " + string.Join(", ", tempTables), Conn);
            cmd.ExecuteNonQuery();
        }
        catch (Exception) { }
        tempTables.Clear();
    }

    Flow Run(IList<TSqlStatement> list)
    {
        foreach (var st in list)
        {
            var f = Run(st);
            if (f != Flow.Next) return f;
        }
        return Flow.Next;
    }

    Flow Run(TSqlStatement st)
    {
        if (Out.Cancelled) throw new OperationCanceledException();
        try { return Step(st); }
        catch (SqlError e) when (e.Line == 1 && st.StartLine > 1) { e.Line = st.StartLine; throw; }
        catch (PostgresException pe) { var e = Map(pe); e.Line = st.StartLine; throw e; }
    }

    Flow Step(TSqlStatement st)
    {
        switch (st)
        {
            case BeginEndBlockStatement b: return Run(b.StatementList.Statements);
            case IfStatement i:
                if (Cond(i.Predicate)) return Run(i.ThenStatement);
                return i.ElseStatement != null ? Run(i.ElseStatement) : Flow.Next;
            case WhileStatement w:
                while (Cond(w.Predicate))
                {
                    var f = Run(w.Statement);
                    if (f == Flow.Break) break;
                    if (f == Flow.Return) return f;
                }
                return Flow.Next;
            case BreakStatement: return Flow.Break;
            case ContinueStatement: return Flow.Continue;
            case ReturnStatement r:
                F.ReturnValue = r.Expression != null ? Eval(r.Expression, out _) : 0;
                return Flow.Return;
            case DeclareVariableStatement d:
                foreach (var el in d.Declarations)
                {
                    // A second DECLARE of a name already in the frame keeps the variable and only
                    // assigns the new value; SQL Server rejects such a batch with error 134.
                    if (!F.Vars.ContainsKey(el.VariableName.Value)) F.Vars[el.VariableName.Value] = new Var(SqlType.From(el.DataType));
                    if (el.Value != null) SetVar(el.VariableName.Value, Eval(el.Value, out _));
                }
                return Flow.Next;
            case DeclareTableVariableStatement dt: DeclareTable(dt.Body.VariableName.Value, dt.Body.Definition); return Flow.Next;
            case SetVariableStatement sv:
                {
                    if (sv.CursorDefinition != null) throw new SqlError(50000, "cursor variables are not supported by the stand-in");
                    var v = Var(sv.Variable.Name);
                    object val;
                    if (sv.AssignmentKind == AssignmentKind.Equals) val = Eval(sv.Expression, out _);
                    else
                    {
                        var c = Cached(sv, () => { var tr = new Tr(this); return tr.Select1(tr.Arith(BinOpOf(sv.AssignmentKind), tr.VarE(sv.Variable.Name), tr.X(sv.Expression, new Scope(null)))); });
                        val = Rows(c)[0][0];
                    }
                    v.Value = Conv.To(val, v.Type);
                    rowCount = 1;
                    return Flow.Next;
                }
            case SelectStatement sel: Select(sel); return Flow.Next;
            case InsertStatement ins: Dml(ins, () => new Tr(this).Insert(ins.InsertSpecification), CmdInsert); return Flow.Next;
            case UpdateStatement up: Dml(up, () => new Tr(this).Update(up.UpdateSpecification), CmdUpdate); return Flow.Next;
            case DeleteStatement del: Dml(del, () => new Tr(this).Delete(del.DeleteSpecification), CmdDelete); return Flow.Next;
            case DeclareCursorStatement dc:
                {
                    var name = dc.Name.Value;
                    if (cursors.ContainsKey(name)) throw new SqlError(16915, $"A cursor with the name '{name}' already exists.");
                    cursors[name] = new Cursor { Query = dc.CursorDefinition.Select.QueryExpression };
                    return Flow.Next;
                }
            case OpenCursorStatement oc:
                {
                    var c = CursorOf(oc.Cursor);
                    if (c.Rows != null) throw new SqlError(16905, "The cursor is already open.");
                    var comp = Cached(c.Query, () => new Tr(this).Query(c.Query));
                    // Every row is read when the cursor opens, so it acts as a STATIC cursor and
                    // doesn't see later changes to the rows, unlike SQL Server's default dynamic
                    // cursor.
                    c.Rows = Rows(comp, true); c.Pos = 0;
                    rowCount = c.Rows.Count;
                    return Flow.Next;
                }
            case FetchCursorStatement fc: Fetch(fc); return Flow.Next;
            case CloseCursorStatement cc:
                {
                    var c = CursorOf(cc.Cursor);
                    if (c.Rows == null) throw new SqlError(16917, "Cursor is not open.");
                    c.Rows = null;
                    return Flow.Next;
                }
            case DeallocateCursorStatement dc: CursorOf(dc.Cursor); cursors.Remove(dc.Cursor.Name.Value); return Flow.Next;
            case ExecuteStatement ex: Execute(ex); return Flow.Next;
            case CreateTableStatement ct: CreateTable(ct); return Flow.Next;
            case DropTableStatement dt: DropTables(dt); return Flow.Next;
            case CreateIndexStatement ci: CreateIndex(ci); return Flow.Next;
            case ProcedureStatementBody p:
                DefineModule(p.ProcedureReference.Name.BaseIdentifier.Value, "P", p, p is not CreateProcedureStatement || p is CreateOrAlterProcedureStatement);
                return Flow.Next;
            case FunctionStatementBody fn:
                if (fn.ReturnType is not (ScalarFunctionReturnType or TableValuedFunctionReturnType)) throw new SqlError(50000, "only scalar and multi-statement table-valued functions are supported by the stand-in");
                DefineModule(fn.Name.BaseIdentifier.Value, "FN", fn, fn is not CreateFunctionStatement || fn is CreateOrAlterFunctionStatement);
                return Flow.Next;
            case DropProcedureStatement or DropFunctionStatement:
                foreach (var o in ((DropObjectsStatement)st).Objects)
                {
                    if (Catalog.GetModule(o.BaseIdentifier.Value) == null && !((DropObjectsStatement)st).IsIfExists) throw new SqlError(3701, $"Cannot drop the object '{o.BaseIdentifier.Value}', because it does not exist or you do not have permission.");
                    Catalog.Drop(Conn, tx, o.BaseIdentifier.Value);
                }
                return Flow.Next;
            case PredicateSetStatement ps:
                // Only NOCOUNT takes effect; other SET options such as ANSI_NULLS or XACT_ABORT
                // are accepted and ignored.
                if (ps.Options.HasFlag(SetOptions.NoCount)) noCount = ps.IsOn;
                return Flow.Next;
            // These are accepted and do nothing; in SQL Server they change session settings, the
            // isolation level of later transactions, the current database and explicit identity
            // inserts.
            case SetCommandStatement or SetTransactionIsolationLevelStatement or UseStatement or SetIdentityInsertStatement: return Flow.Next;
            case PrintStatement pr: Out.Info(Conv.ToText(Eval(pr.Expression, out _) ?? "")); return Flow.Next;
            case RaiseErrorStatement re:
                {
                    // The message is used as given: substitution arguments are not applied, and a
                    // number as first argument is printed as text rather than looked up as a
                    // message id as SQL Server does.
                    var msg = Conv.ToText(Eval(re.FirstParameter, out _));
                    var sev = (byte)Conv.ToInteger(Eval(re.SecondParameter, out _));
                    if (sev < 11) { Out.Info(msg); return Flow.Next; }
                    throw new SqlError(50000, msg, sev);
                }
            case ThrowStatement th:
                if (th.ErrorNumber == null) throw new SqlError(errorNumber, errorMessage ?? "");
                throw new SqlError((int)Conv.ToInteger(Eval(th.ErrorNumber, out _)), Conv.ToText(Eval(th.Message, out _)));
            case TryCatchStatement tc:
                {
                    try { return Run(tc.TryStatements.Statements); }
                    catch (SqlError e)
                    {
                        errorNumber = e.Number; errorMessage = e.Message;
                        return Run(tc.CatchStatements.Statements);
                    }
                }
            case BeginTransactionStatement: Begin(2); return Flow.Next;
            case CommitTransactionStatement: Commit(); return Flow.Next;
            case RollbackTransactionStatement: Rollback(); return Flow.Next;
            // SAVE TRANSACTION sets no savepoint, and ROLLBACK TRANSACTION with a savepoint name
            // rolls back the whole transaction; in SQL Server it undoes only the work after the
            // savepoint.
            case SaveTransactionStatement: return Flow.Next;
            default: throw new SqlError(50000, $"statement {st.GetType().Name} is not supported by the stand-in");
        }
    }

    static BinaryExpressionType BinOpOf(AssignmentKind k) => k switch
    {
        AssignmentKind.AddEquals => BinaryExpressionType.Add, AssignmentKind.SubtractEquals => BinaryExpressionType.Subtract,
        AssignmentKind.MultiplyEquals => BinaryExpressionType.Multiply, AssignmentKind.DivideEquals => BinaryExpressionType.Divide,
        _ => BinaryExpressionType.Modulo
    };

    Compiled Cached(TSqlFragment key, Func<Compiled> make)
    {
        if (!F.Cache.TryGetValue(key, out var c)) F.Cache[key] = c = make();
        return c;
    }

    // ---------- variables and expressions ----------
    public Var Var(string name) => F.Vars.TryGetValue(name, out var v) ? v : throw new SqlError(137, $"Must declare the scalar variable \"{name}\".");

    void SetVar(string name, object value) { var v = Var(name); v.Value = Conv.To(value, v.Type); }

    public (SqlType, Func<object>) Global(string name) => name switch
    {
        "@@FETCH_STATUS" => (SqlType.Int, () => fetchStatus),
        "@@ROWCOUNT" => (SqlType.Int, () => rowCount),
        "@@TRANCOUNT" => (SqlType.Int, () => tx != null ? Math.Max(tranCount, 1) : 0),
        "@@ERROR" => (SqlType.Int, () => errorNumber),
        "ERROR_MESSAGE" => (new SqlType(TK.NVarChar, 4000), () => (object)errorMessage ?? DBNull.Value),
        "@@SPID" => (SqlType.SmallInt, () => (short)Spid),
        "@@IDENTITY" => (SqlType.Dec(38, 0), () => DBNull.Value),
        "@@DATEFIRST" => (SqlType.TinyInt, () => (byte)1),
        "@@LANGUAGE" => (new SqlType(TK.NVarChar, 128), () => "Español"),
        "@@SERVERNAME" => (new SqlType(TK.NVarChar, 128), () => "localhost"),
        "@@VERSION" => (new SqlType(TK.NVarChar, 300), () => "Microsoft SQL Server stand-in on PostgreSQL"),
        _ => throw new SqlError(50000, $"{name} is not supported by the stand-in")
    };

    public object Eval(ScalarExpression e, out SqlType t)
    {
        if (Local.TryEval(this, e, out var v, out t)) return v;
        var tr = new Tr(this);
        var c = Cached(e, () => tr.Scalars([e]));
        t = c.Columns[0].Type;
        return Rows(c)[0][0];
    }

    bool Cond(BooleanExpression b)
    {
        if (Local.TryCond(this, b, out var r)) return r == true;
        var c = Cached(b, () => new Tr(this).Condition(b));
        var v = Rows(c, false, true)[0][0];
        return v is bool x && x;
    }

    // ---------- running translated SQL ----------
    NpgsqlCommand Command(Compiled c)
    {
        var cmd = new NpgsqlCommand(c.Sql, Conn) { CommandTimeout = 0 };
        foreach (var s in c.Slots) cmd.Parameters.Add(Param(s.Type, s.Eval()));
        return cmd;
    }

    static NpgsqlParameter Param(SqlType t, object v)
    {
        var p = new NpgsqlParameter();
        (p.NpgsqlDbType, var val) = t.Kind switch
        {
            TK.Bit or TK.TinyInt or TK.SmallInt => (NpgsqlDbType.Smallint, Conv.IsNull(v) ? v : (short)Conv.ToInteger(v)),
            TK.Int or TK.Null => (NpgsqlDbType.Integer, Conv.IsNull(v) ? v : (int)Conv.ToInteger(v)),
            TK.BigInt => (NpgsqlDbType.Bigint, Conv.IsNull(v) ? v : Conv.ToInteger(v)),
            TK.Decimal or TK.Money => (NpgsqlDbType.Numeric, Conv.IsNull(v) ? v : Conv.ToDecimal(v)),
            TK.Float => (NpgsqlDbType.Double, Conv.IsNull(v) ? v : Convert.ToDouble(v)),
            TK.Real => (NpgsqlDbType.Real, Conv.IsNull(v) ? v : Convert.ToSingle(v)),
            TK.DateTime or TK.SmallDateTime => (NpgsqlDbType.Timestamp, Conv.IsNull(v) ? v : DateTime.SpecifyKind(Conv.ToDateTime(v), DateTimeKind.Unspecified)),
            TK.Date => (NpgsqlDbType.Date, Conv.IsNull(v) ? v : Conv.ToDateTime(v).Date),
            _ => (NpgsqlDbType.Text, Conv.IsNull(v) ? v : Conv.ToText(v))
        };
        p.Value = Conv.IsNull(val) ? DBNull.Value : val;
        return p;
    }

    List<object[]> Rows(Compiled c, bool typed = false, bool raw = false)
    {
        using var cmd = Command(c);
        current = cmd;
        try
        {
            using var r = cmd.ExecuteReader();
            var rows = new List<object[]>();
            while (r.Read())
            {
                if (Out.Cancelled) throw new OperationCanceledException();
                var row = new object[r.FieldCount];
                for (int i = 0; i < row.Length; i++)
                    row[i] = raw ? r.GetValue(i) : OutValue(r.GetValue(i), c.Columns[i].Type);
                rows.Add(row);
            }
            return rows;
        }
        finally { current = null; }
    }

    /// <summary>A value from PostgreSQL in the form the T-SQL type has (text keeps its length).</summary>
    public static object OutValue(object v, SqlType t)
    {
        if (Conv.IsNull(v)) return DBNull.Value;
        if (t.IsString) return v as string ?? Conv.ToText(v);
        if (t.Kind is TK.Decimal or TK.Money) return Conv.SetScale(Conv.ToDecimal(v), t.PS.s);
        return Conv.To(v, t);
    }

    int NonQuery(Compiled c)
    {
        using var cmd = Command(c);
        current = cmd;
        try { return cmd.ExecuteNonQuery(); } finally { current = null; }
    }

    void Dml(TSqlStatement st, Func<Compiled> make, ushort cmd)
    {
        var c = Cached(st, make);
        rowCount = NonQuery(c);
        if (!noCount) Out.Done(F.InProc, true, rowCount, cmd);
    }

    void Select(SelectStatement sel)
    {
        if (sel.Into != null) throw new SqlError(50000, "SELECT INTO is not supported by the stand-in");
        var c = Cached(sel, () => new Tr(this).Query(sel.QueryExpression));
        var spec = First(sel.QueryExpression);
        if (spec != null && spec.SelectElements.Count > 0 && spec.SelectElements[0] is SelectSetVariable)
        {
            var rows = Rows(c);
            if (rows.Count > 0)
                for (int i = 0; i < spec.SelectElements.Count; i++)
                    SetVar(((SelectSetVariable)spec.SelectElements[i]).Variable.Name, rows[^1][i]);
            rowCount = rows.Count;
            return;
        }
        using var cmd = Command(c);
        current = cmd;
        try
        {
            using var r = cmd.ExecuteReader();
            Out.Columns(c.Columns);
            long n = 0;
            var row = new object[c.Columns.Count];
            while (r.Read())
            {
                if (Out.Cancelled) throw new OperationCanceledException();
                for (int i = 0; i < row.Length; i++) row[i] = OutValue(r.GetValue(i), c.Columns[i].Type);
                Out.Row(c.Columns, row);
                n++;
            }
            rowCount = (int)n;
            Out.Done(F.InProc, !noCount, n, CmdSelect);
        }
        finally { current = null; }
    }

    static QuerySpecification First(QueryExpression q) => q switch
    {
        QuerySpecification s => s,
        BinaryQueryExpression b => First(b.FirstQueryExpression),
        QueryParenthesisExpression p => First(p.QueryExpression),
        _ => null
    };

    // ---------- cursors ----------
    Cursor CursorOf(CursorId id)
    {
        var name = id.Name.Value;
        return cursors.TryGetValue(name, out var c) ? c : throw new SqlError(16916, $"A cursor with the name '{name}' does not exist.");
    }

    void Fetch(FetchCursorStatement fc)
    {
        var c = CursorOf(fc.Cursor);
        if (c.Rows == null) throw new SqlError(16917, "Cursor is not open.");
        var o = fc.FetchType?.Orientation ?? FetchOrientation.Next;
        // PRIOR, LAST, ABSOLUTE and RELATIVE work on any cursor here; SQL Server refuses them on a
        // cursor declared without SCROLL, which is forward-only.
        int pos = o switch
        {
            FetchOrientation.First => 0, FetchOrientation.Last => c.Rows.Count - 1, FetchOrientation.Prior => c.Pos - 2,
            FetchOrientation.Absolute => (int)Conv.ToInteger(Eval(fc.FetchType.RowOffset, out _)) - 1,
            FetchOrientation.Relative => c.Pos - 1 + (int)Conv.ToInteger(Eval(fc.FetchType.RowOffset, out _)),
            _ => c.Pos
        };
        if (pos < 0 || pos >= c.Rows.Count)
        {
            fetchStatus = -1; rowCount = 0;
            c.Pos = pos < 0 ? 0 : c.Rows.Count + 1;
            return;
        }
        var row = c.Rows[pos];
        c.Pos = pos + 1;
        if (fc.IntoVariables.Count > 0)
        {
            if (fc.IntoVariables.Count != row.Length) throw new SqlError(16924, "Cursorfetch: The number of variables declared in the INTO list must match that of selected columns.");
            for (int i = 0; i < row.Length; i++) SetVar(fc.IntoVariables[i].Name, row[i]);
        }
        else
        {
            var cols = F.Cache[c.Query].Columns;
            Out.Columns(cols); Out.Row(cols, row); Out.Done(F.InProc, true, 1, CmdSelect);
        }
        fetchStatus = 0; rowCount = 1;
    }

    // ---------- tables ----------
    public TableInfo FindTable(string name) => name.StartsWith('#') ? hashTables.GetValueOrDefault(name) : Catalog.Table(name);

    public TableInfo TableVar(string name)
    {
        if (F.Tables.TryGetValue(name, out var t)) return t;
        throw new SqlError(1087, $"Must declare the table variable \"{name}\".");
    }

    List<ColumnInfo> ColumnsOf(TableDefinition def, out string ddl)
    {
        var cols = new List<ColumnInfo>(); var parts = new List<string>();
        var pk = new List<string>();
        foreach (var cd in def.ColumnDefinitions)
        {
            var t = SqlType.From(cd.DataType);
            var ci = new ColumnInfo(cd.ColumnIdentifier.Value, t, cd.IdentityOptions != null);
            cols.Add(ci);
            var s = $"{ci.Pg} {t.Pg}";
            if (cd.IdentityOptions != null)
            {
                var seed = cd.IdentityOptions.IdentitySeed != null ? Conv.ToInteger(Eval(cd.IdentityOptions.IdentitySeed, out _)) : 1;
                var inc = cd.IdentityOptions.IdentityIncrement != null ? Conv.ToInteger(Eval(cd.IdentityOptions.IdentityIncrement, out _)) : 1;
                s += $" GENERATED BY DEFAULT AS IDENTITY (START WITH {seed} INCREMENT BY {inc})";
            }
            foreach (var c in cd.Constraints)
                switch (c)
                {
                    case NullableConstraintDefinition n: if (!n.Nullable) s += " NOT NULL"; break;
                    case UniqueConstraintDefinition u: if (u.IsPrimaryKey) pk.Add(ci.Pg); else s += " UNIQUE"; break;
                }
            if (cd.DefaultConstraint != null)
            {
                var tr = new Tr(this);
                var e = tr.X(cd.DefaultConstraint.Expression, new Scope(null));
                s += " DEFAULT " + tr.Assign(e, t);
            }
            parts.Add(s);
        }
        foreach (var c in def.TableConstraints)
            if (c is UniqueConstraintDefinition u)
            {
                var list = string.Join(", ", u.Columns.Select(x => Tr.Q(x.Column.MultiPartIdentifier.Identifiers[^1].Value)));
                if (u.IsPrimaryKey) pk.Add(list); else parts.Add($"UNIQUE ({list})");
            }
        if (pk.Count > 0) parts.Add($"PRIMARY KEY ({string.Join(", ", pk)})");
        ddl = "(" + string.Join(", ", parts) + ")";
        return cols;
    }

    void DeclareTable(string name, TableDefinition def)
    {
        if (F.Tables.ContainsKey(name)) return;
        var pg = TableVariable(F.Depth, name);
        var cols = ColumnsOf(def, out var ddl);
        Exec($"DROP TABLE IF EXISTS {pg}");
        // A PostgreSQL temporary table takes part in the transaction, so a ROLLBACK undoes its
        // rows (and its creation, when inside the transaction); SQL Server table variables keep
        // their rows through a rollback.
        Exec($"CREATE TEMP TABLE {pg} {ddl}");
        tempTables.Add(pg);
        F.Tables[name] = new TableInfo(name, pg, cols);
    }

    /// <summary>PostgreSQL name of a table variable declared at that frame depth.</summary>
    static string TableVariable(int depth, string name) => Tr.Q($"tv{depth}_{name.TrimStart('@')}");

    void Exec(string sql)
    {
        using var cmd = new NpgsqlCommand(sql, Conn);
        cmd.ExecuteNonQuery();
    }

    void CreateTable(CreateTableStatement ct)
    {
        var name = ct.SchemaObjectName.BaseIdentifier.Value;
        var cols = ColumnsOf(ct.Definition, out var ddl);
        if (name.StartsWith('#'))
        {
            // The temporary table lasts until it is dropped or the connection is reset, also when
            // created in a procedure; SQL Server drops a #table made in a procedure when that
            // procedure ends.
            var pg = Tr.Q("tmp_" + name.TrimStart('#'));
            Exec($"CREATE TEMP TABLE {pg} {ddl}");
            hashTables[name] = new TableInfo(name, pg, cols);
            return;
        }
        if (Catalog.Table(name) != null) throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
        var t = new TableInfo(name, Tr.Q(name), cols);
        InTx(local =>
        {
            using (var cmd = new NpgsqlCommand($"CREATE TABLE {t.Pg} {ddl}", Conn)) cmd.ExecuteNonQuery();
            Catalog.AddTable(Conn, tx ?? local, t);
        });
    }

    void DropTables(DropTableStatement dt)
    {
        foreach (var o in dt.Objects)
        {
            var name = o.BaseIdentifier.Value;
            var t = FindTable(name);
            if (t == null) { if (dt.IsIfExists) continue; throw new SqlError(3701, $"Cannot drop the table '{name}', because it does not exist or you do not have permission."); }
            if (name.StartsWith('#')) { Exec($"DROP TABLE {t.Pg}"); hashTables.Remove(name); continue; }
            InTx(local => { Exec($"DROP TABLE {t.Pg}"); Catalog.Drop(Conn, tx ?? local, name); });
        }
    }

    void CreateIndex(CreateIndexStatement ci)
    {
        var t = FindTable(ci.OnName.BaseIdentifier.Value) ?? throw new SqlError(208, $"Invalid object name '{ci.OnName.BaseIdentifier.Value}'.");
        // The index name in the statement is not used; PostgreSQL chooses the name, and options
        // such as CLUSTERED or INCLUDE columns are ignored.
        Exec($"CREATE {(ci.Unique ? "UNIQUE " : "")}INDEX ON {t.Pg} ({string.Join(", ", ci.Columns.Select(c => Tr.Q(c.Column.MultiPartIdentifier.Identifiers[^1].Value)))})");
    }

    void DefineModule(string name, string type, TSqlStatement def, bool replace)
    {
        var text = Text(def);
        InTx(local => Catalog.AddModule(Conn, tx ?? local, name, type, text, replace));
    }

    static string Text(TSqlFragment f) => string.Concat(f.ScriptTokenStream.Skip(f.FirstTokenIndex).Take(f.LastTokenIndex - f.FirstTokenIndex + 1).Select(t => t.Text));

    void InTx(Action<NpgsqlTransaction> work)
    {
        if (tx != null) { work(null); return; }
        using var local = Conn.BeginTransaction();
        work(local);
        local.Commit();
    }

    // ---------- procedures and functions ----------
    public Module UserFunction(string name)
    {
        var m = Catalog.GetModule(name);
        return m != null && m.Type == "FN" ? m : throw new SqlError(4121, $"Cannot find either column \"dbo\" or the user-defined function or aggregate \"dbo.{name}\", or the name is ambiguous.");
    }

    /// <summary>Runs a function; a table-valued one leaves its rows in the temporary table that FunctionTable names.</summary>
    public object CallFunction(Module m, IList<ScalarExpression> args)
    {
        var values = args.Select(a => Eval(a, out _)).ToList();
        var f = Enter(m, values.Select(v => ((string)null, v, false)).ToList(), out var _);
        var saved = F; F = f;
        try
        {
            if (ReturnTable(m) is { } t) DeclareTable(t.VariableName.Value, t.Definition);
            Run(m.Body.Statements);
        }
        finally { F = saved; }
        return ((FunctionStatementBody)m.Def).ReturnType is ScalarFunctionReturnType s ? Conv.To(f.ReturnValue, SqlType.From(s.DataType)) : 0;
    }

    static DeclareTableVariableBody ReturnTable(Module m) => (((FunctionStatementBody)m.Def).ReturnType as TableValuedFunctionReturnType)?.DeclareTableVariableBody;

    /// <summary>A multi-statement table-valued function read in FROM: its RETURNS table as the call declares it, one frame down.</summary>
    public TableInfo FunctionTable(Module m)
    {
        var t = ReturnTable(m);
        return new TableInfo(m.Name, TableVariable(F.Depth + 1, t.VariableName.Value), ColumnsOf(t.Definition, out _));
    }

    Frame Enter(Module m, List<(string name, object value, bool isDefault)> args, out List<ProcedureParameter> ps)
    {
        var f = new Frame { Depth = F.Depth + 1, InProc = true };
        ps = m.Parameters.ToList();
        var given = new object[ps.Count]; var has = new bool[ps.Count];
        int pos = 0;
        foreach (var (name, value, isDefault) in args)
        {
            int i = name == null ? pos++ : ps.FindIndex(p => p.VariableName.Value.Equals(name, StringComparison.OrdinalIgnoreCase));
            if (i < 0 || i >= ps.Count) throw new SqlError(8144, $"Procedure or function {m.Name} has too many arguments specified.");
            if (!isDefault) { given[i] = value; has[i] = true; }
        }
        for (int i = 0; i < ps.Count; i++)
        {
            var p = ps[i];
            var v = new Var(SqlType.From(p.DataType));
            if (has[i]) v.Value = Conv.To(given[i], v.Type);
            else if (p.Value != null) v.Value = Conv.To(Eval(p.Value, out _), v.Type);
            else throw new SqlError(201, $"Procedure or function '{m.Name}' expects parameter '{p.VariableName.Value}', which was not supplied.");
            f.Vars[p.VariableName.Value] = v;
        }
        return f;
    }

    void Execute(ExecuteStatement ex)
    {
        var spec = ex.ExecuteSpecification;
        if (spec.ExecutableEntity is ExecutableStringList sl)
        {
            var text = string.Concat(sl.Strings.Select(s => Conv.ToText(Eval(s, out _))));
            var saved = F;
            F = new Frame { Depth = F.Depth + 1, InProc = F.InProc };
            try { Run(Parse(text)); } finally { F = saved; }
            return;
        }
        var pr = (ExecutableProcedureReference)spec.ExecutableEntity;
        var name = pr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value;
        var args = new List<(string, object, bool)>();
        var outs = new List<(string param, string var)>();
        int pos = 0;
        var m = Catalog.GetModule(name);
        if (m == null || m.Type != "P") throw new SqlError(2812, $"Could not find stored procedure '{name}'.");
        foreach (var a in pr.Parameters)
        {
            var pname = a.Variable?.Name;
            bool def = a.ParameterValue is DefaultLiteral;
            args.Add((pname, def ? null : Eval(a.ParameterValue, out _), def));
            if (a.IsOutput && a.ParameterValue is VariableReference vr)
                outs.Add((pname ?? (pos < m.Parameters.Count ? m.Parameters[pos].VariableName.Value : null), vr.Name));
            pos++;
        }
        var rv = CallProc(m, args, out var frame);
        foreach (var (p, v) in outs) if (p != null && frame.Vars.TryGetValue(p, out var pv)) SetVar(v, pv.Value);
        if (spec.Variable != null) SetVar(spec.Variable.Name, rv);
    }

    /// <summary>Runs a stored procedure; returns its RETURN value (0 by default).</summary>
    int CallProc(Module m, List<(string, object, bool)> args, out Frame frame)
    {
        frame = Enter(m, args, out _);
        var saved = F; F = frame;
        try { Run(m.Body.Statements); }
        finally { F = saved; }
        return frame.ReturnValue == null || Conv.IsNull(frame.ReturnValue) ? 0 : (int)Conv.ToInteger(frame.ReturnValue);
    }

    /// <summary>An RPC call of a stored procedure by name (CommandType.StoredProcedure).</summary>
    public (int rv, List<(string name, Var v)> outputs) RunProc(string name, List<(string name, object value, bool output)> args, ISink sink)
    {
        Out = sink;
        F = new Frame();
        var savepointTx = tx;
        try
        {
            var m = Catalog.GetModule(name);
            if (m == null || m.Type != "P") throw new SqlError(2812, $"Could not find stored procedure '{name}'.");
            if (tx != null) tx.Save("__batch");
            int rv = CallProc(m, args.Select(a => (a.name, a.value, false)).ToList(), out var frame);
            var outs = args.Where(a => a.output && a.name != null && frame.Vars.ContainsKey(a.name)).Select(a => (a.name, frame.Vars[a.name])).ToList();
            return (rv, outs);
        }
        catch (Exception ex)
        {
            var e = ex as SqlError ?? (ex is PostgresException pe ? Map(pe) : new SqlError(50000, ex.Message));
            if (tx != null && tx == savepointTx) try { tx.Rollback("__batch"); } catch (Exception) { }
            throw e;
        }
        finally { DropTemp(); }
    }

    // ---------- errors ----------
    public static SqlError Map(PostgresException e) => e.SqlState switch
    {
        "23505" => new SqlError(2627, $"Violation of PRIMARY KEY constraint '{e.ConstraintName}'. Cannot insert duplicate key in object 'dbo.{e.TableName?.ToUpperInvariant()}'. {e.Detail}", 14),
        "23502" => new SqlError(515, $"Cannot insert the value NULL into column '{e.ColumnName?.ToUpperInvariant()}', table '{e.TableName?.ToUpperInvariant()}'; column does not allow nulls. INSERT fails."),
        "22012" => new SqlError(8134, "Divide by zero error encountered."),
        "22003" => new SqlError(8115, "Arithmetic overflow error converting expression to data type numeric."),
        "22001" => new SqlError(8152, "String or binary data would be truncated."),
        "21000" => new SqlError(512, "Subquery returned more than 1 value. This is not permitted when the subquery follows =, !=, <, <= , >, >= or when the subquery is used as an expression."),
        "22007" => new SqlError(241, e.MessageText),
        "22008" => new SqlError(242, e.MessageText),
        "22018" => new SqlError(8114, e.MessageText),
        "40001" => new SqlError(3960, "Snapshot isolation transaction aborted due to update conflict. " + e.MessageText, 16),
        "40P01" => new SqlError(1205, "Transaction was deadlocked on lock resources with another process and has been chosen as the deadlock victim. Rerun the transaction.", 13),
        "57014" => new SqlError(0, "Operation cancelled by user."),
        "42P01" => new SqlError(208, "Invalid object name: " + e.MessageText),
        _ => new SqlError(50000, e.MessageText)
    };
}
