// Stand-in for SQL Server Express (.\SQLEXPRESS): serves the programs' T-SQL on SQLite.
// This file: CREATE/ALTER/DROP TABLE, INDEX, VIEW, PROCEDURE, DATABASE and TRUNCATE on SQLite. A table's columns keep their
// T-SQL types as SQLite declared types (NVARCHAR(MAX) as NVARCHAR(-1)); IDENTITY is an INTEGER PRIMARY KEY AUTOINCREMENT;
// ALTER COLUMN / ADD / DROP CONSTRAINT rebuild the table.
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

/// <summary>
/// Parses T-SQL CREATE TABLE elements into column and constraint records, writes them back as
/// SQLite CREATE TABLE text, and carries out DDL statements from them. An ALTER TABLE change
/// rebuilds the table through a copy. Unlike SQL Server, an IDENTITY column always becomes the
/// table's INTEGER PRIMARY KEY AUTOINCREMENT.
/// </summary>
public sealed class ColDef
{
    public string Name, Type, Default, DefaultName, PkName, UqName, Check, References, Collate, Computed;
    public bool Identity, NotNull;
    public long Seed = 1;
}

public sealed class ConDef
{
    public string Name, Kind, Body; // Kind: PK, UQ, F, C, D
    public List<string> Cols = new();
}

public sealed class TableDef
{
    public string Name;
    public List<ColDef> Cols = new();
    public List<ConDef> Cons = new();
    public List<(string Name, bool Unique, List<string> Cols)> InlineIndexes = new();

    public ConDef PrimaryKey()
    {
        var t = Cons.FirstOrDefault(c => c.Kind == "PK");
        if (t != null) return t;
        var c = Cols.FirstOrDefault(x => x.PkName != null);
        return c == null ? null : new ConDef { Name = c.PkName.Length > 0 ? c.PkName : "PK__" + Name, Kind = "PK", Cols = { c.Name } };
    }

    public IEnumerable<ConDef> AllConstraints()
    {
        var pk = PrimaryKey();
        if (pk != null) yield return pk;
        foreach (var c in Cons) if (c.Kind != "PK") yield return c;
        foreach (var c in Cols)
        {
            if (c.UqName != null) yield return new ConDef { Name = c.UqName, Kind = "UQ", Cols = { c.Name } };
            if (c.Default != null) yield return new ConDef { Name = c.DefaultName ?? $"DF__{Name}__{c.Name}", Kind = "D", Cols = { c.Name }, Body = c.Default };
        }
    }

    static readonly Dictionary<string, TableDef> Cache = new();

    // Parses the CREATE TABLE text SQLite keeps (written by ToSql).
    public static TableDef Parse(string sql)
    {
        lock (Cache)
        {
            if (Cache.TryGetValue(sql, out var d)) return d;
        }
        var toks = Lexer.Lex(sql);
        var def = FromTokens(toks, null, null);
        lock (Cache) Cache[sql] = def;
        return def;
    }

    // Text of a token range as SQLite SQL (already translated).
    public static string Raw(List<Tok> t, int s, int e)
    {
        var sb = new StringBuilder();
        for (int i = s; i < e; i++)
        {
            var x = t[i];
            string txt = x.Kind switch { TK.Str => Translator.Lit(x.Text), TK.QId => Translator.Quote(x.Text), _ => x.Text };
            if (sb.Length > 0 && x.Kind != TK.RParen && x.Kind != TK.Comma && x.Kind != TK.Dot && sb[^1] != '(' && sb[^1] != '.') sb.Append(' ');
            sb.Append(txt);
        }
        return sb.ToString();
    }

    static int Match(List<Tok> t, int open)
    {
        int depth = 0;
        for (int i = open; i < t.Count; i++)
        {
            if (t[i].Kind == TK.LParen) depth++;
            else if (t[i].Kind == TK.RParen) { depth--; if (depth == 0) return i; }
        }
        throw new SqlError(102, "Incorrect syntax near '('.");
    }

    // From tokens "CREATE TABLE name ( ... )". With a session, expressions are T-SQL and get translated.
    public static TableDef FromTokens(List<Tok> t, Session s, Session.Ctx ctx)
    {
        int i = 2;
        while (i + 1 < t.Count && t[i + 1].Kind == TK.Dot) i += 2;
        var def = new TableDef { Name = t[i].Text };
        i++;
        if (t[i].Kind != TK.LParen) throw new SqlError(102, $"Incorrect syntax near '{t[i].Text}'.");
        int close = Match(t, i);
        foreach (var (a, b) in SplitTop(t, i + 1, close)) def.Element(t, a, b, s, ctx);
        return def;
    }

    public static List<(int, int)> SplitTop(List<Tok> t, int s, int e)
    {
        var res = new List<(int, int)>();
        int depth = 0, st = s;
        for (int i = s; i < e; i++)
        {
            if (t[i].Kind == TK.LParen) depth++;
            else if (t[i].Kind == TK.RParen) depth--;
            else if (t[i].Kind == TK.Comma && depth == 0) { res.Add((st, i)); st = i + 1; }
        }
        if (e > st) res.Add((st, e));
        return res;
    }

    string Expr(List<Tok> t, int s, int e, Session ses, Session.Ctx ctx) =>
        ses == null ? Raw(t, s, e) : Translator.Expr(ses, ctx ?? new Session.Ctx(), t.GetRange(s, e - s));

    List<string> ColList(List<Tok> t, int open, out int close)
    {
        close = Match(t, open);
        var res = new List<string>();
        foreach (var (a, b) in SplitTop(t, open + 1, close))
        {
            var name = t[a].Text;
            bool desc = b - a > 1 && t[b - 1].Is("DESC");
            res.Add(desc ? name + " DESC" : name);
        }
        return res;
    }

    public void Element(List<Tok> t, int s, int e, Session ses, Session.Ctx ctx)
    {
        int i = s;
        string conName = null;
        if (t[i].Is("CONSTRAINT")) { conName = t[i + 1].Text; i += 2; }
        if (t[i].Is("PRIMARY") || t[i].Is("UNIQUE"))
        {
            bool pk = t[i].Is("PRIMARY");
            i += pk ? 2 : 1;
            while (t[i].Is("CLUSTERED") || t[i].Is("NONCLUSTERED")) i++;
            var cols = ColList(t, i, out _);
            Cons.Add(new ConDef { Name = conName ?? (pk ? "PK__" + Name : $"UQ__{Name}__{string.Join("_", cols.Select(c => c.Split(' ')[0]))}"), Kind = pk ? "PK" : "UQ", Cols = cols });
            return;
        }
        if (t[i].Is("FOREIGN"))
        {
            var cols = ColList(t, i + 2, out int c);
            Cons.Add(new ConDef { Name = conName ?? $"FK__{Name}__{cols[0]}", Kind = "F", Cols = cols, Body = Refs(t, c + 1, e) });
            return;
        }
        if (t[i].Is("CHECK"))
        {
            int open = i + 1; while (t[open].Kind != TK.LParen) open++;
            int c = Match(t, open);
            Cons.Add(new ConDef { Name = conName ?? $"CK__{Name}__{Cons.Count + 1}", Kind = "C", Body = Expr(t, open + 1, c, ses, ctx) });
            return;
        }
        if (t[i].Is("INDEX"))
        {
            var name = t[i + 1].Text; i += 2;
            bool uq = false;
            while (t[i].Kind == TK.Word) { if (t[i].Is("UNIQUE")) uq = true; i++; }
            InlineIndexes.Add((name, uq, ColList(t, i, out _)));
            return;
        }
        // column definition
        var col = new ColDef { Name = t[i].Text };
        i++;
        if (i < e && t[i].Is("AS"))
        {
            int open = i + 1; int c = Match(t, open);
            col.Computed = Expr(t, open + 1, c, ses, ctx);
            col.Type = "";
            Cols.Add(col);
            return;
        }
        int ts = i; i++;
        if (i < e && t[i].Is("VARYING")) i++;
        if (i < e && t[i].Kind == TK.LParen) i = Match(t, i) + 1;
        col.Type = string.Join("", t.GetRange(ts, i - ts).Select(x => x.Text)).ToUpperInvariant().Replace("(MAX)", "(-1)");
        if (col.Type == "SYSNAME") col.Type = "NVARCHAR(128)";
        string pending = null;
        while (i < e)
        {
            var x = t[i];
            if (x.Is("CONSTRAINT")) { pending = t[i + 1].Text; i += 2; continue; }
            if (x.Is("IDENTITY"))
            {
                col.Identity = true; i++;
                // Only the seed is read. The increment in IDENTITY(seed, increment) is skipped, so
                // values always step by one, unlike SQL Server, which steps by the given
                // increment.
                if (i < e && t[i].Kind == TK.LParen) { int c = Match(t, i); if (c > i + 1 && t[i + 1].Kind == TK.Num) col.Seed = long.Parse(t[i + 1].Text); i = c + 1; }
                continue;
            }
            if (x.Is("AUTOINCREMENT")) { col.Identity = true; i++; continue; }
            if (x.Is("NOT") && i + 1 < e && t[i + 1].Is("NULL")) { col.NotNull = true; i += 2; continue; }
            if (x.Is("NULL")) { i++; continue; }
            if (x.Is("PRIMARY")) { col.PkName = pending ?? ""; pending = null; i += 2; while (i < e && (t[i].Is("CLUSTERED") || t[i].Is("NONCLUSTERED") || t[i].Is("ASC") || t[i].Is("DESC"))) i++; continue; }
            if (x.Is("UNIQUE")) { col.UqName = pending ?? $"UQ__{Name}__{col.Name}"; pending = null; i++; while (i < e && (t[i].Is("CLUSTERED") || t[i].Is("NONCLUSTERED"))) i++; continue; }
            if (x.Is("DEFAULT"))
            {
                i++;
                int st = i;
                if (t[i].Kind == TK.LParen) i = Match(t, i) + 1;
                else if (t[i].Kind == TK.Op && (t[i].Text == "-" || t[i].Text == "+")) i += 2;
                else if (t[i].Kind == TK.Word && i + 1 < e && t[i + 1].Kind == TK.LParen) i = Match(t, i + 1) + 1;
                else i++;
                var ex = Expr(t, st, i, ses, ctx);
                col.Default = ex.StartsWith("(") && ex.EndsWith(")") && ParensWrap(ex) ? ex.Substring(1, ex.Length - 2).Trim() : ex;
                col.DefaultName = pending; pending = null;
                continue;
            }
            if (x.Is("CHECK"))
            {
                int c = Match(t, i + 1);
                col.Check = Expr(t, i + 2, c, ses, ctx); i = c + 1; continue;
            }
            if (x.Is("FOREIGN")) { i += 2; continue; }
            if (x.Is("REFERENCES")) { col.References = Refs(t, i, e); break; }
            if (x.Is("COLLATE"))
            {
                var cn = t[i + 1].Text;
                // A collation name is reduced to BINARY or to nothing, and nothing falls back to
                // the TSCI or TSDT default in ToSql. SQL Server instead applies the named
                // collation's own rules.
                col.Collate = cn.Contains("_CS_", StringComparison.OrdinalIgnoreCase) || cn.Equals("BINARY", StringComparison.OrdinalIgnoreCase) || cn.EndsWith("_BIN2", StringComparison.OrdinalIgnoreCase) ? "BINARY" : null;
                i += 2; continue;
            }
            i++; // ROWGUIDCOL, SPARSE, PERSISTED, CLUSTERED ...
        }
        Cols.Add(col);
    }

    static bool ParensWrap(string ex)
    {
        int depth = 0;
        for (int k = 0; k < ex.Length; k++)
        {
            if (ex[k] == '\'') { k++; while (k < ex.Length && ex[k] != '\'') k++; continue; }
            if (ex[k] == '(') depth++;
            else if (ex[k] == ')') { depth--; if (depth == 0 && k < ex.Length - 1) return false; }
        }
        return true;
    }

    static string Refs(List<Tok> t, int i, int e)
    {
        // REFERENCES [dbo.]T [(cols)] [ON DELETE ...] [ON UPDATE ...]
        var sb = new StringBuilder();
        var list = new List<Tok>();
        for (int k = i; k < e; k++)
        {
            if (t[k].Is("dbo") && k + 1 < e && t[k + 1].Kind == TK.Dot) { k++; continue; }
            if (t[k].Is("NOT") && k + 2 < e && t[k + 1].Is("FOR") && t[k + 2].Is("REPLICATION")) { k += 2; continue; }
            list.Add(t[k]);
        }
        return Raw(list, 0, list.Count);
    }

    static string Q(string n) => Translator.Quote(n);

    public string ToSql(string tableName = null)
    {
        var parts = new List<string>();
        var pk = PrimaryKey();
        var identity = Cols.FirstOrDefault(c => c.Identity);
        bool tablePkOnIdentity = identity != null && pk != null && pk.Cols.Count == 1 && pk.Cols[0].Split(' ')[0].Equals(identity.Name, StringComparison.OrdinalIgnoreCase);
        foreach (var c in Cols)
        {
            var sb = new StringBuilder(Q(c.Name));
            // A computed column is always written as VIRTUAL, even when declared PERSISTED, unlike
            // SQL Server, which stores persisted values.
            if (c.Computed != null) { sb.Append(" GENERATED ALWAYS AS (").Append(c.Computed).Append(") VIRTUAL"); parts.Add(sb.ToString()); continue; }
            if (c.Identity)
            {
                // An IDENTITY column always becomes INTEGER PRIMARY KEY here, even when the T-SQL
                // declared no key on it, so its values must be unique integers. In SQL Server an
                // identity column needs no key and may have another exact numeric type.
                sb.Append(" INTEGER");
                if (pk != null && (tablePkOnIdentity || c.PkName != null)) sb.Append(" CONSTRAINT ").Append(Q(pk.Name));
                sb.Append(" PRIMARY KEY AUTOINCREMENT");
            }
            else
            {
                sb.Append(' ').Append(c.Type);
                var coll = c.Collate ?? (Types.IsTextType(c.Type) || Types.BaseType(c.Type) == "uniqueidentifier" ? "TSCI" : Types.IsDateType(c.Type) ? "TSDT" : null);
                if (coll != null) sb.Append(" COLLATE ").Append(coll);
                if (c.PkName != null) sb.Append(" CONSTRAINT ").Append(Q(c.PkName.Length > 0 ? c.PkName : "PK__" + Name)).Append(" PRIMARY KEY");
            }
            if (c.NotNull && !c.Identity) sb.Append(" NOT NULL");
            if (c.UqName != null) sb.Append(" CONSTRAINT ").Append(Q(c.UqName)).Append(" UNIQUE");
            if (c.Default != null)
            {
                if (c.DefaultName != null) sb.Append(" CONSTRAINT ").Append(Q(c.DefaultName));
                sb.Append(" DEFAULT (").Append(c.Default).Append(')');
            }
            if (c.Check != null) sb.Append(" CHECK (").Append(c.Check).Append(')');
            if (c.References != null) sb.Append(' ').Append(c.References);
            parts.Add(sb.ToString());
        }
        foreach (var con in Cons)
        {
            var cols = string.Join(", ", con.Cols.Select(x => { var p = x.Split(' '); return Q(p[0]) + (p.Length > 1 ? " " + p[1] : ""); }));
            switch (con.Kind)
            {
                case "PK":
                    if (tablePkOnIdentity) break;
                    // When there is an identity column, a table primary key on other columns is
                    // written as UNIQUE, because the identity column already holds SQLite's
                    // primary key. SQL Server keeps it as the primary key.
                    parts.Add($"CONSTRAINT {Q(con.Name)} {(identity != null ? "UNIQUE" : "PRIMARY KEY")} ({cols})"); break;
                case "UQ": parts.Add($"CONSTRAINT {Q(con.Name)} UNIQUE ({cols})"); break;
                case "F": parts.Add($"CONSTRAINT {Q(con.Name)} FOREIGN KEY ({cols}) {con.Body}"); break;
                case "C": parts.Add($"CONSTRAINT {Q(con.Name)} CHECK ({con.Body})"); break;
            }
        }
        return $"CREATE TABLE {Q(tableName ?? Name)} (\n  {string.Join(",\n  ", parts)}\n)";
    }
}

public static class Ddl
{
    static SqlError NoTable(string n) => new SqlError(4902, $"Cannot find the object \"{n}\" because it does not exist or you do not have permissions.");

    static int NameEnd(List<Tok> t, int i)
    {
        // [db.][schema.]name -> index after name
        i++;
        while (i + 1 < t.Count && t[i].Kind == TK.Dot) i += 2;
        return i;
    }

    public static void Run(Session s, Session.Ctx ctx, List<Tok> t)
    {
        var w0 = t[0].Text.ToUpperInvariant();
        int i = 1;
        if (w0 == "TRUNCATE")
        {
            // TRUNCATE becomes a DELETE plus removal of the sqlite_sequence row, so the next
            // identity value is 1 whatever seed the table was created with. SQL Server restarts at
            // the declared seed.
            int e = NameEnd(t, 2);
            var name = t[e - 1].Text;
            s.Exec($"DELETE FROM {Translator.Quote(name)}; DELETE FROM sqlite_sequence WHERE name = {Translator.Lit(name)} COLLATE NOCASE;");
            return;
        }
        if (w0 == "CREATE")
        {
            bool unique = false;
            // CLUSTERED and NONCLUSTERED are read and dropped, so no index here orders the table's
            // storage.
            while (t[i].Is("UNIQUE") || t[i].Is("CLUSTERED") || t[i].Is("NONCLUSTERED")) { if (t[i].Is("UNIQUE")) unique = true; i++; }
            if (t[i].Is("TABLE")) { CreateTable(s, ctx, t); return; }
            if (t[i].Is("INDEX")) { CreateIndex(s, ctx, t, i + 1, unique); return; }
            if (t[i].Is("VIEW") || t[i].Is("OR") && t[i + 2].Is("VIEW"))
            {
                if (t[i].Is("OR")) i += 2;
                int e = NameEnd(t, i + 1);
                var name = t[e - 1].Text;
                // An existing view of the same name is dropped first, so a plain CREATE VIEW over
                // an existing view succeeds. SQL Server raises error 2714 unless CREATE OR ALTER
                // is used.
                int asAt = e; while (!t[asAt].Is("AS")) asAt++;
                var tr = Translator.Statement(s, ctx, t.GetRange(asAt + 1, t.Count - asAt - 1));
                s.Exec($"DROP VIEW IF EXISTS {Translator.Quote(name)}; CREATE VIEW {Translator.Quote(name)} AS {tr.Sql}");
                return;
            }
            if (t[i].Is("DATABASE")) { s.Server.CreateDatabase(t[i + 1].Text); return; }
            // CREATE SCHEMA is accepted and does nothing, unlike SQL Server, which creates the
            // schema.
            if (t[i].Is("SCHEMA")) return;
            throw new SqlError(102, $"Incorrect syntax near '{t[i].Text}'.");
        }
        if (w0 == "DROP")
        {
            var what = t[1].Text.ToUpperInvariant();
            i = 2;
            bool ifExists = false;
            if (t[i].Is("IF") && t[i + 1].Is("EXISTS")) { ifExists = true; i += 2; }
            switch (what)
            {
                case "TABLE":
                    while (i < t.Count)
                    {
                        int e = NameEnd(t, i);
                        var name = t[e - 1].Text;
                        if (s.FindTable(name) == null) { if (!ifExists) throw new SqlError(3701, $"Cannot drop the table '{name}', because it does not exist or you do not have permission."); }
                        else s.Exec($"DROP TABLE {Translator.Quote(s.FindTable(name))}");
                        i = e;
                        if (i < t.Count && t[i].Kind == TK.Comma) i++; else break;
                    }
                    return;
                case "VIEW":
                {
                    int e = NameEnd(t, i);
                    s.Exec($"DROP VIEW {(ifExists ? "IF EXISTS " : "")}{Translator.Quote(t[e - 1].Text)}");
                    return;
                }
                case "INDEX":
                {
                    // DROP INDEX name ON table | DROP INDEX table.name
                    string name;
                    int e = NameEnd(t, i);
                    if (e < t.Count && t[e].Is("ON")) name = t[i].Text;
                    else name = t[e - 1].Text;
                    var exists = s.Scalar("SELECT name FROM sqlite_master WHERE type='index' AND name=$n COLLATE NOCASE", ("$n", name)) as string;
                    if (exists == null)
                    {
                        if (ifExists) return;
                        throw new SqlError(3701, $"Cannot drop the index '{name}', because it does not exist or you do not have permission.");
                    }
                    s.Exec($"DROP INDEX {Translator.Quote(exists)}");
                    return;
                }
                case "PROCEDURE": case "PROC":
                {
                    int e = NameEnd(t, i);
                    var name = t[e - 1].Text;
                    s.Exec("CREATE TABLE IF NOT EXISTS __procs(name TEXT PRIMARY KEY COLLATE NOCASE, params TEXT, body TEXT, created TEXT)");
                    var n = (long)s.Scalar("SELECT COUNT(*) FROM __procs WHERE name=$n", ("$n", name));
                    if (n == 0 && !ifExists) throw new SqlError(3701, $"Cannot drop the procedure '{name}', because it does not exist or you do not have permission.");
                    s.Scalar("DELETE FROM __procs WHERE name=$n", ("$n", name));
                    return;
                }
                case "DATABASE":
                {
                    var name = t[i].Text;
                    if (s.Server.FindDatabase(name) == null) { if (ifExists) return; }
                    s.Server.DropDatabase(name);
                    return;
                }
            }
            throw new SqlError(102, $"Incorrect syntax near '{t[1].Text}'.");
        }
        if (w0 == "ALTER")
        {
            if (t[1].Is("DATABASE")) { Admin.AlterDatabase(s, t); return; }
            if (t[1].Is("TABLE")) { AlterTable(s, ctx, t); return; }
            // Every ALTER INDEX is accepted and ignored, unlike SQL Server, which rebuilds,
            // reorganizes or disables the index and fails when the index does not exist.
            if (t[1].Is("INDEX")) return; // ALTER INDEX ... REBUILD/REORGANIZE
            throw new SqlError(102, $"Incorrect syntax near '{t[1].Text}'.");
        }
    }

    static void CreateTable(Session s, Session.Ctx ctx, List<Tok> t)
    {
        // normalise CREATE [options] TABLE -> "CREATE TABLE" at 0..1
        int ti = 0; while (!t[ti].Is("TABLE")) ti++;
        var toks = new List<Tok> { t[0] };
        toks.AddRange(t.GetRange(ti, t.Count - ti));
        var def = TableDef.FromTokens(toks, s, ctx);
        if (s.FindTable(def.Name) != null) throw new SqlError(2714, $"There is already an object named '{def.Name}' in the database.");
        s.Exec(def.ToSql());
        var id = def.Cols.FirstOrDefault(c => c.Identity);
        if (id != null && id.Seed != 1)
            s.Exec($"INSERT INTO sqlite_sequence(name, seq) VALUES ({Translator.Lit(def.Name)}, {id.Seed - 1})");
        foreach (var ix in def.InlineIndexes)
            s.Exec($"CREATE {(ix.Unique ? "UNIQUE " : "")}INDEX {Translator.Quote(ix.Name)} ON {Translator.Quote(def.Name)} ({string.Join(", ", ix.Cols.Select(c => { var p = c.Split(' '); return Translator.Quote(p[0]) + (p.Length > 1 ? " " + p[1] : ""); }))})");
    }

    static void CreateIndex(Session s, Session.Ctx ctx, List<Tok> t, int i, bool unique)
    {
        var name = t[i].Text;
        i++;
        if (!t[i].Is("ON")) throw new SqlError(102, $"Incorrect syntax near '{t[i].Text}'.");
        int e = NameEnd(t, i + 1);
        var table = s.FindTable(t[e - 1].Text) ?? throw new SqlError(1088, $"Cannot find the object \"{t[e - 1].Text}\" because it does not exist or you do not have permissions.");
        i = e;
        int close = i; int depth = 0;
        do { if (t[close].Kind == TK.LParen) depth++; else if (t[close].Kind == TK.RParen) depth--; close++; } while (depth > 0);
        var cols = TableDef.SplitTop(t, i + 1, close - 1).Select(p => TableDef.Raw(t, p.Item1, p.Item2)).ToList();
        i = close;
        string where = null;
        while (i < t.Count)
        {
            // INCLUDE columns and WITH options are skipped, so the index holds only its key
            // columns. In SQL Server, INCLUDE stores the listed nonkey columns in the index.
            if (t[i].Is("INCLUDE") || t[i].Is("WITH")) { int d = 0; i++; do { if (t[i].Kind == TK.LParen) d++; else if (t[i].Kind == TK.RParen) d--; i++; } while (d > 0); continue; }
            if (t[i].Is("WHERE"))
            {
                int st = i + 1; int en = st;
                while (en < t.Count && !t[en].Is("WITH") && !(t[en].Is("ON") && en + 1 < t.Count && t[en + 1].Kind != TK.LParen && en > st + 2 && false) && t[en].Kind != TK.Semi) en++;
                where = Translator.Expr(s, ctx, t.GetRange(st, en - st));
                i = en; continue;
            }
            i++;
        }
        if (s.Scalar("SELECT name FROM sqlite_master WHERE type='index' AND name=$n COLLATE NOCASE", ("$n", name)) != null)
            throw new SqlError(1913, $"The operation failed because an index or statistics with name '{name}' already exists on table 'dbo.{table}'.");
        try
        {
            s.Exec($"CREATE {(unique ? "UNIQUE " : "")}INDEX {Translator.Quote(name)} ON {Translator.Quote(table)} ({string.Join(", ", cols)}){(where != null ? " WHERE " + where : "")}");
        }
        catch (Microsoft.Data.Sqlite.SqliteException ex) when (ex.Message.Contains("UNIQUE"))
        {
            throw new SqlError(1505, $"The CREATE UNIQUE INDEX statement terminated because a duplicate key was found for the object name 'dbo.{table}' and the index name '{name}'.");
        }
    }

    static void AlterTable(Session s, Session.Ctx ctx, List<Tok> t)
    {
        int e = NameEnd(t, 2);
        var tname = s.FindTable(t[e - 1].Text) ?? throw NoTable(t[e - 1].Text);
        int i = e;
        // WITH CHECK is skipped, so added constraints are not validated against existing rows as a
        // separate step the way SQL Server does.
        if (t[i].Is("WITH") && (t[i + 1].Is("CHECK") || t[i + 1].Is("NOCHECK"))) i += 2;
        // CHECK CONSTRAINT and NOCHECK CONSTRAINT are ignored, so constraints stay enforced. SQL
        // Server enables or disables checking of the named constraints.
        if (t[i].Is("CHECK") || t[i].Is("NOCHECK")) return; // CHECK CONSTRAINT x
        if (t[i].Is("ADD"))
        {
            var elems = TableDef.SplitTop(t, i + 1, t.Count);
            Rebuild(s, tname, def =>
            {
                foreach (var (a, b) in elems)
                {
                    // ADD CONSTRAINT name DEFAULT x FOR col
                    int forAt = -1;
                    for (int k = a; k < b; k++) if (t[k].Is("FOR")) forAt = k;
                    if (t[a].Is("CONSTRAINT") && t[a + 2].Is("DEFAULT") && forAt > 0 || t[a].Is("DEFAULT") && forAt > 0)
                    {
                        int ds = t[a].Is("CONSTRAINT") ? a + 3 : a + 1;
                        var col = def.Cols.FirstOrDefault(c => c.Name.Equals(t[forAt + 1].Text, StringComparison.OrdinalIgnoreCase)) ?? throw new SqlError(1752, "Column for the default does not exist.");
                        var ex = Translator.Expr(s, ctx, t.GetRange(ds, forAt - ds));
                        col.Default = ex.StartsWith("(") && ex.EndsWith(")") ? ex.Substring(1, ex.Length - 2) : ex;
                        col.DefaultName = t[a].Is("CONSTRAINT") ? t[a + 1].Text : null;
                        continue;
                    }
                    int before = def.Cols.Count;
                    def.Element(t, a, b, s, ctx);
                    if (def.Cols.Count > before)
                    {
                        var nc = def.Cols[^1];
                        if (def.Cols.Take(before).Any(c => c.Name.Equals(nc.Name, StringComparison.OrdinalIgnoreCase)))
                            throw new SqlError(2705, $"Column names in each table must be unique. Column name '{nc.Name}' in table '{tname}' is specified more than once.");
                        if (nc.NotNull && nc.Default == null && !nc.Identity && (long)s.Scalar($"SELECT COUNT(*) FROM {Translator.Quote(tname)}") > 0)
                            throw new SqlError(4901, $"ALTER TABLE only allows columns to be added that can contain nulls, or have a DEFAULT definition specified, or the column being added is an identity or timestamp column, or alternatively if none of the previous conditions are satisfied the table must be empty to allow addition of this column. Column '{nc.Name}' cannot be added to non-empty table '{tname}' because it does not satisfy these conditions.");
                    }
                }
            }, fillNew: true);
            return;
        }
        if (t[i].Is("ALTER") && t[i + 1].Is("COLUMN"))
        {
            var cname = t[i + 2].Text;
            Rebuild(s, tname, def =>
            {
                var col = def.Cols.FirstOrDefault(c => c.Name.Equals(cname, StringComparison.OrdinalIgnoreCase)) ?? throw new SqlError(4924, $"ALTER TABLE ALTER COLUMN failed because column '{cname}' does not exist in table '{tname}'.");
                var tmp = new TableDef { Name = def.Name };
                tmp.Element(t, i + 2, t.Count, s, ctx);
                var nc = tmp.Cols[0];
                col.Type = nc.Type; col.NotNull = nc.NotNull; col.Collate = nc.Collate;
            });
            return;
        }
        if (t[i].Is("DROP"))
        {
            i++;
            bool column = false;
            if (t[i].Is("CONSTRAINT")) i++;
            else if (t[i].Is("COLUMN")) { column = true; i++; }
            bool ifExists = false;
            if (t[i].Is("IF") && t[i + 1].Is("EXISTS")) { ifExists = true; i += 2; }
            var names = Translator.SplitArgs(t, i).Select(a => a[0].Text).ToList();
            Rebuild(s, tname, def =>
            {
                foreach (var n in names)
                {
                    if (column)
                    {
                        int k = def.Cols.FindIndex(c => c.Name.Equals(n, StringComparison.OrdinalIgnoreCase));
                        if (k < 0) { if (ifExists) continue; throw new SqlError(4924, $"ALTER TABLE DROP COLUMN failed because column '{n}' does not exist in table '{tname}'."); }
                        def.Cols.RemoveAt(k);
                        continue;
                    }
                    if (!DropConstraint(def, n) && !ifExists) throw new SqlError(3728, $"'{n}' is not a constraint.");
                }
            });
            return;
        }
        throw new SqlError(102, $"Incorrect syntax near '{t[i].Text}'.");
    }

    static bool DropConstraint(TableDef def, string n)
    {
        bool Is(string x) => x != null && x.Equals(n, StringComparison.OrdinalIgnoreCase);
        int k = def.Cons.FindIndex(c => Is(c.Name));
        if (k >= 0) { def.Cons.RemoveAt(k); return true; }
        foreach (var c in def.Cols)
        {
            if (c.PkName != null && (Is(c.PkName) || c.PkName.Length == 0 && Is("PK__" + def.Name))) { c.PkName = null; return true; }
            if (Is(c.UqName)) { c.UqName = null; return true; }
            if (c.Default != null && (Is(c.DefaultName) || c.DefaultName == null && Is($"DF__{def.Name}__{c.Name}"))) { c.Default = null; c.DefaultName = null; return true; }
        }
        return false;
    }

    // Rebuilds a table with a changed definition, keeping its rows, indexes and identity counter.
    public static void Rebuild(Session s, string table, Action<TableDef> change, bool fillNew = false)
    {
        var sql = (string)s.Scalar("SELECT sql FROM sqlite_master WHERE type='table' AND name=$n", ("$n", table));
        var def = TableDef.Parse(sql);
        // work on a copy
        def = TableDef.FromTokens(Lexer.Lex(sql), null, null);
        var oldCols = def.Cols.Where(c => c.Computed == null).Select(c => c.Name).ToList();
        change(def);
        var indexes = s.QueryStrings($"SELECT sql FROM sqlite_master WHERE type='index' AND tbl_name={Translator.Lit(table)} AND sql IS NOT NULL");
        var seq = s.Scalar("SELECT seq FROM sqlite_sequence WHERE name=$n", ("$n", table));
        var common = def.Cols.Where(c => c.Computed == null && oldCols.Contains(c.Name, StringComparer.OrdinalIgnoreCase)).Select(c => Translator.Quote(c.Name)).ToList();
        var sb = new StringBuilder();
        sb.Append("SAVEPOINT __rebuild;");
        sb.Append("DROP TABLE IF EXISTS \"__rebuild\";");
        sb.Append(def.ToSql("__rebuild")).Append(';');
        if (common.Count > 0) sb.Append($"INSERT INTO \"__rebuild\" ({string.Join(", ", common)}) SELECT {string.Join(", ", common)} FROM {Translator.Quote(table)};");
        sb.Append($"DROP TABLE {Translator.Quote(table)};");
        sb.Append($"ALTER TABLE \"__rebuild\" RENAME TO {Translator.Quote(table)};");
        try
        {
            s.Exec(sb.ToString());
            // rewrite the stored name inside the CREATE text
            foreach (var ix in indexes)
            {
                // An index that no longer applies after the rebuild, such as one on a dropped
                // column, is silently left out. SQL Server refuses to drop a column that an index
                // depends on.
                try { s.Exec(ix); } catch (Microsoft.Data.Sqlite.SqliteException) { /* index on a dropped column */ }
            }
            if (seq != null) s.Exec($"DELETE FROM sqlite_sequence WHERE name={Translator.Lit(table)}; INSERT INTO sqlite_sequence(name, seq) VALUES ({Translator.Lit(table)}, {seq});");
            s.Exec("RELEASE __rebuild;");
        }
        catch
        {
            try { s.Exec("ROLLBACK TO __rebuild; RELEASE __rebuild;"); } catch { }
            throw;
        }
        s.SchemaChanged();
    }
}
