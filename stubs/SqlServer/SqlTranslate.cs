// Stand-in for Microsoft SQL Server: T-SQL text — tokens, statement splitting (GO, ';' and
// statement keywords) and the rewriting of T-SQL into the SQLite dialect.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

/// <summary>
/// Turns T-SQL batch text into tokens, splits it into statements at GO lines, semicolons and
/// statement keywords, and rewrites each statement into SQLite SQL, covering names, TOP and OFFSET,
/// built-in functions, casts and CREATE TABLE definitions.
/// </summary>
enum K { Word, Quoted, Str, Num, Sym, Var }

readonly record struct Tok(K Kind, string Text)
{
    public bool Is(string w) => (Kind == K.Word) && string.Equals(Text, w, StringComparison.OrdinalIgnoreCase);
    public bool IsSym(string s) => Kind == K.Sym && Text == s;
    public bool IsName => Kind == K.Word || Kind == K.Quoted;
    public string Up => Text.ToUpperInvariant();
}

/// <summary>What a translation needs to know of the session that runs it.</summary>
interface ISqlContext
{
    string Db { get; }
    string Login { get; }
    int Spid { get; }
}

static class Sql
{
    public static readonly HashSet<string> TypeNames = new(StringComparer.OrdinalIgnoreCase)
    {
        "int", "bigint", "smallint", "tinyint", "bit", "float", "real", "money", "smallmoney", "decimal", "numeric",
        "nvarchar", "varchar", "nchar", "char", "ntext", "text", "binary", "varbinary", "image", "datetime",
        "smalldatetime", "date", "datetime2", "uniqueidentifier", "sysname", "xml"
    };
    static readonly HashSet<string> TextTypes = new(StringComparer.OrdinalIgnoreCase)
    { "nvarchar", "varchar", "nchar", "char", "ntext", "text", "sysname", "uniqueidentifier" };
    /// <summary>Types that take no width, such as money: SQL Server refuses money(18,2).</summary>
    static readonly HashSet<string> NoWidthTypes = new(StringComparer.OrdinalIgnoreCase)
    { "int", "bigint", "smallint", "tinyint", "bit", "money", "smallmoney", "datetime", "smalldatetime", "date", "uniqueidentifier", "text", "ntext", "image", "xml" };
    static readonly HashSet<string> StatementWords = new(StringComparer.OrdinalIgnoreCase)
    {
        "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "TRUNCATE", "USE", "EXEC", "EXECUTE",
        "BACKUP", "KILL", "SET", "BEGIN", "COMMIT", "ROLLBACK"
    };

    public static List<Tok> Tokenize(string s)
    {
        var r = new List<Tok>();
        int i = 0, n = s.Length;
        while (i < n)
        {
            char c = s[i];
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; continue; }
            if (c == '/' && i + 1 < n && s[i + 1] == '*') { int e = s.IndexOf("*/", i + 2); i = e < 0 ? n : e + 2; continue; }
            if ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\'') { i++; c = '\''; }
            if (c == '\'' || c == '[' || c == '"')
            {
                char close = c == '[' ? ']' : c;
                var sb = new StringBuilder(); i++;
                while (i < n)
                {
                    if (s[i] == close) { if (i + 1 < n && s[i + 1] == close) { sb.Append(close); i += 2; continue; } i++; break; }
                    sb.Append(s[i++]);
                }
                r.Add(new Tok(c == '\'' ? K.Str : K.Quoted, sb.ToString()));
                continue;
            }
            int st = i;
            if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
            {
                if (c == '0' && i + 1 < n && (s[i + 1] == 'x' || s[i + 1] == 'X')) { i += 2; while (i < n && Uri.IsHexDigit(s[i])) i++; }
                else
                {
                    while (i < n && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                    if (i < n && (s[i] == 'e' || s[i] == 'E') && i + 1 < n && (char.IsDigit(s[i + 1]) || s[i + 1] == '-' || s[i + 1] == '+')) { i += 2; while (i < n && char.IsDigit(s[i])) i++; }
                }
                r.Add(new Tok(K.Num, s[st..i]));
                continue;
            }
            if (char.IsLetter(c) || c == '_' || c == '#' || c == '@')
            {
                i++;
                while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '#' || s[i] == '@' || s[i] == '$')) i++;
                r.Add(new Tok(c == '@' ? K.Var : K.Word, s[st..i]));
                continue;
            }
            var two = i + 1 < n ? s.Substring(i, 2) : "";
            if (two is "<=" or ">=" or "<>" or "!=" or "||" or "!<" or "!>") { r.Add(new Tok(K.Sym, two)); i += 2; continue; }
            r.Add(new Tok(K.Sym, c.ToString())); i++;
        }
        return r;
    }

    /// <summary>Splits a batch at GO lines, ';' and the start of each statement.</summary>
    public static List<List<Tok>> Split(string batch)
    {
        var result = new List<List<Tok>>();
        foreach (var part in Regex.Split(batch, @"^\s*GO\s*;?\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
        {
            var cur = new List<Tok>();
            int depth = 0;
            foreach (var t in Tokenize(part))
            {
                if (t.IsSym("(")) depth++;
                if (t.IsSym(")")) depth--;
                if (t.IsSym(";") && depth == 0) { Flush(); continue; }
                if (depth == 0 && t.Kind == K.Word && StatementWords.Contains(t.Text) && cur.Count > 0 && StartsNew(cur, t)) Flush();
                cur.Add(t);
            }
            Flush();
            void Flush() { if (cur.Count > 0) result.Add(cur); cur = new List<Tok>(); }
        }
        return result;
    }

    static bool StartsNew(List<Tok> cur, Tok t)
    {
        var first = cur[0].Up;
        var prev = cur[^1];
        string w = t.Up;
        if (w == "SELECT")
            return !(prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT") || prev.Is("AS")
                     || prev.IsSym("(") || first == "INSERT" || first == "ALTER");
        if (w is "INSERT" or "UPDATE" or "DELETE")
            return !(prev.Is("ON") || prev.Is("FOR") || prev.Is("AFTER") || prev.Is("OF") || prev.IsSym(","));
        if (w == "SET") return !(first == "UPDATE" || first == "ALTER" || prev.Is("DELETE") || prev.Is("UPDATE"));
        if (w == "DROP") return first != "ALTER";
        if (w == "BEGIN") return first != "CREATE";
        return true;
    }

    public static string Emit(IEnumerable<Tok> toks)
    {
        var sb = new StringBuilder();
        Tok? prev = null;
        foreach (var t in toks)
        {
            if (prev != null)
            {
                var p = prev.Value;
                bool tight = t.IsSym(")") || t.IsSym(",") || t.IsSym(".") || p.IsSym("(") || p.IsSym(".")
                             || (t.IsSym("(") && p.IsName && !p.Is("IN") && !p.Is("VALUES") && !p.Is("AS") && !p.Is("AND") && !p.Is("OR") && !p.Is("EXISTS") && !p.Is("ON") && !p.Is("NOT"));
                if (!tight) sb.Append(' ');
            }
            sb.Append(t.Kind switch
            {
                K.Quoted => "\"" + t.Text.Replace("\"", "\"\"") + "\"",
                K.Str => "'" + t.Text.Replace("'", "''") + "'",
                K.Num when t.Text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) => "X'" + (t.Text.Length % 2 == 1 ? "0" : "") + t.Text[2..] + "'",
                _ => t.Text
            });
            prev = t;
        }
        return sb.ToString();
    }

    /// <summary>Index of the parenthesis closing the one at <paramref name="open"/>.</summary>
    public static int Close(List<Tok> t, int open)
    {
        int d = 0;
        for (int i = open; i < t.Count; i++)
        {
            if (t[i].IsSym("(")) d++;
            else if (t[i].IsSym(")") && --d == 0) return i;
        }
        return t.Count - 1;
    }

    /// <summary>The comma-separated arguments between the parentheses at open and close.</summary>
    public static List<List<Tok>> Args(List<Tok> t, int open, int close)
    {
        var r = new List<List<Tok>> { new() };
        int d = 0;
        for (int i = open + 1; i < close; i++)
        {
            if (t[i].IsSym("(")) d++;
            if (t[i].IsSym(")")) d--;
            if (d == 0 && t[i].IsSym(",")) { r.Add(new List<Tok>()); continue; }
            r[^1].Add(t[i]);
        }
        return r;
    }

    /// <summary>The unquoted object name from a name such as [dbo].[T] or N'dbo.T'.</summary>
    public static string BareName(string s)
    {
        var parts = Tokenize(s.Trim()).Where(x => x.IsName).Select(x => x.Text).ToList();
        return parts.Count == 0 ? s : parts[^1];
    }

    public static string NormalizeDate(string s)
    {
        var d = Tds.ParseDate(s);
        return d == null ? s : Tds.DateText(d.Value);
    }

    const string Now = "(strftime('%Y-%m-%d %H:%M:%f','now','localtime'))";

    /// <summary>Rewrites one T-SQL statement (or expression) into SQLite's dialect.</summary>
    public static string Translate(List<Tok> t, ISqlContext c) => Emit(Rewrite(t, c));

    public static List<Tok> Rewrite(List<Tok> t, ISqlContext c)
    {
        var o = new List<Tok>();
        var limits = new Stack<(int Depth, List<Tok> N)>();
        int depth = 0;
        string master = c.Db.Equals("master", StringComparison.OrdinalIgnoreCase) ? "main" : "master";
        for (int i = 0; i < t.Count; i++)
        {
            var x = t[i];
            Tok At(int k) => k < t.Count ? t[k] : new Tok(K.Sym, "");
            if (x.IsSym("(")) { depth++; o.Add(x); continue; }
            if (x.IsSym(")"))
            {
                if (limits.Count > 0 && limits.Peek().Depth == depth) AddLimit(limits.Pop().N);
                depth--; o.Add(x); continue;
            }
            // Three-part names db.schema.object / db..object, and the dbo schema.
            if (x.IsName && At(i + 1).IsSym(".") && (i == 0 || !t[i - 1].IsSym(".")))
            {
                if (x.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase)) { i++; continue; }
                bool three = At(i + 2).IsSym(".") || (At(i + 2).IsName && At(i + 3).IsSym(".") && At(i + 4).IsName);
                if (three)
                {
                    int skip = At(i + 2).IsSym(".") ? 2 : 3;
                    if (x.Text.Equals(c.Db, StringComparison.OrdinalIgnoreCase)) { i += skip; continue; }
                    o.Add(x.Text.Equals("master", StringComparison.OrdinalIgnoreCase) ? new Tok(K.Word, master) : x);
                    o.Add(new Tok(K.Sym, ".")); i += skip; continue;
                }
            }
            if (x.Kind == K.Quoted && TypeNames.Contains(x.Text) && !At(i + 1).IsSym(".")) x = new Tok(K.Word, x.Text);
            if (x.Kind == K.Word)
            {
                string u = x.Up;
                bool call = At(i + 1).IsSym("(");
                // CLUSTERED and NONCLUSTERED, any WITH (...) list and ON PRIMARY are dropped here,
                // so the index kind, table options, hints and filegroup that SQL Server would
                // honour have no effect.
                if (u is "CLUSTERED" or "NONCLUSTERED") continue;
                if (u == "WITH" && call) { i = Close(t, i + 1); continue; }
                if (u == "ON" && At(i + 1).IsName && At(i + 1).Text.Equals("PRIMARY", StringComparison.OrdinalIgnoreCase)) { i++; continue; }
                if (TypeNames.Contains(u) && call && At(i + 2).Is("MAX") && At(i + 3).IsSym(")"))
                {
                    o.Add(x); o.Add(new Tok(K.Sym, "(")); o.Add(new Tok(K.Num, "2147483647")); o.Add(new Tok(K.Sym, ")")); i += 3; continue;
                }
                if (u == "TOP" && o.Count > 0 && (o[^1].Is("SELECT") || o[^1].Is("DISTINCT") || o[^1].Is("ALL")))
                {
                    List<Tok> n;
                    if (call) { int e = Close(t, i + 1); n = Rewrite(t.GetRange(i + 1, e - i), c); i = e; }
                    else { n = new List<Tok> { At(i + 1) }; i++; }
                    limits.Push((depth, n));
                    continue;
                }
                if (u == "OFFSET")
                {
                    // OFFSET x ROWS [FETCH NEXT y ROWS ONLY] -> LIMIT y OFFSET x
                    int j = i + 1; var skip = new List<Tok>();
                    while (j < t.Count && !t[j].Is("ROWS") && !t[j].Is("ROW")) skip.Add(t[j++]);
                    var take = new List<Tok> { new(K.Num, "-1") };
                    j++;
                    if (At(j).Is("FETCH"))
                    {
                        take = new List<Tok>(); j += 2;
                        while (j < t.Count && !t[j].Is("ROWS") && !t[j].Is("ROW")) take.Add(t[j++]);
                        j += 2; // ROWS ONLY
                        j--;
                    }
                    else j--;
                    o.Add(new Tok(K.Word, "LIMIT")); o.AddRange(Rewrite(take, c));
                    o.Add(new Tok(K.Word, "OFFSET")); o.AddRange(Rewrite(skip, c));
                    i = j; continue;
                }
                if (u == "SYSTEM_USER") { o.Add(new Tok(K.Str, c.Login)); continue; }
                if (call && (i == 0 || !t[i - 1].IsSym(".")))
                {
                    int e = Close(t, i + 1);
                    var args = Args(t, i + 1, e);
                    string repl = null;
                    switch (u)
                    {
                        // GETDATE gives local time as text with milliseconds, not a SQL Server
                        // datetime value.
                        case "GETDATE": repl = Now; break;
                        case "SCOPE_IDENTITY": repl = "CAST(NULLIF(last_insert_rowid(),0) AS numeric(38,0))"; break;
                        // OBJECT_ID here gives a SQLite rowid and finds only tables, views and
                        // triggers, while SQL Server also returns ids for procedures, functions
                        // and constraints.
                        case "OBJECT_ID":
                            {
                                var a = args[0].Count == 1 && args[0][0].Kind == K.Str ? "'" + BareName(args[0][0].Text).Replace("'", "''") + "'" : Translate(args[0], c);
                                repl = $"(SELECT rowid FROM main.sqlite_master WHERE name = {a} AND type IN ('table','view','trigger'))";
                                break;
                            }
                        // Any property other than IsTable, IsUserTable, IsView or IsTrigger gives
                        // NULL here, while SQL Server knows many more properties.
                        case "OBJECTPROPERTY":
                            {
                                var prop = args.Count > 1 && args[1].Count == 1 ? args[1][0].Text.ToUpperInvariant() : "";
                                var kind = prop is "ISTABLE" or "ISUSERTABLE" ? "table" : prop == "ISVIEW" ? "view" : prop == "ISTRIGGER" ? "trigger" : null;
                                repl = kind == null ? "NULL" : $"(SELECT CASE WHEN type = '{kind}' THEN 1 ELSE 0 END FROM main.sqlite_master WHERE rowid = ({Translate(args[0], c)}))";
                                break;
                            }
                        // The third (style) argument of CONVERT is ignored here, unlike SQL
                        // Server, which uses it to choose date and number formats.
                        case "CONVERT" when args.Count >= 2:
                            repl = Cast(args[1], args[0], c); break;
                        case "CAST":
                            {
                                int asAt = args[0].FindLastIndex(a => a.Is("AS"));
                                if (asAt > 0) repl = Cast(args[0].GetRange(0, asAt), args[0].GetRange(asAt + 1, args[0].Count - asAt - 1), c);
                                break;
                            }
                    }
                    if (repl != null) { o.AddRange(Tokenize(repl)); i = e; continue; }
                }
            }
            if (x.Kind == K.Var && x.Text.StartsWith("@@"))
            {
                // Only @@SPID is known here, and every other @@ name throws error 137, while SQL
                // Server also defines @@ROWCOUNT, @@ERROR, @@IDENTITY, @@VERSION and others.
                if (x.Up != "@@SPID") throw new SqlError(137, $"Must declare the scalar variable \"{x.Text}\".", 15);
                o.AddRange(Tokenize($"CAST({c.Spid} AS smallint)")); continue;
            }
            o.Add(x);
        }
        while (limits.Count > 0) AddLimit(limits.Pop().N);
        return o;

        void AddLimit(List<Tok> n) { o.Add(new Tok(K.Word, "LIMIT")); o.AddRange(n); }
    }

    /// <summary>CONVERT/CAST: dates stay text in one sortable form; other types cast to their SQLite class.</summary>
    static string Cast(List<Tok> expr, List<Tok> type, ISqlContext c)
    {
        string ty = type.Count > 0 ? type[0].Text.ToLowerInvariant() : "";
        if (ty is "datetime" or "smalldatetime" or "date" or "datetime2")
            return expr.Count == 1 && expr[0].Kind == K.Str ? "'" + NormalizeDate(expr[0].Text) + "'" : "(" + Translate(expr, c) + ")";
        // decimal, numeric and money become REAL, a binary float, so values lose the exact decimal
        // arithmetic they have in SQL Server.
        string to = TextTypes.Contains(ty) ? "TEXT" : ty is "int" or "bigint" or "smallint" or "tinyint" or "bit" ? "INTEGER"
                  : ty is "float" or "real" or "money" or "smallmoney" or "decimal" or "numeric" ? "REAL" : null;
        return to == null ? "(" + Translate(expr, c) + ")" : $"CAST({Translate(expr, c)} AS {to})";
    }

    /// <summary>
    /// CREATE TABLE: IDENTITY columns lose IDENTITY and NOT NULL (a trigger numbers them), text
    /// columns compare case-insensitively like the default SQL Server collation.
    /// Returns the SQLite statement and the identity column, if any.
    /// </summary>
    public static (string Sql, string Table, string Identity) CreateTable(List<Tok> t, ISqlContext c)
    {
        int open = t.FindIndex(x => x.IsSym("("));
        string table = t.Take(open).Last(x => x.IsName).Text;
        int close = Close(t, open);
        string identity = null;
        var defs = Args(t, open, close);
        var outT = new List<Tok>(t.Take(open + 1));
        for (int d = 0; d < defs.Count; d++)
        {
            var def = defs[d];
            if (d > 0) outT.Add(new Tok(K.Sym, ","));
            bool isColumn = def.Count > 1 && def[0].IsName && !(def[0].Kind == K.Word && (def[0].Is("CONSTRAINT") || def[0].Is("PRIMARY") || def[0].Is("UNIQUE") || def[0].Is("CHECK") || def[0].Is("FOREIGN") || def[0].Is("INDEX")));
            if (isColumn)
            {
                if (def.Count > 2 && def[2].IsSym("(") && NoWidthTypes.Contains(def[1].Text))
                    throw new SqlError(2716, $"Column, parameter, or variable #{d + 1}: Cannot specify a column width on data type {def[1].Text}.");
                int idAt = def.FindIndex(x => x.Is("IDENTITY"));
                if (idAt >= 0)
                {
                    identity = def[0].Text;
                    int e = idAt + 1 < def.Count && def[idAt + 1].IsSym("(") ? Close(def, idAt + 1) : idAt;
                    def.RemoveRange(idAt, e - idAt + 1);
                    int nn = def.FindIndex(x => x.Is("NOT"));
                    if (nn >= 0 && nn + 1 < def.Count && def[nn + 1].Is("NULL")) def.RemoveRange(nn, 2);
                }
                // SQLite's NOCASE folds only ASCII letters, so unlike SQL Server's default
                // case-insensitive collation, é and É still compare as different.
                if (TextTypes.Contains(def[1].Text) && !def.Any(x => x.Is("COLLATE")))
                {
                    int after = def.Count > 2 && def[2].IsSym("(") ? Close(def, 2) + 1 : 2;
                    def.InsertRange(after, new[] { new Tok(K.Word, "COLLATE"), new Tok(K.Word, "NOCASE") });
                }
            }
            outT.AddRange(def);
        }
        outT.AddRange(t.Skip(close));
        return (Translate(outT, c), table, identity);
    }

    /// <summary>Adds "DEFAULT (expr)" to one column of a stored CREATE TABLE text.</summary>
    public static string AddDefault(string createSql, string column, string expr)
    {
        var t = Tokenize(createSql);
        int open = t.FindIndex(x => x.IsSym("(")), close = Close(t, open);
        int d = 0, segStart = open + 1;
        for (int i = open + 1; i <= close; i++)
        {
            if (t[i].IsSym("(")) d++;
            if (t[i].IsSym(")")) d--;
            if ((d == 0 && t[i].IsSym(",")) || i == close)
            {
                if (t[segStart].IsName && t[segStart].Text.Equals(column, StringComparison.OrdinalIgnoreCase))
                {
                    t.InsertRange(i, Tokenize("DEFAULT " + expr));
                    return Emit(t);
                }
                segStart = i + 1;
            }
        }
        throw new SqlError(1752, $"Column '{column}' is not valid for this DEFAULT constraint.");
    }
}
