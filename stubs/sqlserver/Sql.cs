// Stand-in for SQL Server: turns the T-SQL the suite sends into PostgreSQL. A batch is cut into tokens, split
// into statements (T-SQL needs no semicolons), IF/BEGIN/END/EXEC/USE/SET are kept apart for Session.cs to run,
// and each plain statement gets token-level rewrites (brackets, dbo., TOP, CONVERT, CAST types, APPLY, ...).
using System.Text;

namespace SqlServerStandIn;

enum K { Word, Quoted, Str, Num, Var, Op }

class Tok(K k, string s)
{
    public K K = k;
    public string S = s;
    public bool Is(string w) => K == K.Word && S.Equals(w, StringComparison.OrdinalIgnoreCase);
    public bool Op(string o) => K == K.Op && S == o;
    public bool Name => K == K.Quoted || K == K.Word && !Sql.Keywords.Contains(S.ToUpperInvariant());
}

class Stmt
{
    public string Kind = "plain";           // plain, if, block, exec, use, set, nop
    public List<Tok> T = new();             // plain: the statement; if: the condition; set: the expression
    public List<Stmt> Body = new();         // block: statements; if: then [, else]
    public string Name, RetVar;             // exec: procedure; use: database; set: variable; exec: @RETURN_VALUE variable
    public List<(string Name, List<Tok> Val, bool Out)> Args = new();
}

static class Sql
{
    public static readonly HashSet<string> Keywords = new(("SELECT FROM WHERE AND OR NOT IN IS NULL AS ON JOIN LEFT RIGHT INNER OUTER FULL CROSS " +
        "GROUP ORDER BY HAVING UNION ALL EXCEPT INTERSECT DISTINCT TOP CASE WHEN THEN ELSE END INSERT INTO VALUES UPDATE SET DELETE " +
        "EXEC EXECUTE IF BEGIN USE DECLARE EXISTS BETWEEN LIKE APPLY OUTPUT OUT ASC DESC WITH OFFSET FETCH RETURN").Split(' '));
    static readonly HashSet<string> Starters = new("SELECT INSERT UPDATE DELETE IF BEGIN END ELSE USE EXEC EXECUTE SET DECLARE RETURN".Split(' '));

    public static List<Tok> Tokenize(string s, Dictionary<string, string> names)
    {
        var t = new List<Tok>();
        for (int i = 0; i < s.Length;)
        {
            char c = s[i];
            int j = i + 1;
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && j < s.Length && s[j] == '-') { while (j < s.Length && s[j] != '\n') j++; i = j; continue; }
            if (c == '/' && j < s.Length && s[j] == '*') { j = s.IndexOf("*/", j + 1); i = j < 0 ? s.Length : j + 2; continue; }
            if (c == '[' || c == '"')
            {
                char close = c == '[' ? ']' : '"';
                var sb = new StringBuilder();
                for (; j < s.Length; j++)
                    if (s[j] == close) { if (j + 1 < s.Length && s[j + 1] == close) sb.Append(s[++j]); else break; }
                    else sb.Append(s[j]);
                string q = sb.ToString();
                if (q != q.ToLowerInvariant()) names.TryAdd(q.ToLowerInvariant(), q);
                t.Add(new Tok(K.Quoted, q)); i = j + 1; continue;
            }
            if (c == '\'' || (c is 'N' or 'n') && j < s.Length && s[j] == '\'')
            {
                if (c != '\'') j++;
                var sb = new StringBuilder();
                for (; j < s.Length; j++)
                    if (s[j] == '\'') { if (j + 1 < s.Length && s[j + 1] == '\'') sb.Append(s[++j]); else break; }
                    else sb.Append(s[j]);
                t.Add(new Tok(K.Str, sb.ToString())); i = j + 1; continue;
            }
            if (char.IsDigit(c) || c == '.' && j < s.Length && char.IsDigit(s[j]))
            {
                while (j < s.Length && (char.IsDigit(s[j]) || s[j] == '.' || (s[j] is 'e' or 'E') ||
                    (s[j] is '+' or '-') && (s[j - 1] is 'e' or 'E'))) j++;
                t.Add(new Tok(K.Num, s[i..j])); i = j; continue;
            }
            if (c == '@' || char.IsLetter(c) || c == '_' || c == '#')
            {
                while (j < s.Length && (char.IsLetterOrDigit(s[j]) || s[j] is '_' or '$' or '#' or '@')) j++;
                string w = s[i..j];
                if (c == '@') t.Add(new Tok(K.Var, w.ToLowerInvariant()));
                else
                {
                    if (w != w.ToLowerInvariant()) names.TryAdd(w.ToLowerInvariant(), w);
                    t.Add(new Tok(K.Word, w));
                }
                i = j; continue;
            }
            string two = j < s.Length ? s.Substring(i, 2) : "";
            if (two is "<>" or "!=" or ">=" or "<=" or "::" or "||" or "!<" or "!>") { t.Add(new Tok(K.Op, two)); i += 2; continue; }
            t.Add(new Tok(K.Op, c.ToString())); i++;
        }
        return t;
    }

    // ---- statements ----
    public static List<Stmt> Parse(List<Tok> t)
    {
        var list = new List<Stmt>();
        int p = 0;
        while (p < t.Count) { var s = ParseOne(t, ref p); if (s != null) list.Add(s); }
        return list;
    }

    static Stmt ParseOne(List<Tok> t, ref int p)
    {
        while (p < t.Count && t[p].Op(";")) p++;
        if (p >= t.Count) return null;
        var f = t[p];
        if (f.Is("IF"))
        {
            int e = End(t, ++p, true);
            var s = new Stmt { Kind = "if", T = t.GetRange(p, e - p) };
            p = e;
            s.Body.Add(ParseOne(t, ref p));
            while (p < t.Count && t[p].Op(";")) p++;
            if (p < t.Count && t[p].Is("ELSE")) { p++; s.Body.Add(ParseOne(t, ref p)); }
            return s;
        }
        if (f.Is("BEGIN") && !(p + 1 < t.Count && (t[p + 1].Is("TRAN") || t[p + 1].Is("TRANSACTION"))))
        {
            var s = new Stmt { Kind = "block" };
            p++;
            while (p < t.Count && !t[p].Is("END")) { var x = ParseOne(t, ref p); if (x != null) s.Body.Add(x); }
            p++;
            return s;
        }
        if (f.Is("USE")) { p += 2; return new Stmt { Kind = "use", Name = t[p - 1].S }; }
        int end = End(t, p + 1, false, f);
        var st = t.GetRange(p, end - p);
        p = end;
        if (f.Is("SET") && st.Count > 2 && st[1].K == K.Var && st[2].Op("="))
            return new Stmt { Kind = "set", Name = st[1].S, T = st.GetRange(3, st.Count - 3) };
        if (f.Is("SET") || f.Is("DECLARE") && st.Count == 3) return new Stmt { Kind = f.Is("SET") ? "nop" : "set", Name = st.Count > 1 ? st[1].S : null };
        if (f.Is("EXEC") || f.Is("EXECUTE")) return ParseExec(st);
        return new Stmt { T = st };
    }

    // The end of the statement that starts before i: the next statement keyword at depth 0.
    static int End(List<Tok> t, int i, bool condition, Tok first = null)
    {
        int depth = 0, cases = 0;
        bool insertBody = false, updateSet = false;
        for (; i < t.Count; i++)
        {
            var x = t[i];
            if (x.Op("(")) depth++;
            else if (x.Op(")")) { if (--depth < 0) return i; }
            else if (x.Is("CASE")) cases++;
            else if (x.Is("END") && cases > 0) cases--;
            else if (depth == 0 && x.Op(";")) return i;
            else if (depth == 0 && x.K == K.Word && Starters.Contains(x.S.ToUpperInvariant()))
            {
                if (condition) return i;
                var prev = t[i - 1];
                if (x.Is("ELSE") && cases > 0) continue;
                if (x.Is("SELECT") && (prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT") ||
                    first.Is("INSERT") && !insertBody)) { insertBody = true; continue; }
                if (x.Is("SET") && first.Is("UPDATE") && !updateSet) { updateSet = true; continue; }
                return i;
            }
            else if (depth == 0 && x.Is("VALUES")) insertBody = true;
        }
        return i;
    }

    static Stmt ParseExec(List<Tok> st)
    {
        var s = new Stmt { Kind = "exec" };
        int i = 1;
        if (st[i].K == K.Var && st[i + 1].Op("=")) { s.RetVar = st[i].S; i += 2; }
        while (i + 1 < st.Count && st[i + 1].Op(".")) i += 2;
        s.Name = st[i++].S.ToLowerInvariant();
        foreach (var a in SplitArgs(st, i, st.Count))
        {
            if (a.Count == 0) continue;
            string name = null;
            if (a.Count > 2 && a[0].K == K.Var && a[1].Op("=")) { name = a[0].S[1..]; a.RemoveRange(0, 2); }
            bool output = a[^1].Is("OUTPUT") || a[^1].Is("OUT");
            if (output) a.RemoveAt(a.Count - 1);
            s.Args.Add((name, a, output));
        }
        return s;
    }

    public static int Match(List<Tok> t, int open)
    {
        for (int i = open, d = 0; i < t.Count; i++)
            if (t[i].Op("(")) d++;
            else if (t[i].Op(")") && --d == 0) return i;
        return t.Count - 1;
    }

    static List<List<Tok>> SplitArgs(List<Tok> t, int from, int to)
    {
        var r = new List<List<Tok>> { new() };
        for (int i = from, d = 0; i < to; i++)
        {
            if (t[i].Op("(")) d++; else if (t[i].Op(")")) d--;
            if (d == 0 && t[i].Op(",")) r.Add(new()); else r[^1].Add(t[i]);
        }
        return r;
    }

    // ---- token rewrites of one statement ----
    public static List<Tok> Rewrite(List<Tok> src, Dictionary<string, string> names)
    {
        var t = new List<Tok>(src);
        for (int i = 0; i < t.Count; i++)
        {
            var x = t[i];
            Tok next = i + 1 < t.Count ? t[i + 1] : new Tok(K.Op, "");
            if ((x.K == K.Word || x.K == K.Quoted) && x.S.Equals("dbo", StringComparison.OrdinalIgnoreCase) && next.Op("."))
            {
                int from = i >= 2 && t[i - 1].Op(".") && t[i - 2].K is K.Word or K.Quoted ? i - 2 : i;
                t.RemoveRange(from, i + 2 - from);
                i = from - 1;
            }
            else if (x.Is("ISNULL") && next.Op("(")) x.S = "COALESCE";
            else if (x.Is("LIKE")) x.S = "ILIKE";                   // SQL Server compares without case here
            else if (x.Is("DELETE") && !next.Is("FROM")) t.Insert(i + 1, new Tok(K.Word, "FROM"));
            else if (x.Is("INSERT") && !next.Is("INTO")) t.Insert(i + 1, new Tok(K.Word, "INTO"));
            else if (x.Is("AS") && next.K == K.Str)
            {
                next.K = K.Quoted;
                if (next.S != next.S.ToLowerInvariant()) names.TryAdd(next.S.ToLowerInvariant(), next.S);
            }
            else if ((x.Is("DATEADD") || x.Is("DATEDIFF") || x.Is("DATEPART")) && next.Op("(") && i + 2 < t.Count) t[i + 2].K = K.Str;
            else if (x.Is("CONVERT") && next.Op("("))
            {
                int c = Match(t, i + 1);
                var a = SplitArgs(t, i + 2, c);
                string fmt = a.Count > 2 && a[0][0].S.ToLowerInvariant().Contains("char") && a[2].Count == 1 ? a[2][0].S switch
                {
                    "20" or "120" => "YYYY-MM-DD HH24:MI:SS", "21" or "121" => "YYYY-MM-DD HH24:MI:SS.MS", "23" => "YYYY-MM-DD",
                    "101" => "MM/DD/YYYY", "103" => "DD/MM/YYYY", "108" => "HH24:MI:SS", _ => null
                } : null;
                var rep = new List<Tok> { new(K.Word, fmt != null ? "to_char" : "CAST"), new(K.Op, "(") };
                // the text of a datetime shows its value rounded to the millisecond (to_char's MS would truncate it)
                if (fmt?.EndsWith(".MS") == true) rep.AddRange(new Tok[] { new(K.Word, "CAST"), new(K.Op, "(") }.Concat(a[1]).Concat(new Tok[] { new(K.Word, "AS"), new(K.Word, "timestamp(3)"), new(K.Op, ")") }));
                else rep.AddRange(a[1]);
                if (fmt != null) { rep.Add(new(K.Op, ",")); rep.Add(new(K.Str, fmt)); }
                else { rep.Add(new(K.Word, "AS")); rep.AddRange(MapType(a[0])); }
                rep.Add(new(K.Op, ")"));
                t.RemoveRange(i, c - i + 1);
                t.InsertRange(i, rep);
                i++;
            }
            else if (x.Is("CAST") && next.Op("("))
            {
                int c = Match(t, i + 1), @as = -1;
                for (int j = i + 2, d = 0; j < c; j++)
                    if (t[j].Op("(")) d++; else if (t[j].Op(")")) d--; else if (d == 0 && t[j].Is("AS")) @as = j;
                if (@as > 0)
                {
                    var ty = MapType(t.GetRange(@as + 1, c - @as - 1));
                    t.RemoveRange(@as + 1, c - @as - 1);
                    t.InsertRange(@as + 1, ty);
                }
            }
            else if (x.Is("COUNT") && next.Op("("))
                t.InsertRange(Match(t, i + 1) + 1, new[] { new Tok(K.Op, "::"), new Tok(K.Word, "int") });
            else if ((x.Is("OUTER") || x.Is("CROSS")) && next.Is("APPLY"))
            {
                bool outer = x.Is("OUTER");
                t.RemoveRange(i, 2);
                t.InsertRange(i, (outer ? "LEFT JOIN LATERAL" : "CROSS JOIN LATERAL").Split(' ').Select(w => new Tok(K.Word, w)));
                if (outer && t[i + 3].Op("("))
                {
                    int c = Match(t, i + 3) + 1;
                    if (c < t.Count && t[c].Is("AS")) c += 2; else if (c < t.Count && t[c].Name) c++;
                    t.InsertRange(c, new[] { new Tok(K.Word, "ON"), new Tok(K.Word, "TRUE") });
                }
            }
        }
        // TOP n -> LIMIT n at the end of its SELECT (a member of a UNION is put in parentheses)
        for (int i = t.Count - 1; i > 0; i--)
        {
            if (!t[i].Is("TOP")) continue;
            int s = i - 1;
            while (s > 0 && (t[s].Is("DISTINCT") || t[s].Is("ALL"))) s--;
            if (!t[s].Is("SELECT")) continue;
            int after = t[i + 1].Op("(") ? Match(t, i + 1) + 1 : i + 2;
            var n = t.GetRange(i + 1, after - i - 1);
            t.RemoveRange(i, after - i);
            int j = i;
            for (int d = 0; j < t.Count; j++)
                if (t[j].Op("(")) d++;
                else if (t[j].Op(")")) { if (d-- == 0) break; }
                else if (d == 0 && (t[j].Is("UNION") || t[j].Is("EXCEPT") || t[j].Is("INTERSECT"))) break;
            bool wrap = j < t.Count && !t[j].Op(")") || s > 0 && (t[s - 1].Is("UNION") || t[s - 1].Is("ALL") || t[s - 1].Is("EXCEPT") || t[s - 1].Is("INTERSECT"));
            var lim = new List<Tok> { new(K.Word, "LIMIT") };
            lim.AddRange(n);
            if (wrap) lim.Add(new(K.Op, ")"));
            t.InsertRange(j, lim);
            if (wrap) t.Insert(s, new(K.Op, "("));
        }
        return t;
    }

    static readonly HashSet<string> Unordered = new("ORDER GROUP DISTINCT UNION EXCEPT INTERSECT INTO COUNT SUM MAX MIN AVG".Split(' '));

    // A SELECT without ORDER BY gives the rows of the first table in its FROM in its primary key's order, as SQL
    // Server's clustered index hands them (007's WSTM export takes a device's rows in NodeID order). GROUP BY,
    // DISTINCT, UNION, INTO and aggregates are left as they are.
    public static List<Tok> KeyOrder(List<Tok> t, Func<string, List<string>> key)
    {
        int from = -1;
        for (int i = 1, d = 0; i < t.Count; i++)
            if (t[i].Op("(")) d++;
            else if (t[i].Op(")")) d--;
            else if (d == 0 && t[i].K == K.Word && Unordered.Contains(t[i].S.ToUpperInvariant())) return t;
            else if (d == 0 && from < 0 && t[i].Is("FROM")) from = i;
        int n = from + 1;
        while (from > 0 && n + 2 < t.Count && t[n + 1].Op(".")) n += 2;
        if (from < 0 || n >= t.Count || !t[n].Name || key(t[n].S.ToLowerInvariant()) is not { Count: > 0 } cols) return t;
        var alias = n + 2 < t.Count && t[n + 1].Is("AS") ? t[n + 2] : n + 1 < t.Count && t[n + 1].Name ? t[n + 1] : t[n];
        var r = new List<Tok>(t) { new(K.Word, "ORDER"), new(K.Word, "BY") };
        foreach (var c in cols) r.AddRange(new Tok[] { alias, new(K.Op, "."), new(K.Quoted, c), new(K.Op, ",") });
        r.RemoveAt(r.Count - 1);
        return r;
    }

    static List<Tok> MapType(List<Tok> ty)
    {
        string name = ty[0].S.ToLowerInvariant();
        string a = ty.Count > 3 && ty[1].Op("(") ? string.Concat(ty.Skip(2).Take(ty.Count - 3).Select(x => x.S)) : null;
        string r = name switch
        {
            "bit" => "boolean",
            "datetime" or "datetime2" or "smalldatetime" => "timestamp",
            "tinyint" => "smallint",
            "float" => "double precision",
            "decimal" or "numeric" => a == null ? "numeric(18,0)" : $"numeric({a})",
            "varchar" or "nvarchar" => a == null || a.Equals("max", StringComparison.OrdinalIgnoreCase) ? "text" : $"varchar({a})",
            "char" or "nchar" => a == null ? "char(1)" : $"char({a})",
            "ntext" or "text" => "text",
            "money" => "numeric(19,4)",
            "uniqueidentifier" => "uuid",
            "varbinary" or "binary" or "image" => "bytea",
            _ => null
        };
        return r == null ? ty : new List<Tok> { new(K.Word, r) };
    }

    // ---- back to text ----
    public static string Emit(List<Tok> t, Func<string, string> var)
    {
        var sb = new StringBuilder();
        for (int i = 0; i < t.Count; i++)
        {
            var x = t[i];
            if (i > 0 && !x.Op(".") && !t[i - 1].Op(".")) sb.Append(' ');
            sb.Append(x.K switch
            {
                K.Quoted => "\"" + x.S.ToLowerInvariant().Replace("\"", "\"\"") + "\"",
                K.Str => "'" + x.S.Replace("'", "''") + "'",
                K.Var => var(x.S),
                _ => x.S
            });
        }
        return sb.ToString();
    }

    public static string Literal(object v) => v switch
    {
        null or DBNull => "NULL",
        string s => "'" + s.Replace("'", "''") + "'",
        bool b => b ? "true" : "false",
        DateTime d => "'" + d.ToString("yyyy-MM-dd HH:mm:ss.fffffff") + "'::timestamp",
        TimeSpan ts => "'" + ts + "'::time",
        byte[] b => "'\\x" + Convert.ToHexString(b) + "'::bytea",
        Guid g => "'" + g + "'::uuid",
        double d when double.IsNaN(d) || double.IsInfinity(d) => $"'{d}'::float8",
        float f when float.IsNaN(f) || float.IsInfinity(f) => $"'{f}'::float8",
        _ => Col.Text(v) is var n && n.StartsWith('-') ? "(" + n + ")" : Col.Text(v)
    };
}
