// Stand-in for SQL Server Express (.\SQLEXPRESS): serves the programs' T-SQL on SQLite.
// This file: running one simple statement (queries, DML, DECLARE/SET, EXEC, THROW, procedures, database-level statements).
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public sealed partial class Session
{
    static ushort CmdCode(string kind) => kind switch { "SELECT" => 0xC1, "INSERT" => 0xC3, "DELETE" => 0xC4, "UPDATE" => 0xC5, _ => 0 };

    void Simple(Ctx ctx, SimpleStmt s)
    {
        var t = s.Toks;
        switch (s.Kind)
        {
            case "SELECT":
                if (IsAssignSelect(t)) { AssignSelect(ctx, t); return; }
                Dml(ctx, t, "SELECT"); return;
            case "WITH": case "INSERT": case "UPDATE": case "DELETE": case "MERGE":
                Dml(ctx, t, s.Kind == "WITH" ? FirstDmlWord(t) : s.Kind); return;
            case "DECLARE": Declare(ctx, t); return;
            case "SET": SetStmt(ctx, t); return;
            case "EXEC": case "EXECUTE": ExecStmt(ctx, t); return;
            case "THROW": Throw(ctx, t); return;
            case "RAISERROR":
            {
                // Only the message and severity are used here. The state and any substitution
                // arguments are ignored, so %d-style placeholders stay in the text, and a severity
                // above 16 is lowered to 16. SQL Server formats the message from the arguments and
                // keeps the severity it was given.
                var args = Translator.SplitArgs(t, 1);
                var msg = Convert.ToString(Eval(ctx, args[0], out _), CultureInfo.InvariantCulture);
                int sev = args.Count > 1 ? Convert.ToInt32(Eval(ctx, args[1], out _)) : 16;
                if (sev <= 10) { ctx.Out.Add(new InfoOutput { Number = 50000, Message = msg }); return; }
                throw new SqlError(50000, msg, (byte)Math.Min(sev, 16));
            }
            case "PRINT": ctx.Out.Add(new InfoOutput { Number = 0, Message = Convert.ToString(Eval(ctx, t.GetRange(1, t.Count - 1), out _), CultureInfo.InvariantCulture) }); return;
            case "RETURN":
                throw new ReturnSignal { Value = t.Count > 1 ? Eval(ctx, t.GetRange(1, t.Count - 1), out _) : null };
            case "BREAK": throw new BreakSignal();
            case "CONTINUE": throw new ContinueSignal();
            case "BEGIN": // BEGIN TRAN
                if (!InTran) { Exec("BEGIN IMMEDIATE"); InTran = true; _txId = DateTime.UtcNow.Ticks; ctx.Out.Add(new EnvOutput { Type = 8, Tx = _txId }); }
                else _nesting++;
                return;
            case "COMMIT":
                if (_nesting > 0) { _nesting--; return; }
                if (!InTran) throw new SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
                Exec("COMMIT"); InTran = false; ctx.Out.Add(new EnvOutput { Type = 9, Tx = _txId }); return;
            case "ROLLBACK":
                if (!InTran) throw new SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
                _nesting = 0; Exec("ROLLBACK"); InTran = false; ctx.Out.Add(new EnvOutput { Type = 10, Tx = _txId }); return;
            // SAVE TRANSACTION does nothing here, so no savepoint exists and ROLLBACK always
            // undoes the whole transaction. SQL Server can roll back to a named savepoint instead.
            case "SAVE": return;
            case "USE":
            {
                var db = Server.FindDatabase(t[1].Text) ?? throw new SqlError(911, $"Database '{t[1].Text}' does not exist. Make sure that the name is entered correctly.");
                // USE always fails here, even for a database that exists. SQL Server Express
                // switches the connection's current database instead.
                throw new SqlError(40508, $"USE statement is not supported to switch between databases. Use a new connection to connect to '{db}'.");
            }
            case "CREATE": case "ALTER": case "DROP": case "TRUNCATE":
                Ddl.Run(this, ctx, t); return;
            case "BACKUP": case "RESTORE":
                Admin.Run(this, ctx, t); return;
            default:
                throw new SqlError(102, $"Incorrect syntax near '{t[0].Text}'.");
        }
    }

    static string FirstDmlWord(List<Tok> t)
    {
        int depth = 0;
        foreach (var x in t)
        {
            if (x.Kind == TK.LParen) depth++; else if (x.Kind == TK.RParen) depth--;
            else if (depth == 0 && x.Kind == TK.Word && (x.Is("SELECT") || x.Is("INSERT") || x.Is("UPDATE") || x.Is("DELETE"))) return x.Text.ToUpperInvariant();
        }
        return "SELECT";
    }

    internal void Dml(Ctx ctx, List<Tok> toks, string kind)
    {
        var tr = Translator.Statement(this, ctx, toks);
        RunTranslated(ctx, tr, kind);
    }

    internal void RunTranslated(Ctx ctx, Translated tr, string kind)
    {
        if (tr.NeedsCatalog) Catalog.Refresh(this);
        using var cmd = Conn.CreateCommand();
        cmd.CommandText = tr.Sql;
        Bind(cmd, ctx);
        if (Verbose) Console.Error.WriteLine("sqlite: " + tr.Sql);
        using var r = cmd.ExecuteReader();
        if (r.FieldCount > 0)
        {
            var raw = new RawResult();
            var decl = new List<string>();
            for (int i = 0; i < r.FieldCount; i++) { decl.Add(r.GetDataTypeName(i)); raw.Names.Add(r.GetName(i)); }
            while (r.Read())
            {
                var row = new object[r.FieldCount];
                for (int i = 0; i < row.Length; i++) row[i] = r.IsDBNull(i) ? null : r.GetValue(i);
                raw.Rows.Add(row);
            }
            var rs = Types.BuildResult(raw, decl, tr.Hints, tr.Names);
            ctx.Out.Add(new ResultOutput { Set = rs });
            RowCount = rs.Rows.Count;
            ctx.Out.Add(new DoneOutput { Cmd = 0xC1, Count = NoCount ? null : rs.Rows.Count });
            // a DML statement that returns no rows still reports its count
        }
        else
        {
            while (r.Read()) { }
            long n = Math.Max(0, r.RecordsAffected);
            RowCount = kind is "INSERT" or "UPDATE" or "DELETE" ? n : 0;
            if (kind is "INSERT" or "UPDATE" or "DELETE")
                ctx.Out.Add(new DoneOutput { Cmd = CmdCode(kind), Count = NoCount ? null : n });
        }
        if (tr.After != null) tr.After();
    }

    static bool IsAssignSelect(List<Tok> t)
    {
        int i = 1;
        if (i < t.Count && (t[i].Is("TOP"))) { i++; if (t[i].Kind == TK.LParen) { while (t[i].Kind != TK.RParen) i++; } i++; }
        return i + 1 < t.Count && t[i].Kind == TK.Var && !t[i].Text.StartsWith("@@") && t[i + 1].Kind == TK.Op && (t[i + 1].Text == "=" || t[i + 1].Text == "+=");
    }

    // SELECT @a = expr, @b = expr FROM ... : the last row's values go into the variables.
    void AssignSelect(Ctx ctx, List<Tok> t)
    {
        var items = Translator.SelectItems(t, out int listStart, out int listEnd);
        var targets = new List<(string, bool)>();
        var rebuilt = new List<Tok>(t.GetRange(0, listStart));
        for (int k = 0; k < items.Count; k++)
        {
            var it = items[k];
            if (it.Count < 3 || it[0].Kind != TK.Var) throw new SqlError(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.");
            bool add = it[1].Text == "+=";
            targets.Add((it[0].Text, add));
            if (k > 0) rebuilt.Add(new Tok(TK.Comma, ","));
            rebuilt.Add(new Tok(TK.LParen, "("));
            rebuilt.AddRange(it.GetRange(2, it.Count - 2));
            rebuilt.Add(new Tok(TK.RParen, ")"));
        }
        rebuilt.AddRange(t.GetRange(listEnd, t.Count - listEnd));
        var tr = Translator.Statement(this, ctx, rebuilt);
        if (tr.NeedsCatalog) Catalog.Refresh(this);
        var raw = Query(ctx, tr.Sql, out var decl);
        RowCount = raw.Rows.Count;
        if (raw.Rows.Count == 0) return;
        var row = raw.Rows[^1];
        for (int k = 0; k < targets.Count; k++)
        {
            var (name, add) = targets[k];
            if (!ctx.Vars.TryGetValue(name, out var v)) throw new SqlError(137, $"Must declare the scalar variable \"{name}\".");
            var val = Types.FromExpr(row[k], v.Type);
            if (add) val = Types.Add(v.Value, val);
            v.Value = val;
        }
    }

    void Declare(Ctx ctx, List<Tok> t)
    {
        int i = 1;
        while (i < t.Count)
        {
            var name = t[i++].Text;
            if (i < t.Count && t[i].Is("AS")) i++;
            int ts = i;
            i++;
            if (i < t.Count && t[i].Kind == TK.LParen) { while (t[i].Kind != TK.RParen) i++; i++; }
            var type = string.Join("", t.GetRange(ts, i - ts).Select(x => x.Text)).ToLowerInvariant();
            // Table variables are refused here, unlike SQL Server, which supports DECLARE @t TABLE
            // (...).
            if (type == "table") throw new SqlError(50000, "table variables are not supported");
            object val = null;
            if (i < t.Count && t[i].Kind == TK.Op && t[i].Text == "=")
            {
                i++;
                int es = i, depth = 0;
                while (i < t.Count && !(depth == 0 && t[i].Kind == TK.Comma)) { if (t[i].Kind == TK.LParen) depth++; else if (t[i].Kind == TK.RParen) depth--; i++; }
                val = Types.FromExpr(Eval(ctx, t.GetRange(es, i - es), out _), type);
            }
            ctx.Vars[name] = new Var { Type = type, Value = val };
            if (i < t.Count && t[i].Kind == TK.Comma) i++;
        }
    }

    /// <summary>
    /// Every SET option other than NOCOUNT is accepted and has no effect. For example, SET
    /// XACT_ABORT ON does not make a failing statement roll back the transaction as it does in SQL
    /// Server.
    /// </summary>
    void SetStmt(Ctx ctx, List<Tok> t)
    {
        if (t.Count > 1 && t[1].Kind == TK.Var && !t[1].Text.StartsWith("@@"))
        {
            var name = t[1].Text;
            if (!ctx.Vars.TryGetValue(name, out var v)) throw new SqlError(137, $"Must declare the scalar variable \"{name}\".");
            var op = t[2].Text;
            var val = Types.FromExpr(Eval(ctx, t.GetRange(3, t.Count - 3), out _), v.Type);
            if (op == "+=") val = Types.Add(v.Value, val);
            else if (op == "-=") val = Convert.ToDouble(v.Value) - Convert.ToDouble(val);
            v.Value = val;
            return;
        }
        // SET options
        if (t.Count > 2 && t[1].Is("NOCOUNT")) { NoCount = t[2].Is("ON"); return; }
        // XACT_ABORT, ANSI_NULLS, QUOTED_IDENTIFIER, TRANSACTION ISOLATION LEVEL, DATEFORMAT, LOCK_TIMEOUT, DEADLOCK_PRIORITY ...
    }

    void Throw(Ctx ctx, List<Tok> t)
    {
        if (t.Count == 1)
        {
            if (CurrentError != null) throw CurrentError;
            throw new SqlError(10704, "To rethrow an error, a THROW statement must be used inside a CATCH block.");
        }
        var args = Translator.SplitArgs(t, 1);
        // Any error number is accepted here, unlike SQL Server, which rejects a THROW number below
        // 50000.
        int num = Convert.ToInt32(Eval(ctx, args[0], out _));
        var msg = Convert.ToString(Eval(ctx, args[1], out _), CultureInfo.InvariantCulture);
        int state = args.Count > 2 ? Convert.ToInt32(Eval(ctx, args[2], out _)) : 1;
        throw new SqlError(num, msg, 16, (byte)state);
    }

    // EXEC (N'...'), EXEC sp_executesql @sql, N'@p int', @p = 1, EXEC proc @a = 1, EXEC master.dbo.xp_delete_file 0, @path
    void ExecStmt(Ctx ctx, List<Tok> t)
    {
        int i = 1;
        string retVar = null;
        if (t.Count > 2 && t[1].Kind == TK.Var && t[2].Text == "=") { retVar = t[1].Text; i = 3; }
        if (t[i].Kind == TK.LParen)
        {
            var inner = t.GetRange(i + 1, t.Count - i - 2);
            var sql = Convert.ToString(Eval(ctx, inner, out _), CultureInfo.InvariantCulture);
            var sub = new Ctx { InProc = ctx.InProc, Out = ctx.Out };
            RunNested(sub, sql);
            return;
        }
        if (t[i].Kind == TK.Var)
        {
            var sql = Convert.ToString(ctx.Vars[t[i].Text].Value, CultureInfo.InvariantCulture);
            RunNested(new Ctx { InProc = ctx.InProc, Out = ctx.Out }, sql);
            return;
        }
        int ns = i;
        while (i < t.Count && (t[i].IsName || t[i].Kind == TK.Dot)) i++;
        var name = ObjectName(t.GetRange(ns, i - ns));
        var args = new List<(string, object, string)>();
        if (i < t.Count)
        {
            foreach (var a in Translator.SplitArgs(t, i))
            {
                string pname = null;
                var expr = a;
                if (a.Count >= 2 && a[0].Kind == TK.Var && a[1].Text == "=") { pname = a[0].Text; expr = a.GetRange(2, a.Count - 2); }
                if (expr.Count > 0 && (expr[^1].Is("OUTPUT") || expr[^1].Is("OUT"))) expr = expr.GetRange(0, expr.Count - 1);
                string type = null;
                object v = expr.Count == 1 && expr[0].Is("DEFAULT") ? DBNull.Value : Eval(ctx, expr, out type);
                if (expr.Count == 1 && expr[0].Kind == TK.Var && ctx.Vars.TryGetValue(expr[0].Text, out var vv)) type = vv.Type;
                args.Add((pname, v, type));
            }
        }
        if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            var sub = new Ctx { InProc = ctx.InProc, Out = ctx.Out };
            var sql = Convert.ToString(args[0].Item2, CultureInfo.InvariantCulture);
            var pars = new List<Param>();
            for (int k = 2; k < args.Count; k++) pars.Add(new Param { Name = args[k].Item1, Value = args[k].Item2, SqlType = args[k].Item3 });
            if (args.Count > 1) MatchDeclaredNames(Convert.ToString(args[1].Item2, CultureInfo.InvariantCulture), pars);
            foreach (var p in pars) sub.Vars[p.Name] = new Var { Type = p.SqlType, Value = p.Value };
            RunNested(sub, sql);
            return;
        }
        var ret = CallProcedure(ctx, name, args);
        if (retVar != null && ctx.Vars.TryGetValue(retVar, out var rv)) rv.Value = ret;
    }

    void RunNested(Ctx sub, string sql)
    {
        var block = BatchParser.Parse(sql);
        try { RunBlock(sub, block); } catch (ReturnSignal) { }
    }

    // ---- stored procedures: the text is kept in __procs and run as a batch with the parameters as variables ----
    void CreateProcedure(ProcStmt p)
    {
        var t = p.Toks;
        int i = 1;
        bool alter = t[0].Is("ALTER");
        if (t[i].Is("OR")) { i += 2; alter = true; }
        i++; // PROC/PROCEDURE
        int ns = i; i++;
        while (i + 1 < t.Count && t[i].Kind == TK.Dot) i += 2;
        var name = ObjectName(t.GetRange(ns, i - ns));
        // parameters up to AS at depth 0
        int ps = i, depth = 0;
        while (i < t.Count && !(depth == 0 && t[i].Is("AS"))) { if (t[i].Kind == TK.LParen) depth++; else if (t[i].Kind == TK.RParen) depth--; i++; }
        var parTokens = t.GetRange(ps, i - ps);
        if (parTokens.Count > 0 && parTokens[0].Kind == TK.LParen && parTokens[^1].Kind == TK.RParen) parTokens = parTokens.GetRange(1, parTokens.Count - 2);
        var body = t.GetRange(i + 1, t.Count - i - 1);
        var parText = string.Join(" ", parTokens.Select(x => x.ToString()));
        var bodyText = string.Join(" ", body.Select(x => x.ToString()));
        Exec("CREATE TABLE IF NOT EXISTS __procs(name TEXT PRIMARY KEY COLLATE NOCASE, params TEXT, body TEXT, created TEXT)");
        bool exists = Scalar("SELECT COUNT(*) FROM __procs WHERE name=$n", ("$n", name)) is long n && n > 0;
        if (exists && !alter) throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
        using var cmd = Conn.CreateCommand();
        cmd.CommandText = "INSERT OR REPLACE INTO __procs(name, params, body, created) VALUES ($n, $p, $b, $c)";
        cmd.Parameters.AddWithValue("$n", name); cmd.Parameters.AddWithValue("$p", parText); cmd.Parameters.AddWithValue("$b", bodyText);
        cmd.Parameters.AddWithValue("$c", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"));
        cmd.ExecuteNonQuery();
    }

    internal object CallProcedure(Ctx ctx, string name, List<(string Name, object Value, string Type)> args)
    {
        if (name.Equals("xp_delete_file", StringComparison.OrdinalIgnoreCase))
        {
            var path = Admin.MapPath(Convert.ToString(args.Count > 1 ? args[1].Value : null));
            if (File.Exists(path)) File.Delete(path);
            return 0;
        }
        string parText = null, body = null;
        if (Scalar("SELECT COUNT(*) FROM sqlite_master WHERE name='__procs'") is long c && c > 0)
        {
            using var cmd = Conn.CreateCommand();
            cmd.CommandText = "SELECT params, body FROM __procs WHERE name=$n";
            cmd.Parameters.AddWithValue("$n", name);
            using var r = cmd.ExecuteReader();
            if (r.Read()) { parText = r.GetString(0); body = r.GetString(1); }
        }
        if (body == null) throw new SqlError(2812, $"Could not find stored procedure '{name}'.");
        var sub = new Ctx { InProc = true, Out = ctx.Out };
        var decls = new List<(string Name, string Type, List<Tok> Default)>();
        foreach (var a in Translator.SplitArgs(Lexer.Lex(parText), 0))
        {
            if (a.Count == 0) continue;
            int k = 1; if (a[k].Is("AS")) k++;
            int ts = k; k++;
            if (k < a.Count && a[k].Kind == TK.LParen) { while (a[k].Kind != TK.RParen) k++; k++; }
            var type = string.Join("", a.GetRange(ts, k - ts).Select(x => x.Text)).ToLowerInvariant();
            List<Tok> def = null;
            if (k < a.Count && a[k].Text == "=") { def = new List<Tok>(); k++; while (k < a.Count && !a[k].Is("OUTPUT") && !a[k].Is("OUT") && !a[k].Is("READONLY")) def.Add(a[k++]); }
            decls.Add((a[0].Text, type, def));
        }
        // Argument names that match no declared parameter are silently ignored. SQL Server reports
        // an error saying the name is not a parameter of the procedure.
        for (int k = 0; k < decls.Count; k++)
        {
            var d = decls[k];
            object v = null; bool given = false;
            var named = args.FindIndex(x => x.Name != null && x.Name.Equals(d.Name, StringComparison.OrdinalIgnoreCase));
            // A named argument given as DEFAULT leaves the parameter NULL, because the declared
            // default is evaluated only when the parameter is not named at all. SQL Server uses
            // the declared default in both cases.
            if (named >= 0) { v = args[named].Value; given = !(v is DBNull); if (v is DBNull) v = null; }
            else if (k < args.Count && args[k].Name == null) { v = args[k].Value; given = true; }
            if (!given && named < 0)
            {
                if (d.Default == null) throw new SqlError(201, $"Procedure or function '{name}' expects parameter '{d.Name}', which was not supplied.");
                v = Eval(ctx, d.Default, out _);
            }
            sub.Vars[d.Name] = new Var { Type = d.Type, Value = Types.FromExpr(v, d.Type) };
        }
        var block = BatchParser.Parse(body);
        try { RunBlock(sub, block); }
        catch (ReturnSignal rs) { return rs.Value ?? 0; }
        return 0;
    }
}
