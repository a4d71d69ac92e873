// Stand-in for SQL Server Express (.\SQLEXPRESS): serves the programs' T-SQL on SQLite.
// This file: the server (databases as SQLite files in the data folder) and a session (one login) that runs T-SQL batches,
// procedures and transactions, interpreting the control flow and handing each statement to the translator.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public class SqlError : Exception
{
    public int Number; public byte State = 1, Class = 16;
    public SqlError(int number, string message, byte cls = 16, byte state = 1) : base(message) { Number = number; Class = cls; State = state; Errors.LastThrown = this; }
}

public abstract class Output { }
public sealed class ResultOutput : Output { public ResultSet Set; }
public sealed class DoneOutput : Output { public ushort Cmd; public long? Count; }
public sealed class ErrorOutput : Output
{
    public int Number; public byte Class, State = 1; public string Message, Proc; public int Line = 1;
    public ErrorOutput(int n, byte cls, string m) { Number = n; Class = cls; Message = m; }
}
public sealed class InfoOutput : Output { public int Number; public string Message; }
public sealed class EnvOutput : Output { public byte Type; public long Tx; }

public sealed class Var { public string Type; public object Value; }

sealed class ReturnSignal : Exception { public object Value; }
sealed class BreakSignal : Exception { }
sealed class ContinueSignal : Exception { }

public sealed class Server
{
    public readonly string DataDir;
    readonly object _lock = new();
    public Server(string dataDir)
    {
        DataDir = dataDir;
        Directory.CreateDirectory(dataDir);
        if (FindDatabase("master") == null) CreateDatabase("master");
    }

    public string PathOf(string db) => Path.Combine(DataDir, db + ".sqlite");

    public List<string> Databases()
    {
        var list = Directory.GetFiles(DataDir, "*.sqlite").Select(f => Path.GetFileNameWithoutExtension(f)).ToList();
        list.Sort((a, b) => a.Equals("master", StringComparison.OrdinalIgnoreCase) ? -1 : b.Equals("master", StringComparison.OrdinalIgnoreCase) ? 1 : string.Compare(a, b, StringComparison.OrdinalIgnoreCase));
        return list;
    }

    public string FindDatabase(string name)
    {
        if (string.IsNullOrEmpty(name)) return null;
        return Databases().FirstOrDefault(d => d.Equals(name, StringComparison.OrdinalIgnoreCase));
    }

    public int DatabaseId(string name)
    {
        var all = Databases();
        int i = all.FindIndex(d => d.Equals(name, StringComparison.OrdinalIgnoreCase));
        if (i < 0) return 0;
        // Apart from master, which gets 1, the id comes from a hash of the name (4 plus StableId
        // modulo 30000, so 4 to 30003). It is the same whenever a database of that name exists,
        // unlike SQL Server, which assigns an id at creation and keeps 2 to 4 for tempdb, model
        // and msdb.
        return all[i].Equals("master", StringComparison.OrdinalIgnoreCase) ? 1 : 4 + StableId(all[i]) % 30000;
    }

    public static int StableId(string s)
    {
        unchecked
        {
            int h = 17;
            foreach (var ch in s.ToUpperInvariant()) h = h * 31 + ch;
            return (h & 0x3FFFFFFF) + 1000;
        }
    }

    public void CreateDatabase(string name)
    {
        lock (_lock)
        {
            if (FindDatabase(name) != null) throw new SqlError(1801, $"Database '{name}' already exists. Choose a different database name.");
            if (name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 || name.Contains('/')) throw new SqlError(102, $"Incorrect syntax near '{name}'.");
            using var c = OpenFile(PathOf(name));
            using var cmd = c.CreateCommand();
            cmd.CommandText = "PRAGMA journal_mode=WAL; CREATE TABLE IF NOT EXISTS __dbinfo(name TEXT); DELETE FROM __dbinfo; INSERT INTO __dbinfo VALUES ($n);";
            cmd.Parameters.AddWithValue("$n", name);
            cmd.ExecuteNonQuery();
        }
    }

    public void DropDatabase(string name)
    {
        lock (_lock)
        {
            var db = FindDatabase(name) ?? throw new SqlError(3701, $"Cannot drop the database '{name}', because it does not exist or you do not have permission.");
            if (db.Equals("master", StringComparison.OrdinalIgnoreCase)) throw new SqlError(3708, "Cannot drop the database 'master' because it is a system database.");
            SqliteConnection.ClearAllPools();
            foreach (var suffix in new[] { "", "-wal", "-shm" })
                if (File.Exists(PathOf(db) + suffix)) File.Delete(PathOf(db) + suffix);
        }
    }

    public SqliteConnection OpenFile(string path, bool readOnly = false)
    {
        var cs = new SqliteConnectionStringBuilder { DataSource = path, Pooling = false, Mode = readOnly ? SqliteOpenMode.ReadOnly : SqliteOpenMode.ReadWriteCreate, DefaultTimeout = 30 }.ToString();
        var c = new SqliteConnection(cs);
        c.Open();
        Functions.Register(c);
        using var cmd = c.CreateCommand();
        cmd.CommandText = "PRAGMA busy_timeout=15000; PRAGMA trusted_schema=ON;";
        cmd.ExecuteNonQuery();
        return c;
    }

    public void RunScript(string db, string text)
    {
        if (FindDatabase(db) == null) CreateDatabase(db);
        using var s = new Session(this, FindDatabase(db), "installer");
        foreach (var batch in BatchParser.SplitGo(text))
        {
            var outs = s.ExecuteBatch(batch, null);
            var err = outs.OfType<ErrorOutput>().FirstOrDefault();
            if (err != null) throw new SqlError(err.Number, err.Message + " (batch: " + batch.Trim().Split('\n')[0] + ")");
        }
    }
}

public sealed partial class Session : IDisposable
{
    public readonly Server Server;
    public string Database;
    public readonly string User;
    public SqliteConnection Conn;
    public bool InTran;
    long _txId;
    public bool NoCount;
    public long RowCount;
    public SqlError CurrentError;     // inside CATCH
    int _nesting;

    public Session(Server server, string db, string user)
    {
        Server = server; Database = db; User = user;
        Conn = server.OpenFile(server.PathOf(db));
        Functions.Bind(Conn, this);
        Exec("PRAGMA journal_mode=WAL");
    }

    public void Dispose()
    {
        try { if (InTran) Exec("ROLLBACK"); } catch { }
        Conn?.Dispose();
    }

    public void Reset()
    {
        if (InTran) { try { Exec("ROLLBACK"); } catch { } InTran = false; }
        NoCount = false;
    }

    internal void Exec(string sql)
    {
        using var cmd = Conn.CreateCommand();
        cmd.CommandText = sql;
        cmd.ExecuteNonQuery();
    }

    internal object Scalar(string sql, params (string, object)[] pars)
    {
        using var cmd = Conn.CreateCommand();
        cmd.CommandText = sql;
        foreach (var (n, v) in pars) cmd.Parameters.AddWithValue(n, v ?? DBNull.Value);
        var r = cmd.ExecuteScalar();
        return r is DBNull ? null : r;
    }

    // ---- transactions ----
    public List<Output> BeginTran(byte iso)
    {
        var outs = new List<Output>();
        // A nested BEGIN TRANSACTION only leaves the flag set, unlike SQL Server, which raises
        // @@TRANCOUNT. Here one COMMIT ends the whole transaction, @@TRANCOUNT is bound as at most
        // 1, and the iso argument is ignored.
        if (!InTran) { Exec("BEGIN IMMEDIATE"); InTran = true; _txId = DateTime.UtcNow.Ticks; }
        outs.Add(new EnvOutput { Type = 8, Tx = _txId });
        return outs;
    }

    public List<Output> CommitTran()
    {
        var outs = new List<Output>();
        if (!InTran) { outs.Add(new ErrorOutput(3902, 16, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")); return outs; }
        try { Exec("COMMIT"); }
        catch (SqliteException e) { outs.Add(new ErrorOutput(3902, 16, e.Message)); return outs; }
        InTran = false;
        outs.Add(new EnvOutput { Type = 9, Tx = _txId });
        return outs;
    }

    public List<Output> RollbackTran()
    {
        var outs = new List<Output>();
        // Without an open transaction this still succeeds, where SQL Server raises error 3903.
        if (InTran) { try { Exec("ROLLBACK"); } catch { } InTran = false; }
        outs.Add(new EnvOutput { Type = 10, Tx = _txId });
        return outs;
    }

    // ---- batches ----
    public sealed class Ctx
    {
        public Dictionary<string, Var> Vars = new(StringComparer.OrdinalIgnoreCase);
        public List<Output> Out = new();
        public bool InProc;
    }

    public static void MatchDeclaredNames(string decl, List<Param> vars)
    {
        // sp_executesql: parameters may come positionally; give them the declared names and types.
        var names = new List<(string, string)>();
        foreach (Match m in Regex.Matches(decl, @"(@\w+)\s+([A-Za-z0-9_]+(\s*\([^)]*\))?)"))
            names.Add((m.Groups[1].Value, m.Groups[2].Value));
        for (int i = 0; i < vars.Count && i < names.Count; i++)
            if (string.IsNullOrEmpty(vars[i].Name)) vars[i].Name = names[i].Item1;
        foreach (var v in vars)
        {
            var d = names.FirstOrDefault(n => n.Item1.Equals(v.Name, StringComparison.OrdinalIgnoreCase));
            if (d.Item2 != null) v.SqlType = d.Item2.ToLowerInvariant();
        }
    }

    public List<Output> ExecuteBatch(string text, List<Param> pars)
    {
        var ctx = new Ctx();
        if (pars != null)
            foreach (var p in pars) ctx.Vars[p.Name] = new Var { Type = p.SqlType, Value = p.Value };
        Run(ctx, text);
        return ctx.Out;
    }

    void Run(Ctx ctx, string text)
    {
        // Any error stops the rest of the batch, even one such as a duplicate key, after which SQL
        // Server goes on with the next statement; an open transaction stays open.
        try
        {
            var block = BatchParser.Parse(text);
            try { RunBlock(ctx, block); }
            catch (ReturnSignal) { }
        }
        catch (SqlError e) { ctx.Out.Add(new ErrorOutput(e.Number, e.Class, e.Message) { State = e.State }); LogError(e, text); }
        catch (SqliteException e) { var se = Errors.Map(this, e); ctx.Out.Add(new ErrorOutput(se.Number, se.Class, se.Message)); LogError(se, text); }
        catch (Exception e) when (e is not ReturnSignal)
        {
            ctx.Out.Add(new ErrorOutput(50000, 16, "stand-in: " + e.Message));
            Console.Error.WriteLine($"[{Database}] internal error {e}\n    in: {Regex.Replace(text, @"\s+", " ").Trim()}");
        }
    }

    static readonly bool Verbose = Environment.GetEnvironmentVariable("SQLSTANDIN_LOG") == "1";
    void LogError(SqlError e, string text)
    {
        if (Verbose || e.Number != 50001 && e.Number < 50000 && e.Number != 2627 && e.Number != 2601)
            Console.Error.WriteLine($"[{Database}] Msg {e.Number}: {e.Message}\n    in: {Regex.Replace(text, @"\s+", " ").Trim()}");
    }

    public List<Output> ExecuteProcedure(string name, List<Param> pars)
    {
        var ctx = new Ctx { InProc = true };
        try
        {
            var tokens = Lexer.Lex(name);
            CallProcedure(ctx, ObjectName(tokens), pars.Select(p => (p.Name, (object)p.Value, p.SqlType)).ToList());
        }
        catch (SqlError e) { ctx.Out.Add(new ErrorOutput(e.Number, e.Class, e.Message) { State = e.State }); LogError(e, "EXEC " + name); }
        catch (SqliteException e) { var se = Errors.Map(this, e); ctx.Out.Add(new ErrorOutput(se.Number, se.Class, se.Message)); LogError(se, "EXEC " + name); }
        catch (Exception e) when (e is not ReturnSignal) { ctx.Out.Add(new ErrorOutput(50000, 16, "stand-in: " + e.Message)); Console.Error.WriteLine($"[{Database}] internal error {e}\n    in: EXEC {name}"); }
        return ctx.Out;
    }

    internal static string ObjectName(List<Tok> toks)
    {
        // [db].[schema].name or schema.name -> last part
        var parts = toks.Where(t => t.IsName).Select(t => t.Text).ToList();
        return parts.Count == 0 ? "" : parts[^1];
    }

    internal void RunBlock(Ctx ctx, BlockStmt b)
    {
        foreach (var s in b.Body) RunStmt(ctx, s);
    }

    internal void RunStmt(Ctx ctx, Stmt s)
    {
        switch (s)
        {
            case BlockStmt b: RunBlock(ctx, b); break;
            case IfStmt i:
                if (Condition(ctx, i.Cond)) RunStmt(ctx, i.Then);
                else if (i.Else != null) RunStmt(ctx, i.Else);
                break;
            case WhileStmt w:
                int guard = 0;
                while (Condition(ctx, w.Cond))
                {
                    // SQL Server sets no such limit; here a loop fails with error 50000 after a
                    // million passes.
                    if (++guard > 1000000) throw new SqlError(50000, "WHILE loop ran too long");
                    try { RunStmt(ctx, w.Body); }
                    catch (BreakSignal) { break; }
                    catch (ContinueSignal) { }
                }
                break;
            case TryStmt t:
                var saved = CurrentError;
                try { RunBlock(ctx, t.Try); }
                catch (SqlError e) { CurrentError = e; try { RunBlock(ctx, t.Catch); } finally { CurrentError = saved; } }
                catch (SqliteException e) { CurrentError = Errors.Map(this, e); try { RunBlock(ctx, t.Catch); } finally { CurrentError = saved; } }
                break;
            case ProcStmt p: CreateProcedure(p); break;
            case SimpleStmt ss: Simple(ctx, ss); break;
        }
    }

    internal bool Condition(Ctx ctx, List<Tok> cond)
    {
        var sql = Translator.Expr(this, ctx, cond);
        var v = Query(ctx, "SELECT CASE WHEN " + sql + " THEN 1 ELSE 0 END", out _);
        return v.Rows.Count > 0 && Convert.ToInt64(v.Rows[0][0]) == 1;
    }

    internal object Eval(Ctx ctx, List<Tok> expr, out string type)
    {
        var tr = Translator.Expr(this, ctx, expr);
        var rs = Query(ctx, "SELECT " + tr, out var decl);
        type = decl.Count > 0 ? decl[0] : null;
        return rs.Rows.Count > 0 ? rs.Rows[0][0] : null;
    }

    // Runs translated SQLite SQL; returns the raw rows and the declared types of the columns.
    internal RawResult Query(Ctx ctx, string sql, out List<string> decl, List<string> names = null)
    {
        using var cmd = Conn.CreateCommand();
        cmd.CommandText = sql;
        Bind(cmd, ctx);
        using var r = cmd.ExecuteReader();
        var res = new RawResult();
        decl = new List<string>();
        for (int i = 0; i < r.FieldCount; i++) { decl.Add(r.GetDataTypeName(i)); res.Names.Add(r.GetName(i)); }
        while (r.Read())
        {
            var row = new object[r.FieldCount];
            for (int i = 0; i < row.Length; i++) row[i] = r.IsDBNull(i) ? null : r.GetValue(i);
            res.Rows.Add(row);
        }
        res.Affected = r.RecordsAffected;
        return res;
    }

    internal void Bind(SqliteCommand cmd, Ctx ctx)
    {
        foreach (var (name, v) in ctx.Vars)
            cmd.Parameters.AddWithValue(name.ToLowerInvariant(), Types.ToSqlite(v.Value, v.Type) ?? DBNull.Value);
        cmd.Parameters.AddWithValue("@__rowcount", RowCount);
        cmd.Parameters.AddWithValue("@__trancount", InTran ? 1 : 0);
    }

    public sealed class RawResult { public List<string> Names = new(); public List<object[]> Rows = new(); public int Affected; }
}
