// Stand-in for Microsoft SQL Server: runs T-SQL batches and stored procedures statement by
// statement. Control flow and variables are kept here; each query or change is translated and run
// on PostgreSQL; results go back as TDS tokens.
using System.Collections.Concurrent;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using Npgsql;

namespace SqlServerStandIn;

class Frame
{
    public readonly Dictionary<string, Var> Vars = new(StringComparer.OrdinalIgnoreCase);
    public TsqlError LastError; public string Proc = "";
    public readonly Dictionary<string, string> Tables = new(StringComparer.OrdinalIgnoreCase); // table variables -> temp tables
}

record TableRef(string Name);

class ReturnSignal : Exception { public int? Status; public ReturnSignal(int? s) { Status = s; } }
class BreakSignal : Exception { }
class BatchAbortSignal : Exception { } // errors that end the whole batch in SQL Server (missing object, conversion)
class ContinueSignal : Exception { }

partial class Interp
{
    readonly Session S; public TdsWriter W; int procDepth;
    static readonly ConcurrentDictionary<string, ProcedureStatementBody> ProcCache = new();
    public Interp(Session s) { S = s; }
    public static void ClearProcs() => ProcCache.Clear();

    byte DoneTok => procDepth > 0 ? (byte)0xFF : (byte)0xFD;

    public static TSqlScript Parse(string sql)
    {
        var p = new TSql160Parser(true);
        var f = p.Parse(new StringReader(sql), out var errs);
        if (errs.Count > 0) throw new TsqlError(102, $"Incorrect syntax near line {errs[0].Line}: {errs[0].Message}", 15);
        return (TSqlScript)f;
    }

    /// <summary>Drops the temp tables that stand for a finished scope's table variables.</summary>
    public void DropTables(Frame f)
    {
        foreach (var t in f.Tables.Values) try { Raw("DROP TABLE IF EXISTS " + t); } catch (NpgsqlException) { }
        f.Tables.Clear();
    }

    /// <summary>Runs a batch; most errors end the statement, some the batch, as in SQL Server.</summary>
    public void RunBatch(string sql, Frame f)
    {
        TSqlScript script;
        try { script = Parse(sql); }
        catch (TsqlError e) { Error(e); return; }
        foreach (var b in script.Batches)
            try { RunList(b.Statements, f); }
            catch (ReturnSignal) { }
    }

    void RunList(IList<TSqlStatement> list, Frame f)
    {
        foreach (var st in list)
        {
            try { Exec(st, f); }
            catch (TsqlError e) when (InTryDepth == 0) { Error(e); if (e.Number is 208 or 207 or 245 or 102 or 137 or 2812) throw new BatchAbortSignal(); }
        }
    }

    int InTryDepth;

    public void Error(TsqlError e)
    {
        Console.Error.WriteLine(DateTime.Now.ToString("HH:mm:ss ") + "error: " + e.Message); // always: the log shows what failed
        W.Message(true, e.Number, e.Class, e.Message, "", 1);
        W.Done(DoneTok, 0x02 | 0x01, 0, 0);
    }

    void Done(long count, int cmd = 0)
    {
        bool withCount = !S.NoCount && count >= 0;
        W.Done(DoneTok, 0x01 | (withCount ? 0x10 : 0), cmd, withCount ? count : 0);
    }

    Translator Tr(TSqlFragment st, Frame f) => new(st, name => Lookup(name, f));

    object Lookup(string name, Frame f)
    {
        if (f.Vars.TryGetValue(name, out var v)) return v;
        if (f.Tables.TryGetValue(name, out var tv)) return new TableRef(tv);
        switch (name.ToLowerInvariant())
        {
            case "@@rowcount": return (int)S.RowCount;
            case "@@trancount": return S.TranCount;
            case "@@error": return f.LastError?.Number ?? 0;
            case "@@fetch_status": return FetchStatus;
            case "@@error_message": return f.LastError?.Message;
            case "@@error_number": return f.LastError?.Number;
            case "@@error_severity": return f.LastError?.Class;
            case "@@error_state": return 1;
            case "@@error_line": return 1;
            case "@@error_procedure": return f.Proc;
        }
        return new TsqlError(137, $"Must declare the scalar variable \"{name}\".", 15);
    }

    // ---------------------------------------------------------------- running SQL on PostgreSQL

    /// <summary>Runs PostgreSQL text; rows are returned to the caller (sent nowhere).</summary>
    public List<object[]> Query(string sql, List<NpgsqlParameter> ps, out NpgsqlDataReaderInfo info, out long affected)
    {
        Server.Log("pg: " + sql);
        bool sp = S.TranCount > 0;
        try
        {
            if (sp) Raw("SAVEPOINT tsql_stmt");
            using var cmd = new NpgsqlCommand(sql, S.Pg);
            if (ps != null) foreach (var p in ps) cmd.Parameters.Add(p);
            using var r = cmd.ExecuteReader();
            var rows = new List<object[]>(); info = null;
            do
            {
                if (r.FieldCount > 0)
                {
                    info = new NpgsqlDataReaderInfo(r); rows.Clear();
                    while (r.Read()) { var a = new object[r.FieldCount]; for (int i = 0; i < a.Length; i++) a[i] = Read(r, i); rows.Add(a); }
                }
            } while (r.NextResult());
            affected = r.RecordsAffected;
            r.Close();
            if (sp) Raw("RELEASE SAVEPOINT tsql_stmt");
            return rows;
        }
        catch (PostgresException e)
        {
            if (sp) Raw("ROLLBACK TO SAVEPOINT tsql_stmt");
            throw Map(e);
        }
        catch (NpgsqlException e) { throw new TsqlError(50000, e.Message); }
        catch (InvalidCastException e) { throw new TsqlError(245, e.Message); }
    }

    static object Read(NpgsqlDataReader r, int i)
    {
        if (r.IsDBNull(i)) return null;
        try { return r.GetValue(i); }
        catch (Exception) { return r.GetFieldValue<string>(i); }
    }

    public void Raw(string sql)
    {
        using var cmd = new NpgsqlCommand(sql, S.Pg); cmd.ExecuteNonQuery();
    }

    static TsqlError Map(PostgresException e)
    {
        int n = e.SqlState switch
        {
            "23505" => 2627, "23502" => 515, "23503" => 547, "42P01" => 208, "42703" => 207, "22P02" => 245, "22003" => 8115,
            "42P07" => 2714, "22012" => 8134, "22001" => 8152, "42883" => 4121, _ => 50000
        };
        return new TsqlError(n, e.MessageText + (e.Detail != null ? " " + e.Detail : ""));
    }

    /// <summary>Translates and runs one statement; a result set goes back to the client.</summary>
    long RunSql(TSqlFragment st, Frame f, bool send = true, int cmdType = 0)
    {
        var tr = Tr(st, f); string sql = tr.Range(st);
        var rows = Query(sql, tr.Params, out var info, out long n);
        if (info != null && send) { SendRows(info, rows, tr); S.RowCount = rows.Count; return rows.Count; }
        S.RowCount = Math.Max(n, 0); Done(n, cmdType);
        return n;
    }

    public void SendRows(NpgsqlDataReaderInfo info, List<object[]> rows, Translator tr)
    {
        var cat = Server.Columns(S.Pg);
        var cols = info.Columns(rows, n => tr.Aliases.TryGetValue(n, out var o) || cat.TryGetValue(n, out o) || tr.Names.TryGetValue(n, out o) ? o : n);
        var t = new TdsWriter(); // a value that cannot be written must not leave half a row in the stream
        try { t.ColMetadata(cols); foreach (var r in rows) t.Row(cols, r); }
        catch (Exception e) when (e is InvalidCastException or FormatException or OverflowException) { throw new TsqlError(245, "Conversion failed: " + e.Message); }
        t.M.WriteTo(W.M);
        Done(rows.Count, 0xC1);
    }

    object Eval(ScalarExpression e, Frame f)
    {
        switch (e)
        {
            case null: return null;
            case NullLiteral: return null;
            case IntegerLiteral i: return long.TryParse(i.Value, out var l) ? (l is >= int.MinValue and <= int.MaxValue ? (object)(int)l : l) : decimal.Parse(i.Value);
            case StringLiteral s: return s.Value;
            case NumericLiteral nl: return decimal.Parse(nl.Value, System.Globalization.CultureInfo.InvariantCulture);
            case VariableReference v:
                var o = Lookup(v.Name, f);
                if (o is TsqlError te) throw te;
                return o is Var vv ? vv.Value : o;
            case ParenthesisExpression p: return Eval(p.Expression, f);
        }
        var tr = Tr(e, f);
        var rows = Query("SELECT " + tr.Range(e), tr.Params, out _, out _);
        return rows.Count > 0 ? rows[0][0] : null;
    }

    bool Test(BooleanExpression e, Frame f)
    {
        var tr = Tr(e, f);
        var rows = Query("SELECT CASE WHEN " + tr.Range(e) + " THEN 1 ELSE 0 END", tr.Params, out _, out _);
        return rows.Count > 0 && Convert.ToInt32(rows[0][0]) == 1;
    }

    void Assign(Frame f, string name, object value, AssignmentKind kind = AssignmentKind.Equals)
    {
        if (!f.Vars.TryGetValue(name, out var v)) throw new TsqlError(137, $"Must declare the scalar variable \"{name}\".", 15);
        if (kind != AssignmentKind.Equals && v.Value != null && value != null)
        {
            if (v.Value is string s) value = s + Conv.ToStr(value);
            else
            {
                decimal a = Convert.ToDecimal(v.Value), b = Convert.ToDecimal(value);
                value = kind switch { AssignmentKind.AddEquals => a + b, AssignmentKind.SubtractEquals => a - b, AssignmentKind.MultiplyEquals => a * b, AssignmentKind.DivideEquals => a / b, _ => b };
            }
        }
        else if (kind != AssignmentKind.Equals) value = null;
        v.Value = Types.Coerce(v.Type, value);
    }
}

/// <summary>Column facts of a PostgreSQL result, turned into TDS columns once the rows are known.</summary>
class NpgsqlDataReaderInfo
{
    readonly string[] names; readonly Type[] types; readonly int?[] scales;
    public NpgsqlDataReaderInfo(NpgsqlDataReader r)
    {
        names = new string[r.FieldCount]; types = new Type[r.FieldCount]; scales = new int?[r.FieldCount];
        var schema = r.GetColumnSchema();
        for (int i = 0; i < names.Length; i++) { names[i] = r.GetName(i); types[i] = r.GetFieldType(i); scales[i] = schema[i].NumericScale; }
    }

    public List<Col> Columns(List<object[]> rows, Func<string, string> nameCase)
    {
        var cols = new List<Col>();
        for (int i = 0; i < names.Length; i++)
        {
            string n = names[i] == "?column?" ? "" : nameCase(names[i]);
            var ty = types[i]; Col c;
            if (ty == typeof(int)) c = new Col(n, TdsKind.Int4);
            else if (ty == typeof(short)) c = new Col(n, TdsKind.Int2);
            else if (ty == typeof(long)) c = new Col(n, TdsKind.Int8);
            else if (ty == typeof(byte)) c = new Col(n, TdsKind.Int1);
            else if (ty == typeof(bool)) c = new Col(n, TdsKind.Bit);
            else if (ty == typeof(decimal))
            {
                int sc = scales[i] ?? rows.Where(r => r[i] is decimal).Select(r => (decimal.GetBits((decimal)r[i])[3] >> 16) & 0xFF).DefaultIfEmpty(0).Max();
                c = new Col(n, TdsKind.Dec) { Scale = Math.Min(sc, 28) };
            }
            else if (ty == typeof(double)) c = new Col(n, TdsKind.Flt8);
            else if (ty == typeof(float)) c = new Col(n, TdsKind.Flt4);
            else if (ty == typeof(DateTime) || ty == typeof(DateTimeOffset) || ty == typeof(DateOnly)) c = new Col(n, TdsKind.DateTime);
            else if (ty == typeof(Guid)) c = new Col(n, TdsKind.Guid);
            else if (ty == typeof(byte[])) c = new Col(n, TdsKind.VarBin) { Max = rows.Any(r => r[i] is byte[] b && b.Length > 8000) };
            else c = new Col(n, TdsKind.NVar) { Max = rows.Any(r => r[i] != null && Conv.ToStr(r[i]).Length > 4000) };
            cols.Add(c);
        }
        return cols;
    }
}
