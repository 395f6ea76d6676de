// Stand-in for Microsoft SQL Server: turns one T-SQL statement (ScriptDom's tokens and tree) into
// PostgreSQL text, with T-SQL variables handed on as positional PostgreSQL parameters.
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using Npgsql;
using NpgsqlTypes;

namespace SqlServerStandIn;

class Var
{
    public string Type; public object Value;
    public Var(string type, object value) { Type = type; Value = Types.Coerce(type, value); }
}

static class Types
{
    /// <summary>SQL Server type name (lower case) of a ScriptDom data type.</summary>
    public static string Name(DataTypeReference d) => d switch
    {
        SqlDataTypeReference s => s.SqlDataTypeOption.ToString().ToLowerInvariant(),
        XmlDataTypeReference => "xml",
        _ => d?.Name?.BaseIdentifier?.Value?.ToLowerInvariant() ?? "sql_variant"
    };

    public static string Pg(DataTypeReference d, bool identity = false)
    {
        string n = Name(d); var ps = (d as ParameterizedDataTypeReference)?.Parameters;
        switch (n)
        {
            case "int": return "integer";
            case "bigint": return "bigint";
            case "smallint": case "tinyint": return "smallint";
            case "bit": return "boolean";
            case "decimal": case "numeric":
                if (identity) return "bigint";
                return ps != null && ps.Count > 0 ? $"numeric({ps[0].Value}{(ps.Count > 1 ? "," + ps[1].Value : ",0")})" : "numeric(18,0)";
            case "money": return "numeric(19,4)";
            case "smallmoney": return "numeric(10,4)";
            case "float": return "double precision";
            case "real": return "real";
            case "datetime": case "smalldatetime": return "timestamp(3)";
            case "datetime2": return "timestamp";
            case "date": return "date";
            case "time": return "time";
            case "datetimeoffset": return "timestamptz";
            case "uniqueidentifier": return "uuid";
            case "varbinary": case "binary": case "image": case "timestamp": case "rowversion": return "bytea";
            default: return "citext";
        }
    }

    public static NpgsqlDbType Db(string t) => t switch
    {
        "int" => NpgsqlDbType.Integer, "bigint" => NpgsqlDbType.Bigint, "smallint" or "tinyint" => NpgsqlDbType.Smallint,
        "bit" => NpgsqlDbType.Boolean, "decimal" or "numeric" or "money" or "smallmoney" => NpgsqlDbType.Numeric,
        "float" => NpgsqlDbType.Double, "real" => NpgsqlDbType.Real,
        "datetime" or "datetime2" or "smalldatetime" => NpgsqlDbType.Timestamp, "date" => NpgsqlDbType.Date, "time" => NpgsqlDbType.Time,
        "uniqueidentifier" => NpgsqlDbType.Uuid, "varbinary" or "binary" or "image" or "timestamp" => NpgsqlDbType.Bytea,
        _ => NpgsqlDbType.Citext
    };

    /// <summary>Converts a value to what a variable of a SQL Server type holds.</summary>
    public static object Coerce(string t, object v)
    {
        if (v == null || v is DBNull) return null;
        var ci = System.Globalization.CultureInfo.InvariantCulture;
        try
        {
            switch (t)
            {
                case "int": return v is bool b0 ? (b0 ? 1 : 0) : Convert.ToInt32(v is string s0 ? decimal.Parse(s0, ci) : v);
                case "bigint": return v is bool b1 ? (b1 ? 1L : 0L) : Convert.ToInt64(v is string s1 ? decimal.Parse(s1, ci) : v);
                case "smallint": case "tinyint": return v is bool b2 ? (short)(b2 ? 1 : 0) : Convert.ToInt16(v, ci);
                case "bit": return Conv.ToBool(v);
                case "decimal": case "numeric": case "money": case "smallmoney": return v is bool b3 ? (b3 ? 1m : 0m) : Convert.ToDecimal(v, ci);
                case "float": return Convert.ToDouble(v, ci);
                case "real": return Convert.ToSingle(v, ci);
                case "datetime": case "datetime2": case "smalldatetime": case "date": return DateTime.SpecifyKind(Conv.ToDate(v), DateTimeKind.Unspecified);
                case "time": return v is TimeSpan ts ? ts : TimeSpan.Parse(v.ToString(), ci);
                case "uniqueidentifier": return v is Guid g ? g : Guid.Parse(v.ToString());
                case "varbinary": case "binary": case "image": case "timestamp": return v is byte[] ? v : Encoding.UTF8.GetBytes(v.ToString());
                case "sql_variant": return v;
                default: return Conv.ToStr(v);
            }
        }
        catch (Exception e) when (e is FormatException or InvalidCastException or OverflowException)
        {
            throw new TsqlError(245, $"Conversion failed when converting the value '{v}' to data type {t}.");
        }
    }
}

class TsqlError : Exception
{
    public int Number, Class;
    public TsqlError(int number, string msg, int cls = 16) : base(msg) { Number = number; Class = cls; }
}

/// <summary>Translation of one statement. Variables resolve through <see cref="Lookup"/>.</summary>
class Translator
{
    readonly IList<TSqlParserToken> t;
    // edits by first token; nested edits may start at the same token: the widest that fits runs, and while it runs the next one
    sealed class Edit { public int End; public Func<string> F; public bool Active; }
    readonly Dictionary<int, List<Edit>> repl = new();
    void AddEdit(int start, int end, Func<string> f)
    {
        if (start < 0) return;
        if (!repl.TryGetValue(start, out var l)) repl[start] = l = new List<Edit>();
        l.Add(new Edit { End = end, F = f });
    }
    readonly Dictionary<int, string> after = new(), before = new();
    readonly Func<string, object> lookup; // name -> Var or raw value
    public readonly List<NpgsqlParameter> Params = new();
    readonly Dictionary<string, int> pidx = new(StringComparer.OrdinalIgnoreCase);
    public readonly Dictionary<string, string> Names = new(), Aliases = new(); // lower -> as written

    static readonly HashSet<string> Hints = new(StringComparer.OrdinalIgnoreCase)
    { "nolock", "readuncommitted", "rowlock", "updlock", "holdlock", "readpast", "tablock", "tablockx", "xlock", "paglock", "nowait", "serializable", "readcommitted", "repeatableread", "index", "forceseek", "noexpand" };
    static readonly Dictionary<string, string> Renames = new(StringComparer.OrdinalIgnoreCase)
    { ["isnull"] = "coalesce", ["count_big"] = "count", ["ceiling"] = "ceil", ["newsequentialid"] = "newid", ["ascii"] = "ascii", ["char"] = "chr", ["nchar"] = "chr", ["unicode"] = "ascii", ["log"] = "ln", ["atn2"] = "atan2", ["rand"] = "random", ["sysutcdatetime"] = "getutcdate" };

    public Translator(TSqlFragment root, Func<string, object> lookup)
    {
        t = root.ScriptTokenStream; this.lookup = lookup;
        root.Accept(new Edits(this));
    }

    class Edits : TSqlFragmentVisitor
    {
        readonly Translator x;
        public Edits(Translator x) { this.x = x; }
        void R(TSqlFragment f, Func<string> g) => x.AddEdit(f.FirstTokenIndex, f.LastTokenIndex, g);

        readonly HashSet<QuerySpecification> wrap = new();
        public override void Visit(BinaryQueryExpression b)
        {
            // TOP in one branch of a UNION limits that branch alone
            foreach (var q in new[] { b.FirstQueryExpression, b.SecondQueryExpression }.OfType<QuerySpecification>())
                if (q.TopRowFilter != null) wrap.Add(q);
            // ORDER BY of a UNION names the output columns
            if (b.OrderByClause != null)
                foreach (var o in b.OrderByClause.OrderByElements)
                    if (o.Expression is ColumnReferenceExpression c && c.MultiPartIdentifier?.Count > 1) R(c, () => x.Name(c.MultiPartIdentifier.Identifiers.Last().Value));
        }
        public override void Visit(InsertSpecification i)
        {
            foreach (var c in i.Columns) if (c.MultiPartIdentifier?.Count > 1) R(c, () => x.Name(c.MultiPartIdentifier.Identifiers.Last().Value));
        }
        public override void Visit(QuerySpecification q)
        {
            var top = q.TopRowFilter; if (top == null) return;
            R(top, () => "");
            bool w = wrap.Contains(q);
            if (w) x.before[q.FirstTokenIndex] = "(";
            if (!top.Percent || w) x.after[q.LastTokenIndex] = (x.after.GetValueOrDefault(q.LastTokenIndex) ?? "") + (top.Percent ? "" : " LIMIT (" + x.Range(top.Expression) + ")") + (w ? ")" : "");
        }
        public override void Visit(TopRowFilter f) { if (f.FirstTokenIndex >= 0 && !x.repl.ContainsKey(f.FirstTokenIndex)) R(f, () => ""); } // TOP of UPDATE/DELETE
        public override void Visit(ConvertCall c) => R(c, () => x.Convert(c.DataType, c.Parameter, c.Style));
        public override void Visit(TryConvertCall c) => R(c, () => x.Convert(c.DataType, c.Parameter, c.Style));
        public override void Visit(CastCall c) => R(c, () => x.Convert(c.DataType, c.Parameter, null));
        public override void Visit(TryCastCall c) => R(c, () => x.Convert(c.DataType, c.Parameter, null));
        public override void Visit(IIfCall c) => R(c, () => $"(CASE WHEN {x.Range(c.Predicate)} THEN {x.Range(c.ThenExpression)} ELSE {x.Range(c.ElseExpression)} END)");
        public override void Visit(FunctionCall c)
        {
            if (c.CallTarget != null) return;
            string n = c.FunctionName.Value.ToLowerInvariant();
            if (n is "dateadd" or "datediff" or "datepart" or "datename" && c.Parameters.Count > 1)
                R(c, () => $"{n}('{x.Text(c.Parameters[0]).Trim().Trim('[', ']', '"', '\'').ToLowerInvariant()}', " + string.Join(", ", c.Parameters.Skip(1).Select(p => x.Range(p))) + ")");
            else if (n is "error_message" or "error_number" or "error_severity" or "error_state" or "error_line" or "error_procedure")
                R(c, () => x.Param("@@" + n));
            else if (n == "count")
                R(c, () => "CAST(" + x.RangeSkipSelf(c) + " AS integer)"); // SQL Server's COUNT is int
            else if ((n == "sum" || n == "avg") && c.OverClause == null && c.FunctionName.FirstTokenIndex >= 0)
                x.AddEdit(c.FunctionName.FirstTokenIndex, c.FunctionName.LastTokenIndex, () => "tsql_" + n); // result keeps the argument's type
            else if (n == "isnull" && c.Parameters.Count == 2)
                R(c, () => c.Parameters[1] is IntegerLiteral && c.Parameters[0] is not (NullLiteral or Literal)
                    ? $"tsql_isnull_int({x.Range(c.Parameters[0])}, {x.Range(c.Parameters[1])})" // ISNULL(bitcol, 0) too
                    : $"coalesce({x.Range(c.Parameters[0])}, {x.Range(c.Parameters[1])})");
        }
        public override void Visit(ExistsPredicate e)
        {
            // ScriptDom's range of EXISTS may start at the subquery: write the keyword once either way
            int j = e.FirstTokenIndex;
            if (x.t[j].TokenType == TSqlTokenType.Exists) return;
            int k = j - 1; while (k >= 0 && IsSpace(x.t[k].TokenType)) k--;
            if (k >= 0 && x.t[k].TokenType == TSqlTokenType.Exists) x.AddEdit(k, k, () => "");
            R(e, () => "EXISTS " + x.RangeSkipSelf(e).Trim());
        }
        public override void Visit(UpdateSpecification u)
        {
            // SET t.col = ... : PostgreSQL takes the bare column
            foreach (var a in u.SetClauses.OfType<AssignmentSetClause>())
                if (a.Column?.MultiPartIdentifier?.Count > 1) { var c = a.Column; R(c, () => x.Name(c.MultiPartIdentifier.Identifiers.Last().Value)); }
            Retarget(u.Target, u.FromClause, u.WhereClause, "FROM ", "");
        }

        public override void Visit(DataModificationSpecification d)
        {
            // OUTPUT INSERTED.x / DELETED.x -> RETURNING x
            var o = d.OutputClause; if (o == null) return;
            R(o, () => "");
            x.after[d.LastTokenIndex] = (x.after.GetValueOrDefault(d.LastTokenIndex) ?? "") + " RETURNING " + string.Join(", ", o.SelectColumns.Select(c =>
                System.Text.RegularExpressions.Regex.Replace(x.Range(c), @"\b(inserted|deleted)\.", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)));
        }

        public override void Visit(DeleteSpecification d)
        {
            int k = d.Target.FirstTokenIndex - 1; while (k >= 0 && IsSpace(x.t[k].TokenType)) k--;
            Retarget(d.Target, d.FromClause, d.WhereClause, "USING ", k >= 0 && x.t[k].TokenType == TSqlTokenType.From ? "" : "FROM ");
        }

        // UPDATE/DELETE alias ... FROM table alias [JOIN ...]: the target moves out of FROM, its join condition into WHERE
        void Retarget(TableReference target, FromClause fc, WhereClause wc, string fromWord, string beforeTarget)
        {
            if (fc == null || target is not NamedTableReference tgt || fc.TableReferences.Count != 1) return;
            string tn = tgt.SchemaObject.BaseIdentifier.Value;
            bool Match(TableReference r) => r is NamedTableReference n && (n.Alias?.Value ?? n.SchemaObject.BaseIdentifier.Value).Equals(tn, StringComparison.OrdinalIgnoreCase);
            NamedTableReference found = null;
            (string from, string cond)? Strip(TableReference r)
            {
                if (Match(r)) { found = (NamedTableReference)r; return ("", null); }
                if (r is not QualifiedJoin q) return null;
                if (Match(q.FirstTableReference)) { found = (NamedTableReference)q.FirstTableReference; return (x.Range(q.SecondTableReference), x.Range(q.SearchCondition)); }
                var inner = Strip(q.FirstTableReference); if (inner == null) return null;
                string jt = q.QualifiedJoinType switch { QualifiedJoinType.LeftOuter => "LEFT OUTER JOIN", QualifiedJoinType.RightOuter => "RIGHT OUTER JOIN", QualifiedJoinType.FullOuter => "FULL OUTER JOIN", _ => "INNER JOIN" };
                return (inner.Value.from + " " + jt + " " + x.Range(q.SecondTableReference) + " ON " + x.Range(q.SearchCondition), inner.Value.cond);
            }
            var tref = fc.TableReferences[0];
            if (!Match(tref) && !(tref is QualifiedJoin)) return;
            var w = wc?.SearchCondition;
            R(fc, () =>
            {
                var st = Strip(tref); if (st == null) return x.RangeSkipSelf(fc);
                return (st.Value.from == "" ? "" : fromWord + st.Value.from) + (w == null && st.Value.cond != null ? " WHERE " + st.Value.cond : "");
            });
            R(tgt, () =>
            {
                Strip(tref);
                return found == null ? x.RangeSkipSelf(tgt) : beforeTarget + x.Range(found.SchemaObject) + " AS " + x.Name(found.Alias?.Value ?? tn);
            });
            if (w != null) R(w, () => { var st = Strip(tref); return st?.cond == null ? x.RangeSkipSelf(w) : "(" + st.Value.cond + ") AND (" + x.RangeSkipSelf(w) + ")"; });
        }

        public override void Visit(WithCtesAndXmlNamespaces w)
        {
            // a CTE that names itself is recursive: PostgreSQL wants the word
            bool rec = w.CommonTableExpressions.Any(c => Enumerable.Range(c.QueryExpression.FirstTokenIndex, c.QueryExpression.LastTokenIndex - c.QueryExpression.FirstTokenIndex + 1)
                .Any(i => IsName(x.t[i].TokenType) && Unquote(x.t[i]).Equals(c.ExpressionName.Value, StringComparison.OrdinalIgnoreCase)));
            int k = w.FirstTokenIndex;
            if (rec && k >= 0 && x.t[k].TokenType == TSqlTokenType.With) x.AddEdit(k, k, () => "WITH RECURSIVE");
        }
        public override void Visit(SelectSetVariable s) => R(s, () => x.Range(s.Expression));
        public override void Visit(SelectScalarExpression s)
        {
            var cn = s.ColumnName;
            if (cn == null)
            {
                // SQL Server gives an expression without alias no column name
                if (s.Expression is not (ColumnReferenceExpression or ParenthesisExpression { Expression: ColumnReferenceExpression } or VariableReference or GlobalVariableExpression))
                    R(s, () => x.RangeSkipSelf(s) + " AS \"?column?\"");
                return;
            }
            string alias = cn.Value ?? (cn.ValueExpression as StringLiteral)?.Value; if (alias == null) return;
            x.Aliases[alias.ToLowerInvariant()] = alias;
            R(s, () => x.Range(s.Expression) + " AS " + Quote(alias.ToLowerInvariant()));
        }
    }

    public static string Quote(string n) => "\"" + n.Replace("\"", "\"\"") + "\"";

    public string Text(TSqlFragment f)
    {
        var sb = new StringBuilder();
        for (int i = f.FirstTokenIndex; i <= f.LastTokenIndex; i++) sb.Append(t[i].Text);
        return sb.ToString();
    }

    string Convert(DataTypeReference d, ScalarExpression p, ScalarExpression style)
    {
        string pg = Types.Pg(d), n = Types.Name(d), v = Range(p);
        if (pg != "citext") return $"CAST({v} AS {pg})";
        var ps = (d as ParameterizedDataTypeReference)?.Parameters;
        string len = ps != null && ps.Count > 0 && ps[0] is IntegerLiteral il ? il.Value : null;
        string s = style != null ? $"tsql_datefmt(CAST({v} AS timestamp), {Range(style)})" : $"CAST({v} AS citext)";
        return len != null ? $"CAST(left({s}, {len}) AS citext)" : style != null ? $"CAST({s} AS citext)" : s;
    }

    /// <summary>A parameter placeholder for a variable (or @@ value) of the current scope.</summary>
    public string Param(string name)
    {
        if (pidx.TryGetValue(name, out int k)) return "$" + k;
        var o = lookup(name);
        if (o is TsqlError e) throw e;
        if (o is TableRef tr) return tr.Name;
        NpgsqlParameter np;
        if (o is Var v) { np = new NpgsqlParameter { NpgsqlDbType = Types.Db(v.Type), Value = v.Value ?? DBNull.Value }; if (v.Type is "tinyint") np.Value = v.Value == null ? DBNull.Value : System.Convert.ToInt16(v.Value); }
        else np = o switch
        {
            null => new NpgsqlParameter { NpgsqlDbType = NpgsqlDbType.Citext, Value = DBNull.Value },
            int i => new NpgsqlParameter { NpgsqlDbType = NpgsqlDbType.Integer, Value = i },
            long l => new NpgsqlParameter { NpgsqlDbType = NpgsqlDbType.Bigint, Value = l },
            _ => new NpgsqlParameter { NpgsqlDbType = NpgsqlDbType.Citext, Value = o.ToString() }
        };
        Params.Add(np); k = Params.Count; pidx[name] = k;
        return "$" + k;
    }

    public string Range(TSqlFragment f) => f == null ? "" : Range(f.FirstTokenIndex, f.LastTokenIndex);

    /// <summary>The fragment's own text, translated, leaving out the edit that stands for the whole fragment.</summary>
    public string RangeSkipSelf(TSqlFragment f)
    {
        return Range(f.FirstTokenIndex, f.LastTokenIndex); // the running edit is skipped while it runs
    }

    int Next(int i, int end) { i++; while (i <= end && IsSpace(t[i].TokenType)) i++; return i; }
    static bool IsWord(char c) => char.IsLetterOrDigit(c) || c == '_';
    static bool IsSpace(TSqlTokenType k) => k is TSqlTokenType.WhiteSpace or TSqlTokenType.SingleLineComment or TSqlTokenType.MultilineComment;
    static bool IsName(TSqlTokenType k) => k is TSqlTokenType.Identifier or TSqlTokenType.QuotedIdentifier;
    static string Unquote(TSqlParserToken k)
    {
        var s = k.Text;
        if (k.TokenType == TSqlTokenType.QuotedIdentifier && s.Length >= 2) s = s[0] == '[' ? s[1..^1].Replace("]]", "]") : s[1..^1].Replace("\"\"", "\"");
        return s;
    }

    public string Name(string n)
    {
        Names.TryAdd(n.ToLowerInvariant(), n);
        var l = n.ToLowerInvariant();
        bool plain = l.Length > 0 && (char.IsLetter(l[0]) || l[0] == '_') && l.All(c => char.IsLetterOrDigit(c) || c == '_') && !PgReserved.Contains(l);
        return plain ? l : Quote(l);
    }
    static readonly HashSet<string> PgReserved = new() { "user", "order", "group", "end", "limit", "desc", "asc", "default", "check", "column", "table", "analyse", "analyze", "do", "window", "both", "leading", "trailing", "placing", "returning", "symmetric", "variadic", "array", "initially", "deferrable", "current_role", "session_user", "collation", "verbose", "freeze", "similar" };

    public string Range(int a, int b)
    {
        var sb = new StringBuilder();
        for (int i = a; i <= b; i++)
        {
            if (before.TryGetValue(i, out var pre)) sb.Append(pre);
            // T-SQL reads "20AND" as two tokens; PostgreSQL wants a space between them
            if (sb.Length > 0 && IsWord(sb[^1]) && t[i].Text.Length > 0 && IsWord(t[i].Text[0])) sb.Append(' ');
            var r = repl.TryGetValue(i, out var edits) ? edits.Where(e => !e.Active && e.End <= b).OrderByDescending(e => e.End).FirstOrDefault() : null;
            if (r != null)
            {
                r.Active = true;
                try { sb.Append(' ').Append(r.F()).Append(' '); } finally { r.Active = false; }
                i = r.End;
                if (after.TryGetValue(i, out var ins1)) sb.Append(ins1);
                continue;
            }
            var k = t[i];
            switch (k.TokenType)
            {
                case TSqlTokenType.WhiteSpace: case TSqlTokenType.SingleLineComment: case TSqlTokenType.MultilineComment:
                    sb.Append(' '); break;
                case TSqlTokenType.Variable:
                    sb.Append(Global(k.Text) ?? Param(k.Text)); break;
                case TSqlTokenType.UnicodeStringLiteral: case TSqlTokenType.AsciiStringLiteral:
                    {
                        var lit = k.TokenType == TSqlTokenType.UnicodeStringLiteral ? k.Text.Substring(1) : k.Text;
                        sb.Append(lit == "''" ? "''::citext" : lit); break; // '' becomes 0 in a number, as in SQL Server
                    }
                case TSqlTokenType.HexLiteral:
                    sb.Append("'\\x").Append(k.Text.Substring(2)).Append("'::bytea"); break;
                case TSqlTokenType.Money:
                    sb.Append(k.Text.TrimStart('$')); break;
                case TSqlTokenType.Collate:
                    { int j = Next(i, b); i = j; break; }
                case TSqlTokenType.With:
                    {
                        int j = Next(i, b);
                        if (j <= b && t[j].TokenType == TSqlTokenType.LeftParenthesis && IsHint(j, b)) { i = SkipParens(j, b); break; }
                        sb.Append(k.Text); break;
                    }
                case TSqlTokenType.LeftParenthesis:
                    if (IsHint(i, b)) { i = SkipParens(i, b); break; }
                    sb.Append('('); break;
                case TSqlTokenType.Identifier: case TSqlTokenType.QuotedIdentifier:
                    {
                        // multi-part names: drop the database part and dbo
                        var parts = new List<string> { Unquote(k) }; int j = i;
                        while (true)
                        {
                            int d = Next(j, b); if (d > b || t[d].TokenType != TSqlTokenType.Dot) break;
                            int n2 = Next(d, b);
                            if (n2 <= b && t[n2].TokenType == TSqlTokenType.Dot) { parts.Add(""); j = d; continue; }
                            if (n2 > b || !IsName(t[n2].TokenType)) break;
                            parts.Add(Unquote(t[n2])); j = n2;
                        }
                        if (parts.Count == 1 && k.TokenType == TSqlTokenType.Identifier)
                        {
                            int nx = Next(i, b);
                            if (nx <= b && t[nx].TokenType == TSqlTokenType.LeftParenthesis && Renames.TryGetValue(k.Text, out var rn)) { sb.Append(rn); break; }
                        }
                        if (parts.Count >= 3) parts.RemoveRange(0, parts.Count - 2);
                        if (parts.Count == 2)
                        {
                            string s0 = parts[0].ToLowerInvariant();
                            if (s0 is "dbo" or "") parts.RemoveAt(0);
                            else if (s0 == "information_schema") parts[0] = "info_schema";
                        }
                        sb.Append(string.Join(".", parts.Select(Name)));
                        i = j; break;
                    }
                default:
                    sb.Append(k.Text); break;
            }
            if (after.TryGetValue(i, out var ins)) sb.Append(ins);
        }
        return sb.ToString();
    }

    bool IsHint(int open, int b)
    {
        int j = Next(open, b);
        return j <= b && t[j].TokenType == TSqlTokenType.Identifier && Hints.Contains(t[j].Text)
            || j <= b && t[j].TokenType == TSqlTokenType.Index;
    }

    int SkipParens(int open, int b)
    {
        int depth = 0;
        for (int i = open; i <= b; i++)
        {
            if (t[i].TokenType == TSqlTokenType.LeftParenthesis) depth++;
            else if (t[i].TokenType == TSqlTokenType.RightParenthesis && --depth == 0) return i;
        }
        return b;
    }

    string Global(string v)
    {
        if (!v.StartsWith("@@")) return null;
        switch (v.ToLowerInvariant())
        {
            case "@@identity": return "scope_identity()";
            case "@@version": return "'Microsoft SQL Server 2019 - 15.0.2000.5 (stand-in on PostgreSQL)'";
            case "@@servername": return "'localhost'";
            case "@@spid": return "pg_backend_pid()";
            case "@@language": return "'us_english'";
            default: return Param(v.ToLowerInvariant());
        }
    }
}
