// Stand-in for Microsoft SQL Server: what each kind of T-SQL statement does.
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using Npgsql;

namespace SqlServerStandIn;

partial class Interp
{
    static int tableSeq;
    class Cursor { public SelectStatement Select; public List<object[]> Rows; public int Pos; }
    readonly Dictionary<string, Cursor> cursors = new(StringComparer.OrdinalIgnoreCase);
    public int FetchStatus = -1;
    Cursor FindCursor(CursorId id) => cursors.TryGetValue(id.Name.Value, out var c) ? c : throw new TsqlError(16916, $"A cursor with the name '{id.Name.Value}' does not exist.");
    static string Obj(SchemaObjectName n) => n.BaseIdentifier.Value;
    static string PgObj(SchemaObjectName n)
    {
        string b = n.BaseIdentifier.Value, l = b.ToLowerInvariant();
        return l.StartsWith("#") || !l.All(c => char.IsLetterOrDigit(c) || c == '_') ? Translator.Quote(l) : l;
    }

    void Exec(TSqlStatement st, Frame f)
    {
        switch (st)
        {
            case SelectStatement sel: ExecSelect(sel, f); break;
            case InsertStatement: RunSql(st, f, true, 0xC3); break;
            case UpdateStatement: RunSql(st, f, true, 0xC5); break;
            case DeleteStatement: RunSql(st, f, true, 0xC4); break;
            case DeclareVariableStatement d:
                foreach (var e in d.Declarations)
                {
                    f.Vars[e.VariableName.Value] = new Var(Types.Name(e.DataType), null);
                    if (e.Value != null) Assign(f, e.VariableName.Value, Eval(e.Value, f));
                }
                break;
            case DeclareTableVariableStatement dtv:
                {
                    var b = dtv.Body; string pg = Translator.Quote($"tv{++tableSeq}_{b.VariableName.Value.TrimStart('@').ToLowerInvariant()}");
                    var parts = b.Definition.ColumnDefinitions.Select(c => ColumnDef(c, f, new List<string>())).ToList();
                    parts.AddRange(b.Definition.TableConstraints.OfType<UniqueConstraintDefinition>().Select(KeyDef));
                    Pg($"CREATE TEMP TABLE {pg} ({string.Join(", ", parts)})");
                    f.Tables[b.VariableName.Value] = pg; break;
                }
            case SetVariableStatement sv:
                if (sv.Expression == null) throw new TsqlError(50000, "SET of this kind is not supported by the stand-in");
                Assign(f, sv.Variable.Name, Eval(sv.Expression, f), sv.AssignmentKind); break;
            case IfStatement i:
                if (Test(i.Predicate, f)) Exec(i.ThenStatement, f); else if (i.ElseStatement != null) Exec(i.ElseStatement, f);
                break;
            case WhileStatement w:
                while (Test(w.Predicate, f))
                {
                    try { Exec(w.Statement, f); }
                    catch (BreakSignal) { break; }
                    catch (ContinueSignal) { }
                }
                break;
            case DeclareCursorStatement dc: cursors[dc.Name.Value] = new Cursor { Select = dc.CursorDefinition.Select }; break;
            case OpenCursorStatement oc:
                {
                    var c = FindCursor(oc.Cursor); var tr = Tr(c.Select, f);
                    c.Rows = Query(tr.Range(c.Select), tr.Params, out _, out _); c.Pos = 0; break;
                }
            case FetchCursorStatement fc:
                {
                    var c = FindCursor(fc.Cursor);
                    if (c.Rows == null) throw new TsqlError(16917, "Cursor is not open.");
                    var kind = fc.FetchType?.Orientation ?? FetchOrientation.Next;
                    int at = kind switch { FetchOrientation.First => 0, FetchOrientation.Last => c.Rows.Count - 1, FetchOrientation.Prior => c.Pos - 2, _ => c.Pos };
                    if (at < 0 || at >= c.Rows.Count) { FetchStatus = -1; if (kind == FetchOrientation.Next) c.Pos = c.Rows.Count + 1; break; }
                    FetchStatus = 0; c.Pos = at + 1;
                    for (int i = 0; i < fc.IntoVariables.Count; i++) Assign(f, fc.IntoVariables[i].Name, c.Rows[at][i]);
                    break;
                }
            case CloseCursorStatement cc: FindCursor(cc.Cursor).Rows = null; break;
            case DeallocateCursorStatement dac: cursors.Remove(dac.Cursor.Name.Value); break;
            case BreakStatement: throw new BreakSignal();
            case ContinueStatement: throw new ContinueSignal();
            case BeginEndBlockStatement be: RunList(be.StatementList.Statements, f); break;
            case ReturnStatement r: throw new ReturnSignal(r.Expression == null ? null : Convert.ToInt32(Eval(r.Expression, f)));
            case TryCatchStatement tc:
                InTryDepth++;
                try { RunList(tc.TryStatements.Statements, f); InTryDepth--; }
                catch (TsqlError e) { InTryDepth--; f.LastError = e; RunList(tc.CatchStatements.Statements, f); }
                catch { InTryDepth--; throw; }
                break;
            case RaiseErrorStatement re:
                {
                    string msg = Conv.ToStr(Eval(re.FirstParameter, f)); int sev = Convert.ToInt32(Eval(re.SecondParameter, f));
                    var args = re.OptionalParameters.Select(p => Eval(p, f)).ToList(); int k = 0;
                    msg = System.Text.RegularExpressions.Regex.Replace(msg ?? "", "%[-+ 0#]*[0-9]*[sdiuxXo]", m => k < args.Count ? Conv.ToStr(args[k++]) : m.Value);
                    if (sev > 10) throw new TsqlError(50000, msg, sev);
                    W.Message(false, 50000, sev, msg); break;
                }
            case ThrowStatement th:
                if (th.Message == null) throw f.LastError ?? new TsqlError(50000, "THROW");
                throw new TsqlError(Convert.ToInt32(Eval(th.ErrorNumber, f)), Conv.ToStr(Eval(th.Message, f)));
            case PrintStatement pr: W.Message(false, 0, 0, Conv.ToStr(Eval(pr.Expression, f)) ?? ""); break;
            case ExecuteStatement ex: ExecExecute(ex.ExecuteSpecification, f); break;
            case PredicateSetStatement ps:
                if (ps.Options.HasFlag(SetOptions.NoCount)) S.NoCount = ps.IsOn;
                break;
            case SetIdentityInsertStatement ii:
                if (!ii.IsOn) ResyncIdentity(PgObj(ii.Table));
                break;
            case BeginTransactionStatement: S.Begin(W); break;
            case CommitTransactionStatement: S.Commit(W); break;
            case RollbackTransactionStatement rb:
                if (rb.Name?.Value != null && S.TranCount > 0 && S.Savepoints.Contains(rb.Name.Value.ToLowerInvariant())) Raw("ROLLBACK TO SAVEPOINT " + Translator.Quote(rb.Name.Value.ToLowerInvariant()));
                else S.Rollback(W);
                break;
            case SaveTransactionStatement sv2:
                S.Savepoints.Add(sv2.Name.Value.ToLowerInvariant()); Raw("SAVEPOINT " + Translator.Quote(sv2.Name.Value.ToLowerInvariant())); break;
            case UseStatement u: S.UseDatabase(u.DatabaseName.Value, W); break;
            case CreateDatabaseStatement cd:
                if (Server.DatabaseExists(cd.DatabaseName.Value)) throw new TsqlError(1801, $"Database '{cd.DatabaseName.Value}' already exists. Choose a different database name.");
                Server.EnsureDatabase(cd.DatabaseName.Value); break;
            case DropDatabaseStatement dd:
                foreach (var d in dd.Databases)
                {
                    if (!Server.DatabaseExists(d.Value)) { if (dd.IsIfExists) continue; throw new TsqlError(3701, $"Cannot drop the database '{d.Value}', because it does not exist or you do not have permission."); }
                    if (Server.PgName(d.Value) == S.Pg.Database) throw new TsqlError(3702, $"Cannot drop database \"{d.Value}\" because it is currently in use.");
                    Server.DropDatabase(d.Value);
                }
                break;
            case CreateLoginStatement cl:
                {
                    using var cmd = new NpgsqlCommand("SELECT 1 FROM pg_roles WHERE rolname = $1", S.Pg);
                    cmd.Parameters.Add(new NpgsqlParameter { Value = cl.Name.Value.ToLowerInvariant() });
                    if (cmd.ExecuteScalar() != null) throw new TsqlError(15025, $"The server principal '{cl.Name.Value}' already exists.");
                    // the password goes to PostgreSQL, which checks it when the login signs in (a Windows login gets none)
                    using var make = new NpgsqlCommand("SELECT format('CREATE ROLE %I LOGIN PASSWORD %L', $1::text, $2::text)", S.Pg);
                    make.Parameters.Add(new NpgsqlParameter { Value = cl.Name.Value.ToLowerInvariant() });
                    make.Parameters.Add(new NpgsqlParameter { Value = ((cl.Source as PasswordCreateLoginSource)?.Password as StringLiteral)?.Value ?? (object)DBNull.Value });
                    Raw((string)make.ExecuteScalar()); break;
                }
            case CreateUserStatement cu:
                {
                    using var cmd = new NpgsqlCommand("INSERT INTO _users (name) VALUES ($1)", S.Pg);
                    cmd.Parameters.Add(new NpgsqlParameter { Value = cu.Name.Value });
                    try { cmd.ExecuteNonQuery(); } catch (PostgresException e) { throw Map(e); }
                    break;
                }
            case DropUserStatement du:
                {
                    using var cmd = new NpgsqlCommand("DELETE FROM _users WHERE name = $1::citext", S.Pg);
                    cmd.Parameters.Add(new NpgsqlParameter { Value = du.Name.Value }); cmd.ExecuteNonQuery(); break;
                }
            case DropLoginStatement dl: Raw("DROP ROLE IF EXISTS " + Translator.Quote(dl.Name.Value.ToLowerInvariant())); break;
            case AlterAuthorizationStatement: case GrantStatement: case DenyStatement: case RevokeStatement: case AlterDatabaseStatement:
            case SetTransactionIsolationLevelStatement: case AlterLoginStatement: case AlterUserStatement: case CheckpointStatement:
            case DbccStatement: case AlterTableConstraintModificationStatement: case SetCommandStatement: case SetOnOffStatement:
            case CreateStatisticsStatement: case UpdateStatisticsStatement: case AlterRoleStatement: case CreateRoleStatement:
                break; // permissions, options and storage: nothing to do on the stand-in
            case CreateTableStatement ct: CreateTable(ct); break;
            case AlterTableAddTableElementStatement at: AlterAdd(at, f); break;
            case AlterTableAlterColumnStatement ac: AlterColumn(ac); break;
            case AlterTableDropTableElementStatement ad:
                foreach (var e in ad.AlterTableDropTableElements)
                    Raw($"ALTER TABLE {PgObj(ad.SchemaObjectName)} DROP {(e.TableElementType == TableElementType.Column ? "COLUMN" : "CONSTRAINT")} IF EXISTS {Translator.Quote(e.Name.Value.ToLowerInvariant())}" + (e.TableElementType == TableElementType.Column ? " CASCADE" : ""));
                break;
            case DropTableStatement dt:
                foreach (var o in dt.Objects) Pg($"DROP TABLE {(dt.IsIfExists ? "IF EXISTS " : "")}{PgObj(o)} CASCADE");
                break;
            case DropViewStatement dv:
                foreach (var o in dv.Objects) Pg($"DROP VIEW {(dv.IsIfExists ? "IF EXISTS " : "")}{PgObj(o)} CASCADE");
                break;
            case CreateViewStatement cv: CreateView(cv.SchemaObjectName, cv.SelectStatement, cv.Columns, f, false); break;
            case AlterViewStatement av: CreateView(av.SchemaObjectName, av.SelectStatement, av.Columns, f, true); break;
            case CreateOrAlterViewStatement cav: CreateView(cav.SchemaObjectName, cav.SelectStatement, cav.Columns, f, true); break;
            case CreateIndexStatement ci:
                if (ci.Unique)
                    Pg($"CREATE UNIQUE INDEX IF NOT EXISTS {Translator.Quote((Obj(ci.OnName) + "_" + ci.Name.Value).ToLowerInvariant())} ON {PgObj(ci.OnName)} ({string.Join(", ", ci.Columns.Select(c => Translator.Quote(c.Column.MultiPartIdentifier.Identifiers.Last().Value.ToLowerInvariant())))})");
                break;
            case DropIndexStatement: break;
            case ProcedureStatementBody pb: StoreProc(pb, st is AlterProcedureStatement || st is CreateOrAlterProcedureStatement, "P"); break;
            case FunctionStatementBody fb: StoreObject(fb.Name, fb, "FN", st is not CreateFunctionStatement); CreateFunction(fb, f); break;
            case TriggerStatementBody tb: StoreObject(tb.Name, tb, "TR", st is not CreateTriggerStatement); break;
            case DropProcedureStatement dp: foreach (var o in dp.Objects) DropObject(o, "P", dp.IsIfExists); break;
            case DropFunctionStatement df: foreach (var o in df.Objects) { DropObject(o, "FN", df.IsIfExists); Pg("DROP FUNCTION IF EXISTS " + PgObj(o)); } break;
            case DropTriggerStatement dtr: foreach (var o in dtr.Objects) DropObject(o, "TR", dtr.IsIfExists); break;
            case TruncateTableStatement tt: Pg("TRUNCATE TABLE " + PgObj(tt.TableName) + " RESTART IDENTITY"); break;
            default: RunSql(st, f); break;
        }
    }

    void Pg(string sql)
    {
        Query(sql, null, out _, out _);
    }

    void ExecSelect(SelectStatement sel, Frame f)
    {
        var qs = sel.QueryExpression as QuerySpecification;
        var sets = qs?.SelectElements.OfType<SelectSetVariable>().ToList();
        if (sets == null || sets.Count == 0) { RunSql(sel, f); return; }
        var tr = Tr(sel, f);
        var rows = Query(tr.Range(sel), tr.Params, out _, out _);
        S.RowCount = rows.Count;
        foreach (var row in rows)
            for (int i = 0; i < sets.Count; i++) Assign(f, sets[i].Variable.Name, row[i], sets[i].AssignmentKind);
    }

    void ResyncIdentity(string table)
    {
        try
        {
            var rows = Query($"SELECT attname::text FROM pg_attribute WHERE attrelid = '{table.Replace("'", "''")}'::regclass AND attidentity <> ''", null, out _, out _);
            foreach (var r in rows)
            {
                string c = Translator.Quote((string)r[0]);
                Query($"SELECT setval(pg_get_serial_sequence('{table.Replace("'", "''")}', $1), coalesce((SELECT max({c}) FROM {table}), 0) + 1, false)",
                    new List<NpgsqlParameter> { new() { Value = (string)r[0] } }, out _, out _);
            }
        }
        catch (TsqlError) { }
    }

    // ---------------------------------------------------------------- tables and views

    string ColumnDef(ColumnDefinition c, Frame f, List<string> names)
    {
        names.Add(c.ColumnIdentifier.Value);
        var sb = new StringBuilder(Translator.Quote(c.ColumnIdentifier.Value.ToLowerInvariant()));
        if (c.ComputedColumnExpression != null) { sb.Append(" citext"); return sb.ToString(); }
        sb.Append(' ').Append(Types.Pg(c.DataType, c.IdentityOptions != null));
        if (c.IdentityOptions != null)
        {
            var io = c.IdentityOptions;
            sb.Append(" GENERATED BY DEFAULT AS IDENTITY");
            if (io.IdentitySeed != null) sb.Append($" (START WITH {Tr(io.IdentitySeed, f).Range(io.IdentitySeed)} INCREMENT BY {Tr(io.IdentityIncrement, f).Range(io.IdentityIncrement)})");
        }
        if (c.DefaultConstraint != null) sb.Append(" DEFAULT ").Append(Tr(c.DefaultConstraint.Expression, f).Range(c.DefaultConstraint.Expression));
        foreach (var k in c.Constraints)
        {
            if (k is NullableConstraintDefinition nc) sb.Append(nc.Nullable ? " NULL" : " NOT NULL");
            else if (k is UniqueConstraintDefinition u) sb.Append(u.IsPrimaryKey ? " PRIMARY KEY" : " UNIQUE");
        }
        return sb.ToString();
    }

    static string KeyDef(UniqueConstraintDefinition u) =>
        (u.ConstraintIdentifier != null ? "CONSTRAINT " + Translator.Quote(u.ConstraintIdentifier.Value.ToLowerInvariant()) + " " : "") +
        (u.IsPrimaryKey ? "PRIMARY KEY" : "UNIQUE") + " (" + string.Join(", ", u.Columns.Select(c => Translator.Quote(c.Column.MultiPartIdentifier.Identifiers.Last().Value.ToLowerInvariant()))) + ")";

    void CreateTable(CreateTableStatement ct)
    {
        var f = new Frame(); var names = new List<string>();
        var parts = ct.Definition.ColumnDefinitions.Select(c => ColumnDef(c, f, names)).ToList();
        parts.AddRange(ct.Definition.TableConstraints.OfType<UniqueConstraintDefinition>().Select(KeyDef));
        string name = PgObj(ct.SchemaObjectName);
        bool temp = ct.SchemaObjectName.BaseIdentifier.Value.StartsWith("#");
        Pg($"CREATE {(temp ? "TEMP " : "")}TABLE {name} ({string.Join(", ", parts)})");
        foreach (var d in ct.Definition.TableConstraints.OfType<DefaultConstraintDefinition>().Where(d => d.Column != null))
            Pg($"ALTER TABLE {name} ALTER COLUMN {Translator.Quote(d.Column.Value.ToLowerInvariant())} SET DEFAULT {Tr(d.Expression, f).Range(d.Expression)}");
        names.Add(ct.SchemaObjectName.BaseIdentifier.Value);
        Server.RememberColumns(S.Pg, names);
        Done(-1);
    }

    void AlterAdd(AlterTableAddTableElementStatement at, Frame f)
    {
        string name = PgObj(at.SchemaObjectName); var names = new List<string>();
        foreach (var c in at.Definition.ColumnDefinitions) Pg($"ALTER TABLE {name} ADD COLUMN {ColumnDef(c, f, names)}");
        foreach (var k in at.Definition.TableConstraints)
        {
            if (k is UniqueConstraintDefinition u) Pg($"ALTER TABLE {name} ADD {KeyDef(u)}");
            else if (k is DefaultConstraintDefinition d && d.Column != null)
                Pg($"ALTER TABLE {name} ALTER COLUMN {Translator.Quote(d.Column.Value.ToLowerInvariant())} SET DEFAULT {Tr(d.Expression, f).Range(d.Expression)}");
        }
        Server.RememberColumns(S.Pg, names);
    }

    void AlterColumn(AlterTableAlterColumnStatement ac)
    {
        string name = PgObj(ac.SchemaObjectName), col = Translator.Quote(ac.ColumnIdentifier.Value.ToLowerInvariant());
        if (ac.DataType != null)
        {
            string ty = Types.Pg(ac.DataType);
            Pg($"ALTER TABLE {name} ALTER COLUMN {col} TYPE {ty} USING {col}::text::{ty}");
        }
        var opt = ac.AlterTableAlterColumnOption;
        if (opt == AlterTableAlterColumnOption.NoOptionDefined && ac.DataType != null)
        {
            // the statement's own NULL / NOT NULL follows the type
            var txt = string.Concat(Enumerable.Range(ac.FirstTokenIndex, ac.LastTokenIndex - ac.FirstTokenIndex + 1).Select(i => ac.ScriptTokenStream[i].Text)).ToUpperInvariant();
            if (System.Text.RegularExpressions.Regex.IsMatch(txt, @"NOT\s+NULL\s*;?\s*$")) Pg($"ALTER TABLE {name} ALTER COLUMN {col} SET NOT NULL");
            else if (System.Text.RegularExpressions.Regex.IsMatch(txt, @"NULL\s*;?\s*$")) Pg($"ALTER TABLE {name} ALTER COLUMN {col} DROP NOT NULL");
        }
    }

    void CreateView(SchemaObjectName n, SelectStatement sel, IList<Identifier> cols, Frame f, bool replace)
    {
        var tr = Tr(sel, f); string body = tr.Range(sel); string name = PgObj(n);
        if (tr.Params.Count > 0) throw new TsqlError(137, "Variables are not allowed in a view.");
        if (replace) Pg($"DROP VIEW IF EXISTS {name} CASCADE");
        string collist = cols != null && cols.Count > 0 ? " (" + string.Join(", ", cols.Select(c => Translator.Quote(c.Value.ToLowerInvariant()))) + ")" : "";
        Pg($"CREATE VIEW {name}{collist} AS {body}");
        Server.RememberColumns(S.Pg, tr.Aliases.Values.Concat(cols?.Select(c => c.Value) ?? Enumerable.Empty<string>()).Append(n.BaseIdentifier.Value));
    }

    /// <summary>A scalar function whose body is one RETURN becomes a PostgreSQL SQL function; others are kept as text only.</summary>
    void CreateFunction(FunctionStatementBody fb, Frame f)
    {
        if (fb.ReturnType is not ScalarFunctionReturnType sr) return;
        var list = fb.StatementList?.Statements;
        while (list?.Count == 1 && list[0] is BeginEndBlockStatement be) list = be.StatementList.Statements;
        if (list?.Count != 1 || list[0] is not ReturnStatement { Expression: not null } ret) return;
        var args = fb.Parameters.Select((p, i) => (p.VariableName.Value, "$" + (i + 1))).ToDictionary(a => a.Item1, a => a.Item2, StringComparer.OrdinalIgnoreCase);
        var tr = new Translator(ret.Expression, n => args.TryGetValue(n, out var a) ? new TableRef(a) : new TsqlError(137, $"Must declare the scalar variable \"{n}\".", 15));
        string rt = Types.Pg(sr.DataType), name = PgObj(fb.Name);
        Pg($"DROP FUNCTION IF EXISTS {name}");
        Pg($"CREATE FUNCTION {name}({string.Join(", ", fb.Parameters.Select(p => Types.Pg(p.DataType)))}) RETURNS {rt} LANGUAGE sql STABLE AS $fn$ SELECT CAST(({tr.Range(ret.Expression)}) AS {rt}) $fn$");
    }

    // ---------------------------------------------------------------- procedures

    string FragmentText(TSqlFragment st)
    {
        var sb = new StringBuilder();
        for (int i = st.FirstTokenIndex; i <= st.LastTokenIndex; i++) sb.Append(st.ScriptTokenStream[i].Text);
        return sb.ToString();
    }

    void StoreProc(ProcedureStatementBody pb, bool replace, string kind) => StoreObject(pb.ProcedureReference.Name, pb, kind, replace);

    void StoreObject(SchemaObjectName n, TSqlFragment body, string kind, bool replace)
    {
        string name = Obj(n);
        using var cmd = new NpgsqlCommand(replace
            ? "INSERT INTO _procs (name, kind, body) VALUES ($1, $2, $3) ON CONFLICT (name) DO UPDATE SET body = excluded.body, kind = excluded.kind"
            : "INSERT INTO _procs (name, kind, body) VALUES ($1, $2, $3)", S.Pg);
        cmd.Parameters.Add(new NpgsqlParameter { Value = name }); cmd.Parameters.Add(new NpgsqlParameter { Value = kind });
        cmd.Parameters.Add(new NpgsqlParameter { Value = FragmentText(body) });
        try { cmd.ExecuteNonQuery(); }
        catch (PostgresException e) when (e.SqlState == "23505") { throw new TsqlError(2714, $"There is already an object named '{name}' in the database."); }
        ProcCache.Clear();
        Done(-1);
    }

    void DropObject(SchemaObjectName n, string kind, bool ifExists)
    {
        using var cmd = new NpgsqlCommand("DELETE FROM _procs WHERE name = $1::citext", S.Pg);
        cmd.Parameters.Add(new NpgsqlParameter { Value = Obj(n) });
        if (cmd.ExecuteNonQuery() == 0 && !ifExists) throw new TsqlError(3701, $"Cannot drop the object '{Obj(n)}', because it does not exist or you do not have permission.");
        ProcCache.Clear();
    }

    ProcedureStatementBody LoadProc(string name)
    {
        string key = S.Pg.Database + "|" + name.ToLowerInvariant();
        if (ProcCache.TryGetValue(key, out var p)) return p;
        using var cmd = new NpgsqlCommand("SELECT body FROM _procs WHERE name = $1::citext AND kind = 'P'", S.Pg);
        cmd.Parameters.Add(new NpgsqlParameter { Value = name });
        var body = cmd.ExecuteScalar() as string;
        if (body == null) throw new TsqlError(2812, $"Could not find stored procedure '{name}'.");
        p = Parse(body).Batches[0].Statements[0] as ProcedureStatementBody;
        ProcCache[key] = p; return p;
    }

    public static string ProcName(string n)
    {
        var parts = n.Split('.'); var b = parts[^1].Trim();
        if (b.StartsWith("[")) b = b[1..^1];
        return b;
    }

    /// <summary>Calls a procedure with named or positional arguments; returns the status; output values come back in args.</summary>
    public int CallProc(string name, List<(string name, object value, string type, bool output)> args, Dictionary<string, object> outputs)
    {
        name = ProcName(name);
        if (SystemProcs.Contains(name)) switch (name.ToLowerInvariant())
        {
            case "sp_addrolemember": case "sp_droprolemember": case "sp_grantdbaccess": case "sp_defaultdb": case "sp_addsrvrolemember":
            case "sp_changedbowner": case "sp_dboption": case "sp_configure": case "sp_grantlogin": case "sp_password": case "sp_reset_connection":
                return 0;
            case "sp_addlogin":
                {
                    var f0 = new Frame(); var script = Parse("CREATE LOGIN [" + Conv.ToStr(args[0].value).Replace("]", "]]") + "] WITH PASSWORD = N'" + (args.Count > 1 ? Conv.ToStr(args[1].value) : "")?.Replace("'", "''") + "'");
                    RunList(script.Batches[0].Statements, f0); return 0;
                }
            case "sp_executesql":
                {
                    var f1 = new Frame();
                    foreach (var a in args.Skip(2)) f1.Vars[a.name] = new Var(a.type, a.value);
                    // declared parameters that were not passed stay NULL
                    if (args.Count > 1 && args[1].value is string decl)
                        foreach (System.Text.RegularExpressions.Match m in System.Text.RegularExpressions.Regex.Matches(decl, @"(@\w+)\s+(\w+)"))
                            if (!f1.Vars.ContainsKey(m.Groups[1].Value)) f1.Vars[m.Groups[1].Value] = new Var(m.Groups[2].Value.ToLowerInvariant(), null);
                    procDepth++;
                    try { RunBatch(Conv.ToStr(args[0].value), f1); }
                    finally { procDepth--; DropTables(f1); }
                    foreach (var a in args.Skip(2).Where(a => a.output)) outputs[a.name] = f1.Vars[a.name].Value;
                    return 0;
                }
            case "sp_rename":
                {
                    string from = Conv.ToStr(args[0].value), to = Conv.ToStr(args[1].value), type = args.Count > 2 ? Conv.ToStr(args[2].value) : null;
                    var parts = from.Replace("[", "").Replace("]", "").Split('.').Where(x => !x.Equals("dbo", StringComparison.OrdinalIgnoreCase)).ToArray();
                    if (type != null && type.Equals("column", StringComparison.OrdinalIgnoreCase))
                        Pg($"ALTER TABLE {Translator.Quote(parts[0].ToLowerInvariant())} RENAME COLUMN {Translator.Quote(parts[1].ToLowerInvariant())} TO {Translator.Quote(to.ToLowerInvariant())}");
                    else Pg($"ALTER TABLE {Translator.Quote(parts[0].ToLowerInvariant())} RENAME TO {Translator.Quote(to.ToLowerInvariant())}");
                    Server.RememberColumns(S.Pg, new[] { to });
                    return 0;
                }
        }
        var p = LoadProc(name);
        var f = new Frame { Proc = name };
        var used = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        for (int i = 0; i < p.Parameters.Count; i++)
        {
            var pp = p.Parameters[i]; string pn = pp.VariableName.Value;
            int ai = args.FindIndex(a => a.name != null && a.name.Equals(pn, StringComparison.OrdinalIgnoreCase));
            if (ai < 0 && i < args.Count && args[i].name == null) ai = i;
            var v = new Var(Types.Name(pp.DataType), null); f.Vars[pn] = v;
            if (ai >= 0 && !(args[ai].value is DefaultMarker)) { v.Value = Types.Coerce(v.Type, args[ai].value); used.Add(pn); }
            else if (pp.Value != null) v.Value = Types.Coerce(v.Type, Eval(pp.Value, f));
            else if (ai < 0) throw new TsqlError(201, $"Procedure or function '{name}' expects parameter '{pn}', which was not supplied.");
        }
        foreach (var a in args.Where(a => a.name != null && !f.Vars.ContainsKey(a.name)))
            throw new TsqlError(8145, $"{a.name} is not a parameter for procedure {name}.");
        int status = 0; bool nocount = S.NoCount;
        procDepth++;
        try { RunList(p.StatementList?.Statements ?? new List<TSqlStatement>(), f); }
        catch (ReturnSignal r) { status = r.Status ?? 0; }
        finally { procDepth--; S.NoCount = nocount; DropTables(f); }
        foreach (var pp in p.Parameters.Where(x => x.Modifier == ParameterModifier.Output))
            outputs[pp.VariableName.Value] = f.Vars[pp.VariableName.Value].Value;
        return status;
    }

    static readonly HashSet<string> SystemProcs = new(StringComparer.OrdinalIgnoreCase)
    { "sp_addrolemember", "sp_droprolemember", "sp_grantdbaccess", "sp_defaultdb", "sp_addsrvrolemember", "sp_changedbowner", "sp_dboption", "sp_configure",
      "sp_grantlogin", "sp_password", "sp_reset_connection", "sp_addlogin", "sp_executesql", "sp_rename" };

    public sealed class DefaultMarker { public static readonly DefaultMarker I = new(); }

    void ExecExecute(ExecuteSpecification spec, Frame f)
    {
        switch (spec.ExecutableEntity)
        {
            case ExecutableStringList sl:
                {
                    string sql = string.Concat(sl.Strings.Select(s => Conv.ToStr(Eval(s, f))));
                    var f2 = new Frame(); try { RunBatch(sql, f2); } finally { DropTables(f2); } break;
                }
            case ExecutableProcedureReference pr:
                {
                    string name = pr.ProcedureReference.ProcedureReference?.Name?.BaseIdentifier.Value
                        ?? Conv.ToStr(Eval(pr.ProcedureReference.ProcedureVariable, f));
                    var args = new List<(string, object, string, bool)>();
                    foreach (var a in pr.Parameters)
                    {
                        object v = a.ParameterValue switch
                        {
                            DefaultLiteral => DefaultMarker.I,
                            ColumnReferenceExpression cr when cr.MultiPartIdentifier?.Count == 1 => cr.MultiPartIdentifier[0].Value, // EXEC p [name]
                            IdentifierLiteral il => il.Value,
                            _ => Eval(a.ParameterValue, f)
                        };
                        string ty = a.ParameterValue is VariableReference vr && f.Vars.TryGetValue(vr.Name, out var vv) ? vv.Type : v is int ? "int" : v is decimal ? "decimal" : "nvarchar";
                        args.Add((a.Variable?.Name, v, ty, a.IsOutput));
                    }
                    var outs = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                    int st = CallProc(name, args, outs);
                    var p = SystemProcs.Contains(ProcName(name)) ? null : LoadProc(ProcName(name));
                    for (int i = 0; i < pr.Parameters.Count; i++)
                    {
                        var a = pr.Parameters[i];
                        if (!a.IsOutput || a.ParameterValue is not VariableReference target) continue;
                        string pn = a.Variable?.Name ?? (p != null && i < p.Parameters.Count ? p.Parameters[i].VariableName.Value : null);
                        if (pn != null && outs.TryGetValue(pn, out var ov)) Assign(f, target.Name, ov);
                    }
                    if (spec.Variable != null) Assign(f, spec.Variable.Name, st);
                    break;
                }
        }
    }
}
