// Stand-in for SQL Server Express (.\SQLEXPRESS): serves the programs' T-SQL on SQLite.
// This file: rewriting one T-SQL statement or expression into SQLite SQL (TOP, functions, CAST/CONVERT, + concatenation,
// table hints, [names], N'' literals, dbo. and catalog names, UPDATE/DELETE ... FROM joins, APPLY, name = expr aliases).
using System.Globalization;
using System.Text;

namespace SqlServerStandIn;

public sealed class Translated
{
    public string Sql;
    public List<string> Hints;   // per output column: the T-SQL type an outer CAST/CONVERT or variable gives it
    public List<string> Names;
    public bool NeedsCatalog;
    public Action After;
}

public sealed class Translator
{
    readonly Session _s;
    readonly Session.Ctx _ctx;
    readonly List<Tok> _t;
    public bool NeedsCatalog;
    List<string> _hints, _names;
    bool _topSelectSeen;

    Translator(Session s, Session.Ctx ctx, List<Tok> t) { _s = s; _ctx = ctx; _t = t; }

    public static Translated Statement(Session s, Session.Ctx ctx, List<Tok> toks)
    {
        toks = ExtractApply(toks, out var applies);
        string prefix = "";
        if (toks[0].Is("WITH"))
        {
            // WITH cte AS (...)[, ...] followed by SELECT/INSERT/UPDATE/DELETE
            int i = 1;
            while (true)
            {
                i++;
                if (toks[i].Kind == TK.LParen) i = MatchIn(toks, i) + 1;
                if (toks[i].Is("AS")) i++;
                i = MatchIn(toks, i) + 1;
                if (i < toks.Count && toks[i].Kind == TK.Comma) { i++; continue; }
                break;
            }
            if (!toks[i].Is("SELECT"))
            {
                var head = new Translator(s, ctx, toks.GetRange(0, i)) { _topSelectSeen = true, _applies = applies };
                prefix = head.Range(0, i) + " ";
                var tr0 = Statement(s, ctx, toks.GetRange(i, toks.Count - i));
                tr0.Sql = prefix + tr0.Sql;
                tr0.NeedsCatalog |= head.NeedsCatalog;
                return tr0;
            }
        }
        if (toks[0].Is("INSERT") && toks.Count > 1 && !toks[1].Is("INTO"))
        {
            toks = new List<Tok>(toks);
            toks.Insert(1, new Tok(TK.Word, "INTO"));
        }
        var tr = new Translator(s, ctx, toks) { _applies = applies };
        string sql;
        if (toks[0].Is("UPDATE")) sql = tr.Update();
        else if (toks[0].Is("DELETE")) sql = tr.Delete();
        else sql = tr.Range(0, toks.Count);
        return new Translated { Sql = sql, Hints = tr._hints, Names = tr._names, NeedsCatalog = tr.NeedsCatalog };
    }

    static int MatchIn(List<Tok> t, int open)
    {
        int depth = 0;
        for (int i = open; i < t.Count; i++)
        {
            if (t[i].Kind == TK.LParen) depth++;
            else if (t[i].Kind == TK.RParen) { depth--; if (depth == 0) return i; }
        }
        throw new SqlError(102, "Incorrect syntax near '('.");
    }

    // CROSS/OUTER APPLY (SELECT [TOP 1] items FROM ... WHERE <correlated> [ORDER BY ...]) AS X:
    // removed from the FROM clause; each X.col becomes a correlated scalar subquery picking that item from the first row.
    // A CROSS APPLY that does not aggregate also keeps only the rows for which the subquery has a row.
    sealed class ApplyDef { public Dictionary<string, List<Tok>> Items = new(StringComparer.OrdinalIgnoreCase); public List<Tok> Rest; public bool Cross, Aggregate; }
    Dictionary<string, ApplyDef> _applies;

    static List<Tok> ExtractApply(List<Tok> t, out Dictionary<string, ApplyDef> applies)
    {
        applies = null;
        int at = t.FindIndex(x => x.Is("APPLY"));
        if (at < 1 || !(t[at - 1].Is("CROSS") || t[at - 1].Is("OUTER"))) return t;
        applies = new Dictionary<string, ApplyDef>(StringComparer.OrdinalIgnoreCase);
        var res = new List<Tok>(t);
        while (true)
        {
            at = res.FindIndex(x => x.Is("APPLY"));
            if (at < 1) break;
            bool cross = res[at - 1].Is("CROSS");
            int open = at + 1, close = MatchIn(res, open);
            int k = close + 1;
            if (k < res.Count && res[k].Is("AS")) k++;
            var alias = res[k].Text;
            var inner = res.GetRange(open + 1, close - open - 1);
            var def = new ApplyDef { Cross = cross };
            var items = SelectItems(inner, out int ls, out int le);
            foreach (var it in items)
            {
                string name; List<Tok> expr;
                if (it.Count >= 3 && it[^2].Is("AS")) { name = it[^1].Text; expr = it.GetRange(0, it.Count - 2); }
                else if (it.Count >= 3 && it[0].IsName && it[1].Text == "=") { name = it[0].Text; expr = it.GetRange(2, it.Count - 2); }
                else { name = it[^1].Text; expr = it; }
                def.Items[name] = expr;
                if (expr.Count > 1 && expr[0].Kind == TK.Word && expr[1].Kind == TK.LParen && expr[0].Text.ToUpperInvariant() is "COUNT" or "SUM" or "MAX" or "MIN" or "AVG" or "COUNT_BIG") def.Aggregate = true;
            }
            def.Rest = inner.GetRange(le, inner.Count - le);
            applies[alias] = def;
            res.RemoveRange(at - 1, k - at + 2);
            if (cross && !def.Aggregate)
            {
                // keep rows that have a match: add EXISTS(...) to the WHERE of the statement
                var exists = new List<Tok> { new(TK.Word, "EXISTS"), new(TK.LParen, "("), new(TK.Word, "SELECT"), new(TK.Num, "1") };
                exists.AddRange(def.Rest.TakeWhile(x => !x.Is("ORDER")));
                exists.Add(new Tok(TK.RParen, ")"));
                int where = res.FindIndex(x => x.Is("WHERE"));
                if (where < 0) { res.Add(new Tok(TK.Word, "WHERE")); res.AddRange(exists); }
                else { exists.Add(new Tok(TK.Word, "AND")); res.InsertRange(where + 1, exists); }
            }
        }
        return res;
    }

    string ApplyRef(ApplyDef def, string col)
    {
        if (!def.Items.TryGetValue(col, out var expr)) throw new SqlError(207, $"Invalid column name '{col}'.");
        var sub = new List<Tok> { new(TK.Word, "SELECT") };
        sub.AddRange(expr);
        sub.AddRange(def.Rest);
        var tr = new Translator(_s, _ctx, sub) { _topSelectSeen = true, _applies = _applies };
        var sql = tr.Range(0, sub.Count);
        NeedsCatalog |= tr.NeedsCatalog;
        // A subquery that yields several rows contributes only its first row per outer row here,
        // while SQL Server's APPLY repeats the outer row once for each row of the subquery.
        return "(" + sql + (def.Aggregate ? "" : " LIMIT 1") + ")";
    }

    public static string Expr(Session s, Session.Ctx ctx, List<Tok> toks)
    {
        var tr = new Translator(s, ctx, toks) { _topSelectSeen = true };
        var sql = tr.Range(0, toks.Count);
        if (tr.NeedsCatalog) Catalog.Refresh(s);
        return sql;
    }

    // ---- helpers over the token list ----
    int Match(int open)
    {
        int depth = 0;
        for (int i = open; i < _t.Count; i++)
        {
            if (_t[i].Kind == TK.LParen) depth++;
            else if (_t[i].Kind == TK.RParen) { depth--; if (depth == 0) return i; }
        }
        throw new SqlError(102, "Incorrect syntax near '('.");
    }

    // splits [start,end) at depth-0 commas
    List<(int, int)> Split(int start, int end)
    {
        var res = new List<(int, int)>();
        int depth = 0, s = start;
        for (int i = start; i < end; i++)
        {
            if (_t[i].Kind == TK.LParen) depth++;
            else if (_t[i].Kind == TK.RParen) depth--;
            else if (_t[i].Kind == TK.Comma && depth == 0) { res.Add((s, i)); s = i + 1; }
        }
        if (end > s || res.Count > 0) res.Add((s, end));
        return res;
    }

    public static List<List<Tok>> SplitArgs(List<Tok> t, int start)
    {
        var res = new List<List<Tok>>();
        var cur = new List<Tok>();
        int depth = 0;
        for (int i = start; i < t.Count; i++)
        {
            if (t[i].Kind == TK.Semi && depth == 0) break;
            if (t[i].Kind == TK.LParen) depth++;
            else if (t[i].Kind == TK.RParen) depth--;
            if (t[i].Kind == TK.Comma && depth == 0) { res.Add(cur); cur = new List<Tok>(); continue; }
            cur.Add(t[i]);
        }
        if (cur.Count > 0 || res.Count > 0) res.Add(cur);
        return res;
    }

    static readonly HashSet<string> ClauseWords = new(StringComparer.OrdinalIgnoreCase)
    { "FROM", "WHERE", "GROUP", "HAVING", "ORDER", "UNION", "EXCEPT", "INTERSECT", "INTO", "FOR", "OPTION" };

    // The select list of the SELECT at t[0]: items as token lists; listStart/listEnd bound the list.
    public static List<List<Tok>> SelectItems(List<Tok> t, out int listStart, out int listEnd)
    {
        int i = 1;
        if (i < t.Count && (t[i].Is("DISTINCT") || t[i].Is("ALL"))) i++;
        if (i < t.Count && t[i].Is("TOP"))
        {
            i++;
            if (t[i].Kind == TK.LParen) { int d = 0; do { if (t[i].Kind == TK.LParen) d++; else if (t[i].Kind == TK.RParen) d--; i++; } while (d > 0); }
            else i++;
            if (i < t.Count && t[i].Is("PERCENT")) i++;
        }
        listStart = i;
        int depth = 0, j = i;
        for (; j < t.Count; j++)
        {
            if (t[j].Kind == TK.LParen) depth++;
            else if (t[j].Kind == TK.RParen) { if (depth == 0) break; depth--; }
            else if (depth == 0 && t[j].Kind == TK.Word && ClauseWords.Contains(t[j].Text)) break;
        }
        listEnd = j;
        return SplitArgs(t.GetRange(listStart, listEnd - listStart), 0);
    }

    // ---- the main rewrite ----
    string Range(int start, int end)
    {
        var sb = new StringBuilder();
        var concat = MarkConcat(start, end);
        for (int i = start; i < end; i++)
        {
            var t = _t[i];
            switch (t.Kind)
            {
                case TK.Str: Emit(sb, Lit(t.Text)); break;
                case TK.QId: Emit(sb, Quote(t.Text)); break;
                case TK.Num:
                    if (t.Text.StartsWith("0x", StringComparison.OrdinalIgnoreCase)) Emit(sb, "X'" + (t.Text.Length % 2 == 1 ? "0" : "") + t.Text.Substring(2) + "'");
                    else Emit(sb, t.Text);
                    break;
                case TK.Var: Emit(sb, VarRef(t.Text)); break;
                case TK.Op:
                    if (t.Text == "+" && concat.Contains(i)) Emit(sb, "||");
                    else if (t.Text == "!<") Emit(sb, ">=");
                    else if (t.Text == "!>") Emit(sb, "<=");
                    else Emit(sb, t.Text);
                    break;
                case TK.Dot: sb.Append('.'); break;
                case TK.LParen:
                    if (i + 1 < end && _t[i + 1].Is("VALUES")) { i = Values(sb, i, end); break; }
                    Emit(sb, "("); break;
                case TK.RParen: sb.Append(')'); break;
                case TK.Comma: sb.Append(", "); break;
                case TK.Semi: sb.Append("; "); break;
                case TK.Word:
                    i = Word(sb, i, end);
                    break;
            }
        }
        return sb.ToString();
    }

    static void Emit(StringBuilder sb, string s)
    {
        if (sb.Length > 0 && sb[^1] != '(' && sb[^1] != '.' && sb[^1] != ' ') sb.Append(' ');
        sb.Append(s);
    }

    public static string Lit(string s) => "'" + s.Replace("'", "''") + "'";
    public static string Quote(string s) => "\"" + s.Replace("\"", "\"\"") + "\"";

    string VarRef(string name)
    {
        switch (name.ToUpperInvariant())
        {
            case "@@ROWCOUNT": return "@__rowcount";
            // SQLite's last_insert_rowid() is 0, not NULL, before any insert on the connection,
            // whereas SQL Server's @@IDENTITY is NULL until an identity value has been generated.
            case "@@IDENTITY": return "last_insert_rowid()";
            case "@@TRANCOUNT": return "@__trancount";
            case "@@ERROR": return _s.CurrentError != null ? _s.CurrentError.Number.ToString() : "0";
            case "@@VERSION": return Lit("Microsoft SQL Server 2019 (RTM) - 15.0.2000.5 (X64) Express Edition (64-bit) (stand-in on SQLite)");
            // @@SPID is always 51 in this stub, whereas SQL Server returns the actual session id
            // of the connection.
            case "@@SPID": return "51";
            case "@@SERVERNAME": return Lit(Environment.MachineName + "\\SQLEXPRESS");
            case "@@LANGUAGE": return "'us_english'";
            // @@FETCH_STATUS is always -1 here, unlike SQL Server, where it reports the last
            // cursor FETCH and is 0 after a successful one.
            case "@@FETCH_STATUS": return "-1";
        }
        // Any other @@ name becomes NULL here, whereas SQL Server rejects an unknown @@ name as an
        // undeclared variable.
        if (name.StartsWith("@@")) return "NULL";
        if (!_ctx.Vars.ContainsKey(name)) throw new SqlError(137, $"Must declare the scalar variable \"{name}\".");
        return name.ToLowerInvariant();
    }

    static readonly HashSet<string> Hints = new(StringComparer.OrdinalIgnoreCase)
    { "NOLOCK", "UPDLOCK", "HOLDLOCK", "ROWLOCK", "READPAST", "XLOCK", "TABLOCK", "TABLOCKX", "PAGLOCK", "NOWAIT", "READCOMMITTED", "READUNCOMMITTED", "SERIALIZABLE", "REPEATABLEREAD", "INDEX", "FORCESEEK", "READCOMMITTEDLOCK" };

    int Word(StringBuilder sb, int i, int end)
    {
        var t = _t[i];
        var w = t.Text.ToUpperInvariant();
        var next = i + 1 < end ? _t[i + 1] : null;

        // table hints WITH (UPDLOCK, HOLDLOCK) / (NOLOCK)
        if (w == "WITH" && next?.Kind == TK.LParen && i + 2 < end && _t[i + 2].Kind == TK.Word && Hints.Contains(_t[i + 2].Text))
            return Match(i + 1);
        if (w == "SELECT") return Select(sb, i, end);
        // OPTION (...) query hints are skipped entirely, while SQL Server applies them to the
        // query plan.
        if (w == "OPTION" && next?.Kind == TK.LParen) return Match(i + 1);
        // schema-qualified names
        if (next?.Kind == TK.Dot && i + 2 < end && _t[i + 2].IsName && _applies != null && _applies.TryGetValue(t.Text, out var ap))
        {
            Emit(sb, ApplyRef(ap, _t[i + 2].Text));
            return i + 2;
        }
        if (next?.Kind == TK.Dot && i + 2 < end && _t[i + 2].IsName)
        {
            if (w == "DBO") return i + 1; // drop "dbo."
            if (w == "SYS" || w == "INFORMATION_SCHEMA")
            {
                NeedsCatalog = true;
                Emit(sb, Catalog.TableName(w, _t[i + 2].Text));
                return i + 2;
            }
            // A three-part name that names another database raises error 208 here, whereas SQL
            // Server resolves it against that database on the same instance.
            if (i + 4 < end && _t[i + 3].Kind == TK.Dot && (_t[i + 2].Is("dbo") || _t[i + 2].Kind == TK.Dot))
            {
                // db.dbo.table: only the current database is served on this connection
                if (!t.Text.Equals(_s.Database, StringComparison.OrdinalIgnoreCase))
                    throw new SqlError(208, $"Invalid object name '{t.Text}.dbo.{_t[i + 4].Text}'.");
                return i + 3;
            }
        }
        if (w == "COLLATE" && next != null)
        {
            // Only case sensitivity and binary ordering survive. Any _CS_, _BIN or _BIN2 collation
            // becomes BINARY and every other name becomes TSCI, so accent, kana and width
            // sensitivity in a SQL Server collation name have no effect here.
            Emit(sb, "COLLATE " + (next.Text.Contains("_CS_", StringComparison.OrdinalIgnoreCase) || next.Text.EndsWith("_BIN", StringComparison.OrdinalIgnoreCase) || next.Text.EndsWith("_BIN2", StringComparison.OrdinalIgnoreCase) ? "BINARY" : "TSCI"));
            return i + 1;
        }
        if (next?.Kind == TK.LParen && (i == 0 || _t[i - 1].Kind != TK.Dot))
        {
            int close = Match(i + 1);
            var f = Function(w, i + 1, close);
            if (f != null) { Emit(sb, f); return close; }
        }
        switch (w)
        {
            case "CURRENT_TIMESTAMP": Emit(sb, "(tsql_now() COLLATE TSDT)"); return i;
            // CURRENT_USER and SESSION_USER give the same name as SYSTEM_USER here, whereas SQL
            // Server returns the database user name for them and the login name only for
            // SYSTEM_USER.
            case "SYSTEM_USER": case "CURRENT_USER": case "SESSION_USER": Emit(sb, Lit(_s.User)); return i;
            case "NOT" when next?.Kind == TK.Op && next.Text == "=": break;
        }
        Emit(sb, t.Text);
        return i;
    }

    // SELECT [DISTINCT] [TOP n|(expr)] list ... -> SELECT [DISTINCT] list ... LIMIT n; and name = expr aliases.
    int Select(StringBuilder sb, int i, int end)
    {
        // scope of this SELECT: up to the closing paren of its group, or a set operator at its level
        int depth = 0, scope = i + 1;
        bool setOpAfter = false;
        for (; scope < end; scope++)
        {
            var x = _t[scope];
            if (x.Kind == TK.LParen) depth++;
            else if (x.Kind == TK.RParen) { if (depth == 0) break; depth--; }
            else if (depth == 0 && x.Kind == TK.Semi) break;
            else if (depth == 0 && (x.Is("UNION") || x.Is("EXCEPT") || x.Is("INTERSECT"))) { setOpAfter = true; break; }
        }
        bool top = !_topSelectSeen;
        _topSelectSeen = true;
        int j = i + 1;
        string distinct = "";
        if (j < scope && (_t[j].Is("DISTINCT") || _t[j].Is("ALL"))) { distinct = _t[j].Text.ToUpperInvariant() + " "; j++; }
        string limit = null;
        if (j < scope && _t[j].Is("TOP"))
        {
            j++;
            if (_t[j].Kind == TK.LParen) { int c = Match(j); limit = Range(j + 1, c); j = c + 1; }
            else { limit = _t[j].Kind == TK.Var ? VarRef(_t[j].Text) : _t[j].Text; j++; }
            // PERCENT is skipped, so TOP 10 PERCENT limits to 10 rows here, whereas SQL Server
            // returns 10 percent of the rows.
            if (j < scope && _t[j].Is("PERCENT")) j++;
            // WITH TIES is skipped, so rows tied with the last one on the ORDER BY values are cut
            // off at the limit, unlike SQL Server, which also returns them.
            if (j < scope && _t[j].Is("WITH") && j + 1 < scope && _t[j + 1].Is("TIES")) j += 2;
        }
        // select list
        int listEnd = j; depth = 0;
        for (; listEnd < scope; listEnd++)
        {
            var x = _t[listEnd];
            if (x.Kind == TK.LParen) depth++;
            else if (x.Kind == TK.RParen) depth--;
            else if (depth == 0 && x.Kind == TK.Word && ClauseWords.Contains(x.Text)) break;
        }
        var items = Split(j, listEnd);
        var parts = new List<string>();
        var hints = new List<string>();
        var names = new List<string>();
        foreach (var (a, b) in items)
        {
            int s = a, e = b;
            string alias = null;
            // name = expr
            if (e - s >= 3 && _t[s].IsName && _t[s + 1].Kind == TK.Op && _t[s + 1].Text == "=") { alias = _t[s].Text; s += 2; }
            else if (e - s >= 2 && _t[e - 2].Is("AS") && (_t[e - 1].IsName || _t[e - 1].Kind == TK.Str)) { alias = _t[e - 1].Text; e -= 2; }
            else if (e - s >= 2 && (_t[e - 1].Kind == TK.QId || _t[e - 1].Kind == TK.Word && !IsKeywordEnd(_t[e - 1].Text)) && IsAliasable(s, e - 1)) { alias = _t[e - 1].Text; e -= 1; }
            else if (e - s >= 2 && _t[e - 1].Kind == TK.Str && IsAliasable(s, e - 1)) { alias = _t[e - 1].Text; e -= 1; }
            hints.Add(HintOf(s, e));
            bool plainColumn = e - s == 1 && _t[s].IsName || e - s == 3 && _t[s].IsName && _t[s + 1].Kind == TK.Dot && _t[s + 2].IsName
                || e - s == 1 && _t[s].Kind == TK.Op && _t[s].Text == "*" || e - s == 3 && _t[s + 2].Kind == TK.Op && _t[s + 2].Text == "*";
            names.Add(alias ?? (plainColumn ? null : ""));
            var expr = Range(s, e);
            parts.Add(alias != null ? expr + " AS " + Quote(alias) : expr);
        }
        if (top) { _hints = hints; _names = names; }
        var inner = new StringBuilder();
        inner.Append("SELECT ").Append(distinct).Append(string.Join(", ", parts));
        var rest = Range(listEnd, scope);
        if (rest.Length > 0) inner.Append(' ').Append(rest);
        if (limit != null) inner.Append(" LIMIT ").Append(limit);
        if (limit != null && setOpAfter) Emit(sb, "SELECT * FROM (" + inner + ")");
        else Emit(sb, inner.ToString());
        return scope - 1;
    }

    static bool IsKeywordEnd(string w) => w.ToUpperInvariant() is "END" or "NULL" or "DESC" or "ASC" or "ELSE" or "THEN" or "AND" or "OR" or "NOT" or "IS";

    // an expression followed by a bare alias: the token before the alias must end an expression
    bool IsAliasable(int s, int aliasAt)
    {
        var p = _t[aliasAt - 1];
        if (p.Kind == TK.Op || p.Kind == TK.Comma || p.Kind == TK.Dot || p.Kind == TK.LParen) return false;
        if (p.Kind == TK.Word && (p.Is("CASE") || p.Is("WHEN") || p.Is("THEN") || p.Is("ELSE") || p.Is("AND") || p.Is("OR") || p.Is("NOT") || p.Is("IS") || p.Is("DISTINCT") || p.Is("LIKE") || p.Is("IN"))) return false;
        return true;
    }

    // the T-SQL type of a select item when an outer CAST/CONVERT or a variable fixes it
    string HintOf(int s, int e)
    {
        if (e - s == 1 && _t[s].Kind == TK.Var && _ctx.Vars.TryGetValue(_t[s].Text, out var v)) return v.Type;
        if (e - s >= 4 && _t[s].Kind == TK.Word && _t[s + 1].Kind == TK.LParen && Match(s + 1) == e - 1)
        {
            var f = _t[s].Text.ToUpperInvariant();
            if (f is "CAST" or "TRY_CAST")
            {
                int depth = 0;
                for (int k = s + 2; k < e - 1; k++)
                {
                    if (_t[k].Kind == TK.LParen) depth++; else if (_t[k].Kind == TK.RParen) depth--;
                    else if (depth == 0 && _t[k].Is("AS")) return TypeText(k + 1, e - 1);
                }
            }
            if (f is "CONVERT" or "TRY_CONVERT")
            {
                var args = Split(s + 2, e - 1);
                return TypeText(args[0].Item1, args[0].Item2);
            }
            if (f is "COUNT" or "COUNT_BIG") return f == "COUNT" ? "int" : "bigint";
            if (f is "SCOPE_IDENTITY" or "IDENT_CURRENT") return "numeric(38,0)";
            if (f is "GETDATE" or "SYSDATETIME" or "GETUTCDATE" or "SYSUTCDATETIME") return f.StartsWith("SYS") ? "datetime2" : "datetime";
            if (f is "NEWID") return "uniqueidentifier";
            if (f is "ISNULL" or "COALESCE")
            {
                var args = Split(s + 2, e - 1);
                var (a0, b0) = args[0];
                if (b0 - a0 == 1 && _t[a0].Kind == TK.Var && _ctx.Vars.TryGetValue(_t[a0].Text, out var vv)) return vv.Type;
                var col = ColumnTypeOf(a0, b0);
                if (col != null) return col;
            }
            if (f is "MAX" or "MIN")
            {
                var col = ColumnTypeOf(s + 2, e - 1);
                if (col != null) return col;
            }
        }
        return null;
    }

    // the declared type of a plain column reference (name or alias.name), looked up over the database's tables
    string ColumnTypeOf(int s, int e)
    {
        string col = null;
        if (e - s == 1 && _t[s].IsName) col = _t[s].Text;
        else if (e - s == 3 && _t[s].IsName && _t[s + 1].Kind == TK.Dot && _t[s + 2].IsName) col = _t[s + 2].Text;
        if (col == null) return null;
        var types = _s.ColumnTypes();
        return types.TryGetValue(col, out var ty) && ty != null ? ty : null;
    }

    string TypeText(int s, int e) => string.Join("", Enumerable.Range(s, e - s).Select(k => _t[k].Text)).ToLowerInvariant();

    // (VALUES (a, b), (c, d)) AS R(x, y) -> (SELECT column1 AS x, column2 AS y FROM (VALUES ...)) AS R
    int Values(StringBuilder sb, int open, int end)
    {
        int close = Match(open);
        var rows = Range(open + 1, close);
        int k = close + 1;
        if (k < end && _t[k].Is("AS")) k++;
        if (k + 1 < end && _t[k].IsName && _t[k + 1].Kind == TK.LParen)
        {
            int cc = Match(k + 1);
            var cols = Split(k + 2, cc).Select((p, n) => $"column{n + 1} AS {Quote(_t[p.Item1].Text)}");
            Emit(sb, $"(SELECT {string.Join(", ", cols)} FROM ({rows})) AS {Quote(_t[k].Text)}");
            return cc;
        }
        Emit(sb, "(" + rows + ")");
        return close;
    }

    // ISNULL/COALESCE over text: the result compares case-insensitively, as the column would
    bool TextArgs(List<(int, int)> a)
    {
        foreach (var (x, y) in a)
        {
            if (y - x == 1 && _t[x].Kind == TK.Str) return true;
            var ct = ColumnTypeOf(x, y);
            if (ct != null && (Types.IsTextType(ct) || Types.BaseType(ct) == "uniqueidentifier")) return true;
            if (y - x > 1 && _t[x].Kind == TK.Word && TextFunctions.Contains(_t[x].Text)) return true;
        }
        return false;
    }

    bool TryConst(List<(int, int)> a, int k, out string value)
    {
        var (s, e) = a[k];
        value = null;
        if (e - s == 1 && _t[s].Kind == TK.Str) { value = _t[s].Text; return true; }
        if (e - s == 1 && _t[s].Kind == TK.Var && _ctx.Vars.TryGetValue(_t[s].Text, out var v)) { value = v.Value?.ToString(); return true; }
        if (Enumerable.Range(s, e - s).Any(x => _t[x].IsName && !(x + 1 < e && _t[x + 1].Kind == TK.LParen))) return false;
        value = _s.Eval(_ctx, _t.GetRange(s, e - s), out _)?.ToString();
        return true;
    }

    // ---- functions ----
    string Arg(List<(int, int)> a, int k) => Range(a[k].Item1, a[k].Item2);
    string ArgWord(List<(int, int)> a, int k) => _t[a[k].Item1].Text.ToLowerInvariant();

    string ConstArg(List<(int, int)> a, int k)
    {
        var (s, e) = a[k];
        if (e - s == 1 && _t[s].Kind == TK.Str) return _t[s].Text;
        if (e - s == 1 && _t[s].Kind == TK.Var && _ctx.Vars.TryGetValue(_t[s].Text, out var v)) return v.Value?.ToString();
        var val = _s.Eval(_ctx, _t.GetRange(s, e - s), out _);
        return val?.ToString();
    }

    string Function(string w, int open, int close)
    {
        var a = Split(open + 1, close);
        if (a.Count == 1 && a[0].Item1 == a[0].Item2) a.Clear();
        switch (w)
        {
            case "ISNULL": return TextArgs(a) ? $"(ifnull({Arg(a, 0)}, {Arg(a, 1)}) COLLATE TSCI)" : $"ifnull({Arg(a, 0)}, {Arg(a, 1)})";
            case "COALESCE": return TextArgs(a) ? $"(coalesce({string.Join(", ", a.Select((_, k) => Arg(a, k)))}) COLLATE TSCI)" : null;
            case "LTRIM": case "RTRIM": case "UPPER": case "LOWER":
                return a.Count == 1 ? $"({w.ToLowerInvariant()}({Arg(a, 0)}) COLLATE TSCI)" : null;
            case "GETDATE": case "SYSDATETIME": case "SYSDATETIMEOFFSET": return "(tsql_now() COLLATE TSDT)";
            case "GETUTCDATE": case "SYSUTCDATETIME": return "(tsql_utcnow() COLLATE TSDT)";
            case "DATEADD": return $"(tsql_dateadd('{ArgWord(a, 0)}', {Arg(a, 1)}, {Arg(a, 2)}) COLLATE TSDT)";
            case "DATEDIFF": case "DATEDIFF_BIG": return $"tsql_datediff('{ArgWord(a, 0)}', {Arg(a, 1)}, {Arg(a, 2)})";
            case "DATEPART": return $"tsql_datepart('{ArgWord(a, 0)}', {Arg(a, 1)})";
            case "DATENAME": return $"tsql_datename('{ArgWord(a, 0)}', {Arg(a, 1)})";
            case "YEAR": case "MONTH": case "DAY": return $"tsql_datepart('{w.ToLowerInvariant()}', {Arg(a, 0)})";
            case "EOMONTH": return $"(tsql_eomonth({Arg(a, 0)}{(a.Count > 1 ? ", " + Arg(a, 1) : ", 0")}) COLLATE TSDT)";
            case "DATEFROMPARTS": return $"(printf('%04d-%02d-%02d', {Arg(a, 0)}, {Arg(a, 1)}, {Arg(a, 2)}) COLLATE TSDT)";
            case "CAST": case "TRY_CAST":
            {
                int depth = 0, asAt = -1;
                for (int k = open + 1; k < close; k++)
                {
                    if (_t[k].Kind == TK.LParen) depth++; else if (_t[k].Kind == TK.RParen) depth--;
                    else if (depth == 0 && _t[k].Is("AS")) asAt = k;
                }
                return Cast(Range(open + 1, asAt), TypeText(asAt + 1, close), null, w == "TRY_CAST");
            }
            case "CONVERT": case "TRY_CONVERT":
                return Cast(Arg(a, 1), TypeText(a[0].Item1, a[0].Item2), a.Count > 2 ? Arg(a, 2) : null, w == "TRY_CONVERT");
            case "LEN": return $"tsql_len({Arg(a, 0)})";
            case "DATALENGTH": return $"tsql_datalength({Arg(a, 0)})";
            case "LEFT": return $"(substr({Arg(a, 0)}, 1, {Arg(a, 1)}) COLLATE TSCI)";
            case "RIGHT": return $"(tsql_right({Arg(a, 0)}, {Arg(a, 1)}) COLLATE TSCI)";
            case "SUBSTRING": return $"(tsql_substring({Arg(a, 0)}, {Arg(a, 1)}, {Arg(a, 2)}) COLLATE TSCI)";
            case "CHARINDEX": return $"tsql_charindex({Arg(a, 0)}, {Arg(a, 1)}{(a.Count > 2 ? ", " + Arg(a, 2) : "")})";
            case "PATINDEX": return $"tsql_patindex({Arg(a, 0)}, {Arg(a, 1)})";
            case "REPLACE": return $"(tsql_replace({Arg(a, 0)}, {Arg(a, 1)}, {Arg(a, 2)}) COLLATE TSCI)";
            case "REPLICATE": return $"tsql_replicate({Arg(a, 0)}, {Arg(a, 1)})";
            case "SPACE": return $"tsql_replicate(' ', {Arg(a, 0)})";
            case "STUFF": return $"tsql_stuff({Arg(a, 0)}, {Arg(a, 1)}, {Arg(a, 2)}, {Arg(a, 3)})";
            case "REVERSE": return $"tsql_reverse({Arg(a, 0)})";
            case "CONCAT": return "(" + string.Join(" || ", a.Select((_, k) => $"ifnull({Arg(a, k)}, '')")) + ")";
            case "CONCAT_WS": return $"tsql_concat_ws({string.Join(", ", a.Select((_, k) => Arg(a, k)))})";
            // Only the value and format arguments are passed on, so an optional third culture
            // argument of FORMAT is ignored, unlike SQL Server.
            case "FORMAT": return $"tsql_format({Arg(a, 0)}, {Arg(a, 1)})";
            case "STR": return $"tsql_str({string.Join(", ", a.Select((_, k) => Arg(a, k)))})";
            // The name is only wrapped in brackets. SQL Server's QUOTENAME also doubles any ]
            // inside the name, honours the optional second argument for the quote character, and
            // returns NULL for input longer than 128 characters.
            case "QUOTENAME": return $"('[' || {Arg(a, 0)} || ']')";
            case "TRIM": return $"(trim({Arg(a, 0)}) COLLATE TSCI)";
            case "NEWID": return "tsql_newid()";
            case "NEWSEQUENTIALID": return "tsql_newid()";
            case "CEILING": return $"tsql_ceiling({Arg(a, 0)})";
            case "FLOOR": return $"tsql_floor({Arg(a, 0)})";
            case "POWER": return $"tsql_power({Arg(a, 0)}, {Arg(a, 1)})";
            case "SQRT": return $"tsql_power({Arg(a, 0)}, 0.5)";
            case "SIGN": return $"sign({Arg(a, 0)})";
            // Only the first two arguments reach tsql_round, so ROUND's optional third argument,
            // which in SQL Server makes a nonzero value truncate instead of round, has no effect
            // here.
            case "ROUND": return $"tsql_round({Arg(a, 0)}, {Arg(a, 1)})";
            case "COUNT_BIG": return $"count({(a.Count == 0 ? "*" : Range(open + 1, close))})";
            case "STRING_AGG":
            {
                int endArgs = close;
                return $"group_concat({Arg(a, 0)}, {Arg(a, 1)})";
            }
            case "ISNUMERIC": return $"tsql_isnumeric({Arg(a, 0)})";
            case "ISDATE": return $"tsql_isdate({Arg(a, 0)})";
            case "NCHAR": case "CHAR": return a.Count == 1 ? $"char({Arg(a, 0)})" : null;
            case "ASCII": case "UNICODE": return $"unicode({Arg(a, 0)})";
            case "HASHBYTES": return $"tsql_hashbytes({Arg(a, 0)}, {Arg(a, 1)})";
            case "SCOPE_IDENTITY": return "(CASE WHEN last_insert_rowid() = 0 THEN NULL ELSE last_insert_rowid() END)";
            case "IDENT_CURRENT": return $"(SELECT seq FROM sqlite_sequence WHERE name = {Lit(Catalog.BareName(ConstArg(a, 0)))} COLLATE NOCASE)";
            case "OBJECT_ID":
            {
                if (!TryConst(a, 0, out var on)) { NeedsCatalog = true; return $"(SELECT object_id FROM sys_objects WHERE name = tsql_bare({Arg(a, 0)}))"; }
                var id = Catalog.ObjectId(_s, on, a.Count > 1 ? ConstArg(a, 1) : null);
                return id?.ToString() ?? "NULL";
            }
            case "OBJECT_NAME": NeedsCatalog = true; return $"(SELECT name FROM sys_objects WHERE object_id = {Arg(a, 0)})";
            case "COL_LENGTH":
            {
                if (!TryConst(a, 0, out var tn) || !TryConst(a, 1, out var cn))
                {
                    NeedsCatalog = true;
                    return $"(SELECT C.max_length FROM sys_columns C JOIN sys_tables T ON T.object_id = C.object_id WHERE T.name = tsql_bare({Arg(a, 0)}) AND C.name = {Arg(a, 1)})";
                }
                var len = Catalog.ColLength(_s, tn, cn);
                return len?.ToString() ?? "NULL";
            }
            // COLUMNPROPERTY always yields NULL here, whatever the table, column or property,
            // whereas SQL Server looks up the requested property.
            case "COLUMNPROPERTY": return "NULL";
            case "DB_ID":
            {
                if (a.Count == 0) return _s.Server.DatabaseId(_s.Database).ToString();
                var n = ConstArg(a, 0);
                var id = n == null ? 0 : _s.Server.DatabaseId(n);
                return id == 0 ? "NULL" : id.ToString();
            }
            case "DB_NAME":
            {
                if (a.Count == 0) return Lit(_s.Database);
                NeedsCatalog = true;
                return $"(SELECT name FROM sys_databases WHERE database_id = {Arg(a, 0)})";
            }
            // SCHEMA_ID and SCHEMA_NAME ignore their arguments and always give 1 and 'dbo',
            // whereas SQL Server looks up the named schema or id and returns NULL for one that
            // does not exist.
            case "SCHEMA_ID": return "1";
            case "SCHEMA_NAME": return "'dbo'";
            case "SUSER_SNAME": case "SUSER_NAME": case "USER_NAME": case "ORIGINAL_LOGIN": return Lit(_s.User);
            case "HOST_NAME": return Lit(Environment.MachineName);
            // APP_NAME is fixed here, whereas SQL Server returns the application name set on the
            // connection.
            case "APP_NAME": return "'.Net SqlClient Data Provider'";
            case "SERVERPROPERTY": return Catalog.ServerProperty(_s, ConstArg(a, 0));
            case "DATABASEPROPERTYEX": return Catalog.DatabaseProperty(_s, ConstArg(a, 0), ConstArg(a, 1));
            case "ERROR_MESSAGE": return _s.CurrentError == null ? "NULL" : Lit(_s.CurrentError.Message);
            case "ERROR_NUMBER": return _s.CurrentError == null ? "NULL" : _s.CurrentError.Number.ToString();
            case "ERROR_SEVERITY": return _s.CurrentError == null ? "NULL" : _s.CurrentError.Class.ToString();
            case "ERROR_STATE": return _s.CurrentError == null ? "NULL" : _s.CurrentError.State.ToString();
            // ERROR_LINE is 1 for any caught error here, not the line where the error occurred as
            // in SQL Server. ERROR_PROCEDURE is always NULL, even for an error raised inside a
            // procedure or trigger, where SQL Server gives its name.
            case "ERROR_LINE": return _s.CurrentError == null ? "NULL" : "1";
            case "ERROR_PROCEDURE": return "NULL";
            // XACT_STATE gives only 1 or 0 here and never -1, the value SQL Server reports for an
            // uncommittable transaction.
            case "XACT_STATE": return _s.InTran ? "1" : "0";
        }
        return null;
    }

    static string BaseType(string type)
    {
        int p = type.IndexOf('(');
        return (p < 0 ? type : type.Substring(0, p)).Trim().ToLowerInvariant();
    }

    string Cast(string x, string type, string style, bool tryCast)
    {
        var bt = BaseType(type);
        string f = tryCast ? "1" : "0";
        switch (bt)
        {
            case "int": case "bigint": case "smallint": case "tinyint": return $"tsql_to_int({x}, {f})";
            case "bit": return $"tsql_to_bit({x}, {f})";
            case "float": case "real": return $"tsql_to_float({x}, {f})";
            case "decimal": case "numeric": case "money": case "smallmoney":
            {
                int scale = bt is "money" or "smallmoney" ? 4 : 0;
                var m = System.Text.RegularExpressions.Regex.Match(type, @"\(\s*\d+\s*,\s*(\d+)\s*\)");
                if (m.Success) scale = int.Parse(m.Groups[1].Value);
                return $"tsql_to_decimal({x}, {scale}, {f})";
            }
            case "date": return $"(tsql_to_date({x}, {style ?? "NULL"}, {f}) COLLATE TSDT)";
            case "datetime": case "datetime2": case "smalldatetime": case "datetimeoffset": return $"(tsql_to_datetime({x}, {style ?? "NULL"}, {f}) COLLATE TSDT)";
            case "time": return $"(tsql_to_time({x}, {f}) COLLATE TSDT)";
            case "uniqueidentifier": return $"(tsql_to_guid({x}, {f}) COLLATE TSCI)";
            case "varbinary": case "binary": case "image": return $"tsql_to_binary({x})";
            case "nvarchar": case "varchar": case "nchar": case "char": case "sysname": case "ntext": case "text": case "xml":
            {
                var m = System.Text.RegularExpressions.Regex.Match(type, @"\(\s*(\d+)\s*\)");
                int len = m.Success ? int.Parse(m.Groups[1].Value) : type.Contains("max") ? -1 : 30;
                return $"(tsql_to_string({x}, {len}, {style ?? "NULL"}) COLLATE TSCI)";
            }
        }
        return x;
    }

    // ---- + as string concatenation: a chain of + whose operands include text is concatenation ----
    HashSet<int> MarkConcat(int start, int end)
    {
        var res = new HashSet<int>();
        var plus = new List<int>();
        int depth = 0;
        // collect + positions at every depth, grouped in chains by depth and adjacency
        var chains = new List<List<int>>();
        var open = new Dictionary<int, List<int>>();
        for (int i = start; i < end; i++)
        {
            var t = _t[i];
            if (t.Kind == TK.LParen) { depth++; continue; }
            if (t.Kind == TK.RParen) { open.Remove(depth); depth--; continue; }
            if (t.Kind == TK.Op && t.Text == "+")
            {
                if (!open.TryGetValue(depth, out var ch)) { ch = new List<int>(); open[depth] = ch; chains.Add(ch); }
                ch.Add(i);
                continue;
            }
            bool breaks = t.Kind == TK.Comma || t.Kind == TK.Semi || (t.Kind == TK.Op && t.Text != "+" && t.Text != "." && !(t.Text == "-" && false))
                || (t.Kind == TK.Word && (t.Is("AND") || t.Is("OR") || t.Is("WHEN") || t.Is("THEN") || t.Is("ELSE") || t.Is("END") || t.Is("AS") || t.Is("FROM") || t.Is("WHERE") || t.Is("ON") || t.Is("SET") || t.Is("LIKE") || t.Is("IN") || t.Is("SELECT") || t.Is("IS") || t.Is("NOT") || t.Is("CASE") || t.Is("BY")));
            if (breaks) open.Remove(depth);
        }
        foreach (var ch in chains)
        {
            bool text = false;
            foreach (var p in ch)
            {
                if (IsTextOperand(OperandBefore(p, start), p) || IsTextOperand(p + 1, OperandAfter(p, end))) { text = true; break; }
            }
            if (text) foreach (var p in ch) res.Add(p);
        }
        return res;
    }

    int OperandBefore(int p, int start)
    {
        int k = p - 1;
        if (k < start) return p;
        if (_t[k].Kind == TK.RParen)
        {
            int depth = 0;
            for (; k >= start; k--)
            {
                if (_t[k].Kind == TK.RParen) depth++;
                else if (_t[k].Kind == TK.LParen) { depth--; if (depth == 0) break; }
            }
            if (k - 1 >= start && _t[k - 1].Kind == TK.Word) k--;
            return k;
        }
        if (_t[k].Is("END"))
        {
            int depth = 0;
            for (; k >= start; k--) { if (_t[k].Is("END")) depth++; else if (_t[k].Is("CASE")) { depth--; if (depth == 0) break; } }
            return k;
        }
        while (k - 2 >= start && _t[k - 1].Kind == TK.Dot) k -= 2;
        return k;
    }

    int OperandAfter(int p, int end)
    {
        int k = p + 1;
        if (k >= end) return k;
        if (_t[k].Kind == TK.Word && k + 1 < end && _t[k + 1].Kind == TK.LParen) return Match(k + 1) + 1;
        if (_t[k].Kind == TK.LParen) return Match(k) + 1;
        if (_t[k].Is("CASE"))
        {
            int depth = 0;
            for (; k < end; k++) { if (_t[k].Is("CASE")) depth++; else if (_t[k].Is("END")) { depth--; if (depth == 0) return k + 1; } }
            return end;
        }
        while (k + 2 < end && _t[k + 1].Kind == TK.Dot) k += 2;
        return k + 1;
    }

    static readonly HashSet<string> TextFunctions = new(StringComparer.OrdinalIgnoreCase)
    { "LTRIM", "RTRIM", "TRIM", "UPPER", "LOWER", "REPLACE", "SUBSTRING", "LEFT", "RIGHT", "CONCAT", "FORMAT", "STUFF", "REPLICATE", "SPACE", "CHAR", "NCHAR", "STR", "DB_NAME", "QUOTENAME", "STRING_AGG", "REVERSE", "ERROR_MESSAGE", "SUSER_SNAME", "HOST_NAME", "DATENAME", "CONCAT_WS", "OBJECT_NAME" };

    bool IsTextOperand(int s, int e)
    {
        if (s >= e || s < 0 || e > _t.Count) return false;
        var t = _t[s];
        if (e - s == 1)
        {
            if (t.Kind == TK.Str) return true;
            if (t.Kind == TK.Var && _ctx.Vars.TryGetValue(t.Text, out var v))
                return v.Type != null ? Types.IsTextType(v.Type) : v.Value is string;
        }
        if (t.Kind == TK.Word && s + 1 < e && _t[s + 1].Kind == TK.LParen)
        {
            var f = t.Text.ToUpperInvariant();
            if (TextFunctions.Contains(f)) return true;
            if (f is "CAST" or "TRY_CAST" or "CONVERT" or "TRY_CONVERT")
            {
                var ht = HintOf(s, e);
                return ht != null && Types.IsTextType(ht);
            }
            if (f is "ISNULL" or "COALESCE" or "IIF" or "NULLIF" or "MAX" or "MIN")
            {
                foreach (var (a, b) in Split(s + 2, e - 1)) if (IsTextOperand(a, b)) return true;
                return false;
            }
            return false;
        }
        if (t.Kind == TK.LParen)
        {
            // (a + b): text when its own chain is text
            for (int k = s + 1; k < e - 1; k++) if (_t[k].Kind == TK.Str) return true;
            return false;
        }
        if (t.Is("CASE"))
        {
            for (int k = s; k < e - 1; k++) if ((_t[k].Is("THEN") || _t[k].Is("ELSE")) && _t[k + 1].Kind == TK.Str) return true;
            return false;
        }
        // column reference
        var last = _t[e - 1];
        if (last.IsName)
        {
            var types = _s.ColumnTypes();
            return types.TryGetValue(last.Text, out var ty) && ty != null && Types.IsTextType(ty);
        }
        return false;
    }

    // ---- UPDATE alias SET ... FROM T alias JOIN ... WHERE ... ----
    string Update()
    {
        int setAt = FindDepth0(1, "SET");
        int fromAt = FindDepth0(setAt, "FROM");
        if (fromAt < 0)
        {
            // plain UPDATE: strip column qualifiers in SET (t.col = ...)
            return "UPDATE " + Range(1, setAt) + " SET " + SetList(setAt + 1, WhereOrEnd(setAt + 1)) + " " + Range(WhereOrEnd(setAt + 1), _t.Count);
        }
        int whereAt = FindDepth0(fromAt, "WHERE");
        int fromEnd = whereAt < 0 ? EndOfStmt() : whereAt;
        var target = _t[setAt - 1].Text; // UPDATE target (alias or table)
        // find the target among FROM sources
        var (table, alias, joinCond, restFrom) = RemoveSource(fromAt + 1, fromEnd, target);
        var sb = new StringBuilder("UPDATE ");
        sb.Append(Quote(table)).Append(" AS ").Append(Quote(alias ?? table));
        sb.Append(" SET ").Append(SetList(setAt + 1, fromAt));
        if (restFrom.Length > 0) sb.Append(" FROM ").Append(restFrom);
        var conds = new List<string>();
        if (joinCond != null) conds.Add("(" + joinCond + ")");
        if (whereAt >= 0) conds.Add("(" + Range(whereAt + 1, EndOfStmt()) + ")");
        if (conds.Count > 0) sb.Append(" WHERE ").Append(string.Join(" AND ", conds));
        return sb.ToString();
    }

    int EndOfStmt() { int e = _t.Count; while (e > 0 && _t[e - 1].Kind == TK.Semi) e--; return e; }
    int WhereOrEnd(int from) { int w = FindDepth0(from, "WHERE"); return w < 0 ? EndOfStmt() : w; }

    int FindDepth0(int from, string word)
    {
        int depth = 0;
        for (int i = from; i < _t.Count; i++)
        {
            if (_t[i].Kind == TK.LParen) depth++;
            else if (_t[i].Kind == TK.RParen) depth--;
            else if (depth == 0 && _t[i].Is(word)) return i;
        }
        return -1;
    }

    string SetList(int s, int e)
    {
        var parts = new List<string>();
        foreach (var (a, b) in Split(s, e))
        {
            int eq = a;
            while (eq < b && !(_t[eq].Kind == TK.Op && (_t[eq].Text == "=" || _t[eq].Text == "+=" || _t[eq].Text == "-="))) eq++;
            var col = _t[eq - 1];
            // SQL Server accepts SET @variable = expression and SET @variable = column =
            // expression in an UPDATE. This stub rejects any variable target with error 50000.
            string colSql = col.Kind == TK.Var ? throw new SqlError(50000, "UPDATE ... SET @variable is not supported") : Quote(col.Text);
            var rhs = Range(eq + 1, b);
            if (_t[eq].Text == "+=") rhs = colSql + " + " + rhs;
            if (_t[eq].Text == "-=") rhs = colSql + " - " + rhs;
            parts.Add(colSql + " = " + rhs);
        }
        return string.Join(", ", parts);
    }

    // Removes the source named target (table or alias) from a FROM clause; returns its table, alias, the ON condition of its join, and the rest.
    (string table, string alias, string cond, string rest) RemoveSource(int s, int e, string target)
    {
        // split into sources: first source, then (joinType JOIN source ON cond)*, or comma lists
        var segs = new List<(int start, int srcStart, int srcEnd, int onStart, int end)>();
        int i = s;
        int segStart = s;
        int depth = 0;
        var boundaries = new List<int> { s };
        for (i = s; i < e; i++)
        {
            var t = _t[i];
            if (t.Kind == TK.LParen) depth++;
            else if (t.Kind == TK.RParen) depth--;
            else if (depth == 0 && (t.Kind == TK.Comma || t.Is("JOIN") && !IsJoinWordBefore(i, s) || t.Is("INNER") || t.Is("LEFT") || t.Is("RIGHT") || t.Is("FULL") || t.Is("CROSS")))
            {
                if (t.Is("JOIN") && i > s && (_t[i - 1].Is("INNER") || _t[i - 1].Is("LEFT") || _t[i - 1].Is("OUTER") || _t[i - 1].Is("RIGHT"))) continue;
                if (t.Is("OUTER") ) continue;
                boundaries.Add(i);
            }
        }
        boundaries.Add(e);
        var pieces = new List<(int, int)>();
        for (int k = 0; k + 1 < boundaries.Count; k++) pieces.Add((boundaries[k], boundaries[k + 1]));
        for (int k = 0; k < pieces.Count; k++)
        {
            var (ps, pe) = pieces[k];
            int q = ps;
            if (_t[q].Kind == TK.Comma) q++;
            while (q < pe && (_t[q].Is("INNER") || _t[q].Is("LEFT") || _t[q].Is("RIGHT") || _t[q].Is("OUTER") || _t[q].Is("JOIN") || _t[q].Is("FULL"))) q++;
            int nameStart = q;
            if (_t[q].Is("dbo") && q + 1 < pe && _t[q + 1].Kind == TK.Dot) q += 2;
            var table = _t[q].Text;
            q++;
            string alias = null;
            if (q < pe && _t[q].Is("AS")) q++;
            if (q < pe && _t[q].IsName && !_t[q].Is("ON") && !_t[q].Is("WITH")) { alias = _t[q].Text; q++; }
            if (q < pe && _t[q].Is("WITH") && q + 1 < pe && _t[q + 1].Kind == TK.LParen) q = Match(q + 1) + 1;
            if (!(table.Equals(target, StringComparison.OrdinalIgnoreCase) || (alias != null && alias.Equals(target, StringComparison.OrdinalIgnoreCase)))) continue;
            string cond = null;
            if (q < pe && _t[q].Is("ON")) cond = Range(q + 1, pe);
            var rest = new StringBuilder();
            for (int m = 0; m < pieces.Count; m++)
            {
                if (m == k) continue;
                var (ms, me) = pieces[m];
                int mm = ms;
                if (rest.Length == 0)
                {
                    // the new first source loses its join keyword; its ON condition moves to WHERE
                    if (_t[mm].Kind == TK.Comma) mm++;
                    while (mm < me && (_t[mm].Is("INNER") || _t[mm].Is("LEFT") || _t[mm].Is("OUTER") || _t[mm].Is("JOIN"))) mm++;
                    int on = -1, d2 = 0;
                    for (int z = mm; z < me; z++) { if (_t[z].Kind == TK.LParen) d2++; else if (_t[z].Kind == TK.RParen) d2--; else if (d2 == 0 && _t[z].Is("ON")) { on = z; break; } }
                    if (on >= 0)
                    {
                        rest.Append(Range(mm, on));
                        cond = cond == null ? Range(on + 1, me) : "(" + cond + ") AND (" + Range(on + 1, me) + ")";
                        continue;
                    }
                }
                if (rest.Length > 0) rest.Append(' ');
                rest.Append(Range(mm, me));
            }
            return (table, alias, cond, rest.ToString());
        }
        throw new SqlError(4104, $"The multi-part identifier \"{target}\" could not be bound.");
    }

    bool IsJoinWordBefore(int i, int s) => false;

    // DELETE [FROM] t WHERE ... | DELETE alias FROM T alias JOIN ... WHERE ...
    string Delete()
    {
        int fromAt = FindDepth0(1, "FROM");
        if (fromAt == 1 || fromAt < 0)
        {
            int start = fromAt == 1 ? 2 : 1;
            return "DELETE FROM " + Range(start, _t.Count);
        }
        var target = _t[fromAt - 1].Text;
        int whereAt = FindDepth0(fromAt, "WHERE");
        int fromEnd = whereAt < 0 ? EndOfStmt() : whereAt;
        var (table, alias, _, _) = RemoveSource(fromAt + 1, fromEnd, target);
        var src = Range(fromAt + 1, fromEnd);
        var where = whereAt >= 0 ? " WHERE " + Range(whereAt + 1, EndOfStmt()) : "";
        return $"DELETE FROM {Quote(table)} WHERE rowid IN (SELECT {Quote(alias ?? table)}.rowid FROM {src}{where})";
    }
}
