// Stand-in for SQL Server Express (.\SQLEXPRESS): serves the programs' T-SQL on SQLite.
// This file: database-level statements: BACKUP DATABASE / RESTORE DATABASE as SQLite file copies (online backup API),
// RESTORE FILELISTONLY, ALTER DATABASE SET SINGLE_USER/MULTI_USER; and the session's view of its schema.
using System.Globalization;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public static class Admin
{
    public static string MapPath(string p)
    {
        if (p == null) return null;
        p = p.Replace('\\', '/');
        if (p.Length >= 2 && p[1] == ':') p = p.Substring(2); // C:/... -> /...
        return p;
    }

    // BACKUP DATABASE [x] TO DISK = @p WITH ... ; RESTORE DATABASE|FILELISTONLY|HEADERONLY|VERIFYONLY ...
    public static void Run(Session s, Session.Ctx ctx, List<Tok> t)
    {
        bool backup = t[0].Is("BACKUP");
        var kind = t[1].Text.ToUpperInvariant();
        int i = 2;
        string db = null;
        if (kind is "DATABASE" or "LOG")
        {
            db = t[2].Kind == TK.Var ? Convert.ToString(ctx.Vars[t[2].Text].Value, CultureInfo.InvariantCulture) : t[2].Text;
            i = 3;
        }
        // TO|FROM DISK = expr
        while (i < t.Count && !t[i].Is("DISK")) i++;
        i += 2;
        int e = i;
        while (e < t.Count && !t[e].Is("WITH") && t[e].Kind != TK.Semi) e++;
        var path = MapPath(Convert.ToString(s.Eval(ctx, t.GetRange(i, e - i), out _), CultureInfo.InvariantCulture));
        var opts = new List<List<Tok>>();
        if (e < t.Count && t[e].Is("WITH")) opts = Translator.SplitArgs(t, e + 1);
        bool Has(string w) => opts.Any(o => o.Count > 0 && o[0].Is(w));
        if (backup)
        {
            var name = s.Server.FindDatabase(db) ?? throw new SqlError(911, $"Database '{db}' does not exist. Make sure that the name is entered correctly.");
            var dir = Path.GetDirectoryName(path);
            if (string.IsNullOrEmpty(dir) || !Directory.Exists(dir))
                throw new SqlError(3201, $"Cannot open backup device '{path}'. Operating system error 3(The system cannot find the path specified.).");
            // An existing file is replaced whatever WITH says, where SQL Server without INIT
            // appends a new backup set to the file instead.
            if (File.Exists(path)) File.Delete(path);
            using (var src = name.Equals(s.Database, StringComparison.OrdinalIgnoreCase) ? null : s.Server.OpenFile(s.Server.PathOf(name)))
            using (var dst = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = path, Pooling = false }.ToString()))
            {
                dst.Open();
                (src ?? s.Conn).BackupDatabase(dst);
            }
            // Pages come from the file size in 8 KB steps plus one, for example 40960 bytes gives
            // 5 + 1 = 6, and the time is fixed, where SQL Server reports the pages and time
            // actually spent.
            long pages = new FileInfo(path).Length / 8192 + 1;
            // STATS yields only the final 100 percent line, where SQL Server also reports progress
            // along the way, every 10 percent by default.
            if (Has("STATS")) ctx.Out.Add(new InfoOutput { Number = 3211, Message = "100 percent processed." });
            ctx.Out.Add(new InfoOutput { Number = 4035, Message = $"Processed {pages} pages for database '{name}', file '{name}' on file 1." });
            ctx.Out.Add(new InfoOutput { Number = 3014, Message = $"BACKUP DATABASE successfully processed {pages} pages in 0.010 seconds." });
            return;
        }
        if (!File.Exists(path))
            throw new SqlError(3201, $"Cannot open backup device '{path}'. Operating system error 2(The system cannot find the file specified.).");
        var logical = LogicalName(s, path);
        switch (kind)
        {
            // Only seven columns are returned, far fewer than in SQL Server's FILELISTONLY result,
            // and the log row always has size 0.
            case "FILELISTONLY":
            {
                var rs = new ResultSet();
                rs.Columns.Add(new Column("LogicalName", ColType.NVarChar) { Size = 4000 });
                rs.Columns.Add(new Column("PhysicalName", ColType.NVarChar) { Size = 4000 });
                rs.Columns.Add(new Column("Type", ColType.NVarChar) { Size = 4000 });
                rs.Columns.Add(new Column("FileGroupName", ColType.NVarChar) { Size = 4000 });
                rs.Columns.Add(new Column("Size", ColType.Decimal) { Precision = 20, Scale = 0 });
                rs.Columns.Add(new Column("MaxSize", ColType.Decimal) { Precision = 20, Scale = 0 });
                rs.Columns.Add(new Column("FileId", ColType.Int) { Size = 8 });
                long size = new FileInfo(path).Length;
                rs.Rows.Add(new object[] { logical, s.Server.PathOf(logical), "D", "PRIMARY", (decimal)size, 35184372080640m, 1L });
                rs.Rows.Add(new object[] { logical + "_log", s.Server.PathOf(logical) + "-wal", "L", null, 0m, 2199023255552m, 2L });
                ctx.Out.Add(new ResultOutput { Set = rs });
                ctx.Out.Add(new DoneOutput { Cmd = 0xC1, Count = 2 });
                return;
            }
            // Only two columns are returned, where SQL Server's HEADERONLY result has many more.
            case "HEADERONLY":
            {
                var rs = new ResultSet();
                rs.Columns.Add(new Column("DatabaseName", ColType.NVarChar) { Size = 4000 });
                rs.Columns.Add(new Column("BackupFinishDate", ColType.DateTime));
                rs.Rows.Add(new object[] { logical, File.GetLastWriteTime(path) });
                ctx.Out.Add(new ResultOutput { Set = rs });
                ctx.Out.Add(new DoneOutput { Cmd = 0xC1, Count = 1 });
                return;
            }
            // Nothing in the backup is checked beyond LogicalName opening it as SQLite, where SQL
            // Server reads the backup set before it reports the set valid.
            case "VERIFYONLY":
                ctx.Out.Add(new InfoOutput { Number = 3262, Message = "The backup set on file 1 is valid." });
                return;
            case "DATABASE":
            {
                var existing = s.Server.FindDatabase(db);
                if (existing != null && existing.Equals(s.Database, StringComparison.OrdinalIgnoreCase))
                    throw new SqlError(3102, $"RESTORE cannot process database '{db}' because it is in use by this session. It is recommended that the master database be used when performing this operation.");
                if (existing != null && !Has("REPLACE") && !logical.Equals(existing, StringComparison.OrdinalIgnoreCase))
                    throw new SqlError(3154, $"The backup set holds a backup of a database other than the existing '{db}' database.");
                if (existing == null) s.Server.CreateDatabase(db);
                var target = s.Server.FindDatabase(db);
                using (var src = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = path, Pooling = false, Mode = SqliteOpenMode.ReadOnly }.ToString()))
                using (var dst = s.Server.OpenFile(s.Server.PathOf(target)))
                {
                    src.Open();
                    src.BackupDatabase(dst);
                    using var cmd = dst.CreateCommand();
                    cmd.CommandText = "PRAGMA journal_mode=WAL; CREATE TABLE IF NOT EXISTS __dbinfo(name TEXT); DELETE FROM __dbinfo; INSERT INTO __dbinfo VALUES ($n);";
                    cmd.Parameters.AddWithValue("$n", target);
                    cmd.ExecuteNonQuery();
                }
                long pages = new FileInfo(path).Length / 8192 + 1;
                if (Has("STATS")) ctx.Out.Add(new InfoOutput { Number = 3211, Message = "100 percent processed." });
                ctx.Out.Add(new InfoOutput { Number = 3014, Message = $"RESTORE DATABASE successfully processed {pages} pages in 0.010 seconds." });
                return;
            }
        }
        throw new SqlError(102, $"Incorrect syntax near '{t[1].Text}'.");
    }

    static string LogicalName(Session s, string path)
    {
        try
        {
            using var c = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = path, Pooling = false, Mode = SqliteOpenMode.ReadOnly }.ToString());
            c.Open();
            using var cmd = c.CreateCommand();
            cmd.CommandText = "SELECT name FROM __dbinfo LIMIT 1";
            if (cmd.ExecuteScalar() is string n) return n;
        }
        catch (SqliteException) { throw new SqlError(3241, $"The media family on device '{path}' is incorrectly formed. SQL Server cannot process this media family."); }
        return Path.GetFileNameWithoutExtension(path);
    }

    public static void AlterDatabase(Session s, List<Tok> t)
    {
        var name = t[2].Text;
        if (t[2].Is("CURRENT")) name = s.Database;
        if (s.Server.FindDatabase(name) == null) throw new SqlError(5011, $"User does not have permission to alter database '{name}', the database does not exist, or the database is not in a state that allows access checks.");
        // SET SINGLE_USER WITH ROLLBACK IMMEDIATE / SET MULTI_USER / SET RECOVERY ...: nothing to hold on SQLite
    }
}

public sealed partial class Session
{
    public sealed class TableInfo { public string Name, Sql; }
    public sealed class IndexInfo { public string Name, Filter; public bool Unique; public List<string> Cols = new(); }

    long _schemaVersion = -1;
    List<TableInfo> _tables;
    Dictionary<string, string> _colTypes;

    void CheckSchema()
    {
        var v = (long)Scalar("PRAGMA schema_version");
        if (v != _schemaVersion) { _schemaVersion = v; _tables = null; _colTypes = null; }
    }

    public void SchemaChanged() { _schemaVersion = -1; }

    public List<TableInfo> Tables()
    {
        CheckSchema();
        if (_tables != null) return _tables;
        var list = new List<TableInfo>();
        using var cmd = Conn.CreateCommand();
        cmd.CommandText = "SELECT name, sql FROM main.sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite\\_%' ESCAPE '\\' AND name NOT LIKE '\\_\\_%' ESCAPE '\\' ORDER BY rowid";
        using var r = cmd.ExecuteReader();
        while (r.Read()) list.Add(new TableInfo { Name = r.GetString(0), Sql = r.GetString(1) });
        return _tables = list;
    }

    public string FindTable(string name) => Tables().FirstOrDefault(t => t.Name.Equals(name, StringComparison.OrdinalIgnoreCase))?.Name;

    public List<string> Views() => QueryStrings("SELECT name FROM main.sqlite_master WHERE type='view'");

    public List<string> QueryStrings(string sql)
    {
        var list = new List<string>();
        using var cmd = Conn.CreateCommand();
        cmd.CommandText = sql;
        using var r = cmd.ExecuteReader();
        while (r.Read()) list.Add(r.IsDBNull(0) ? null : r.GetValue(0).ToString());
        return list;
    }

    public List<IndexInfo> Indexes(string table)
    {
        var res = new List<IndexInfo>();
        using var cmd = Conn.CreateCommand();
        cmd.CommandText = "SELECT name, sql FROM main.sqlite_master WHERE type='index' AND tbl_name=$t COLLATE NOCASE AND sql IS NOT NULL ORDER BY rowid";
        cmd.Parameters.AddWithValue("$t", table);
        using var r = cmd.ExecuteReader();
        while (r.Read())
        {
            var sql = r.GetString(1);
            var toks = Lexer.Lex(sql);
            var ix = new IndexInfo { Name = r.GetString(0), Unique = toks[1].Is("UNIQUE") };
            int open = toks.FindIndex(x => x.Kind == TK.LParen);
            int depth = 0, close = open;
            for (; close < toks.Count; close++) { if (toks[close].Kind == TK.LParen) depth++; else if (toks[close].Kind == TK.RParen) { depth--; if (depth == 0) break; } }
            foreach (var (a, b) in TableDef.SplitTop(toks, open + 1, close))
                ix.Cols.Add(toks[a].Text + (b - a > 1 && toks[b - 1].Is("DESC") ? " DESC" : ""));
            int w = toks.FindIndex(close, x => x.Is("WHERE"));
            if (w > 0) ix.Filter = "(" + TableDef.Raw(toks, w + 1, toks.Count) + ")";
            res.Add(ix);
        }
        return res;
    }

    // column name -> declared T-SQL type, over every table (used to tell text from numbers for '+')
    public Dictionary<string, string> ColumnTypes()
    {
        CheckSchema();
        if (_colTypes != null) return _colTypes;
        var d = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (var t in Tables())
            foreach (var c in TableDef.Parse(t.Sql).Cols)
            {
                var ty = c.Identity ? "int" : c.Type;
                if (!d.TryGetValue(c.Name, out var old)) d[c.Name] = ty;
                else if (old != null && Types.IsTextType(old) != Types.IsTextType(ty)) d[c.Name] = null; // ambiguous
            }
        return _colTypes = d;
    }
}
