// Stand-in for SQL Server Express (.\SQLEXPRESS): serves the programs' T-SQL on SQLite.
// This file: the catalog (sys.* views, INFORMATION_SCHEMA, OBJECT_ID, COL_LENGTH, SERVERPROPERTY) read off SQLite's schema,
// and SQLite errors mapped to SQL Server's error numbers.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public static class Catalog
{
    public static string TableName(string schema, string view) =>
        (schema.Equals("sys", StringComparison.OrdinalIgnoreCase) ? "sys_" : "is_") + view.ToLowerInvariant();

    public static string BareName(string name)
    {
        if (name == null) return null;
        var parts = name.Split('.').Select(p => p.Trim().Trim('[', ']', '"')).ToArray();
        return parts[^1];
    }

    public static int TableId(string table) => Server.StableId("T:" + table);
    public static int ConstraintId(string name) => Server.StableId("C:" + name);
    public static int ProcId(string name) => Server.StableId("P:" + name);

    public static int? ObjectId(Session s, string name, string type)
    {
        if (name == null) return null;
        // Temporary tables are never found, unlike SQL Server, where OBJECT_ID('tempdb..#t') gives
        // the id of an existing temp table.
        if (name.StartsWith("tempdb", StringComparison.OrdinalIgnoreCase) || name.Contains('#')) return null;
        var parts = name.Split('.').Select(p => p.Trim().Trim('[', ']', '"')).ToArray();
        // A three-part name for another database gives null here, where SQL Server looks the
        // object up in that database.
        if (parts.Length == 3 && parts[0].Length > 0 && !parts[0].Equals(s.Database, StringComparison.OrdinalIgnoreCase)) return null;
        var bare = parts[^1];
        type = type?.Trim().ToUpperInvariant();
        var tables = s.Tables();
        if (type is null or "U")
        {
            var t = tables.FirstOrDefault(x => x.Name.Equals(bare, StringComparison.OrdinalIgnoreCase));
            if (t != null) return TableId(t.Name);
        }
        if (type is null or "V")
        {
            if (s.Scalar("SELECT name FROM sqlite_master WHERE type='view' AND name=$n COLLATE NOCASE", ("$n", bare)) is string v) return TableId(v);
        }
        if (type is null or "P")
        {
            if (s.Scalar("SELECT COUNT(*) FROM sqlite_master WHERE name='__procs'") is long c && c > 0
                && s.Scalar("SELECT name FROM __procs WHERE name=$n", ("$n", bare)) is string p) return ProcId(p);
        }
        if (type is null or "PK" or "UQ" or "D" or "F" or "C")
        {
            foreach (var t in tables)
            {
                var def = TableDef.Parse(t.Sql);
                foreach (var con in def.AllConstraints())
                    if (con.Name != null && con.Name.Equals(bare, StringComparison.OrdinalIgnoreCase) && (type == null || con.Kind == type)) return ConstraintId(con.Name);
            }
        }
        return null;
    }

    public static int? ColLength(Session s, string table, string column)
    {
        if (table == null || column == null) return null;
        var t = s.Tables().FirstOrDefault(x => x.Name.Equals(BareName(table), StringComparison.OrdinalIgnoreCase));
        if (t == null) return null;
        var col = TableDef.Parse(t.Sql).Cols.FirstOrDefault(c => c.Name.Equals(column, StringComparison.OrdinalIgnoreCase));
        if (col == null) return null;
        return MaxLength(col.Type);
    }

    /// <summary>
    /// decimal and numeric always give 9 and unlisted types give 16, where SQL Server's length for
    /// decimal depends on the precision (5, 9, 13 or 17 bytes).
    /// </summary>
    public static int MaxLength(string type)
    {
        var bt = Types.BaseType(type);
        var m = Regex.Match(type, @"\(\s*(-?\d+)");
        int n = m.Success ? int.Parse(m.Groups[1].Value) : (bt is "nvarchar" or "varchar" or "varbinary" or "nchar" or "char" or "binary" ? 1 : 0);
        return bt switch
        {
            "nvarchar" or "nchar" => n < 0 ? -1 : n * 2,
            "varchar" or "char" or "varbinary" or "binary" => n < 0 ? -1 : n,
            "int" or "integer" => 4, "bigint" => 8, "smallint" => 2, "tinyint" => 1, "bit" => 1,
            "datetime" => 8, "datetime2" => 8, "date" => 3, "time" => 5, "smalldatetime" => 4, "datetimeoffset" => 10,
            "uniqueidentifier" => 16, "float" => 8, "real" => 4, "money" => 8, "decimal" or "numeric" => 9,
            "ntext" or "text" or "image" or "xml" => -1,
            _ => 16
        };
    }

    public static string ServerProperty(Session s, string p)
    {
        var dir = s.Server.DataDir.TrimEnd('/') + "/";
        // Each property is a fixed value or is built from the machine name or data folder, not
        // read from a running server.
        return (p ?? "").ToLowerInvariant() switch
        {
            "instancedefaultdatapath" or "instancedefaultlogpath" or "instancedefaultbackuppath" => Translator.Lit(dir),
            "productversion" => "'15.0.2000.5'",
            "productlevel" => "'RTM'",
            "edition" => "'Express Edition (64-bit)'",
            "engineedition" => "4",
            "machinename" => Translator.Lit(Environment.MachineName),
            "servername" => Translator.Lit(Environment.MachineName + "\\SQLEXPRESS"),
            "instancename" => "'SQLEXPRESS'",
            "collation" => "'Latin1_General_CI_AS'",
            "isintegratedsecurityonly" => "0",
            _ => "NULL"
        };
    }

    public static string DatabaseProperty(Session s, string db, string p)
    {
        if (s.Server.FindDatabase(db) == null) return "NULL";
        // The answers are fixed, so useraccess still says MULTI_USER after ALTER DATABASE ... SET
        // SINGLE_USER, unlike SQL Server, which reports the current state.
        return (p ?? "").ToLowerInvariant() switch
        {
            "status" => "'ONLINE'", "useraccess" => "'MULTI_USER'", "recovery" => "'SIMPLE'", "collation" => "'Latin1_General_CI_AS'", "updateability" => "'READ_WRITE'",
            _ => "NULL"
        };
    }

    static readonly string[] Views =
    {
        "sys_tables(object_id INT, name TEXT COLLATE TSCI, schema_id INT, type TEXT, type_desc TEXT, create_date TEXT, modify_date TEXT, is_ms_shipped INT, principal_id INT)",
        "sys_objects(object_id INT, name TEXT COLLATE TSCI, schema_id INT, type TEXT COLLATE TSCI, type_desc TEXT, parent_object_id INT, create_date TEXT, modify_date TEXT, is_ms_shipped INT)",
        "sys_all_objects(object_id INT, name TEXT COLLATE TSCI, schema_id INT, type TEXT COLLATE TSCI, type_desc TEXT, parent_object_id INT, create_date TEXT, modify_date TEXT, is_ms_shipped INT)",
        "sys_procedures(object_id INT, name TEXT COLLATE TSCI, schema_id INT, type TEXT, type_desc TEXT)",
        "sys_columns(object_id INT, name TEXT COLLATE TSCI, column_id INT, system_type_id INT, user_type_id INT, max_length INT, precision INT, scale INT, is_nullable INT, is_identity INT, is_computed INT, default_object_id INT, collation_name TEXT)",
        "sys_indexes(object_id INT, name TEXT COLLATE TSCI, index_id INT, type INT, type_desc TEXT, is_unique INT, is_primary_key INT, is_unique_constraint INT, is_disabled INT, has_filter INT, filter_definition TEXT, data_space_id INT, ignore_dup_key INT, fill_factor INT, is_padded INT, is_hypothetical INT, allow_row_locks INT, allow_page_locks INT)",
        "sys_index_columns(object_id INT, index_id INT, index_column_id INT, column_id INT, key_ordinal INT, partition_ordinal INT, is_descending_key INT, is_included_column INT)",
        "sys_key_constraints(object_id INT, name TEXT COLLATE TSCI, schema_id INT, parent_object_id INT, type TEXT COLLATE TSCI, type_desc TEXT, unique_index_id INT, is_system_named INT)",
        "sys_default_constraints(object_id INT, name TEXT COLLATE TSCI, schema_id INT, parent_object_id INT, parent_column_id INT, type TEXT, type_desc TEXT, definition TEXT, is_system_named INT)",
        "sys_check_constraints(object_id INT, name TEXT COLLATE TSCI, schema_id INT, parent_object_id INT, parent_column_id INT, type TEXT, definition TEXT)",
        "sys_foreign_keys(object_id INT, name TEXT COLLATE TSCI, schema_id INT, parent_object_id INT, referenced_object_id INT, type TEXT, delete_referential_action INT)",
        "sys_schemas(schema_id INT, name TEXT COLLATE TSCI, principal_id INT)",
        "sys_types(name TEXT COLLATE TSCI, system_type_id INT, user_type_id INT, max_length INT, is_nullable INT, schema_id INT)",
        "sys_databases(name TEXT COLLATE TSCI, database_id INT, state INT, state_desc TEXT, user_access INT, user_access_desc TEXT, recovery_model_desc TEXT, create_date TEXT, collation_name TEXT, is_read_only INT, compatibility_level INT, physical_database_name TEXT)",
        "sys_master_files(database_id INT, file_id INT, type INT, type_desc TEXT, name TEXT COLLATE TSCI, physical_name TEXT, size INT)",
        "sys_database_files(file_id INT, type INT, type_desc TEXT, name TEXT COLLATE TSCI, physical_name TEXT, size INT)",
        "is_tables(TABLE_CATALOG TEXT COLLATE TSCI, TABLE_SCHEMA TEXT COLLATE TSCI, TABLE_NAME TEXT COLLATE TSCI, TABLE_TYPE TEXT COLLATE TSCI)",
        "is_columns(TABLE_CATALOG TEXT COLLATE TSCI, TABLE_SCHEMA TEXT COLLATE TSCI, TABLE_NAME TEXT COLLATE TSCI, COLUMN_NAME TEXT COLLATE TSCI, ORDINAL_POSITION INT, COLUMN_DEFAULT TEXT, IS_NULLABLE TEXT COLLATE TSCI, DATA_TYPE TEXT COLLATE TSCI, CHARACTER_MAXIMUM_LENGTH INT, CHARACTER_OCTET_LENGTH INT, NUMERIC_PRECISION INT, NUMERIC_SCALE INT, DATETIME_PRECISION INT, COLLATION_NAME TEXT)",
        "is_routines(ROUTINE_CATALOG TEXT, ROUTINE_SCHEMA TEXT COLLATE TSCI, ROUTINE_NAME TEXT COLLATE TSCI, ROUTINE_TYPE TEXT COLLATE TSCI)",
        "is_table_constraints(CONSTRAINT_CATALOG TEXT, CONSTRAINT_SCHEMA TEXT, CONSTRAINT_NAME TEXT COLLATE TSCI, TABLE_CATALOG TEXT, TABLE_SCHEMA TEXT COLLATE TSCI, TABLE_NAME TEXT COLLATE TSCI, CONSTRAINT_TYPE TEXT COLLATE TSCI)",
        "is_key_column_usage(CONSTRAINT_CATALOG TEXT, CONSTRAINT_SCHEMA TEXT, CONSTRAINT_NAME TEXT COLLATE TSCI, TABLE_CATALOG TEXT, TABLE_SCHEMA TEXT COLLATE TSCI, TABLE_NAME TEXT COLLATE TSCI, COLUMN_NAME TEXT COLLATE TSCI, ORDINAL_POSITION INT)",
        "is_views(TABLE_CATALOG TEXT, TABLE_SCHEMA TEXT, TABLE_NAME TEXT COLLATE TSCI)",
    };

    static int TypeId(string type) => Types.BaseType(type) switch
    {
        "int" or "integer" => 56, "bigint" => 127, "smallint" => 52, "tinyint" => 48, "bit" => 104, "nvarchar" => 231, "varchar" => 167, "nchar" => 239, "char" => 175,
        "datetime" => 61, "datetime2" => 42, "date" => 40, "time" => 41, "uniqueidentifier" => 36, "varbinary" => 165, "binary" => 173, "float" => 62, "real" => 59,
        "decimal" => 106, "numeric" => 108, "money" => 60, "ntext" => 99, "text" => 35, "image" => 34, "smalldatetime" => 58, "xml" => 241, "datetimeoffset" => 43, _ => 231
    };

    public static string DataType(string type)
    {
        var bt = Types.BaseType(type);
        return bt == "integer" ? "int" : bt;
    }

    // Fills the temp catalog tables from the current schema (run before a statement that reads them).
    public static void Refresh(Session s)
    {
        var sb = new StringBuilder();
        foreach (var v in Views)
        {
            var name = v.Substring(0, v.IndexOf('('));
            sb.Append($"DROP TABLE IF EXISTS temp.{name}; CREATE TEMP TABLE {name}{v.Substring(name.Length)};");
        }
        s.Exec(sb.ToString());
        using var tx = new Batch(s);
        // Every object's create_date and modify_date is the time of this refresh, not the time the
        // object was created or changed as in SQL Server.
        string now = DateTime.Now.ToString(Types.DateTimeFormat, CultureInfo.InvariantCulture);
        tx.Add("sys_schemas", 1, "dbo", 1);
        tx.Add("sys_schemas", 4, "sys", 4);
        tx.Add("sys_schemas", 3, "INFORMATION_SCHEMA", 3);
        foreach (var ty in new[] { "int", "bigint", "smallint", "tinyint", "bit", "nvarchar", "varchar", "nchar", "char", "datetime", "datetime2", "date", "time", "uniqueidentifier", "varbinary", "binary", "float", "real", "decimal", "numeric", "money", "ntext", "text", "image", "xml" })
            tx.Add("sys_types", ty, TypeId(ty), TypeId(ty), MaxLength(ty), 1, 4);
        int dbid = 0;
        foreach (var db in s.Server.Databases())
        {
            var id = s.Server.DatabaseId(db);
            tx.Add("sys_databases", db, id, 0, "ONLINE", 0, "MULTI_USER", "SIMPLE", now, "Latin1_General_CI_AS", 0, 150, s.Server.PathOf(db));
            tx.Add("sys_master_files", id, 1, 0, "ROWS", db, s.Server.PathOf(db), 1024);
            tx.Add("sys_master_files", id, 2, 1, "LOG", db + "_log", s.Server.PathOf(db) + "-wal", 128);
            if (db.Equals(s.Database, StringComparison.OrdinalIgnoreCase)) dbid = id;
        }
        tx.Add("sys_database_files", 1, 0, "ROWS", s.Database, s.Server.PathOf(s.Database), 1024);
        tx.Add("sys_database_files", 2, 1, "LOG", s.Database + "_log", s.Server.PathOf(s.Database) + "-wal", 128);
        var cat = s.Database;
        foreach (var t in s.Tables())
        {
            int tid = TableId(t.Name);
            var def = TableDef.Parse(t.Sql);
            tx.Add("sys_tables", tid, t.Name, 1, "U", "USER_TABLE", now, now, 0, null);
            tx.Add("sys_objects", tid, t.Name, 1, "U", "USER_TABLE", 0, now, now, 0);
            tx.Add("is_tables", cat, "dbo", t.Name, "BASE TABLE");
            int colId = 0;
            foreach (var c in def.Cols)
            {
                colId++;
                var m = Regex.Match(c.Type, @"\(\s*(-?\d+)\s*(?:,\s*(\d+))?");
                int? chars = Types.IsTextType(c.Type) || Types.BaseType(c.Type) is "varbinary" or "binary" ? (m.Success ? int.Parse(m.Groups[1].Value) : 1) : null;
                int? prec = Types.BaseType(c.Type) switch { "int" or "integer" => 10, "bigint" => 19, "smallint" => 5, "tinyint" => 3, "decimal" or "numeric" => m.Success ? int.Parse(m.Groups[1].Value) : 18, "float" => 53, _ => null };
                int? scale = Types.BaseType(c.Type) switch { "int" or "integer" or "bigint" or "smallint" or "tinyint" => 0, "decimal" or "numeric" => m.Success && m.Groups[2].Success ? int.Parse(m.Groups[2].Value) : 0, _ => null };
                int defId = c.Default != null ? ConstraintId(c.DefaultName ?? $"DF__{t.Name}__{c.Name}") : 0;
                tx.Add("sys_columns", tid, c.Name, colId, TypeId(c.Type), TypeId(c.Type), MaxLength(c.Type), prec ?? 0, scale ?? 0, c.NotNull ? 0 : 1, c.Identity ? 1 : 0, 0, defId, Types.IsTextType(c.Type) ? "Latin1_General_CI_AS" : null);
                tx.Add("is_columns", cat, "dbo", t.Name, c.Name, colId, c.Default != null ? "(" + c.Default + ")" : null, c.NotNull ? "NO" : "YES", DataType(c.Type), chars, chars.HasValue ? (Types.BaseType(c.Type) is "nvarchar" or "nchar" && chars > 0 ? chars * 2 : chars) : null, prec, scale,
                    Types.IsDateType(c.Type) ? (Types.BaseType(c.Type) == "datetime" ? 3 : Types.BaseType(c.Type) == "date" ? 0 : 7) : null, Types.IsTextType(c.Type) ? "Latin1_General_CI_AS" : null);
                if (c.Default != null)
                {
                    var dn = c.DefaultName ?? $"DF__{t.Name}__{c.Name}";
                    tx.Add("sys_default_constraints", defId, dn, 1, tid, colId, "D", "DEFAULT_CONSTRAINT", "(" + c.Default + ")", c.DefaultName == null ? 1 : 0);
                    tx.Add("sys_objects", defId, dn, 1, "D", "DEFAULT_CONSTRAINT", tid, now, now, 0);
                }
            }
            // indexes: the primary key first (index_id 1), then unique constraints and indexes
            int indexId = 1;
            var pk = def.PrimaryKey();
            if (pk != null)
            {
                int cid = ConstraintId(pk.Name);
                // A primary key is always listed as clustered index 1, even one declared
                // NONCLUSTERED, which SQL Server would list as nonclustered.
                tx.Add("sys_indexes", tid, pk.Name, 1, 1, "CLUSTERED", 1, 1, 0, 0, 0, null, 1, 0, 0, 0, 0, 1, 1);
                tx.Add("sys_key_constraints", cid, pk.Name, 1, tid, "PK", "PRIMARY_KEY_CONSTRAINT", 1, 0);
                tx.Add("sys_objects", cid, pk.Name, 1, "PK", "PRIMARY_KEY_CONSTRAINT", tid, now, now, 0);
                tx.Add("is_table_constraints", cat, "dbo", pk.Name, cat, "dbo", t.Name, "PRIMARY KEY");
                AddIndexColumns(tx, def, tid, 1, pk.Cols, cat, pk.Name, t.Name);
            }
            else tx.Add("sys_indexes", tid, null, 0, 0, "HEAP", 0, 0, 0, 0, 0, null, 1, 0, 0, 0, 0, 1, 1);
            foreach (var uq in def.AllConstraints().Where(x => x.Kind == "UQ"))
            {
                indexId++;
                int cid = ConstraintId(uq.Name);
                tx.Add("sys_indexes", tid, uq.Name, indexId, 2, "NONCLUSTERED", 1, 0, 1, 0, 0, null, 1, 0, 0, 0, 0, 1, 1);
                tx.Add("sys_key_constraints", cid, uq.Name, 1, tid, "UQ", "UNIQUE_CONSTRAINT", indexId, 0);
                tx.Add("sys_objects", cid, uq.Name, 1, "UQ", "UNIQUE_CONSTRAINT", tid, now, now, 0);
                tx.Add("is_table_constraints", cat, "dbo", uq.Name, cat, "dbo", t.Name, "UNIQUE");
                AddIndexColumns(tx, def, tid, indexId, uq.Cols, cat, uq.Name, t.Name);
            }
            foreach (var fk in def.AllConstraints().Where(x => x.Kind == "F"))
            {
                int cid = ConstraintId(fk.Name);
                var refTable = Regex.Match(fk.Body ?? "", @"REFERENCES\s+""?(\w+)", RegexOptions.IgnoreCase).Groups[1].Value;
                // delete_referential_action is always 0, even for a key declared ON DELETE
                // CASCADE, which SQL Server shows as 1.
                tx.Add("sys_foreign_keys", cid, fk.Name, 1, tid, TableId(refTable), "F", 0);
                tx.Add("sys_objects", cid, fk.Name, 1, "F", "FOREIGN_KEY_CONSTRAINT", tid, now, now, 0);
                tx.Add("is_table_constraints", cat, "dbo", fk.Name, cat, "dbo", t.Name, "FOREIGN KEY");
            }
            foreach (var ck in def.AllConstraints().Where(x => x.Kind == "C"))
            {
                int cid = ConstraintId(ck.Name);
                tx.Add("sys_check_constraints", cid, ck.Name, 1, tid, 0, "C", ck.Body);
                tx.Add("sys_objects", cid, ck.Name, 1, "C", "CHECK_CONSTRAINT", tid, now, now, 0);
            }
            foreach (var ix in s.Indexes(t.Name))
            {
                indexId++;
                tx.Add("sys_indexes", tid, ix.Name, indexId, 2, "NONCLUSTERED", ix.Unique ? 1 : 0, 0, 0, 0, ix.Filter != null ? 1 : 0, ix.Filter, 1, 0, 0, 0, 0, 1, 1);
                AddIndexColumns(tx, def, tid, indexId, ix.Cols, null, null, null);
            }
        }
        foreach (var v in s.Views())
        {
            tx.Add("sys_objects", TableId(v), v, 1, "V", "VIEW", 0, now, now, 0);
            tx.Add("is_views", cat, "dbo", v);
            tx.Add("is_tables", cat, "dbo", v, "VIEW");
        }
        if (s.Scalar("SELECT COUNT(*) FROM sqlite_master WHERE name='__procs'") is long pc && pc > 0)
        {
            foreach (var p in s.QueryStrings("SELECT name FROM __procs"))
            {
                tx.Add("sys_procedures", ProcId(p), p, 1, "P", "SQL_STORED_PROCEDURE");
                tx.Add("sys_objects", ProcId(p), p, 1, "P", "SQL_STORED_PROCEDURE", 0, now, now, 0);
                tx.Add("is_routines", cat, "dbo", p, "PROCEDURE");
            }
        }
        foreach (var o in new List<object[]>(tx.Rows("sys_objects"))) tx.Add("sys_all_objects", o);
        tx.Flush();
    }

    static void AddIndexColumns(Batch tx, TableDef def, int tid, int indexId, List<string> cols, string cat, string conName, string table)
    {
        int ord = 0;
        foreach (var c in cols)
        {
            ord++;
            var desc = c.EndsWith(" DESC", StringComparison.OrdinalIgnoreCase);
            var name = Regex.Replace(c, @"\s+(ASC|DESC)$", "", RegexOptions.IgnoreCase).Trim('"', '[', ']', ' ');
            int colId = def.Cols.FindIndex(x => x.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) + 1;
            tx.Add("sys_index_columns", tid, indexId, ord, colId, ord, 0, desc ? 1 : 0, 0);
            if (cat != null) tx.Add("is_key_column_usage", cat, "dbo", conName, cat, "dbo", table, name, ord);
        }
    }

    sealed class Batch : IDisposable
    {
        readonly Session _s;
        readonly Dictionary<string, List<object[]>> _rows = new();
        public Batch(Session s) { _s = s; }
        public void Add(string table, params object[] vals)
        {
            if (!_rows.TryGetValue(table, out var l)) _rows[table] = l = new List<object[]>();
            l.Add(vals);
        }
        public List<object[]> Rows(string table) => _rows.TryGetValue(table, out var l) ? l : new List<object[]>();
        public void Flush()
        {
            foreach (var (table, rows) in _rows)
            {
                if (rows.Count == 0) continue;
                using var cmd = _s.Conn.CreateCommand();
                int n = rows[0].Length;
                cmd.CommandText = $"INSERT INTO temp.{table} VALUES ({string.Join(",", Enumerable.Range(0, n).Select(i => "$p" + i))})";
                var ps = Enumerable.Range(0, n).Select(i => cmd.Parameters.Add("$p" + i, SqliteType.Text)).ToArray();
                foreach (var r in rows)
                {
                    for (int i = 0; i < n; i++) ps[i].Value = (i < r.Length ? r[i] : null) ?? DBNull.Value;
                    cmd.ExecuteNonQuery();
                }
            }
            _rows.Clear();
        }
        public void Dispose() { }
    }
}

public static class Errors
{
    [ThreadStatic] public static SqlError LastThrown;

    public static SqlError Map(Session s, SqliteException e)
    {
        var msg = e.Message;
        // "SQLite Error 19: 'UNIQUE constraint failed: T.a, T.b'."
        var m = Regex.Match(msg, @"'(.*)'\.?$", RegexOptions.Singleline);
        var inner = m.Success ? m.Groups[1].Value : msg;
        if (LastThrown != null && inner.Contains(LastThrown.Message)) { var l = LastThrown; LastThrown = null; return l; }
        var cm = Regex.Match(inner, @"^tsql:(\d+):(.*)$", RegexOptions.Singleline);
        if (cm.Success) return new SqlError(int.Parse(cm.Groups[1].Value), cm.Groups[2].Value);
        if (inner.StartsWith("UNIQUE constraint failed: ") || inner.StartsWith("PRIMARY KEY"))
        {
            var cols = inner.Substring("UNIQUE constraint failed: ".Length).Split(',').Select(x => x.Trim()).ToList();
            var table = cols[0].Contains('.') ? cols[0].Substring(0, cols[0].IndexOf('.')) : cols[0];
            var colNames = cols.Select(c => c.Contains('.') ? c.Substring(c.IndexOf('.') + 1) : c).ToList();
            if (inner.StartsWith("UNIQUE constraint failed: index '"))
            {
                var ixName = Regex.Match(inner, @"index '([^']+)'").Groups[1].Value;
                return new SqlError(2601, $"Cannot insert duplicate key row in object 'dbo.{table}' with unique index '{ixName}'.", 14);
            }
            foreach (var ix in s.Indexes(table))
                if (ix.Unique && ix.Cols.Select(c => Regex.Replace(c, @"\s+(ASC|DESC)$", "", RegexOptions.IgnoreCase).Trim('"')).SequenceEqual(colNames, StringComparer.OrdinalIgnoreCase))
                    return new SqlError(2601, $"Cannot insert duplicate key row in object 'dbo.{table}' with unique index '{ix.Name}'. The duplicate key value is (...).", 14);
            var t = s.Tables().FirstOrDefault(x => x.Name.Equals(table, StringComparison.OrdinalIgnoreCase));
            string kind = "UNIQUE KEY", name = "UQ_" + table;
            if (t != null)
            {
                var def = TableDef.Parse(t.Sql);
                var pk = def.PrimaryKey();
                if (pk != null && pk.Cols.Select(c => c.Trim('"')).SequenceEqual(colNames, StringComparer.OrdinalIgnoreCase)) { kind = "PRIMARY KEY"; name = pk.Name; }
                else
                {
                    var uq = def.AllConstraints().FirstOrDefault(x => x.Kind == "UQ" && x.Cols.Select(c => Regex.Replace(c, @"\s+(ASC|DESC)$", "", RegexOptions.IgnoreCase).Trim('"')).SequenceEqual(colNames, StringComparer.OrdinalIgnoreCase));
                    if (uq != null) name = uq.Name;
                }
            }
            return new SqlError(2627, $"Violation of {kind} constraint '{name}'. Cannot insert duplicate key in object 'dbo.{table}'.", 14);
        }
        if (inner.StartsWith("NOT NULL constraint failed: "))
        {
            var col = inner.Substring("NOT NULL constraint failed: ".Length);
            var parts = col.Split('.');
            return new SqlError(515, $"Cannot insert the value NULL into column '{parts[^1]}', table '{s.Database}.dbo.{parts[0]}'; column does not allow nulls. INSERT fails.");
        }
        if (inner.StartsWith("CHECK constraint failed: "))
            return new SqlError(547, $"The statement conflicted with the CHECK constraint \"{inner.Substring(25)}\".");
        if (inner.StartsWith("FOREIGN KEY constraint failed"))
            return new SqlError(547, "The statement conflicted with the FOREIGN KEY constraint.");
        var nt = Regex.Match(inner, @"^no such table: (?:main\.)?(.+)$");
        if (nt.Success) return new SqlError(208, $"Invalid object name '{nt.Groups[1].Value}'.");
        var nc = Regex.Match(inner, @"^no such column: (.+)$");
        if (nc.Success) return new SqlError(207, $"Invalid column name '{nc.Groups[1].Value.Split('.').Last()}'.");
        var te = Regex.Match(inner, @"^table ""?(\w+)""? already exists");
        if (te.Success) return new SqlError(2714, $"There is already an object named '{te.Groups[1].Value}' in the database.");
        var ie = Regex.Match(inner, @"^index (\w+) already exists");
        if (ie.Success) return new SqlError(1913, $"The operation failed because an index or statistics with name '{ie.Groups[1].Value}' already exists.");
        var dc = Regex.Match(inner, @"^duplicate column name: (.+)$");
        if (dc.Success) return new SqlError(2705, $"Column names in each table must be unique. Column name '{dc.Groups[1].Value}' is specified more than once.");
        if (inner.Contains("database is locked") || e.SqliteErrorCode == 5) return new SqlError(1222, "Lock request time out period exceeded.");
        if (inner.Contains("syntax error") || inner.Contains("near ")) return new SqlError(102, "Incorrect syntax: " + inner);
        return new SqlError(50000, inner);
    }
}
