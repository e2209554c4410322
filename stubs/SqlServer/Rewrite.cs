// Stand-in for SQL Server (not the real product): turns a T-SQL batch into statements PostgreSQL runs.
// What compat.sql (functions, operators, views) cannot supply is rewritten here, as a list of rules
// (Rules below, applied in order to each statement). String literals and comments are masked first
// (literals become \u0001n\u0001), so a rule sees only keywords, names, numbers and punctuation.
// To support another T-SQL form, add a rule to the list.
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

abstract record Stmt;
record SqlStmt(string Sql) : Stmt;                                        // one PostgreSQL statement
record IfStmt(string Condition, List<Stmt> Then, List<Stmt> Else) : Stmt;  // Condition: a PostgreSQL SELECT giving 1 or 0

static class Rewrite
{
    const RegexOptions I = RegexOptions.IgnoreCase;
    static Func<string, string> Re(string pattern, string repl) { var r = new Regex(pattern, I); return s => r.Replace(s, repl); }

    public static readonly List<(string Name, Func<string, string> Apply)> Rules = new()
    {
        ("dbo. and database prefixes", s => Re(@"\b(?:\w+\.)?dbo\.", "")(Re(@"\btempdb\.\w*\.(\w+)", "tempdb_$1")(s))),
        ("## global and # local temp tables", s => Re(@"\bCREATE\s+TABLE\s+_tt_", "CREATE TEMP TABLE _tt_")(
            Re(@"\bINTO\s+_tt_", "INTO TEMP _tt_")(Re(@"(?<![\w#])#(\w+)", "_tt_$1")(Re(@"##(\w+)", "_gtt_$1")(s))))),
        ("a number glued to a keyword (5And)", Re(@"(?<![\w.\u0001])(\d+(?:\.\d+)?)(?![xX][0-9a-fA-F])(?=[A-Za-z_])", "$1 ")),
        ("CONVERT(type, x), CONVERT(datetime, x, style)", Convert),
        ("CREATE TABLE types", CreateTable),
        ("types", s => Re(@"\bvarchar\s*\(\s*max\s*\)", "text")(Re(@"\bvarbinary\s*(\(\s*(\d+|max)\s*\))?", "bytea")(
            Re(@"\bdatetime\b", "timestamp")(Re(@"\bbit\b", "boolean")(s))))),
        ("CHAR(n) function", CharFunction),
        ("UPDATE alias SET … FROM table alias JOIN …", UpdateFrom),
        ("DELETE without FROM", Re(@"^(\s*)DELETE\s+(?!FROM\b)(?=\w+\s*(WHERE\b|$))", "$1DELETE FROM ")),
        ("alias = expr in select lists", AliasEquals),
        ("'string' aliases", s => Regex.Replace(s, @"\bAS\s+\u0001(\d+)\u0001", m => "AS \"" + Literal(m.Groups[1].Value) + "\"", I)),
        ("TOP n", Top),
        ("INSERT … SELECT … UNION ALL SELECT …: one INSERT per SELECT (PostgreSQL types the literals of a union as text, not as the columns)", InsertUnionAll),
        ("ORDER BY after UNION", UnionOrderBy),
        ("XQuery base64 of a column", s => Regex.Replace(s, @"\bCAST\s*\(\s*\u0001\d+\u0001\s+AS\s+XML\s*\)\s*\.\s*value\s*\(\s*\u0001(\d+)\u0001\s*,\s*\u0001\d+\u0001\s*\)",
            m => Regex.Match(Literal(m.Groups[1].Value), @"base64Binary\(sql:column\(""([\w.]+)""\)\)") is { Success: true } c ? $"replace(encode({c.Groups[1].Value}, 'base64'), chr(10), '')" : m.Value, I)),
        ("trailing blanks of a literal compared with = in WHERE (SQL Server ignores them)", s =>
        {
            var where = Regex.Match(s, @"\bWHERE\b", I);
            if (where.Success) foreach (Match m in Regex.Matches(s[where.Index..], @"(?<![<>!])=\s*\u0001(\d+)\u0001"))
                { int k = int.Parse(m.Groups[1].Value); _literals[k] = Regex.Replace(_literals[k], " +'$", "'"); }
            return s;
        }),
        ("result columns: the spelling the tables declare, else the alias as written (as SQL Server names them)", s =>
        {
            var ct = Regex.Match(s, @"^\s*CREATE\s+TABLE\s+(\w+)\s*\((.*)\)", I | RegexOptions.Singleline);
            if (ct.Success) { Declared.AddOrUpdate(ct.Groups[1].Value.ToLowerInvariant(), ct.Groups[2].Value, (_, old) => old + " " + ct.Groups[2].Value); return s; }
            var tables = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (Match m in Regex.Matches(s, @"\b(?:FROM|JOIN|UPDATE|INTO)\s+(\w+)(?:\s+(?:AS\s+)?(?!(?:ON|WHERE|INNER|LEFT|RIGHT|JOIN|SET|GROUP|ORDER|VALUES|SELECT)\b)(\w+))?", I))
                tables[m.Groups[1].Value] = tables[m.Groups[2].Success ? m.Groups[2].Value : m.Groups[1].Value] = Declared.GetValueOrDefault(m.Groups[1].Value.ToLowerInvariant()) ?? "";
            Names.Learn(string.Join(" ", tables.Values));
            Names.Learn(string.Join(" ", Regex.Matches(s[..Math.Max(0, Regex.Match(s, @"\bFROM\b", I).Index)], @"\b(\w+)\.(\w+)\b").Select(m => tables.TryGetValue(m.Groups[1].Value, out var d) ? Regex.Match(d, $@"\b{m.Groups[2].Value}\b", I).Value : "")));
            Names.Learn(string.Join(" ", Regex.Matches(s, @"\bAS\s+(\w+)", I).Select(m => m.Groups[1].Value)));
            return s;
        }),
    };
    static readonly System.Collections.Concurrent.ConcurrentDictionary<string, string> Declared = new();

    [ThreadStatic] static List<string> _literals;
    static string Literal(string index) { var l = _literals[int.Parse(index)]; return l.Substring(1, l.Length - 2).Replace("''", "'"); }

    /// <summary>Parses a batch into statements, each rewritten for PostgreSQL.</summary>
    public static List<Stmt> Batch(string tsql)
    {
        // A batch that starts with a -- postgresql comment goes to PostgreSQL unchanged, whereas
        // SQL Server treats that line as an ordinary comment and runs the T-SQL.
        if (tsql.TrimStart().StartsWith("-- postgresql", StringComparison.OrdinalIgnoreCase)) return new() { new SqlStmt(tsql) };
        Names.Learn(tsql);
        _literals = new();
        var masked = Mask(tsql, _literals);
        var toks = Regex.Matches(masked, @"\u0001\d+\u0001|[@#$\w][\w@#$.]*|<>|<=|>=|!=|\S").Cast<Match>().ToList();
        int i = 0;
        var list = new List<Stmt>();
        while (i < toks.Count) { var s = One(masked, toks, ref i); if (s != null) list.Add(s); }
        return list;
    }

    static string W(List<Match> t, int i) => i < t.Count ? t[i].Value.ToUpperInvariant() : "";

    static Stmt One(string m, List<Match> t, ref int i)
    {
        while (W(t, i) == ";") i++;
        if (i >= t.Count) return null;
        var w = W(t, i);
        if (w == "IF")
        {
            int start = ++i, depth = 0;
            for (; i < t.Count; i++)
            {
                var x = W(t, i);
                if (x == "(") depth++; else if (x == ")") depth--;
                else if (depth == 0 && Starters.Contains(x)) break;
            }
            var cond = Statement("SELECT CASE WHEN " + Text(m, t, start, i) + " THEN 1 ELSE 0 END");
            var then = Block(m, t, ref i);
            while (W(t, i) == ";") i++;
            var els = new List<Stmt>();
            if (W(t, i) == "ELSE") { i++; els = Block(m, t, ref i); }
            return new IfStmt(cond, then, els);
        }
        if (w == "BEGIN" && !Regex.IsMatch(W(t, i + 1), "^(TRAN|TRANSACTION|TRY|CATCH)$"))
            return new IfStmt("SELECT 1", Block(m, t, ref i), new());
        int s = i, caseDepth = 0, parenDepth = 0; i++;
        string first = w;
        bool insertHasRows = false;
        for (; i < t.Count; i++)
        {
            var x = W(t, i); var prev = W(t, i - 1);
            if (x == "(") { parenDepth++; continue; }
            if (x == ")") { parenDepth--; continue; }
            if (parenDepth > 0) continue;
            if (x == ";") break;
            if (x == "CASE") caseDepth++;
            if (x == "END") { if (caseDepth > 0) { caseDepth--; continue; } break; }
            if (x == "ELSE" && caseDepth == 0) break;
            if (first == "INSERT" && (x == "SELECT" || x == "VALUES") && !insertHasRows) { insertHasRows = true; continue; }
            if (x == "SELECT" && Regex.IsMatch(prev, "^(UNION|ALL|EXCEPT|INTERSECT|AS)$")) continue;
            if (x == "SELECT" && (first == "CREATE" || first == "ALTER" || first == "WITH")) continue;
            if ((x == "SET" && (first == "UPDATE" || prev == "DELETE" || prev == "UPDATE")) || ((x == "DELETE" || x == "UPDATE") && (prev == "ON" || prev == "FOR"))) continue;
            if (Starters.Contains(x) && x != "BEGIN") break;
        }
        var text = Text(m, t, s, i);
        if (first == "END") return null;
        // PRINT and these SET options are dropped, so PRINT sends no informational message as it
        // does in SQL Server, and the options have no effect.
        if (Regex.IsMatch(text, @"^\s*(GO|PRINT\b|SET\s+(NOCOUNT|ANSI_\w+|QUOTED_IDENTIFIER|ARITHABORT|DATEFORMAT|LANGUAGE|XACT_ABORT|CONCAT_NULL\w*|TRANSACTION\s+ISOLATION)\b)", I)) return null;
        // A transaction name or other text after BEGIN TRAN is dropped, and so is any text after
        // COMMIT TRAN or ROLLBACK TRAN on the next line.
        text = Regex.Replace(text, @"^\s*BEGIN\s+TRAN(SACTION)?\b.*$", "BEGIN", I | RegexOptions.Singleline);
        text = Regex.Replace(text, @"^\s*(COMMIT|ROLLBACK)\s+TRAN(SACTION)?\b.*$", "$1", I | RegexOptions.Singleline);
        return new SqlStmt(Statement(text));
    }

    static readonly HashSet<string> Starters = new() { "SELECT", "INSERT", "UPDATE", "DELETE", "DROP", "CREATE", "ALTER", "TRUNCATE", "EXEC", "EXECUTE", "DECLARE", "SET", "IF", "BEGIN", "PRINT", "RETURN", "WHILE", "GO", "COMMIT", "ROLLBACK" };

    static List<Stmt> Block(string m, List<Match> t, ref int i)
    {
        if (W(t, i) != "BEGIN") { var one = One(m, t, ref i); return one == null ? new() : new() { one }; }
        i++;
        var list = new List<Stmt>();
        while (i < t.Count)
        {
            while (W(t, i) == ";") i++;
            if (W(t, i) == "END") { i++; break; }
            var s = One(m, t, ref i);
            if (s != null) list.Add(s);
        }
        return list;
    }

    static string Text(string m, List<Match> t, int a, int b) =>
        a >= b ? "" : m.Substring(t[a].Index, t[b - 1].Index + t[b - 1].Length - t[a].Index);

    /// <summary>Applies the rules to one masked statement and puts the literals back.</summary>
    static string Statement(string masked)
    {
        foreach (var (_, apply) in Rules) masked = apply(masked);
        return Regex.Replace(masked, @"\u0001(\d+)\u0001", m => _literals[int.Parse(m.Groups[1].Value)]);
    }

    /// <summary>Literals become \u0001n\u0001 (N'..' loses its N), comments a space, [name] a plain name.</summary>
    static string Mask(string s, List<string> lits)
    {
        var sb = new StringBuilder();
        for (int i = 0; i < s.Length; i++)
        {
            char c = s[i];
            if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < s.Length && s[i + 1] == '\'' && (i == 0 || !char.IsLetterOrDigit(s[i - 1]))))
            {
                int st = c == '\'' ? i : ++i, j = st + 1;
                while (j < s.Length) { if (s[j] == '\'') { if (j + 1 < s.Length && s[j + 1] == '\'') j += 2; else break; } else j++; }
                lits.Add(s.Substring(st, Math.Min(j + 1, s.Length) - st));
                sb.Append('\u0001').Append(lits.Count - 1).Append('\u0001');
                i = j;
            }
            else if (c == '-' && i + 1 < s.Length && s[i + 1] == '-') { while (i < s.Length && s[i] != '\n') i++; sb.Append(' '); }
            else if (c == '/' && i + 1 < s.Length && s[i + 1] == '*') { int j = s.IndexOf("*/", i + 2); i = j < 0 ? s.Length : j + 1; sb.Append(' '); }
            else if (c == '[')
            {
                int j = s.IndexOf(']', i);
                var name = s.Substring(i + 1, j - i - 1);
                sb.Append(Regex.IsMatch(name, @"^[\w#@$]+$") ? name : "\"" + name + "\"");
                i = j;
            }
            else sb.Append(c);
        }
        return sb.ToString();
    }

    /// <summary>Index of the ')' closing the '(' at open.</summary>
    static int Close(string s, int open)
    {
        int d = 0;
        for (int i = open; i < s.Length; i++) { if (s[i] == '(') d++; else if (s[i] == ')' && --d == 0) return i; }
        return s.Length;
    }

    /// <summary>Splits s[a..b) at depth-0 commas.</summary>
    public static List<(int a, int b)> Items(string s, int a, int b)
    {
        var r = new List<(int, int)>(); int d = 0, st = a;
        for (int i = a; i < b; i++)
        {
            if (s[i] == '(') d++; else if (s[i] == ')') d--;
            else if (s[i] == ',' && d == 0) { r.Add((st, i)); st = i + 1; }
        }
        r.Add((st, b));
        return r;
    }

    static string Convert(string s)
    {
        for (Match m; (m = Regex.Match(s, @"\bCONVERT\s*\(", I)).Success;)
        {
            int open = m.Index + m.Length - 1, close = Close(s, open);
            var args = Items(s, open + 1, close).Select(x => s[x.a..x.b].Trim()).ToList();
            string type = args[0], repl;
            if (args.Count < 3) repl = $"CAST({args[1]} AS {type})";
            else repl = $"tsql_todate(CAST({args[1]} AS text), {args[2]})";
            s = s[..m.Index] + repl + s[(close + 1)..];
        }
        return s;
    }

    static string CreateTable(string s)
    {
        if (!Regex.IsMatch(s, @"^\s*(CREATE\s+(TEMP\s+)?|ALTER\s+)TABLE\b", I)) return s;
        s = Regex.Replace(s, @"\bIDENTITY\s*(\(\s*\d+\s*,\s*\d+\s*\))?", "GENERATED BY DEFAULT AS IDENTITY", I);
        s = Regex.Replace(s, @"\b(NON)?CLUSTERED\b|\bON\s+PRIMARY\b|\bTEXTIMAGE_ON\s+PRIMARY\b", "", I);
        // text columns compare case-insensitively, as under SQL Server's default collation
        return Regex.Replace(s, @"(?<=\w\s+)\b(n?varchar|n?char)\s*\(\s*(\d+|max)\s*\)|(?<=\w\s+)\b(n?text|sysname)\b", "citext", I);
    }

    /// <summary>UPDATE a SET a.x = v FROM T a [INNER] JOIN U b ON c [joins] [WHERE w] becomes
    /// UPDATE T a SET x = v FROM U b [joins] WHERE c [AND (w)]; SET t.x = … loses its qualifier.</summary>
    static string UpdateFrom(string s)
    {
        var m = Regex.Match(s, @"^\s*UPDATE\s+(\w+)\s+SET\s+(.*?)\s+FROM\s+(\w+)(?:\s+(?:AS\s+)?(?!INNER\b|LEFT\b|JOIN\b|WHERE\b)(\w+))?" +
            @"\s+(?:INNER\s+)?JOIN\s+(\w+(?:\s+(?:AS\s+)?\w+)?)\s+ON\s+(.*?)(\s+(?:(?:INNER|LEFT|RIGHT)\s+(?:OUTER\s+)?)?JOIN\s+.*?)?(?:\s+WHERE\s+(.*))?\s*;?\s*$", I | RegexOptions.Singleline);
        if (m.Success && (m.Groups[4].Success ? m.Groups[4].Value : m.Groups[3].Value).Equals(m.Groups[1].Value, StringComparison.OrdinalIgnoreCase))
            s = $"UPDATE {m.Groups[3].Value} {m.Groups[4].Value} SET {m.Groups[2].Value} FROM {m.Groups[5].Value}{m.Groups[7].Value} WHERE {m.Groups[6].Value}"
                + (m.Groups[8].Success ? $" AND ({m.Groups[8].Value})" : "");
        else if (!Regex.IsMatch(s, @"^\s*UPDATE\b", I)) return s;
        var set = Regex.Match(s, @"\bSET\b(.*?)(\bFROM\b|\bWHERE\b|$)", I | RegexOptions.Singleline);
        var list = string.Join(",", Items(s, set.Groups[1].Index, set.Groups[1].Index + set.Groups[1].Length)
            .Select(x => Regex.Replace(s[x.a..x.b], @"^(\s*)\w+\.(\w+\s*=)", "$1$2")));
        return s[..set.Groups[1].Index] + list + s[(set.Groups[1].Index + set.Groups[1].Length)..];
    }

    static string CharFunction(string s) => Regex.Replace(s, @"(?<=(^|[(,+=<>*/-]|\b(SELECT|THEN|ELSE|WHEN|AND|OR|ON|WHERE|RETURN|IN|LIKE|NOT))\s*)\bn?CHAR\s*\(", "chr(", I);

    static readonly Regex SelectRe = new(@"\bSELECT\b(\s+DISTINCT\b)?(\s+TOP\s*(\(\s*\d+\s*\)|\d+))?", I);
    static readonly Regex ListEnd = new(@"\b(FROM|INTO|WHERE|UNION|ORDER|GROUP|HAVING|EXCEPT|INTERSECT)\b", I);

    /// <summary>The select lists of every SELECT in s: (start, end) of the list, last SELECT first.</summary>
    static List<(int a, int b)> SelectLists(string s)
    {
        var r = new List<(int, int)>();
        foreach (Match m in SelectRe.Matches(s))
        {
            int a = m.Index + m.Length, d = 0, i = a;
            for (; i < s.Length; i++)
            {
                if (s[i] == '(') d++;
                else if (s[i] == ')') { if (d == 0) break; d--; }
                else if (d == 0 && s[i] == ';') break;
                else if (d == 0 && char.IsLetter(s[i]) && (i == 0 || !char.IsLetterOrDigit(s[i - 1]) && s[i - 1] != '_') && ListEnd.Match(s, i).Index == i) break;
            }
            r.Add((a, i));
        }
        r.Reverse();
        return r;
    }

    static string AliasEquals(string s)
    {
        foreach (var (a, b) in SelectLists(s))
        {
            var sb = new StringBuilder();
            foreach (var (x, y) in Items(s, a, b))
            {
                var item = s[x..y];
                var m = Regex.Match(item, @"^(\s*)([A-Za-z_][\w$]*|""[^""]+""|\u0001\d+\u0001)\s*=(?![=<>])(.*)$", RegexOptions.Singleline);
                if (m.Success && !Regex.IsMatch(m.Groups[2].Value, "^(CASE|NOT|EXISTS)$", I))
                {
                    var alias = m.Groups[2].Value.StartsWith('\u0001') ? "\"" + Literal(m.Groups[2].Value.Trim('\u0001')) + "\"" : m.Groups[2].Value;
                    item = m.Groups[1].Value + m.Groups[3].Value.TrimEnd() + " AS " + alias + " ";
                }
                sb.Append(sb.Length > 0 ? "," : "").Append(item);
            }
            s = s[..a] + sb + s[b..];
        }
        return s;
    }

    static string Top(string s)
    {
        for (Match m; (m = Regex.Match(s, @"\bSELECT(\s+DISTINCT)?\s+TOP\s*(\(\s*(\d+)\s*\)|(\d+))", I)).Success;)
        {
            string n = m.Groups[3].Success ? m.Groups[3].Value : m.Groups[4].Value;
            int d = 0, i = m.Index + m.Length;
            for (; i < s.Length; i++) { if (s[i] == '(') d++; else if (s[i] == ')' && d-- == 0) break; else if (s[i] == ';' && d == 0) break; }
            // Only a TOP given as a literal number is rewritten; SQL Server also accepts TOP (@n),
            // and that form is left as written.
            s = s[..m.Index] + "SELECT" + m.Groups[1].Value + s[(m.Index + m.Length)..i] + " LIMIT " + n + " " + s[i..];
        }
        return s;
    }

    static readonly Regex UnionAll = new(@"\GUNION\s+ALL\b", I);

    static string InsertUnionAll(string s)
    {
        var m = Regex.Match(s, @"^\s*(INSERT\s+INTO\s+\w+\s*\([^()]*\))\s*(SELECT\b.*)$", I | RegexOptions.Singleline);
        if (!m.Success) return s;
        var body = m.Groups[2].Value;
        var parts = new List<string>();
        int d = 0, st = 0;
        for (int i = 0; i < body.Length; i++)
        {
            if (body[i] == '(') d++; else if (body[i] == ')') d--;
            else if (d == 0 && (i == 0 || !char.IsLetterOrDigit(body[i - 1]) && body[i - 1] != '_') && UnionAll.Match(body, i) is { Success: true } u)
                { parts.Add(body[st..i]); st = i + u.Length; i = st - 1; }
        }
        parts.Add(body[st..]);
        return parts.Count < 2 ? s : string.Join(";\n", parts.Select(p => m.Groups[1].Value + " " + p.Trim()));
    }

    /// <summary>ORDER BY t.col after a UNION: PostgreSQL knows only the output names, so t.col becomes the alias
    /// that the first SELECT gives it (or col).</summary>
    static string UnionOrderBy(string s)
    {
        if (!Regex.IsMatch(s, @"\bUNION\b", I)) return s;
        var ob = Regex.Matches(s, @"\bORDER\s+BY\b", I).Cast<Match>().LastOrDefault();
        if (ob == null || s.IndexOf(')', ob.Index) >= 0) return s;
        var first = SelectLists(s).Last();
        var names = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (var (x, y) in Items(s, first.a, first.b))
        {
            var m = Regex.Match(s[x..y].Trim(), @"^(.*?)\s+(?:AS\s+)?([A-Za-z_]\w*)$", RegexOptions.Singleline | I);
            if (m.Success) names.TryAdd(m.Groups[1].Value.Trim(), m.Groups[2].Value);
        }
        var tail = Regex.Replace(s[(ob.Index + ob.Length)..], @"\b(\w+)\.(\w+)\b", m => names.TryGetValue(m.Value, out var n) ? n : m.Groups[2].Value);
        return s[..(ob.Index + ob.Length)] + tail;
    }
}
