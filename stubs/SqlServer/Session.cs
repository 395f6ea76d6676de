// Stand-in for Microsoft SQL Server: one client connection — PRELOGIN, LOGIN7, SQL batches, RPC
// calls, transaction manager requests and attention — on top of one PostgreSQL connection.
using System.Net.Sockets;
using System.Text;
using Npgsql;

namespace SqlServerStandIn;

class Session
{
    readonly TdsIO io; readonly Interp interp;
    public NpgsqlConnection Pg; public string Db, LoginDb;
    public bool NoCount; public long RowCount; public int TranCount; long txId;
    public readonly HashSet<string> Savepoints = new();

    public Session(TcpClient c) { io = new TdsIO(c.GetStream()); interp = new Interp(this); }

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, status, data) = io.Read();
                var w = new TdsWriter(); interp.W = w;
                if ((status & 0x08) != 0 && Pg != null) Reset(w);
                else if (Pg != null && Pg.State != System.Data.ConnectionState.Open) try { Open(Db); } catch (NpgsqlException e) { Server.Log("reopen: " + e.Message); }
                try
                {
                    switch (type)
                    {
                        case 0x12: PreLogin(); continue;
                        case 0x10: if (!Login(data, w)) { io.Send(4, w.M.ToArray()); return; } break;
                        case 0x01: Batch(data, w); break;
                        case 0x03: Rpc(data, w); break;
                        case 0x0E: TxRequest(data, w); break;
                        case 0x06: w.Done(0xFD, 0x20, 0, 0); break;
                        default: w.Message(true, 50000, 16, $"TDS request type {type} is not supported by the stand-in"); w.Done(0xFD, 2, 0, 0); break;
                    }
                }
                catch (TsqlError e) { interp.Error(e); w.Done(0xFD, 0, 0, 0); }
                catch (NpgsqlException e) { interp.Error(new TsqlError(50000, e.Message, 20)); w.Done(0xFD, 0, 0, 0); }
                catch (Exception e) when (e is not IOException) { Server.Log(e.ToString()); interp.Error(new TsqlError(50000, "SQL Server stand-in: " + e.Message)); w.Done(0xFD, 0, 0, 0); }
                io.Send(4, w.M.ToArray());
            }
        }
        catch (EndOfStreamException) { }
        catch (IOException) { }
        finally { try { Pg?.Dispose(); } catch { } }
    }

    void Reset(TdsWriter w)
    {
        // a pooled client session starts afresh, as after sp_reset_connection: new PostgreSQL session in the login database
        if (TranCount > 0) { try { interp.Raw("ROLLBACK"); } catch { } TranCount = 0; }
        NoCount = false;
        try { Open(LoginDb); } catch (NpgsqlException e) { Server.Log("reset: " + e.Message); }
        w.EnvChangeBytes(18, Array.Empty<byte>(), Array.Empty<byte>());
    }

    void PreLogin()
    {
        // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
        var opts = new (byte tok, byte[] data)[] { (0, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (3, new byte[4]), (4, new byte[] { 0 }) };
        var ms = new MemoryStream(); int off = opts.Length * 5 + 1;
        foreach (var o in opts) { ms.WriteByte(o.tok); ms.WriteByte((byte)(off >> 8)); ms.WriteByte((byte)off); ms.WriteByte(0); ms.WriteByte((byte)o.data.Length); off += o.data.Length; }
        ms.WriteByte(0xFF);
        foreach (var o in opts) ms.Write(o.data);
        io.Send(4, ms.ToArray());
    }

    bool Login(byte[] d, TdsWriter w)
    {
        int packetSize = BitConverter.ToInt32(d, 8);
        string Field(int at, bool password = false)
        {
            int ib = BitConverter.ToUInt16(d, at), cch = BitConverter.ToUInt16(d, at + 2); var b = d.AsSpan(ib, cch * 2).ToArray();
            if (password) for (int i = 0; i < b.Length; i++) { int x = b[i] ^ 0xA5; b[i] = (byte)((x << 4) | (x >> 4)); } // LOGIN7 scrambles the password
            return Encoding.Unicode.GetString(b);
        }
        string db = Field(68); if (string.IsNullOrWhiteSpace(db)) db = "master";
        if (!Server.LoginOk(Field(40), Field(44, true)))
        {
            w.Message(true, 18456, 14, $"Login failed for user '{Field(40)}'.");
            w.Done(0xFD, 2, 0, 0); return false;
        }
        if (!Server.DatabaseExists(db))
        {
            w.Message(true, 4060, 11, $"Cannot open database \"{db}\" requested by the login. The login failed.");
            w.Message(true, 18456, 14, $"Login failed for user '{Field(40)}'.");
            w.Done(0xFD, 2, 0, 0); return false;
        }
        Open(db); LoginDb = db;
        w.EnvChange(1, db, "master");
        w.Message(false, 5701, 0, $"Changed database context to '{db}'.");
        w.Collate();
        w.EnvChange(2, "us_english", "");
        w.Token(0xAD, t => { t.U8(1); t.Bytes(new byte[] { 0x74, 0, 0, 4 }); t.BVarChar("Microsoft SQL Server"); t.Bytes(new byte[] { 15, 0, 0x07, 0xD0 }); });
        if (packetSize >= 512 && packetSize <= 32767) io.PacketSize = packetSize;
        w.EnvChange(4, io.PacketSize.ToString(), "4096");
        w.Done(0xFD, 0, 0, 0);
        return true;
    }

    void Open(string db)
    {
        Pg?.Dispose();
        Pg = new NpgsqlConnection(Server.ConnStr(db)); Pg.Open(); Db = db; TranCount = 0;
        Server.Patch(Pg);
        using var cmd = new NpgsqlCommand("SELECT set_config('sqlstandin.db', $1, false)", Pg); // DB_NAME() as the client wrote it
        cmd.Parameters.Add(new NpgsqlParameter { Value = db }); cmd.ExecuteNonQuery();
    }

    public void UseDatabase(string db, TdsWriter w)
    {
        if (!Server.DatabaseExists(db)) throw new TsqlError(911, $"Database '{db}' does not exist. Make sure that the name is entered correctly.");
        if (TranCount > 0) throw new TsqlError(226, "USE is not allowed within a transaction on the stand-in.");
        string old = Db; Open(db);
        w.EnvChange(1, db, old);
        w.Message(false, 5701, 0, $"Changed database context to '{db}'.");
    }

    void Batch(byte[] d, TdsWriter w)
    {
        var r = new TdsReader(d); r.SkipAllHeaders();
        string sql = Encoding.Unicode.GetString(d, r.P, d.Length - r.P);
        Server.Log("batch: " + sql);
        var f = new Frame();
        try { interp.RunBatch(sql, f); } catch (BatchAbortSignal) { } finally { interp.DropTables(f); }
        w.Done(0xFD, 0, 0, 0);
    }

    void Rpc(byte[] d, TdsWriter w)
    {
        var r = new TdsReader(d); r.SkipAllHeaders();
        while (!r.Eof)
        {
            int nl = r.U16(); string name;
            if (nl == 0xFFFF) { int id = r.U16(); name = id switch { 10 => "sp_executesql", 11 => "sp_prepare", 12 => "sp_execute", 13 => "sp_prepexec", 15 => "sp_unprepare", _ => "sp_" + id }; }
            else name = r.Uni(nl);
            r.U16();
            var ps = new List<TdsParam>();
            while (!r.Eof && r.B[r.P] != 0x80 && r.B[r.P] != 0xFF) ps.Add(r.Param());
            Server.Log("rpc: " + name + " " + string.Join(", ", ps.Select(p => p.Name + "=" + p.Value)));
            var args = ps.Select(p => (string.IsNullOrEmpty(p.Name) ? null : p.Name, p.Value, p.SqlType, p.Output)).ToList();
            var outs = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            int status = 0; bool failed = false;
            try { status = interp.CallProc(name, args, outs); }
            catch (TsqlError e) { interp.Error(e); failed = true; }
            catch (BatchAbortSignal) { failed = true; }
            w.U8(0x79); w.I32(status);
            for (int i = 0; i < ps.Count; i++)
            {
                if (!ps[i].Output) continue;
                var c = ps[i].Col; object v = outs.TryGetValue(ps[i].Name, out var o) ? o : ps[i].Value;
                if (c.Kind == TdsKind.NVar && v != null && Conv.ToStr(v).Length > 4000) c.Max = true;
                w.U8(0xAC); w.U16(i); w.BVarChar(ps[i].Name); w.U8(1); w.U32(0); w.U16(0x0009); w.TypeInfo(c);
                object ov; try { ov = v == null ? null : Types.Coerce(ps[i].SqlType, v); } catch (TsqlError) { ov = null; }
                w.Value(c, ov);
            }
            bool more = !r.Eof; if (more) r.U8();
            w.Done(0xFE, (failed ? 2 : 0) | (more ? 1 : 0), 0xE0, 0);
        }
    }

    void TxRequest(byte[] d, TdsWriter w)
    {
        var r = new TdsReader(d); r.SkipAllHeaders();
        int type = r.U16();
        string Name() => Encoding.Unicode.GetString(r.Take(r.U8())); // length in bytes here
        switch (type)
        {
            case 5: Begin(w); break;
            case 7: Commit(w, true); if (!r.Eof) { Name(); if (!r.Eof && (r.U8() & 1) != 0) Begin(w); } break;
            case 8:
                {
                    string name = r.Eof ? "" : Name();
                    if (name != "" && Savepoints.Contains(name.ToLowerInvariant())) interp.Raw("ROLLBACK TO SAVEPOINT " + Translator.Quote(name.ToLowerInvariant()));
                    else { Rollback(w); if (!r.Eof && (r.U8() & 1) != 0) Begin(w); }
                    break;
                }
            case 9: { string name = Name().ToLowerInvariant(); Savepoints.Add(name); interp.Raw("SAVEPOINT " + Translator.Quote(name)); break; }
            default: throw new TsqlError(50000, "Distributed transactions are not supported by the stand-in.");
        }
        w.Done(0xFD, 0, 0, 0);
    }

    byte[] TxBytes() => BitConverter.GetBytes(txId);

    public void Begin(TdsWriter w)
    {
        if (TranCount++ > 0) return;
        interp.Raw("BEGIN"); txId++; Savepoints.Clear();
        w.EnvChangeBytes(8, TxBytes(), Array.Empty<byte>());
    }

    public void Commit(TdsWriter w, bool all = false)
    {
        if (TranCount == 0) throw new TsqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        if (!all && --TranCount > 0) return;
        TranCount = 0; interp.Raw("COMMIT");
        w.EnvChangeBytes(9, Array.Empty<byte>(), TxBytes());
    }

    public void Rollback(TdsWriter w)
    {
        if (TranCount == 0) throw new TsqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        TranCount = 0; interp.Raw("ROLLBACK");
        w.EnvChangeBytes(10, Array.Empty<byte>(), TxBytes());
    }
}
