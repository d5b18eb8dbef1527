// Stand-in for SQL Server: one client connection. Answers PRELOGIN/LOGIN7, runs SQL batches, RPC calls
// (sp_executesql and stored procedures by name) and transaction requests on PostgreSQL through Npgsql.
using System.Net.Sockets;
using System.Text;
using Npgsql;

namespace SqlServerStandIn;

class Session(TcpClient client)
{
    public static string PgBase = "Host=127.0.0.1;Port=55432;Username=postgres";
    public static readonly Dictionary<string, string> SchemaNames = new();

    readonly TdsStream io = new(client.GetStream());
    TdsWriter w;
    NpgsqlConnection pg;
    string db, loginDb, dbShown;
    byte done = 0xFD;                      // DONE, or DONEINPROC inside an RPC
    Dictionary<string, object> vars = new();
    Dictionary<string, string> names;
    long tran;

    public void Run()
    {
        try
        {
            var (type, _, data) = io.Read();
            if (type != 18) return;
            io.Send(4, PreloginReply());
            (type, _, data) = io.Read();
            if (type != 16) return;
            w = new TdsWriter();
            Login(data);
            io.Send(4, w.Ms.ToArray());
            if (pg == null) return;
            while (true)
            {
                (type, var status, data) = io.Read();
                if (data == null) break;
                w = new TdsWriter();
                done = 0xFD;
                try
                {
                    if ((status & 0x08) != 0 && db != Map(loginDb) || pg.State != System.Data.ConnectionState.Open) Use((status & 0x08) != 0 ? loginDb : dbShown, false);
                    if (type == 1) Batch(data);
                    else if (type == 3) Rpc(data);
                    else if (type == 14) Transaction(data);
                    else if (type == 6) { w.Done(0xFD, TdsWriter.DoneAttn, 0, 0); }
                }
                catch (Exception e) when (e is not IOException)
                {
                    Console.Error.WriteLine($"error: {e.Message}");
                    w.Error(e is PostgresException pe ? pe.MessageText : e.Message);
                    w.Done(type == 3 ? (byte)0xFE : (byte)0xFD, TdsWriter.DoneError, 0, 0);
                }
                io.Send(4, w.Ms.ToArray());
            }
        }
        catch (Exception e) when (e is IOException or SocketException or ObjectDisposedException) { }
        catch (Exception e) { Console.Error.WriteLine($"session ended: {e}"); }
        finally { pg?.Dispose(); client.Dispose(); }
    }

    static byte[] PreloginReply()
    {
        var w = new TdsWriter();
        byte[][] opts = { new byte[] { 13, 0, 0x07, 0xD0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, Array.Empty<byte>(), new byte[] { 0 } };
        int off = opts.Length * 5 + 1;
        for (int i = 0; i < opts.Length; i++)
        {
            w.U8((byte)i); w.U8((byte)(off >> 8)); w.U8((byte)off); w.U8(0); w.U8((byte)opts[i].Length);
            off += opts[i].Length;
        }
        w.U8(0xFF);
        foreach (var o in opts) w.Bytes(o);
        return w.Ms.ToArray();
    }

    void Login(byte[] d)
    {
        var r = new TdsReader(d, 8);
        int size = (int)r.U32();
        r.Pos = 68;
        int ib = r.U16(), cch = r.U16();
        loginDb = cch > 0 ? Encoding.Unicode.GetString(d, ib, cch * 2) : "TALVITRAData";
        try { Use(loginDb, false); }
        catch (NpgsqlException e) { w.Error($"Cannot open database \"{loginDb}\" requested by the login. {e.Message}", 4060, 11); w.Done(0xFD, TdsWriter.DoneError, 0, 0); return; }
        w.EnvChange(1, loginDb, "master");
        w.EnvChange(7, Col.Collation, Array.Empty<byte>());
        w.EnvChange(2, "us_english", "");
        if (size >= 512) io.PacketSize = size;
        w.EnvChange(4, io.PacketSize.ToString(), "4096");
        var ack = new TdsWriter();
        ack.U8(1); ack.Bytes(new byte[] { 0x74, 0, 0, 4 }); ack.BVarChar("SQL Server stand-in"); ack.Bytes(new byte[] { 13, 0, 0x07, 0xD0 });
        w.U8(0xAD); w.U16((int)ack.Ms.Length); w.Bytes(ack.Ms.ToArray());
        w.Done(0xFD, 0, 0, 0);
    }

    static string Map(string catalog)
    {
        var c = catalog.ToLowerInvariant();
        return c.EndsWith("_arch") ? "talvitradata_arch" : "talvitradata";
    }

    void Use(string catalog, bool announce)
    {
        var next = new NpgsqlConnection($"{PgBase};Database={Map(catalog)};Options=-c DateStyle=ISO,MDY");
        next.Open();
        pg?.Dispose();
        pg = next;
        db = Map(catalog);
        if (announce) w.EnvChange(1, catalog, dbShown);
        dbShown = catalog;
        tran = 0;
    }

    static int SkipHeaders(TdsReader r) => r.Pos = (int)r.U32();

    void Batch(byte[] d)
    {
        var r = new TdsReader(d);
        SkipHeaders(r);
        vars = new();
        RunSql(Encoding.Unicode.GetString(d, r.Pos, d.Length - r.Pos));
        w.Done(0xFD, 0, 0, 0);
    }

    void Rpc(byte[] d)
    {
        var r = new TdsReader(d);
        SkipHeaders(r);
        int n = r.U16();
        string proc = n == 0xFFFF ? (r.U16() == 10 ? "sp_executesql" : "sp_unknown") : r.Chars(n);
        r.U16();
        var ps = new List<(string name, string given, bool output, Col col, object val)>();
        while (r.More && d[r.Pos] != 0x80 && d[r.Pos] != 0xFF)
        {
            string name = r.BVarChar();
            byte status = r.U8();
            var col = Col.ReadInfo(r);
            ps.Add((name.TrimStart('@').ToLowerInvariant(), name, (status & 1) != 0, col, col.ReadValue(r)));
        }
        done = 0xFF;
        int ret = 0;
        var outs = new Dictionary<string, object>();
        if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            vars = new();
            foreach (var p in ps.Skip(2)) vars["@" + p.name] = p.val;
            RunSql((string)ps[0].val);
            foreach (var p in ps) if (p.output) outs[p.name] = vars["@" + p.name];
        }
        else
        {
            var args = ps.Select(p => (p.name == "" ? null : p.name, Sql.Literal(p.val), p.output)).ToList();
            (ret, outs) = Call(proc, args);
        }
        w.ReturnStatus(ret);
        for (int i = 0; i < ps.Count; i++)
            if (ps[i].output) w.ReturnValue(i, ps[i].given, ps[i].col, outs.GetValueOrDefault(ps[i].name));
        w.Done(0xFE, 0, 0, 0);
    }

    void Transaction(byte[] d)
    {
        var r = new TdsReader(d);
        SkipHeaders(r);
        int req = r.U16();
        var desc = BitConverter.GetBytes(tran);
        if (req == 5) { Exec("BEGIN"); tran = DateTime.UtcNow.Ticks; w.EnvChange(8, BitConverter.GetBytes(tran), Array.Empty<byte>()); }
        else if (req == 7) { Exec("COMMIT"); tran = 0; w.EnvChange(9, Array.Empty<byte>(), desc); }
        else if (req == 8) { Exec("ROLLBACK"); tran = 0; w.EnvChange(10, Array.Empty<byte>(), desc); }
        w.Done(0xFD, 0, 0, 0);
    }

    void Exec(string sql) { using var c = new NpgsqlCommand(sql, pg); c.ExecuteNonQuery(); }

    void RunSql(string sql)
    {
        names = new Dictionary<string, string>();
        foreach (var s in Sql.Parse(Sql.Tokenize(sql, names))) Run(s);
    }

    string Text(List<Tok> t) => Sql.Emit(Sql.Rewrite(t, names), v =>
        vars.TryGetValue(v, out var x) ? Sql.Literal(x)
        : v == "@@version" ? "'SQL Server stand-in over ' || version()"
        : throw new InvalidOperationException($"Must declare the scalar variable \"{v}\"."));

    object Scalar(string sql) { using var c = new NpgsqlCommand(sql, pg); return c.ExecuteScalar(); }

    void Run(Stmt s)
    {
        switch (s.Kind)
        {
            case "if":
                if (Scalar("SELECT " + Text(s.T)) is true) Run(s.Body[0]);
                else if (s.Body.Count > 1) Run(s.Body[1]);
                break;
            case "block": foreach (var x in s.Body) Run(x); break;
            case "use": Use(s.Name, true); break;
            case "set": vars[s.Name] = s.T.Count == 0 ? null : Scalar("SELECT " + Text(s.T)); break;
            case "exec":
                var (ret, outs) = Call(s.Name, s.Args.Select(a => (a.Name, Text(a.Val), a.Out)).ToList());
                foreach (var a in s.Args)
                    if (a.Out && a.Val.Count == 1 && a.Val[0].K == K.Var && a.Name != null) vars[a.Val[0].S] = outs.GetValueOrDefault(a.Name.ToLowerInvariant());
                if (s.RetVar != null) vars[s.RetVar] = ret;
                w.Done(done, TdsWriter.DoneMore, 0xE0, 0);
                break;
            case "plain":
                if (s.T.Count == 0) break;
                var first = s.T[0].S.ToUpperInvariant();
                int cmd = first switch { "SELECT" => 0xC1, "INSERT" => 0xC3, "DELETE" => 0xC4, "UPDATE" => 0xC5, _ => 0 };
                Query(Text(cmd == 0xC1 ? Sql.KeyOrder(s.T, Key) : s.T), cmd);
                break;
        }
    }

    /// <summary>Runs one statement and writes its rows (or its row count) to the client.</summary>
    void Query(string sql, int cmd)
    {
        using var c = new NpgsqlCommand(sql, pg);
        using var rd = c.ExecuteReader();
        if (rd.FieldCount > 0 && rd.GetDataTypeName(0) != "void") SendRows(rd);
        else w.Done(done, TdsWriter.DoneMore | TdsWriter.DoneCount, cmd, Math.Max(rd.RecordsAffected, 0));
    }

    void SendRows(NpgsqlDataReader rd)
    {
        var rows = new List<object[]>();
        while (rd.Read()) { var v = new object[rd.FieldCount]; rd.GetValues(v); rows.Add(v); }
        var cols = new List<Col>();
        for (int i = 0; i < rd.FieldCount; i++)
        {
            var t = rd.GetFieldType(i);
            string name = rd.GetName(i), pgType = rd.GetDataTypeName(i);
            if (name == "?column?") name = "";
            else if (name == name.ToLowerInvariant())
                name = names.GetValueOrDefault(name) ?? SchemaNames.GetValueOrDefault(name) ?? name;
            var col = new Col { Name = name, Len = 8000, Type = Col.NVarChar };
            if (t == typeof(int)) (col.Type, col.Len) = (Col.IntN, 4);
            else if (t == typeof(long)) (col.Type, col.Len) = (Col.IntN, 8);
            else if (t == typeof(short)) (col.Type, col.Len) = (Col.IntN, TinyInt(rd.GetColumnSchema()[i]) ? 1 : 2);
            else if (pgType == "numeric(3)") (col.Type, col.Len) = (Col.IntN, 1);   // tinyint_agg (db/00_compat.sql)
            else if (t == typeof(bool)) (col.Type, col.Len) = (Col.BitN, 1);
            else if (t == typeof(float)) (col.Type, col.Len) = (Col.FltN, 4);
            else if (t == typeof(double)) (col.Type, col.Len) = (Col.FltN, 8);
            else if (t == typeof(DateTime) || t == typeof(DateTimeOffset)) (col.Type, col.Len) = (Col.DateTimeN, 8);
            else if (t == typeof(Guid)) (col.Type, col.Len) = (Col.Guid, 16);
            else if (t == typeof(decimal))
            {
                (col.Type, col.Len, col.Prec) = (Col.DecimalN, 17, 38);
                int comma = pgType.IndexOf(',');
                col.Scale = comma > 0 ? byte.Parse(pgType[(comma + 1)..^1])
                    : (byte)rows.Select(v => v[i] is decimal m ? (decimal.GetBits(m)[3] >> 16) & 0xFF : 0).DefaultIfEmpty(0).Max();
            }
            else
            {
                if (t == typeof(byte[])) col.Type = Col.BigVarBinary;
                else if (pgType.StartsWith("character") && pgType.EndsWith(')')) col.Len = Math.Min(8000, 2 * int.Parse(pgType[(pgType.IndexOf('(') + 1)..^1]));
                if (rows.Any(v => v[i] is not DBNull && col.Bytes(v[i]).Length > 8000)) col.Len = 0xFFFF;
            }
            cols.Add(col);
        }
        w.ColMetadata(cols);
        foreach (var v in rows) w.Row(cols, v);
        w.Done(done, TdsWriter.DoneMore | TdsWriter.DoneCount, 0xC1, rows.Count);
    }

    readonly Dictionary<string, List<string>> keys = new();

    // the columns of a table's primary key in key order (none for a view or a table without one), read once a database
    List<string> Key(string table)
    {
        if (keys.TryGetValue(db + "." + table, out var known)) return known;
        using var c = new NpgsqlCommand("SELECT a.attname FROM pg_index i JOIN pg_attribute a ON a.attrelid = i.indrelid AND a.attnum = ANY(i.indkey) " +
            "WHERE i.indisprimary AND i.indrelid = to_regclass(quote_ident(@t)) ORDER BY array_position(i.indkey::int2[], a.attnum)", pg);
        c.Parameters.AddWithValue("t", table);
        using var rd = c.ExecuteReader();
        var r = new List<string>();
        while (rd.Read()) r.Add(rd.GetString(0));
        return keys[db + "." + table] = r;
    }

    static readonly Dictionary<(uint, int), bool> tinyints = new();

    // a column of a table (or of a view over one) declared with the domain tinyint (db/00_compat.sql)
    bool TinyInt(Npgsql.Schema.NpgsqlDbColumn c)
    {
        if (c.TableOID == 0 || c.ColumnAttributeNumber is not short n) return false;
        lock (tinyints)
        {
            if (tinyints.TryGetValue((c.TableOID, n), out var yes)) return yes;
            using var conn = new NpgsqlConnection($"{PgBase};Database={db}");
            conn.Open();
            using var q = new NpgsqlCommand("SELECT t.typname FROM pg_attribute a JOIN pg_type t ON t.oid = a.atttypid WHERE a.attrelid = @o AND a.attnum = @n", conn);
            q.Parameters.AddWithValue("o", (long)c.TableOID);
            q.Parameters.AddWithValue("n", n);
            return tinyints[(c.TableOID, n)] = q.ExecuteScalar() as string == "tinyint";
        }
    }

    /// <summary>Calls a stored procedure (a PostgreSQL function of that name, see DB_CONTRACT.md); returns its
    /// return value and its INOUT values by parameter name. Rows it returns go to the client.</summary>
    (int, Dictionary<string, object>) Call(string proc, List<(string Name, string Sql, bool Out)> args)
    {
        proc = proc.Split('.')[^1].Trim('[', ']').ToLowerInvariant();
        (string[] names, char[] modes, string ret) p;
        using (var c = new NpgsqlCommand("SELECT coalesce(proargnames, '{}'), coalesce(proargmodes::text[], '{}'), prorettype::regtype::text FROM pg_proc WHERE proname = @n", pg))
        {
            c.Parameters.AddWithValue("n", proc);
            using var rd = c.ExecuteReader();
            if (!rd.Read()) throw new InvalidOperationException($"Could not find stored procedure '{proc}'.");
            p = (rd.GetFieldValue<string[]>(0), rd.GetFieldValue<string[]>(1).Select(m => m[0]).ToArray(), rd.GetString(2));
        }
        var inputs = p.names.Where((n, i) => i >= p.modes.Length || p.modes[i] is 'i' or 'b').ToHashSet();
        var outOnly = p.names.Where(n => !inputs.Contains(n)).ToHashSet();
        var sql = $"SELECT * FROM \"{proc}\"(" + string.Join(", ", args.Where(a => a.Name == null || !outOnly.Contains(a.Name.ToLowerInvariant()))
            .Select(a => a.Name == null ? a.Sql : $"\"{a.Name.ToLowerInvariant()}\" => {a.Sql}")) + ")";
        var outs = new Dictionary<string, object>();
        if (p.ret == "void") { Exec(sql); return (0, outs); }
        if (!p.modes.Any(m => m is 'o' or 'b') || p.modes.Contains('t')) { Query(sql, 0xE0); return (0, outs); }
        using (var c = new NpgsqlCommand(sql, pg))
        using (var rd = c.ExecuteReader())
            if (rd.Read())
                for (int i = 0; i < rd.FieldCount; i++) outs[rd.GetName(i)] = rd.GetValue(i) is DBNull ? null : rd.GetValue(i);
        int ret = outs.Remove("return_value", out var rv) && rv != null ? Convert.ToInt32(rv) : 0;
        return (ret, outs);
    }
}
