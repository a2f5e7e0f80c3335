// Stand-in for SQL Server: its catalog of tables (with their T-SQL column types), procedures and
// functions, kept in PostgreSQL (schema tsql) and cached here.
using System.Collections.Concurrent;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using Npgsql;

namespace SqlServer;

public sealed class ColumnInfo(string name, SqlType type, bool identity = false)
{
    public string Name { get; } = name;
    public SqlType Type { get; } = type;
    public bool Identity { get; } = identity;
    public string Pg => Tr.Q(Name);
}

public sealed class TableInfo(string name, string pg, List<ColumnInfo> columns)
{
    public string Name { get; } = name;
    public string Pg { get; } = pg;
    public List<ColumnInfo> Columns { get; } = columns;
    public ColumnInfo Find(string col) => Columns.Find(c => c.Name.Equals(col, StringComparison.OrdinalIgnoreCase));
}

/// <summary>A stored procedure or scalar function: its parsed CREATE statement.</summary>
public sealed class Module(string name, string type, TSqlStatement def)
{
    public string Name { get; } = name;
    public string Type { get; } = type;
    public TSqlStatement Def { get; } = def;
    public IList<ProcedureParameter> Parameters => ((ProcedureStatementBodyBase)Def).Parameters;
    public StatementList Body => ((ProcedureStatementBodyBase)Def).StatementList;
}

public static class Catalog
{
    static readonly ConcurrentDictionary<string, TableInfo> Tables = new(StringComparer.OrdinalIgnoreCase);
    static readonly ConcurrentDictionary<string, Module> Modules = new(StringComparer.OrdinalIgnoreCase);

    public static void Load(NpgsqlConnection c)
    {
        Tables.Clear(); Modules.Clear();
        var objs = new List<(int id, string name, string type, string def)>();
        using (var cmd = new NpgsqlCommand("SELECT id, name, type, definition FROM tsql.objects ORDER BY id", c))
        using (var r = cmd.ExecuteReader())
            while (r.Read()) objs.Add((r.GetInt32(0), r.GetString(1), r.GetString(2).Trim(), r.IsDBNull(3) ? null : r.GetString(3)));
        var cols = new Dictionary<int, List<ColumnInfo>>();
        using (var cmd = new NpgsqlCommand("SELECT object_id, name, type, is_identity FROM tsql.columns ORDER BY object_id, ord", c))
        using (var r = cmd.ExecuteReader())
            while (r.Read())
            {
                if (!cols.TryGetValue(r.GetInt32(0), out var l)) cols[r.GetInt32(0)] = l = [];
                l.Add(new ColumnInfo(r.GetString(1), SqlType.Parse(r.GetString(2)), r.GetBoolean(3)));
            }
        foreach (var o in objs)
        {
            if (o.type is "U" or "V") Tables[o.name] = new TableInfo(o.name, Tr.Q(o.name), cols.GetValueOrDefault(o.id, []));
            else if (o.def != null) { var m = ParseModule(o.name, o.type, o.def); if (m != null) Modules[o.name] = m; }
        }
        // sysobjects here is a table of six columns read from public.sysobjects; SQL Server's
        // sysobjects also has further columns, such as parent_obj and status.
        Tables["sysobjects"] = new TableInfo("sysobjects", "public.sysobjects",
            [new("name", new SqlType(TK.NVarChar, 128)), new("id", SqlType.Int), new("xtype", new SqlType(TK.Char, 2)),
             new("type", new SqlType(TK.Char, 2)), new("uid", SqlType.SmallInt), new("crdate", SqlType.DateTime)]);
    }

    static Module ParseModule(string name, string type, string def)
    {
        var frag = new TSql160Parser(true).Parse(new StringReader(def), out var errs);
        if (errs.Count > 0 || frag is not TSqlScript s || s.Batches.Count == 0) return null;
        return new Module(name, type, s.Batches[0].Statements[0]);
    }

    public static TableInfo Table(string name) => Tables.GetValueOrDefault(name);
    public static Module GetModule(string name) => Modules.GetValueOrDefault(name);

    public static void AddTable(NpgsqlConnection c, NpgsqlTransaction tx, TableInfo t)
    {
        using var cmd = new NpgsqlCommand("INSERT INTO tsql.objects(name, type) VALUES ($1, 'U') RETURNING id", c, tx);
        cmd.Parameters.Add(new NpgsqlParameter { Value = t.Name });
        int id = (int)cmd.ExecuteScalar();
        int ord = 0;
        foreach (var col in t.Columns)
        {
            using var ci = new NpgsqlCommand("INSERT INTO tsql.columns VALUES ($1, $2, $3, $4, $5)", c, tx);
            ci.Parameters.Add(new NpgsqlParameter { Value = id });
            ci.Parameters.Add(new NpgsqlParameter { Value = ++ord });
            ci.Parameters.Add(new NpgsqlParameter { Value = col.Name });
            ci.Parameters.Add(new NpgsqlParameter { Value = col.Type.ToString() });
            ci.Parameters.Add(new NpgsqlParameter { Value = col.Identity });
            ci.ExecuteNonQuery();
        }
        Tables[t.Name] = t;
    }

    public static void Drop(NpgsqlConnection c, NpgsqlTransaction tx, string name)
    {
        using var cmd = new NpgsqlCommand("DELETE FROM tsql.objects WHERE upper(name) = upper($1)", c, tx);
        cmd.Parameters.Add(new NpgsqlParameter { Value = name });
        cmd.ExecuteNonQuery();
        Tables.TryRemove(name, out _);
        Modules.TryRemove(name, out _);
    }

    public static void AddModule(NpgsqlConnection c, NpgsqlTransaction tx, string name, string type, string def, bool replace)
    {
        // Only procedures and functions are checked for the name here; SQL Server raises error
        // 2714 also when a table already has that name.
        if (Modules.ContainsKey(name) && !replace) throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
        Drop(c, tx, name);
        using var cmd = new NpgsqlCommand("INSERT INTO tsql.objects(name, type, definition) VALUES ($1, $2, $3)", c, tx);
        cmd.Parameters.Add(new NpgsqlParameter { Value = name });
        cmd.Parameters.Add(new NpgsqlParameter { Value = type });
        cmd.Parameters.Add(new NpgsqlParameter { Value = def });
        cmd.ExecuteNonQuery();
        Modules[name] = ParseModule(name, type, def);
    }
}
