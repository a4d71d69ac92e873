// Stand-in for SQL Server Express (.\SQLEXPRESS): serves the programs' T-SQL on SQLite.
// This file: T-SQL lexer and the batch parser (IF/ELSE, BEGIN/END, TRY/CATCH, WHILE, DECLARE, SET, statements).
using System.Text;

namespace SqlServerStandIn;

public enum TK { Word, QId, Str, Num, Var, Op, LParen, RParen, Comma, Semi, Dot }

public sealed class Tok
{
    public TK Kind;
    public string Text;     // Word/QId: the name; Str: the unquoted value; others: as written
    public bool Unicode;    // N'...'
    public int Line;
    public Tok(TK k, string t, int line = 1) { Kind = k; Text = t; Line = line; }
    public bool Is(string word) => Kind == TK.Word && Text.Equals(word, StringComparison.OrdinalIgnoreCase);
    public bool IsName => Kind == TK.Word || Kind == TK.QId;
    public override string ToString() => Kind switch
    {
        TK.Str => (Unicode ? "N'" : "'") + Text.Replace("'", "''") + "'",
        TK.QId => "[" + Text + "]",
        _ => Text
    };
}

public static class Lexer
{
    public static List<Tok> Lex(string s)
    {
        var list = new List<Tok>();
        int i = 0, line = 1;
        while (i < s.Length)
        {
            char c = s[i];
            if (c == '\n') { line++; i++; continue; }
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && i + 1 < s.Length && s[i + 1] == '-') { while (i < s.Length && s[i] != '\n') i++; continue; }
            if (c == '/' && i + 1 < s.Length && s[i + 1] == '*')
            {
                int depth = 1; i += 2;
                while (i < s.Length && depth > 0)
                {
                    if (s[i] == '\n') line++;
                    if (s[i] == '*' && i + 1 < s.Length && s[i + 1] == '/') { depth--; i += 2; }
                    else if (s[i] == '/' && i + 1 < s.Length && s[i + 1] == '*') { depth++; i += 2; }
                    else i++;
                }
                continue;
            }
            bool uni = false;
            if ((c == 'N' || c == 'n') && i + 1 < s.Length && s[i + 1] == '\'') { uni = true; i++; c = '\''; }
            // An unclosed string or bracketed name silently runs to the end of the source here,
            // whereas SQL Server rejects the batch with an unclosed quotation mark error.
            if (c == '\'')
            {
                var sb = new StringBuilder(); i++;
                while (i < s.Length)
                {
                    if (s[i] == '\'') { if (i + 1 < s.Length && s[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; }
                    if (s[i] == '\n') line++;
                    sb.Append(s[i++]);
                }
                list.Add(new Tok(TK.Str, sb.ToString(), line) { Unicode = uni });
                continue;
            }
            if (c == '[')
            {
                var sb = new StringBuilder(); i++;
                while (i < s.Length) { if (s[i] == ']') { if (i + 1 < s.Length && s[i + 1] == ']') { sb.Append(']'); i += 2; continue; } i++; break; } sb.Append(s[i++]); }
                list.Add(new Tok(TK.QId, sb.ToString(), line));
                continue;
            }
            // Double quotes always give a delimited identifier here, and a doubled "" ends it
            // instead of standing for one quote. SQL Server reads "" inside as a single quote
            // character, and under SET QUOTED_IDENTIFIER OFF it treats "..." as a string literal.
            if (c == '"')
            {
                var sb = new StringBuilder(); i++;
                while (i < s.Length && s[i] != '"') sb.Append(s[i++]);
                i++;
                list.Add(new Tok(TK.QId, sb.ToString(), line));
                continue;
            }
            if (char.IsDigit(c) || (c == '.' && i + 1 < s.Length && char.IsDigit(s[i + 1])))
            {
                int st = i;
                if (c == '0' && i + 1 < s.Length && (s[i + 1] == 'x' || s[i + 1] == 'X'))
                {
                    i += 2; while (i < s.Length && Uri.IsHexDigit(s[i])) i++;
                    list.Add(new Tok(TK.Num, s.Substring(st, i - st), line)); continue;
                }
                while (i < s.Length && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                if (i < s.Length && (s[i] == 'e' || s[i] == 'E') && i + 1 < s.Length && (char.IsDigit(s[i + 1]) || s[i + 1] == '-' || s[i + 1] == '+'))
                { i += 2; while (i < s.Length && char.IsDigit(s[i])) i++; }
                list.Add(new Tok(TK.Num, s.Substring(st, i - st), line));
                continue;
            }
            if (c == '@' || c == '#' || char.IsLetter(c) || c == '_')
            {
                int st = i; i++;
                while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '@' || s[i] == '#' || s[i] == '$')) i++;
                var w = s.Substring(st, i - st);
                list.Add(new Tok(c == '@' ? TK.Var : TK.Word, w, line));
                continue;
            }
            switch (c)
            {
                case '(': list.Add(new Tok(TK.LParen, "(", line)); i++; continue;
                case ')': list.Add(new Tok(TK.RParen, ")", line)); i++; continue;
                case ',': list.Add(new Tok(TK.Comma, ",", line)); i++; continue;
                case ';': list.Add(new Tok(TK.Semi, ";", line)); i++; continue;
                case '.': list.Add(new Tok(TK.Dot, ".", line)); i++; continue;
            }
            string two = i + 1 < s.Length ? s.Substring(i, 2) : "";
            // T-SQL's other compound assignments, %=, &=, |= and ^=, are not joined here, so each
            // comes out as two one-character Op tokens.
            if (two is "<>" or "!=" or ">=" or "<=" or "!<" or "!>" or "+=" or "-=" or "*=" or "/=" or "||")
            { list.Add(new Tok(TK.Op, two, line)); i += 2; continue; }
            list.Add(new Tok(TK.Op, c.ToString(), line)); i++;
        }
        return list;
    }
}

public abstract class Stmt { public int Line; }
public sealed class BlockStmt : Stmt { public List<Stmt> Body = new(); }
public sealed class IfStmt : Stmt { public List<Tok> Cond; public Stmt Then, Else; }
public sealed class WhileStmt : Stmt { public List<Tok> Cond; public Stmt Body; }
public sealed class TryStmt : Stmt { public BlockStmt Try, Catch; }
public sealed class SimpleStmt : Stmt { public List<Tok> Toks; public string Kind => Toks.Count > 0 ? Toks[0].Text.ToUpperInvariant() : ""; }
public sealed class ProcStmt : Stmt { public List<Tok> Toks; public string Text; } // CREATE/ALTER PROCEDURE: rest of the batch

public sealed class BatchParser
{
    readonly List<Tok> _t;
    readonly string _src;
    int _p;

    static readonly HashSet<string> Starters = new(StringComparer.OrdinalIgnoreCase)
    {
        "SELECT","INSERT","UPDATE","DELETE","IF","ELSE","BEGIN","END","DECLARE","SET","CREATE","ALTER","DROP","EXEC","EXECUTE",
        "THROW","PRINT","RETURN","BACKUP","RESTORE","USE","TRUNCATE","WHILE","BREAK","CONTINUE","RAISERROR","COMMIT","ROLLBACK","MERGE","WITH","SAVE","GO"
    };

    public BatchParser(string src) { _src = src; _t = Lexer.Lex(src); }

    public static BlockStmt Parse(string src)
    {
        var p = new BatchParser(src);
        var b = new BlockStmt();
        while (p._p < p._t.Count)
        {
            if (p._t[p._p].Kind == TK.Semi) { p._p++; continue; }
            b.Body.Add(p.Statement());
        }
        return b;
    }

    Tok Peek(int k = 0) => _p + k < _t.Count ? _t[_p + k] : null;
    bool PeekIs(string w, int k = 0) => Peek(k)?.Is(w) == true;

    SqlError Syntax(string near) => new SqlError(102, $"Incorrect syntax near '{near}'.");

    Stmt Statement()
    {
        while (Peek()?.Kind == TK.Semi) _p++;
        var t = Peek();
        if (t == null) throw Syntax("end of batch");
        int line = t.Line;
        if (t.Is("IF"))
        {
            _p++;
            var cond = Until(StopKind.Condition);
            var s = new IfStmt { Cond = cond, Line = line };
            s.Then = Statement();
            while (Peek()?.Kind == TK.Semi) _p++;
            if (PeekIs("ELSE")) { _p++; s.Else = Statement(); }
            return s;
        }
        if (t.Is("WHILE"))
        {
            _p++;
            var cond = Until(StopKind.Condition);
            return new WhileStmt { Cond = cond, Body = Statement(), Line = line };
        }
        if (t.Is("BEGIN"))
        {
            if (PeekIs("TRY", 1))
            {
                _p += 2;
                var tr = Block("TRY");
                if (!PeekIs("BEGIN") || !PeekIs("CATCH", 1)) throw Syntax("END TRY");
                _p += 2;
                var ca = Block("CATCH");
                return new TryStmt { Try = tr, Catch = ca, Line = line };
            }
            if (PeekIs("TRAN", 1) || PeekIs("TRANSACTION", 1) || PeekIs("DISTRIBUTED", 1))
            {
                var toks = new List<Tok>();
                while (Peek() != null && Peek().Kind != TK.Semi && !(toks.Count >= 2 && IsStarter())) toks.Add(_t[_p++]);
                return new SimpleStmt { Toks = toks, Line = line };
            }
            _p++;
            return Block(null);
        }
        // SQL Server requires CREATE PROCEDURE to be the first statement in its batch and raises
        // an error otherwise. This stub accepts it anywhere and takes every remaining token as the
        // procedure.
        if ((t.Is("CREATE") || t.Is("ALTER")) && (PeekIs("PROCEDURE", 1) || PeekIs("PROC", 1) || (PeekIs("OR", 1) && PeekIs("ALTER", 2))))
        {
            // A procedure's body is the rest of the batch.
            int start = _p;
            var toks = _t.GetRange(_p, _t.Count - _p);
            _p = _t.Count;
            return new ProcStmt { Toks = toks, Line = line };
        }
        var simple = Until(StopKind.Statement);
        if (simple.Count == 0) throw Syntax(t.Text);
        return new SimpleStmt { Toks = simple, Line = line };
    }

    BlockStmt Block(string endWord)
    {
        var b = new BlockStmt { Line = Peek()?.Line ?? 0 };
        while (true)
        {
            while (Peek()?.Kind == TK.Semi) _p++;
            var t = Peek();
            if (t == null) throw Syntax("end of batch: END expected");
            if (t.Is("END") && (endWord == null || PeekIs(endWord, 1)))
            {
                _p += endWord == null ? 1 : 2;
                return b;
            }
            b.Body.Add(Statement());
        }
    }

    enum StopKind { Condition, Statement }

    bool IsStarter()
    {
        var t = Peek();
        if (t == null || t.Kind != TK.Word || !Starters.Contains(t.Text)) return false;
        if (t.Is("WITH"))
        {
            // WITH starts a statement only as a CTE: WITH name [ (cols) ] AS (
            var n = Peek(1);
            if (n == null || !n.IsName) return false;
            if (PeekIs("AS", 2) && Peek(3)?.Kind == TK.LParen) return true;
            if (Peek(2)?.Kind == TK.LParen)
            {
                int k = 3; while (Peek(k) != null && Peek(k).Kind != TK.RParen) k++;
                return PeekIs("AS", k + 1);
            }
            return false;
        }
        return true;
    }

    // Collects tokens of one simple statement (or an IF/WHILE condition) up to where the next statement starts.
    List<Tok> Until(StopKind kind)
    {
        var res = new List<Tok>();
        int depth = 0, caseDepth = 0;
        string first = null;
        bool sawValues = false, sawSelect = false, sawSet = false, sawAs = false;
        Tok prev = null;
        while (_p < _t.Count)
        {
            var t = _t[_p];
            if (depth == 0 && caseDepth == 0)
            {
                if (t.Kind == TK.Semi) { if (kind == StopKind.Statement) _p++; break; }
                if (res.Count > 0 && IsStarter())
                {
                    bool cont = false;
                    var w = t.Text.ToUpperInvariant();
                    if (kind == StopKind.Condition) cont = false;
                    else if (prev != null && prev.Is("WITH")) cont = true;
                    else if (w == "SELECT" && prev != null && (prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT"))) cont = true;
                    else if (first == "INSERT" && w == "SELECT" && !sawValues && !sawSelect) cont = true;
                    else if (first == "INSERT" && (w == "EXEC" || w == "EXECUTE") && !sawValues && !sawSelect) cont = true;
                    else if (first == "WITH" && (w is "SELECT" or "INSERT" or "UPDATE" or "DELETE") && !sawSelect) cont = true;
                    else if ((first == "UPDATE" || first == "ALTER") && w == "SET" && !sawSet) cont = true;
                    else if (first == "ALTER" && res.Count >= 3 && res[1].Is("TABLE") && (w == "DROP" || w == "ALTER" && PeekIs("COLUMN", 1))) cont = true;
                    else if (first == "MERGE") cont = true;
                    else if (first == "DECLARE" && w == "CURSOR") cont = true;
                    else if (first == "CREATE" && sawAs && (w is "SELECT")) cont = true;
                    else if (first == "SET" && res.Count == 1) cont = false;
                    else if ((first == "DROP" || first == "CREATE") && res.Count == 1) cont = true; // DROP/CREATE + TABLE etc.
                    if (!cont) break;
                    if (w == "SELECT") sawSelect = true;
                    if (w == "SET") sawSet = true;
                    if (first == "WITH" && w != "SELECT") { first = w; sawSelect = false; sawValues = false; }
                }
            }
            if (res.Count == 0) first = t.Kind == TK.Word ? t.Text.ToUpperInvariant() : null;
            if (t.Is("VALUES")) sawValues = true;
            if (t.Is("AS") && depth == 0) sawAs = true;
            if (t.Kind == TK.LParen) depth++;
            else if (t.Kind == TK.RParen) { if (depth == 0) throw Syntax(")"); depth--; }
            else if (t.Is("CASE")) caseDepth++;
            else if (t.Is("END") && caseDepth > 0) caseDepth--;
            if (first == "SELECT" && res.Count == 0) sawSelect = true;
            res.Add(t); prev = t; _p++;
        }
        return res;
    }

    public static List<string> SplitGo(string script)
    {
        var batches = new List<string>();
        var sb = new StringBuilder();
        foreach (var raw in script.Replace("\r\n", "\n").Split('\n'))
        {
            // In sqlcmd and SSMS, "GO n" runs the preceding batch n times. Here any count is
            // ignored, and the line only ends the batch.
            if (raw.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase) || raw.Trim().StartsWith("GO ", StringComparison.OrdinalIgnoreCase) && raw.Trim().Length < 10)
            {
                if (sb.ToString().Trim().Length > 0) batches.Add(sb.ToString());
                sb.Clear();
            }
            else sb.Append(raw).Append('\n');
        }
        if (sb.ToString().Trim().Length > 0) batches.Add(sb.ToString());
        return batches;
    }
}
