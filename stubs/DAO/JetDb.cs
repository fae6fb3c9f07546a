// Stand-in for the Microsoft Jet database engine (see JetSql.cs): one open Jet database, kept as a
// SQLite file at the path the program names, with its tables, indexes, stored queries and links.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Mono.Data.Sqlite;

namespace JetSqlite
{
    internal sealed class ColModel
    {
        public string Name, Decl, Default;
        public bool NotNull, Counter;
    }

    internal sealed class IndexModel
    {
        public string Name;
        public bool Unique, Primary;
        public List<string> Cols = new List<string>();
    }

    internal sealed class TableModel
    {
        public string Name;
        public List<ColModel> Cols = new List<ColModel>();
        public IndexModel Pk;
        public List<IndexModel> Indexes = new List<IndexModel>();

        public ColModel Col(string name)
        {
            return Cols.FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));
        }
    }

    /// <summary>Rows a SELECT returned, with the row ids of its table when it reads a single table.</summary>
    internal sealed class QueryResult
    {
        public string[] Names;
        public string[] Decls;
        public List<object[]> Rows = new List<object[]>();
        public List<long> RowIds;   // null: the rows cannot be written back
        public string Table;
    }

    // Jet's functions that SQLite lacks or names differently (Left and Right are SQLite keywords).
    [SqliteFunction(Name = "JETLEFT", Arguments = 2, FuncType = FunctionType.Scalar)]
    internal sealed class FnLeft : SqliteFunction
    {
        public override object Invoke(object[] a)
        {
            if (a[0] == null || a[0] is DBNull) return DBNull.Value;
            string s = Convert.ToString(a[0], CultureInfo.InvariantCulture);
            int n = Convert.ToInt32(a[1]);
            return n >= s.Length ? s : s.Substring(0, n);
        }
    }

    [SqliteFunction(Name = "JETRIGHT", Arguments = 2, FuncType = FunctionType.Scalar)]
    internal sealed class FnRight : SqliteFunction
    {
        public override object Invoke(object[] a)
        {
            if (a[0] == null || a[0] is DBNull) return DBNull.Value;
            string s = Convert.ToString(a[0], CultureInfo.InvariantCulture);
            int n = Convert.ToInt32(a[1]);
            return n >= s.Length ? s : s.Substring(s.Length - n);
        }
    }

    [SqliteFunction(Name = "JETUCASE", Arguments = 1, FuncType = FunctionType.Scalar)]
    internal sealed class FnUCase : SqliteFunction
    {
        public override object Invoke(object[] a)
        {
            return a[0] == null || a[0] is DBNull ? (object)DBNull.Value : Convert.ToString(a[0], CultureInfo.InvariantCulture).ToUpperInvariant();
        }
    }

    [SqliteFunction(Name = "JETFIX", Arguments = 1, FuncType = FunctionType.Scalar)]
    internal sealed class FnFix : SqliteFunction
    {
        public override object Invoke(object[] a)
        {
            // The truncated number comes back as a 64-bit integer. Jet's Fix keeps the data type
            // of its argument, so a Double in gives a Double out.
            return a[0] == null || a[0] is DBNull ? (object)DBNull.Value : (long)Math.Truncate(Convert.ToDouble(a[0], CultureInfo.InvariantCulture));
        }
    }

    [SqliteFunction(Name = "JETPLUS", Arguments = 2, FuncType = FunctionType.Scalar)]
    internal sealed class FnPlus : SqliteFunction
    {
        public override object Invoke(object[] a)
        {
            if (a[0] == null || a[0] is DBNull || a[1] == null || a[1] is DBNull) return DBNull.Value;
            if (a[0] is string && a[1] is string) return (string)a[0] + (string)a[1];
            if (a[0] is long && a[1] is long) return (long)a[0] + (long)a[1];
            return Convert.ToDouble(a[0], CultureInfo.InvariantCulture) + Convert.ToDouble(a[1], CultureInfo.InvariantCulture);
        }
    }

    internal sealed class JetDb : IDisposable
    {
        public const string QueryTable = "MSysStandInQueries";

        static JetDb()
        {
            SqliteFunction.RegisterFunction(typeof(FnLeft));
            SqliteFunction.RegisterFunction(typeof(FnRight));
            SqliteFunction.RegisterFunction(typeof(FnUCase));
            SqliteFunction.RegisterFunction(typeof(FnFix));
            SqliteFunction.RegisterFunction(typeof(FnPlus));
        }

        public readonly string Name;
        public readonly string FilePath;
        public readonly bool ReadOnly;
        public SqliteConnection Cn;
        public int RecordsAffected;
        readonly Dictionary<string, string> links = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        int attachSeq;

        JetDb(string name, string file, bool readOnly)
        {
            Name = name;
            FilePath = file;
            ReadOnly = readOnly;
            // The readOnly argument only sets the ReadOnly field; the SQLite connection is opened
            // for writing either way, whereas a database that Jet opens read-only refuses every
            // change made through it.
            Cn = new SqliteConnection("Data Source=" + file + ";Version=3;Pooling=False");
            Cn.Open();
            Run("PRAGMA busy_timeout = 10000");
        }

        /// <summary>A Windows-style path (backslashes, any letter case) as a path on this machine.</summary>
        public static string Resolve(string path)
        {
            string p = path.Trim().Replace('\\', '/');
            if (Path.DirectorySeparatorChar == '\\' || File.Exists(p) || Directory.Exists(p)) return p;
            string dir = Path.GetDirectoryName(p);
            if (string.IsNullOrEmpty(dir)) return p;
            string rdir = Resolve(dir);
            if (!Directory.Exists(rdir)) return Path.Combine(rdir, Path.GetFileName(p));
            string leaf = Path.GetFileName(p);
            foreach (string e in Directory.GetFileSystemEntries(rdir))
                if (string.Equals(Path.GetFileName(e), leaf, StringComparison.OrdinalIgnoreCase)) return e;
            return Path.Combine(rdir, leaf);
        }

        public static JetDb Open(string path, bool create, bool readOnly)
        {
            string file = Resolve(path);
            if (create)
            {
                if (File.Exists(file)) throw JetError.Make(3204, "Database already exists.");
            }
            else if (!File.Exists(file)) throw JetError.Make(3024, "Could not find file '" + path + "'.");
            JetDb db;
            try { db = new JetDb(path, file, readOnly); }
            catch (SqliteException ex) { throw JetError.From(ex, null); }
            try
            {
                if (create) db.EnsureQueryTable();
                else foreach (object[] t in db.Rows("SELECT name FROM sqlite_master WHERE type = 'table' AND sql LIKE '%BIT%'")) db.YesNo((string)t[0]);
            }
            catch (SqliteException ex)
            {
                db.Dispose();
                throw JetError.Make(3343, "Unrecognized database format '" + path + "'. " + ex.Message);
            }
            return db;
        }

        public void Dispose()
        {
            if (Cn != null) { Cn.Close(); Cn.Dispose(); Cn = null; }
        }

        // ---- plain SQLite ------------------------------------------------------------------

        public SqliteCommand Command(string sql, IList<object> args)
        {
            if (Cn == null) throw JetError.Make(3420, "Object invalid or no longer set.");
            var c = Cn.CreateCommand();
            c.CommandText = sql;
            if (args != null)
                foreach (object a in args) c.Parameters.Add(new SqliteParameter { Value = JetTypes.ToDb(a) });
            return c;
        }

        public int Run(string sql, params object[] args)
        {
            using (var c = Command(sql, args))
            {
                try { return c.ExecuteNonQuery(); }
                catch (SqliteException ex) { throw JetError.From(ex, sql); }
            }
        }

        public object Scalar(string sql, params object[] args)
        {
            using (var c = Command(sql, args)) return c.ExecuteScalar();
        }

        public List<object[]> Rows(string sql, params object[] args)
        {
            var r = new List<object[]>();
            using (var c = Command(sql, args))
            using (var rd = c.ExecuteReader())
                while (rd.Read())
                {
                    var row = new object[rd.FieldCount];
                    for (int i = 0; i < row.Length; i++) row[i] = Value(rd, i, null);
                    r.Add(row);
                }
            return r;
        }

        /// <summary>Column i of the current row as Jet hands it out.</summary>
        public static object Value(SqliteDataReader rd, int i, string decl)
        {
            object v;
            try { v = rd.GetValue(i); }
            catch (FormatException) { v = rd.GetString(i); }
            catch (InvalidCastException) { v = rd.GetString(i); }
            return JetTypes.FromDb(v, decl ?? rd.GetDataTypeName(i));
        }

        // ---- Jet SQL ------------------------------------------------------------------------

        /// <summary>The values of a plan's parameters in order: named ones by name, '?' ones in turn.</summary>
        public static object[] Args(SqlPlan plan, Func<string, object> named, IList<object> positional)
        {
            var a = new object[plan.Params.Count];
            int pos = 0;
            for (int i = 0; i < a.Length; i++)
            {
                string p = plan.Params[i];
                if (p == "?")
                {
                    if (positional == null || pos >= positional.Count) throw JetError.Make(3061, "Too few parameters. Expected " + a.Length + ".");
                    a[i] = positional[pos++];
                }
                else a[i] = named(p);
            }
            return a;
        }

        /// <summary>Runs an action query (or DDL); returns the number of rows it touched.</summary>
        public int Execute(string jet, Func<string, object> named, IList<object> positional, bool ansi92)
        {
            SqlPlan plan = JetSql.Translate(jet, null, ansi92);
            return Execute(plan, Args(plan, named, positional));
        }

        /// <summary>Runs a translated action query. Without failOnError, rows that break a key or rule are skipped, as in Jet.</summary>
        public int Execute(SqlPlan plan, object[] args, bool failOnError = true)
        {
            if (plan.Kind == "DDL") { Ddl(plan.Toks); RecordsAffected = 0; return 0; }
            if (plan.Kind == "SELECT") throw JetError.Make(3065, "Cannot execute a select query.");
            string alias = plan.Attach == null ? null : AttachFile(plan.Attach);
            try
            {
                string sql = plan.Sql;
                if (alias != null) sql = sql.Replace("jetin.", "[" + alias + "].");
                if (!failOnError && (plan.Kind == "INSERT" || plan.Kind == "UPDATE"))
                    sql = plan.Kind + " OR IGNORE" + sql.Substring(sql.IndexOf(' '));
                int n;
                if (plan.Kind == "SELECTINTO") n = SelectInto(plan, sql, args, alias);
                else
                    using (var c = Command(sql, args))
                    {
                        try { n = c.ExecuteNonQuery(); }
                        catch (SqliteException ex) { throw JetError.From(ex, sql); }
                    }
                RecordsAffected = n;
                return n;
            }
            finally
            {
                if (alias != null) Run("DETACH DATABASE [" + alias + "]");
            }
        }

        string AttachFile(string path)
        {
            string file = Resolve(path);
            if (!File.Exists(file)) throw JetError.Make(3024, "Could not find file '" + path + "'.");
            string alias = "jetdb" + (++attachSeq);
            Run("ATTACH DATABASE ? AS [" + alias + "]", file);
            return alias;
        }

        // SELECT ... INTO t: a new table with the columns (and types) of the result, then the rows.
        int SelectInto(SqlPlan plan, string sql, object[] args, string alias)
        {
            // An expression column with no declared type becomes DOUBLE in the new table, whatever
            // values it carries. Jet instead chooses the field type of a SELECT ... INTO column
            // from the expression, so a text expression gives a text field there.
            var cols = new List<ColModel>();
            using (var c = Command(sql + " LIMIT 0", args))
            using (var rd = c.ExecuteReader())
                for (int i = 0; i < rd.FieldCount; i++)
                    cols.Add(new ColModel { Name = rd.GetName(i), Decl = string.IsNullOrEmpty(rd.GetDataTypeName(i)) ? "DOUBLE" : rd.GetDataTypeName(i) });
            string target = (alias == null ? "" : "[" + alias + "].") + JetSql.Quote(plan.IntoTable);
            Run("CREATE TABLE " + target + " (" + string.Join(", ", cols.Select(ColSql)) + ")");
            if (alias == null) YesNo(plan.IntoTable);
            return Run("INSERT INTO " + target + " " + sql, args);
        }

        /// <summary>Runs a SELECT. Rows of a single table come with their row ids, so they can be edited.</summary>
        public QueryResult Query(SqlPlan plan, object[] args)
        {
            if (plan.Kind != "SELECT" && plan.Kind != "TRANSFORM") throw JetError.Make(3219, "Invalid operation: not a select query.");
            var res = new QueryResult();
            string sql = plan.Sql;
            string qual;
            string table = SingleTable(plan.Toks, out qual);
            if (table != null)
            {
                int sel = JetSql.Next(plan.Toks, -1);
                var t = new List<Tok>(plan.Toks);
                t.Insert(sel + 1, new Tok(TK.Word, " " + JetSql.Quote(qual) + ".rowid AS [jet~rowid],"));
                sql = JetSql.Emit(t);
                res.Table = table;
                res.RowIds = new List<long>();
            }
            int skip = table == null ? 0 : 1;
            using (var c = Command(sql, args))
            {
                try
                {
                    using (var rd = c.ExecuteReader())
                    {
                        int n = rd.FieldCount - skip;
                        res.Names = new string[n];
                        res.Decls = new string[n];
                        for (int i = 0; i < n; i++) { res.Names[i] = rd.GetName(i + skip); res.Decls[i] = rd.GetDataTypeName(i + skip); }
                        while (rd.Read())
                        {
                            var row = new object[n];
                            for (int i = 0; i < n; i++) row[i] = Value(rd, i + skip, res.Decls[i]);
                            res.Rows.Add(row);
                            if (skip == 1) res.RowIds.Add(rd.GetInt64(0));
                        }
                    }
                }
                catch (SqliteException ex) { throw JetError.From(ex, sql); }
            }
            return res;
        }

        static readonly HashSet<string> Clauses = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
            { "WHERE", "ORDER", "GROUP", "HAVING", "UNION", "LIMIT", "INNER", "LEFT", "RIGHT", "JOIN", "OUTER", "CROSS", "ON" };

        /// <summary>The table a SELECT reads when it reads one table row for row, else null.</summary>
        string SingleTable(List<Tok> t, out string qualifier)
        {
            qualifier = null;
            int depth = 0, from = -1;
            for (int i = 0; i < t.Count; i++)
            {
                if (t[i].K == TK.LP) depth++;
                else if (t[i].K == TK.RP) depth--;
                else if (depth == 0 && (t[i].Is("DISTINCT") || t[i].Is("GROUP") || t[i].Is("UNION") || t[i].Is("HAVING"))) return null;
                else if (depth == 0 && t[i].Is("FROM") && from < 0) from = i;
                else if (from < 0 && t[i].K == TK.Word && JetSql.Next(t, i) >= 0 && t[JetSql.Next(t, i)].K == TK.LP)
                {
                    string w = t[i].S.ToUpperInvariant();
                    if (w == "COUNT" || w == "SUM" || w == "AVG" || w == "MIN" || w == "MAX" || w == "FIRST" || w == "LAST") return null;
                }
            }
            if (from < 0) return null;
            int k = JetSql.Next(t, from);
            if (k < 0 || (t[k].K != TK.Brk && t[k].K != TK.Word)) return null;
            string table = t[k].S;
            qualifier = table;
            int a = JetSql.Next(t, k);
            if (a >= 0 && t[a].Is("AS")) a = JetSql.Next(t, a);
            if (a >= 0 && (t[a].K == TK.Brk || (t[a].K == TK.Word && !Clauses.Contains(t[a].S)))) { qualifier = t[a].S; a = JetSql.Next(t, a); }
            if (a >= 0 && !(t[a].Is("WHERE") || t[a].Is("ORDER") || t[a].S.TrimStart().StartsWith("LIMIT"))) return null;
            return links.ContainsKey(table) || !TableExists(table) ? null : table;
        }

        // ---- schema -------------------------------------------------------------------------

        public List<string> TableNames()
        {
            // Only user tables and links are listed here, since every table whose name starts with
            // sqlite_ and the stored-query table are left out. Links are appended after the sorted
            // names. DAO's TableDefs collection, by contrast, also holds Jet's own MSys system
            // tables.
            var r = Rows("SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite~_%' ESCAPE '~' AND name <> ? ORDER BY name", QueryTable)
                .Select(x => (string)x[0]).ToList();
            r.AddRange(links.Keys);
            return r;
        }

        public bool TableExists(string name)
        {
            return Convert.ToInt64(Scalar("SELECT count(*) FROM sqlite_master WHERE type = 'table' AND name = ? COLLATE NOCASE", name)) > 0;
        }

        public bool IsLink(string name) { return links.ContainsKey(name); }

        /// <summary>The table as it is stored, under the letter case it was created with.</summary>
        public TableModel Model(string table)
        {
            object[] row = Rows("SELECT name, sql FROM sqlite_master WHERE type = 'table' AND name = ? COLLATE NOCASE", table).FirstOrDefault();
            if (row == null) throw JetError.Make(3078, "The Microsoft Jet database engine cannot find the input table or query '" + table + "'.");
            var m = new TableModel { Name = (string)row[0] };
            string sql = (string)row[1];
            var pk = new SortedList<long, string>();
            foreach (object[] c in Rows("PRAGMA table_info(" + JetSql.Quote(m.Name) + ")"))
            {
                var col = new ColModel
                {
                    Name = (string)c[1],
                    Decl = Convert.ToString(c[2]),
                    NotNull = Convert.ToInt64(c[3]) != 0,
                    Default = c[4] is DBNull || (Convert.ToString(c[2]) == "BIT" && "FALSE".Equals(c[4])) ? null : Convert.ToString(c[4]),
                };
                long pkPos = Convert.ToInt64(c[5]);
                if (pkPos > 0) pk.Add(pkPos, col.Name);
                col.Counter = (col.Decl == "INTEGER" && pkPos > 0 && sql.IndexOf("AUTOINCREMENT", StringComparison.OrdinalIgnoreCase) >= 0) || col.Decl == "COUNTER";
                m.Cols.Add(col);
            }
            if (pk.Count > 0)
            {
                var mt = System.Text.RegularExpressions.Regex.Match(sql, @"CONSTRAINT\s+(\[[^\]]+\]|""[^""]+""|\w+)\s+PRIMARY\s+KEY", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                m.Pk = new IndexModel { Name = mt.Success ? mt.Groups[1].Value.Trim('[', ']', '"') : "PrimaryKey", Primary = true, Unique = true, Cols = pk.Values.ToList() };
            }
            string prefix = m.Name + "~";
            foreach (object[] ix in Rows("PRAGMA index_list(" + JetSql.Quote(m.Name) + ")"))
            {
                string name = (string)ix[1];
                if (Convert.ToString(ix[3]) == "pk") continue;
                var im = new IndexModel { Name = name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) ? name.Substring(prefix.Length) : name, Unique = Convert.ToInt64(ix[2]) != 0 };
                foreach (object[] ic in Rows("PRAGMA index_info(" + JetSql.Quote(name) + ")")) im.Cols.Add((string)ic[2]);
                m.Indexes.Add(im);
            }
            return m;
        }

        /// <summary>The index of a table by its Jet name: "PrimaryKey" (or the key's own name) is the primary key.</summary>
        public IndexModel Index(TableModel m, string name)
        {
            if (m.Pk != null && (string.Equals(name, "PrimaryKey", StringComparison.OrdinalIgnoreCase) || string.Equals(name, m.Pk.Name, StringComparison.OrdinalIgnoreCase))) return m.Pk;
            IndexModel ix = m.Indexes.FirstOrDefault(i => string.Equals(i.Name, name, StringComparison.OrdinalIgnoreCase));
            if (ix == null) throw JetError.Make(3800, "'" + name + "' is not an index in this table.");
            return ix;
        }

        static string ColSql(ColModel c)
        {
            string s = JetSql.Quote(c.Name) + " " + c.Decl;
            if (c.NotNull) s += " NOT NULL";
            if (c.Default != null) s += " DEFAULT " + c.Default;
            else if (c.Decl == "BIT") s += " DEFAULT FALSE";   // Jet keeps a Yes/No value in the null mask: never Null, No when not given (no declared default: Model hides it)
            // SQLite's NOCASE collation folds only the ASCII letters A to Z. Text that differs
            // only in the case of accented or other non-ASCII letters therefore compares unequal
            // here, where Jet's case-insensitive comparison treats it as equal.
            if (JetTypes.IsText(c.Decl)) s += " COLLATE NOCASE";
            return s;
        }

        /// <summary>Creates a table (under m.Name) with its key, indexes and counters.</summary>
        public void CreateTable(TableModel m)
        {
            ColModel alias = m.Cols.FirstOrDefault(c => c.Counter && (m.Pk == null || (m.Pk.Cols.Count == 1 && string.Equals(m.Pk.Cols[0], c.Name, StringComparison.OrdinalIgnoreCase))));
            var parts = new List<string>();
            foreach (ColModel c in m.Cols)
            {
                if (c == alias) parts.Add(JetSql.Quote(c.Name) + " INTEGER PRIMARY KEY AUTOINCREMENT");
                else if (c.Counter) parts.Add(JetSql.Quote(c.Name) + " COUNTER");
                else parts.Add(ColSql(c));
            }
            if (m.Pk != null && alias == null)
                parts.Add("CONSTRAINT " + JetSql.Quote(m.Pk.Name ?? "PrimaryKey") + " PRIMARY KEY (" + string.Join(", ", m.Pk.Cols.Select(JetSql.Quote)) + ")");
            Run("CREATE TABLE " + JetSql.Quote(m.Name) + " (" + string.Join(", ", parts) + ")");
            foreach (IndexModel ix in m.Indexes) CreateIndex(m.Name, ix);
            // Each counter that is not the rowid alias gets its next value from MAX + 1 over the
            // rows present at insert time. After the highest rows are deleted, their numbers are
            // handed out again. Jet's AutoNumber keeps counting past deleted values until the
            // database is compacted.
            foreach (ColModel c in m.Cols.Where(c => c.Counter && c != alias))
                Run("CREATE TRIGGER " + JetSql.Quote(m.Name + "~" + c.Name + "~counter") + " AFTER INSERT ON " + JetSql.Quote(m.Name) +
                    " FOR EACH ROW WHEN NEW." + JetSql.Quote(c.Name) + " IS NULL BEGIN UPDATE " + JetSql.Quote(m.Name) + " SET " + JetSql.Quote(c.Name) +
                    " = (SELECT IFNULL(MAX(" + JetSql.Quote(c.Name) + "), 0) + 1 FROM " + JetSql.Quote(m.Name) + ") WHERE rowid = NEW.rowid; END");
            YesNo(m.Name);
        }

        /// <summary>
        /// Jet keeps every Yes/No value that is not No as -1 (Yes), whatever number is written (an
        /// INSERT's literal 1 included), so that it compares equal to True: the table's Yes/No columns
        /// get this connection's triggers that store such a value as -1.
        /// </summary>
        void YesNo(string table)
        {
            foreach (object[] t in Rows("SELECT name FROM sqlite_temp_master WHERE type = 'trigger' AND tbl_name = ? AND name LIKE '%~yesno'", table))
                Run("DROP TRIGGER temp." + JetSql.Quote((string)t[0]));
            foreach (object[] c in Rows("PRAGMA table_info(" + JetSql.Quote(table) + ")"))
            {
                if (!"BIT".Equals(Convert.ToString(c[2]), StringComparison.OrdinalIgnoreCase)) continue;
                string col = JetSql.Quote((string)c[1]);
                foreach (string ev in new[] { "INSERT", "UPDATE OF " + col })
                {
                    string name = JetSql.Quote(table + "~" + c[1] + "~" + ev.Substring(0, 6) + "~yesno");
                    Run("DROP TRIGGER IF EXISTS temp." + name);
                    Run("CREATE TEMP TRIGGER " + name + " AFTER " + ev + " ON main." + JetSql.Quote(table) +
                        " FOR EACH ROW WHEN NEW." + col + " NOT IN (0, -1) BEGIN UPDATE " + JetSql.Quote(table) + " SET " + col + " = -1 WHERE rowid = NEW.rowid; END");
                }
            }
        }

        void CreateIndex(string table, IndexModel ix)
        {
            Run("CREATE " + (ix.Unique ? "UNIQUE " : "") + "INDEX " + JetSql.Quote(table + "~" + ix.Name) + " ON " + JetSql.Quote(table) +
                " (" + string.Join(", ", ix.Cols.Select(JetSql.Quote)) + ")");
        }

        /// <summary>Replaces a table by the definition m (Jet can change what SQLite's ALTER TABLE cannot).</summary>
        public void Rebuild(TableModel m)
        {
            TableModel old = Model(m.Name);
            var common = m.Cols.Where(c => old.Col(c.Name) != null).Select(c => JetSql.Quote(c.Name)).ToList();
            string tmp = m.Name + "~rebuild";
            string name = m.Name;
            Run("SAVEPOINT [jet~rebuild]");
            try
            {
                m.Name = tmp;
                var indexes = m.Indexes;
                m.Indexes = new List<IndexModel>();
                CreateTable(m);
                m.Indexes = indexes;
                if (common.Count > 0)
                    Run("INSERT INTO " + JetSql.Quote(tmp) + " (" + string.Join(", ", common) + ") SELECT " + string.Join(", ", common) + " FROM " + JetSql.Quote(old.Name));
                Run("DROP TABLE " + JetSql.Quote(old.Name));
                foreach (object[] tr in Rows("SELECT name FROM sqlite_master WHERE type = 'trigger' AND tbl_name = ?", tmp))
                    Run("DROP TRIGGER " + JetSql.Quote((string)tr[0]));
                Run("ALTER TABLE " + JetSql.Quote(tmp) + " RENAME TO " + JetSql.Quote(name));
                m.Name = name;
                m.Indexes.RemoveAll(ix => ix.Cols.Any(c => m.Col(c) == null));
                foreach (IndexModel ix in m.Indexes) CreateIndex(name, ix);
                // These rebuilt counter triggers also take MAX + 1, so they reuse deleted top
                // values just as the triggers made in CreateTable do, unlike Jet's AutoNumber.
                foreach (ColModel c in m.Cols.Where(c => c.Counter && c.Decl == "COUNTER"))
                    Run("CREATE TRIGGER " + JetSql.Quote(name + "~" + c.Name + "~counter") + " AFTER INSERT ON " + JetSql.Quote(name) +
                        " FOR EACH ROW WHEN NEW." + JetSql.Quote(c.Name) + " IS NULL BEGIN UPDATE " + JetSql.Quote(name) + " SET " + JetSql.Quote(c.Name) +
                        " = (SELECT IFNULL(MAX(" + JetSql.Quote(c.Name) + "), 0) + 1 FROM " + JetSql.Quote(name) + ") WHERE rowid = NEW.rowid; END");
                Run("RELEASE [jet~rebuild]");
                YesNo(name);
            }
            catch
            {
                m.Name = name;
                Run("ROLLBACK TO [jet~rebuild]");
                Run("RELEASE [jet~rebuild]");
                throw;
            }
        }

        /// <summary>Adds a column in place (a NOT NULL without default would refuse the rows already there).</summary>
        public void AddColumn(string table, ColModel c)
        {
            if (c.Counter) { TableModel m = Model(table); m.Cols.Add(c); Rebuild(m); return; }
            var add = new ColModel { Name = c.Name, Decl = c.Decl, Default = c.Default, NotNull = c.NotNull && c.Default != null };
            Run("ALTER TABLE " + JetSql.Quote(table) + " ADD COLUMN " + ColSql(add));
            YesNo(table);
        }

        /// <summary>Renames a table, with its indexes (whose stored names begin with the table's).</summary>
        public void RenameTable(string name, string newName)
        {
            TableModel m = Model(name);
            Run("ALTER TABLE " + JetSql.Quote(m.Name) + " RENAME TO " + JetSql.Quote(newName));
            foreach (IndexModel ix in m.Indexes)
            {
                Run("DROP INDEX " + JetSql.Quote(m.Name + "~" + ix.Name));
                CreateIndex(newName, ix);
            }
        }

        public void DropIndex(string table, string name) { DropIndex(Model(table), name); }

        public void DropTable(string name)
        {
            string alias;
            if (links.TryGetValue(name, out alias))
            {
                Run("DROP VIEW temp." + JetSql.Quote(name));
                links.Remove(name);
                Run("DETACH DATABASE [" + alias + "]");
                return;
            }
            if (!TableExists(name)) throw JetError.Make(3265, "Item not found in this collection.");
            Run("DROP TABLE " + JetSql.Quote(name));
        }

        /// <summary>A linked table: the table of another database file, read under a local name.</summary>
        public void Link(string name, string path, string remote)
        {
            string alias = AttachFile(path);
            // A link is a TEMP view, so it lasts only as long as this connection and is gone when
            // the file is opened again. SQLite also refuses INSERT, UPDATE and DELETE on a view
            // that has no INSTEAD OF triggers. A Jet link is stored in the database and writes
            // through to the other file.
            Run("CREATE TEMP VIEW " + JetSql.Quote(name) + " AS SELECT * FROM [" + alias + "]." + JetSql.Quote(remote));
            links[name] = alias;
        }

        // ---- stored queries ----------------------------------------------------------------

        void EnsureQueryTable()
        {
            if (!TableExists(QueryTable))
                Run("CREATE TABLE [" + QueryTable + "] ([Name] TEXT(255) PRIMARY KEY COLLATE NOCASE, [SQL] LONGTEXT)");
        }

        public List<KeyValuePair<string, string>> QueryDefs()
        {
            if (!TableExists(QueryTable)) return new List<KeyValuePair<string, string>>();
            return Rows("SELECT [Name], [SQL] FROM [" + QueryTable + "] ORDER BY rowid")
                .Select(r => new KeyValuePair<string, string>((string)r[0], Convert.ToString(r[1]))).ToList();
        }

        public void SaveQueryDef(string name, string sql, bool isNew)
        {
            EnsureQueryTable();
            if (isNew)
            {
                if (QueryDefs().Any(q => string.Equals(q.Key, name, StringComparison.OrdinalIgnoreCase)))
                    throw JetError.Make(3012, "Object '" + name + "' already exists.");
                Run("INSERT INTO [" + QueryTable + "] ([Name], [SQL]) VALUES (?, ?)", name, sql);
            }
            else Run("UPDATE [" + QueryTable + "] SET [SQL] = ? WHERE [Name] = ?", sql, name);
        }

        public void DeleteQueryDef(string name)
        {
            EnsureQueryTable();
            if (Run("DELETE FROM [" + QueryTable + "] WHERE [Name] = ?", name) == 0)
                throw JetError.Make(3265, "Item not found in this collection.");
        }

        /// <summary>The SQL of a stored query, or null.</summary>
        public string QuerySql(string name)
        {
            if (!TableExists(QueryTable)) return null;
            object r = Scalar("SELECT [SQL] FROM [" + QueryTable + "] WHERE [Name] = ?", name);
            return r == null || r is DBNull ? null : (string)r;
        }

        // ---- Jet DDL ------------------------------------------------------------------------

        void Ddl(List<Tok> all)
        {
            var t = all.Where(k => k.K != TK.Ws).ToList();
            int i = 1;
            Func<string, bool> word = w => i < t.Count && t[i].Is(w);
            if (t[0].Is("CREATE"))
            {
                bool unique = false;
                if (word("UNIQUE")) { unique = true; i++; }
                if (word("TABLE")) { i++; CreateTableDdl(t, i); return; }
                if (!word("INDEX")) throw JetError.Make(3290, "Syntax error in CREATE TABLE statement.");
                i++;
                string name = t[i++].S;
                i++;                                 // ON
                string table = t[i++].S;
                var ix = new IndexModel { Name = name, Unique = unique, Cols = NameList(t, ref i) };
                bool primary = false;
                for (; i < t.Count; i++) if (t[i].Is("PRIMARY")) primary = true;
                TableModel m = Model(table);
                if (primary) { ix.Primary = true; m.Pk = ix; Rebuild(m); }
                else CreateIndex(m.Name, ix);
                return;
            }
            if (t[0].Is("DROP"))
            {
                if (word("TABLE")) { DropTable(t[2].S); return; }
                if (word("INDEX"))
                {
                    string name = t[2].S;
                    TableModel m = Model(t[4].S);
                    DropIndex(m, name);
                    return;
                }
                throw JetError.Make(3295, "Syntax error in DROP TABLE or DROP INDEX.");
            }
            // ALTER TABLE t ...
            TableModel tm = Model(t[2].S);
            i = 3;
            if (word("ADD"))
            {
                i++;
                if (word("COLUMN")) { i++; AddColumn(tm.Name, ColumnDef(t, ref i)); return; }
                string cname = null;
                if (word("CONSTRAINT")) { cname = t[i + 1].S; i += 2; }
                if (word("PRIMARY"))
                {
                    i += 2;
                    var cols = NameList(t, ref i);
                    if (cname == null && i < t.Count) cname = t[i].S;
                    tm.Pk = new IndexModel { Name = cname ?? "PrimaryKey", Primary = true, Unique = true, Cols = cols };
                    Rebuild(tm);
                    return;
                }
                if (word("UNIQUE")) { i++; CreateIndex(tm.Name, new IndexModel { Name = cname ?? "Unique", Unique = true, Cols = NameList(t, ref i) }); return; }
                AddColumn(tm.Name, ColumnDef(t, ref i));
                return;
            }
            if (word("DROP"))
            {
                i++;
                if (word("CONSTRAINT")) { DropIndex(tm, t[i + 1].S); return; }
                if (word("COLUMN")) i++;
                for (; i < t.Count; i++)
                    if (t[i].K == TK.Brk || t[i].K == TK.Word)
                    {
                        ColModel c = tm.Col(t[i].S);
                        if (c == null) throw JetError.Make(3265, "Item not found in this collection: " + t[i].S);
                        tm.Cols.Remove(c);
                        if (tm.Pk != null && tm.Pk.Cols.Any(x => string.Equals(x, c.Name, StringComparison.OrdinalIgnoreCase))) tm.Pk = null;
                    }
                Rebuild(tm);
                return;
            }
            if (word("ALTER"))
            {
                i++;
                if (word("COLUMN")) i++;
                ColModel c = ColumnDef(t, ref i);
                ColModel old = tm.Col(c.Name);
                if (old == null) throw JetError.Make(3265, "Item not found in this collection: " + c.Name);
                tm.Cols[tm.Cols.IndexOf(old)] = c;
                Rebuild(tm);
                return;
            }
            throw JetError.Make(3293, "Syntax error in ALTER TABLE statement.");
        }

        void DropIndex(TableModel m, string name)
        {
            IndexModel ix = Index(m, name);
            if (ix == m.Pk) { m.Pk = null; Rebuild(m); }
            else Run("DROP INDEX " + JetSql.Quote(m.Name + "~" + ix.Name));
        }

        static List<string> NameList(List<Tok> t, ref int i)
        {
            var r = new List<string>();
            if (i >= t.Count || t[i].K != TK.LP) throw JetError.Make(3290, "Syntax error: field list expected.");
            for (i++; i < t.Count && t[i].K != TK.RP; i++)
                if ((t[i].K == TK.Brk || t[i].K == TK.Word) && !t[i].Is("ASC") && !t[i].Is("DESC")) r.Add(t[i].S);
            i++;
            return r;
        }

        // name type[(size)] [WITH COMP] [NOT NULL] [DEFAULT x] [PRIMARY KEY] [UNIQUE] [CONSTRAINT n ...]
        static ColModel ColumnDef(List<Tok> t, ref int i)
        {
            var c = new ColModel { Name = t[i++].S };
            string type = t[i++].S, size = null;
            if (i < t.Count && t[i].K == TK.LP)
            {
                size = t[i + 1].S;
                while (i < t.Count && t[i].K != TK.RP) i++;
                i++;
            }
            bool counter;
            c.Decl = JetTypes.Declare(type, size, out counter);
            c.Counter = counter;
            for (; i < t.Count && t[i].K != TK.Comma; i++)
            {
                if (t[i].Is("NOT")) { c.NotNull = true; i++; }
                else if (t[i].Is("AUTOINCREMENT") || t[i].Is("COUNTER") || t[i].Is("IDENTITY")) { c.Counter = true; c.Decl = "INTEGER"; }
                else if (t[i].Is("DEFAULT"))
                {
                    i++;
                    if (t[i].K == TK.Op && t[i].S == "-") { c.Default = "-" + t[i + 1].S; i++; }
                    else c.Default = JetSql.Emit(new List<Tok> { t[i] });
                }
                else if (t[i].K == TK.LP) { int d = 1; while (d > 0 && ++i < t.Count) d += t[i].K == TK.LP ? 1 : t[i].K == TK.RP ? -1 : 0; }
                else if (t[i].K == TK.RP) break;
            }
            if (c.Counter) c.NotNull = false;
            return c;
        }

        void CreateTableDdl(List<Tok> t, int i)
        {
            var m = new TableModel { Name = t[i++].S };
            if (TableExists(m.Name)) throw JetError.Make(3010, "Table '" + m.Name + "' already exists.");
            i++;                                         // (
            while (i < t.Count && t[i].K != TK.RP)
            {
                string cname = null;
                if (t[i].Is("CONSTRAINT")) { cname = t[i + 1].S; i += 2; }
                if (t[i].Is("PRIMARY"))
                {
                    i += 2;
                    m.Pk = new IndexModel { Name = cname ?? "PrimaryKey", Primary = true, Unique = true, Cols = NameList(t, ref i) };
                }
                else if (t[i].Is("UNIQUE"))
                {
                    i++;
                    m.Indexes.Add(new IndexModel { Name = cname ?? "Unique" + m.Indexes.Count, Unique = true, Cols = NameList(t, ref i) });
                }
                else if (t[i].Is("FOREIGN"))
                {
                    // A FOREIGN KEY clause is only stepped over, up to its closing comma or
                    // parenthesis, and no constraint is created. Jet enforces a relationship
                    // declared this way and refuses rows that break it.
                    int d = 0;
                    for (; i < t.Count; i++) { if (t[i].K == TK.LP) d++; else if (t[i].K == TK.RP) { if (d == 0) break; d--; } else if (d == 0 && t[i].K == TK.Comma) break; }
                }
                else
                {
                    int start = i;
                    ColModel c = ColumnDef(t, ref i);
                    m.Cols.Add(c);
                    // A column's own PRIMARY KEY or CONSTRAINT n PRIMARY KEY.
                    for (int k = start; k < i; k++)
                        if (t[k].Is("PRIMARY"))
                            m.Pk = new IndexModel { Name = k >= 2 && t[k - 2].Is("CONSTRAINT") ? t[k - 1].S : "PrimaryKey", Primary = true, Unique = true, Cols = new List<string> { c.Name } };
                        else if (t[k].Is("UNIQUE"))
                            m.Indexes.Add(new IndexModel { Name = c.Name + "Unique", Unique = true, Cols = new List<string> { c.Name } });
                }
                while (i < t.Count && t[i].K != TK.Comma && t[i].K != TK.RP) i++;
                if (i < t.Count && t[i].K == TK.Comma) i++;
            }
            CreateTable(m);
        }
    }
}
