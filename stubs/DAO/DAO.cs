// Stand-in for Microsoft DAO 3.6 (Data Access Objects, the Jet COM library): the members the
// program calls, working on SQLite files through the shared Jet engine (JetSql.cs, JetDb.cs).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using JetSqlite;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ADODB")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ADOX")]

namespace DAO
{
    public enum RecordsetTypeEnum { dbOpenTable = 1, dbOpenDynaset = 2, dbOpenSnapshot = 4, dbOpenForwardOnly = 8 }
    public enum RecordsetOptionEnum { dbReadOnly = 4, dbFailOnError = 128, dbForwardOnly = 256 }
    public enum LockTypeEnum { dbPessimistic = 2, dbOptimistic = 3 }
    public enum DataTypeEnum
    {
        dbBoolean = 1, dbByte = 2, dbInteger = 3, dbLong = 4, dbCurrency = 5, dbSingle = 6, dbDouble = 7, dbDate = 8,
        dbBinary = 9, dbText = 10, dbLongBinary = 11, dbMemo = 12, dbBigInt = 16, dbChar = 18
    }
    public enum EditModeEnum { dbEditNone = 0, dbEditInProgress = 1, dbEditAdd = 2 }
    public enum UpdateTypeEnum { dbUpdateRegular = 1 }
    public enum UpdateCriteriaEnum { dbCriteriaKey = 1, dbUpdateRegular = 1 }
    public enum DatabaseTypeEnum { dbVersion40 = 64 }
    public enum IdleEnum { dbRefreshCache = 8 }
    public enum ParameterDirectionEnum { dbParamInput = 1 }

    public static class LanguageConstants
    {
        public const string dbLangGeneral = ";LANGID=0x0409;CP=1252;COUNTRY=0";
    }

    internal static class Opt
    {
        public static int Int(object o, int dflt)
        {
            return o == null || o is System.Reflection.Missing ? dflt : Convert.ToInt32(o);
        }

        public static bool Given(object o) { return o != null && !(o is System.Reflection.Missing); }
    }

    /// <summary>DAO's _DBEngine interface, which DBEngine implements.</summary>
    public interface _DBEngine
    {
        Database OpenDatabase(string Name, [Optional] object Options, [Optional] object ReadOnly, [Optional] object Connect);
    }

    /// <summary>The engine as a creatable class (New DBEngineClass).</summary>
    public class DBEngineClass : DBEngine { }

    public class DBEngine : _DBEngine
    {
        public Database OpenDatabase(string Name, [Optional] object Options, [Optional] object ReadOnly, [Optional] object Connect)
        {
            // Options (exclusive use) and Connect are ignored here and only ReadOnly is honoured,
            // while DAO opens the file exclusively when Options is True.
            bool ro = Opt.Given(ReadOnly) && Convert.ToBoolean(ReadOnly);
            return new Database(JetDb.Open(Name, false, ro));
        }

        public Database CreateDatabase(string Name, string Locale, [Optional] object Option)
        {
            // Locale and Option are ignored here, so no collating order, version or encryption is
            // applied as DAO would from them.
            return new Database(JetDb.Open(Name, true, false));
        }

        /// <summary>Copies a closed database into a new, compacted file.</summary>
        public void CompactDatabase(string SrcName, string DstName, [Optional] object DstLocale, [Optional] object Options, [Optional] object SrcLocale)
        {
            string dst = JetDb.Resolve(DstName);
            if (File.Exists(dst)) throw JetError.Make(3204, "Database already exists.");
            // DstLocale, Options and SrcLocale are ignored; the copy is written by SQLite's VACUUM
            // INTO, so no version change or encryption asked for through DAO's options takes
            // place.
            using (JetDb db = JetDb.Open(SrcName, false, true))
                db.Run("VACUUM INTO ?", dst);
        }

        /// <summary>Jet's background work; SQLite has none to do.</summary>
        public void Idle([Optional] object Action) { }
    }

    public class Database
    {
        internal JetDb Db;
        readonly string name;

        internal Database(JetDb db) { Db = db; name = db.Name; }

        internal JetDb Open
        {
            get { if (Db == null) throw JetError.Make(3420, "Object invalid or no longer set."); return Db; }
        }

        public string Name { get { return name; } }

        public int RecordsAffected { get { return Open.RecordsAffected; } }

        public TableDefs TableDefs { get { return new TableDefs(this); } }

        public QueryDefs QueryDefs { get { return new QueryDefs(this); } }

        public void Close()
        {
            if (Db != null) { Db.Dispose(); Db = null; }
        }

        /// <summary>Runs an action query or DDL, given as SQL or as the name of a stored query.</summary>
        public void Execute(string Query, [Optional] object Options)
        {
            string sql = Open.QuerySql(Query.Trim()) ?? Query;
            SqlPlan plan = JetSql.Translate(sql, null, false);
            Open.Execute(plan, JetDb.Args(plan, p => { throw JetError.Make(3061, "Too few parameters. Expected " + plan.Params.Count + "."); }, null),
                (Opt.Int(Options, 0) & (int)RecordsetOptionEnum.dbFailOnError) != 0);
        }

        /// <summary>Opens a table (table-type by default), a stored query, or a SELECT statement.</summary>
        public Recordset OpenRecordset(string Name, [Optional] object Type, [Optional] object Options, [Optional] object LockEdit)
        {
            // LockEdit is ignored here: no pessimistic or optimistic locking is applied, whatever
            // the caller asks.
            int type = Opt.Int(Type, 0);
            int options = Opt.Int(Options, 0);
            string src = Name.Trim();
            if (Open.TableExists(src) && !Open.IsLink(src))
            {
                if (type == 0 || type == (int)RecordsetTypeEnum.dbOpenTable)
                    return Recordset.ForTable(this, src, (options & (int)RecordsetOptionEnum.dbReadOnly) != 0);
                src = "SELECT * FROM " + JetSql.Quote(src);
            }
            else if (Open.IsLink(src)) src = "SELECT * FROM " + JetSql.Quote(src);
            else src = Open.QuerySql(src) ?? src;
            return Recordset.ForQuery(this, Name, src, null, type, options);
        }

        public TableDef CreateTableDef([Optional] object Name, [Optional] object Attributes, [Optional] object SourceTableName, [Optional] object Connect)
        {
            var t = new TableDef(this, Opt.Given(Name) ? Convert.ToString(Name) : "", false);
            if (Opt.Given(SourceTableName)) t.SourceTableName = Convert.ToString(SourceTableName);
            if (Opt.Given(Connect)) t.Connect = Convert.ToString(Connect);
            return t;
        }

        /// <summary>A query; a named one is stored in the database, one without a name is temporary.</summary>
        public QueryDef CreateQueryDef([Optional] object Name, [Optional] object SQLText)
        {
            string n = Opt.Given(Name) ? Convert.ToString(Name) : "";
            string sql = Opt.Given(SQLText) ? Convert.ToString(SQLText) : "";
            if (n.Length > 0) Open.SaveQueryDef(n, sql, true);
            return new QueryDef(this, n, sql);
        }
    }

    public class TableDefs : IEnumerable
    {
        readonly Database db;
        List<string> names;

        internal TableDefs(Database db) { this.db = db; }

        List<string> Names { get { return names ?? (names = db.Open.TableNames()); } }

        public int Count { get { return Names.Count; } }

        public TableDef this[object Item]
        {
            get
            {
                if (Item is string)
                {
                    string n = Names.FirstOrDefault(x => string.Equals(x, (string)Item, StringComparison.OrdinalIgnoreCase));
                    if (n == null) throw JetError.Make(3265, "Item not found in this collection.");
                    return new TableDef(db, n, true);
                }
                int i = Convert.ToInt32(Item);
                if (i < 0 || i >= Names.Count) throw JetError.Make(3265, "Item not found in this collection.");
                return new TableDef(db, Names[i], true);
            }
        }

        public void Refresh() { names = null; }

        /// <summary>Creates the table (or the link) a new TableDef describes.</summary>
        public void Append(object Object)
        {
            ((TableDef)Object).Create(db);
            names = null;
        }

        public void Delete(string Name)
        {
            db.Open.DropTable(Name);
            names = null;
        }

        public IEnumerator GetEnumerator()
        {
            return Names.Select(n => new TableDef(db, n, true)).ToList().GetEnumerator();
        }
    }

    public class TableDef
    {
        Database db;
        bool stored;
        internal readonly List<Field> pending = new List<Field>();

        string name;

        internal TableDef(Database db, string name, bool stored)
        {
            this.db = db;
            this.name = name;
            this.stored = stored;
        }

        /// <summary>Setting the name of a stored table renames the table.</summary>
        public string Name
        {
            get { return name; }
            set
            {
                if (stored && !string.Equals(name, value, StringComparison.Ordinal)) db.Open.RenameTable(name, value);
                name = value;
            }
        }

        /// <summary>Tables made by the program carry no attribute flags.</summary>
        public int Attributes { get { return 0; } }
        /// <summary>
        /// Attributes above gives 0 even for a table linked through Connect, where DAO reports
        /// dbAttachedTable.
        /// </summary>
        public string Connect { get; set; }
        public string SourceTableName { get; set; }

        internal Database Db { get { if (db == null) throw JetError.Make(3219, "Invalid operation."); return db; } }
        internal bool Stored { get { return stored; } }

        /// <summary>
        /// This is the write time of the whole database file, so a change to any table moves it,
        /// whereas DAO gives the date this table's design last changed.
        /// </summary>
        public DateTime LastUpdated { get { return File.GetLastWriteTime(db.Open.FilePath); } }

        public Fields Fields { get { return new Fields(this); } }

        public Indexes Indexes { get { return new Indexes(this); } }

        public Field CreateField([Optional] object Name, [Optional] object Type, [Optional] object Size)
        {
            var f = new Field(null, -1) { defName = Opt.Given(Name) ? Convert.ToString(Name) : "" };
            if (Opt.Given(Type)) f.defType = Convert.ToInt32(Type);
            if (Opt.Given(Size)) f.defSize = Convert.ToInt32(Size);
            return f;
        }

        internal void Create(Database into)
        {
            db = into;
            if (stored) throw JetError.Make(3367, "Cannot append. An object with that name already exists in the collection.");
            if (!string.IsNullOrEmpty(Connect))
            {
                string path = Connect.Substring(Connect.IndexOf("DATABASE=", StringComparison.OrdinalIgnoreCase) + 9);
                db.Open.Link(Name, path, SourceTableName);
            }
            else
            {
                if (db.Open.TableExists(Name)) throw JetError.Make(3010, "Table '" + Name + "' already exists.");
                var m = new TableModel { Name = Name };
                foreach (Field f in pending) m.Cols.Add(f.Model());
                db.Open.CreateTable(m);
            }
            stored = true;
        }
    }

    /// <summary>A table definition made on its own (New TableDefClass), for TableDefs.Append.</summary>
    public class TableDefClass : TableDef
    {
        public TableDefClass() : base(null, "", false) { }
    }

    public class Indexes : IEnumerable
    {
        readonly List<Index> list = new List<Index>();
        readonly TableDef table;

        internal Indexes(TableDef t)
        {
            table = t;
            // A linked table shows no indexes here, while DAO lists those of the source table.
            if (!t.Stored || t.Db.Open.IsLink(t.Name)) return;
            TableModel m = t.Db.Open.Model(t.Name);
            if (m.Pk != null) list.Add(new Index(m.Pk));
            foreach (IndexModel ix in m.Indexes) list.Add(new Index(ix));
        }

        public int Count { get { return list.Count; } }

        public Index this[object Item]
        {
            get
            {
                Index r = Item is string ? list.FirstOrDefault(x => string.Equals(x.Name, (string)Item, StringComparison.OrdinalIgnoreCase))
                                         : list.ElementAtOrDefault(Convert.ToInt32(Item));
                if (r == null) throw JetError.Make(3265, "Item not found in this collection.");
                return r;
            }
        }

        /// <summary>
        /// Does nothing: the list is read once when the collection is built, so TableDef.Indexes
        /// must be read again to see changes, unlike DAO, whose Refresh re-reads it.
        /// </summary>
        public void Refresh() { }

        public void Delete(string Name)
        {
            table.Db.Open.DropIndex(table.Name, Name);
            list.Remove(this[Name]);
        }

        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }

    public class Index
    {
        readonly IndexModel m;
        internal Index(IndexModel m) { this.m = m; }
        public string Name { get { return m.Name; } }
        public bool Primary { get { return m.Primary; } }
        public bool Unique { get { return m.Unique; } }
    }

    public class QueryDefs : IEnumerable
    {
        readonly Database db;
        internal QueryDefs(Database db) { this.db = db; }

        List<KeyValuePair<string, string>> All { get { return db.Open.QueryDefs(); } }

        public int Count { get { return All.Count; } }

        public QueryDef this[object Item]
        {
            get
            {
                var all = All;
                int i = Item is string ? all.FindIndex(q => string.Equals(q.Key, (string)Item, StringComparison.OrdinalIgnoreCase)) : Convert.ToInt32(Item);
                if (i < 0 || i >= all.Count) throw JetError.Make(3265, "Item not found in this collection.");
                return new QueryDef(db, all[i].Key, all[i].Value);
            }
        }

        public void Delete(string Name) { db.Open.DeleteQueryDef(Name); }

        public void Refresh() { }

        public IEnumerator GetEnumerator() { return All.Select(q => new QueryDef(db, q.Key, q.Value)).ToList().GetEnumerator(); }
    }

    public class QueryDef
    {
        readonly Database db;
        readonly string name;
        string sql;
        readonly Parameters parameters;

        internal QueryDef(Database db, string name, string sql)
        {
            this.db = db;
            this.name = name;
            this.sql = sql;
            SqlPlan p = JetSql.Translate(sql, null, false);
            parameters = new Parameters(p.Declared, p.DeclaredTypes);
        }

        public string Name { get { return name; } }

        public string SQL
        {
            get { return sql; }
            set
            {
                sql = value;
                if (name.Length > 0) db.Open.SaveQueryDef(name, sql, false);
            }
        }

        public Parameters Parameters { get { return parameters; } }

        SqlPlan Plan() { return JetSql.Translate(sql, parameters.Names, false); }

        public void Execute([Optional] object Options)
        {
            SqlPlan plan = Plan();
            db.Open.Execute(plan, JetDb.Args(plan, parameters.ValueOf, null), (Opt.Int(Options, 0) & (int)RecordsetOptionEnum.dbFailOnError) != 0);
        }

        public Recordset OpenRecordset([Optional] object Type, [Optional] object Options, [Optional] object LockEdit)
        {
            return Recordset.ForQuery(db, name.Length > 0 ? name : sql, sql, parameters, Opt.Int(Type, 0), Opt.Int(Options, 0));
        }

        public void Close() { }
    }

    public class Parameters : IEnumerable
    {
        readonly List<Parameter> list = new List<Parameter>();

        internal Parameters(List<string> declared, List<string> types)
        {
            for (int i = 0; i < declared.Count; i++) list.Add(new Parameter(declared[i], types[i]));
        }

        internal IEnumerable<string> Names { get { return list.Select(p => p.Name); } }

        internal object ValueOf(string name)
        {
            Parameter p = list.FirstOrDefault(x => string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
            if (p == null || !p.set) throw JetError.Make(3061, "Too few parameters. Expected " + list.Count + ".");
            // Jet converts text given to a Date parameter, as the callers' US-format dates.
            if (p.Value is string && p.Type == (short)DataTypeEnum.dbDate) return DateTime.Parse((string)p.Value, CultureInfo.InvariantCulture);
            return p.Value;
        }

        public int Count { get { return list.Count; } }

        /// <summary>A declared parameter, or one the SQL uses without declaring it (Jet asks for such names too).</summary>
        public Parameter this[object Item]
        {
            get
            {
                if (!(Item is string)) return list[Convert.ToInt32(Item)];
                Parameter p = list.FirstOrDefault(x => string.Equals(x.Name, (string)Item, StringComparison.OrdinalIgnoreCase));
                // An unknown name is added as a new parameter, even one the SQL never uses,
                // whereas DAO fails with "Item not found in this collection" for a name that is
                // not a parameter of the query.
                if (p == null) list.Add(p = new Parameter((string)Item, ""));
                return p;
            }
        }

        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }

    public class Parameter
    {
        object value = DBNull.Value;
        internal bool set;
        readonly string type;
        internal Parameter(string name, string type) { Name = name; this.type = type; }
        public string Name { get; private set; }

        /// <summary>The DAO type of the declared parameter (text when undeclared).</summary>
        public short Type
        {
            get
            {
                bool counter;
                try { return (short)JetTypes.DaoType(JetTypes.Declare(type, null, out counter), null); }
                catch (COMException) { return JetTypes.Text; }
            }
        }

        public ParameterDirectionEnum Direction { get { return ParameterDirectionEnum.dbParamInput; } }
        public object Value
        {
            get { return value; }
            set { this.value = value; set = true; }
        }
    }

    /// <summary>The fields of a recordset, or of a table's definition.</summary>
    public class Fields : IEnumerable
    {
        readonly List<Field> list;
        readonly TableDef table;

        internal Fields(List<Field> list) { this.list = list; }

        internal Fields(TableDef t)
        {
            table = t;
            // A linked table gets an empty list here, whereas DAO lists the source table's fields.
            if (!t.Stored) list = t.pending;
            else if (t.Db.Open.IsLink(t.Name)) list = new List<Field>();
            else list = t.Db.Open.Model(t.Name).Cols.Select(c => Field.Defined(c)).ToList();
        }

        public int Count { get { return list.Count; } }

        public Field this[object Item]
        {
            get
            {
                if (Item is string)
                {
                    string n = ((string)Item).Trim();
                    if (n.StartsWith("[") && n.EndsWith("]")) n = n.Substring(1, n.Length - 2);
                    Field f = list.FirstOrDefault(x => string.Equals(x.Name, n, StringComparison.OrdinalIgnoreCase));
                    if (f == null) throw JetError.Make(3265, "Item not found in this collection: " + n);
                    return f;
                }
                int i = Convert.ToInt32(Item);
                if (i < 0 || i >= list.Count) throw JetError.Make(3265, "Item not found in this collection.");
                return list[i];
            }
        }

        /// <summary>Adds a field to a new table definition, or as a new column to a stored table.</summary>
        public void Append(object Object)
        {
            var f = (Field)Object;
            if (table == null) throw JetError.Make(3219, "Invalid operation.");
            if (table.Stored) table.Db.Open.AddColumn(table.Name, f.Model());
            list.Add(f);
        }

        /// <summary>Removes a column from a stored table.</summary>
        public void Delete(string Name)
        {
            if (table == null) throw JetError.Make(3219, "Invalid operation.");
            if (!table.Stored) { list.Remove(this[Name]); return; }
            TableModel m = table.Db.Open.Model(table.Name);
            ColModel c = m.Col(Name);
            if (c == null) throw JetError.Make(3265, "Item not found in this collection: " + Name);
            m.Cols.Remove(c);
            // A column in the primary key is deleted here, and the key is dropped with it; Jet
            // instead refuses to delete a field that is part of an index.
            if (m.Pk != null && m.Pk.Cols.Contains(c.Name, StringComparer.OrdinalIgnoreCase)) m.Pk = null;
            table.Db.Open.Rebuild(m);
            list.Remove(this[Name]);
        }

        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }

    /// <summary>DAO's _Field interface, which Field implements.</summary>
    public interface _Field
    {
        object Value { get; set; }
    }

    /// <summary>
    /// A field of a recordset (its value in the current record) or of a table definition.
    /// As a query parameter or Seek key it stands for its value.
    /// </summary>
    public class Field : _Field, IJetValue
    {
        readonly Recordset rs;
        readonly int ix;
        internal string defName;
        internal int defType = JetTypes.Text;
        internal int defSize;
        internal ColModel col;
        bool required, allowZero = true;
        object dflt;
        Properties props;

        internal Field(Recordset rs, int ix) { this.rs = rs; this.ix = ix; }

        internal static Field Defined(ColModel c)
        {
            return new Field(null, -1)
            {
                col = c, defName = c.Name, defType = JetTypes.DaoType(c.Decl, null), defSize = JetTypes.Size(c.Decl),
                required = c.NotNull, dflt = c.Default
            };
        }

        internal ColModel Model()
        {
            return col ?? new ColModel
            {
                Name = defName, Decl = JetTypes.Declare(defType, defSize), NotNull = required,
                Default = dflt == null || dflt is DBNull || (dflt is string && ((string)dflt).Length == 0) ? null : JetSql.Translate("SELECT " + DefaultSql(dflt, defType), null, false).Sql.Substring(7)
            };
        }

        static string DefaultSql(object v, int type)
        {
            DateTime d;
            if (type == JetTypes.Date && v is string && DateTime.TryParse((string)v, new CultureInfo("en-US"), DateTimeStyles.None, out d)) v = d;
            if (v is bool) return (bool)v ? "True" : "False";
            if (v is DateTime) return "#" + ((DateTime)v).ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) + "#";
            if (v is string) { string s = (string)v; return s.StartsWith("\"") || s.StartsWith("'") || s.StartsWith("#") ? s : s.Length > 0 && (char.IsDigit(s[0]) || s[0] == '-') && !s.Contains("/") ? s : "'" + s.Replace("'", "''") + "'"; }
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        public string Name
        {
            get { return rs != null ? rs.names[ix] : defName; }
            set { defName = value; }
        }

        public short Type
        {
            get { return (short)(rs != null ? rs.types[ix] : defType); }
            set { defType = value; }
        }

        public int Size
        {
            get { return rs != null ? JetTypes.Size(rs.decls[ix]) : defSize; }
            set { defSize = value; }
        }

        public bool Required { get { return required; } set { required = value; } }

        /// <summary>
        /// Kept on this object only. Model does not pass it to the column, so a zero-length string
        /// is never refused. It also starts True here and for stored fields, while DAO starts a new
        /// field's AllowZeroLength at False.
        /// </summary>
        public bool AllowZeroLength { get { return allowZero; } set { allowZero = value; } }

        public object DefaultValue { get { return dflt ?? ""; } set { dflt = value; } }

        public object Value
        {
            get { return rs != null ? rs.Get(ix) : DBNull.Value; }
            set { if (rs == null) throw JetError.Make(3219, "Invalid operation."); rs.Set(ix, value); }
        }

        object IJetValue.JetValue { get { return Value; } }

        /// <summary>The size of a long binary or memo value.</summary>
        public int FieldSize()
        {
            object v = Value;
            if (v is byte[]) return ((byte[])v).Length;
            if (v is string) return ((string)v).Length;
            return 0;
        }

        public object GetChunk(int Offset, int Bytes)
        {
            object v = Value;
            if (v is DBNull) return DBNull.Value;
            byte[] b = v is byte[] ? (byte[])v : System.Text.Encoding.Unicode.GetBytes(Convert.ToString(v));
            int n = Math.Max(0, Math.Min(Bytes, b.Length - Offset));
            var r = new byte[n];
            Array.Copy(b, Offset, r, 0, n);
            return r;
        }

        /// <summary>The first chunk after Edit or AddNew replaces the value, later ones add to it.</summary>
        public void AppendChunk(object Val)
        {
            if (rs == null) throw JetError.Make(3219, "Invalid operation.");
            rs.Append(ix, (byte[])Val);
        }

        /// <summary>
        /// Holds only properties appended to this Field object. DAO's collection also lists
        /// built-in ones such as Name and Type and stores appended ones in the database. Here they
        /// are lost once TableDef.Fields builds fresh Field objects.
        /// </summary>
        public Properties Properties { get { return props ?? (props = new Properties()); } }

        public Property CreateProperty([Optional] object Name, [Optional] object Type, [Optional] object Value, [Optional] object DDL)
        {
            // Type and DDL are ignored; the property keeps only a name and a value.
            return new Property { Name = Opt.Given(Name) ? Convert.ToString(Name) : "", Value = Opt.Given(Value) ? Value : null };
        }
    }

    public class Properties : IEnumerable
    {
        readonly List<Property> list = new List<Property>();

        public int Count { get { return list.Count; } }

        public Property this[object Item]
        {
            get
            {
                Property p = Item is string ? list.FirstOrDefault(x => string.Equals(x.Name, (string)Item, StringComparison.OrdinalIgnoreCase))
                                            : list.ElementAtOrDefault(Convert.ToInt32(Item));
                if (p == null) throw JetError.Make(3270, "Property not found.");
                return p;
            }
        }

        public void Append(object Object) { list.Add((Property)Object); }

        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }

    public class Property
    {
        public string Name { get; set; }
        public object Value { get; set; }
    }

    /// <summary>
    /// A set of records. A table-type recordset reads its table live, in the order of its Index, and
    /// Seek looks keys up in the file; a dynaset or snapshot holds the rows its query returned.
    /// Rows of one table can be edited, added and deleted; the changes go to the file at once.
    /// </summary>
    public class Recordset
    {
        readonly Database db;
        readonly string name;
        readonly string source;          // SELECT for a dynaset; null for a table-type recordset
        readonly Parameters parameters;
        readonly bool readOnly;
        string table;                    // the table rows are written back to, or null
        internal string[] names, decls;
        internal int[] types;
        List<object[]> rows;             // dynaset rows (a table-type recordset keeps only the current row)
        List<long> ids;                  // their row ids (all rows of a table-type recordset, in index order)
        IndexModel index;
        int pos;                         // position in ids/rows; -1 before the first, Count after the last
        bool posKnown = true, deleted;
        object[] cur;
        long curId;
        EditModeEnum mode;
        object[] buf;
        bool[] dirty, chunked;
        Fields fields;
        bool closed, ansi92;

        Recordset(Database db, string name, string source, Parameters parameters, bool readOnly)
        {
            this.db = db;
            this.name = name;
            this.source = source;
            this.parameters = parameters;
            this.readOnly = readOnly;
        }

        internal static Recordset ForTable(Database db, string table, bool readOnly)
        {
            var rs = new Recordset(db, table, null, null, readOnly);
            TableModel m = db.Open.Model(table);
            rs.table = m.Name;
            rs.Columns(m.Cols.Select(c => c.Name).ToArray(), m.Cols.Select(c => c.Decl).ToArray(), null);
            rs.First();
            return rs;
        }

        internal static Recordset ForQuery(Database db, string name, string sql, Parameters parameters, int type, int options, bool ansi92 = false)
        {
            // A forward-only recordset is only made read-only here. All its rows are held, so
            // MovePrevious still works, which DAO does not allow on a forward-only recordset.
            bool ro = (options & (int)RecordsetOptionEnum.dbReadOnly) != 0 || type == (int)RecordsetTypeEnum.dbOpenSnapshot || type == (int)RecordsetTypeEnum.dbOpenForwardOnly;
            var rs = new Recordset(db, name, sql, parameters, ro) { ansi92 = ansi92 };
            rs.Requery();
            return rs;
        }

        void Columns(string[] n, string[] d, List<object[]> sample)
        {
            names = n;
            decls = d;
            types = new int[n.Length];
            for (int i = 0; i < n.Length; i++)
                types[i] = JetTypes.DaoType(d[i], sample != null && sample.Count > 0 ? sample[0][i] : null);
            var list = new List<Field>();
            for (int i = 0; i < n.Length; i++) list.Add(new Field(this, i));
            fields = new Fields(list);
        }

        JetDb Db
        {
            get { if (closed) throw JetError.Make(3420, "Object invalid or no longer set."); return db.Open; }
        }

        string Order { get { return index == null ? "rowid" : string.Join(", ", index.Cols.Select(JetSql.Quote)) + ", rowid"; } }

        void LoadOrder()
        {
            ids = Db.Rows("SELECT rowid FROM " + JetSql.Quote(table) + " ORDER BY " + Order).Select(r => Convert.ToInt64(r[0])).ToList();
        }

        /// <summary>A table-type recordset goes to its first record; the row ids in index order are read when a move needs them.</summary>
        void First()
        {
            ids = null;
            deleted = false;
            object id = Db.Scalar("SELECT rowid FROM " + JetSql.Quote(table) + " ORDER BY " + Order + " LIMIT 1");
            cur = null;
            if (id != null) { curId = Convert.ToInt64(id); cur = FetchRow(curId); }
            posKnown = false;
        }

        int Count { get { return ids != null && source == null ? ids.Count : rows.Count; } }

        /// <summary>Makes record p current (p may be -1 or Count: no current record).</summary>
        void Go(int p)
        {
            deleted = false;
            posKnown = true;
            pos = Math.Max(-1, Math.Min(p, Count));
            cur = null;
            if (pos < 0 || pos >= Count) return;
            if (source != null) { cur = rows[pos]; curId = ids == null ? 0 : ids[pos]; return; }
            curId = ids[pos];
            cur = FetchRow(curId);
            if (cur == null) { ids.RemoveAt(pos); Go(p); }
        }

        object[] FetchRow(long id)
        {
            using (var c = Db.Command("SELECT * FROM " + JetSql.Quote(table) + " WHERE rowid = ?", new object[] { id }))
            using (var rd = c.ExecuteReader())
            {
                if (!rd.Read()) return null;
                var row = new object[names.Length];
                for (int i = 0; i < row.Length; i++) row[i] = JetDb.Value(rd, i, decls[i]);
                return row;
            }
        }

        /// <summary>After a Seek the position in the index order is found when a Move needs it.</summary>
        void FindPos()
        {
            if (posKnown) return;
            if (ids == null) LoadOrder();
            int p = cur == null ? ids.Count : ids.IndexOf(curId);
            if (p < 0) { LoadOrder(); p = ids.IndexOf(curId); }
            pos = p < 0 ? ids.Count : p;
            posKnown = true;
        }

        public string Name { get { return name; } }

        public Fields Fields { get { if (closed) throw JetError.Make(3420, "Object invalid or no longer set."); return fields; } }

        /// <summary>rs("name") is rs.Fields("name").</summary>
        public Field this[object Item] { get { return Fields[Item]; } }

        public bool EOF
        {
            get
            {
                if (!posKnown && !deleted) return cur == null;
                FindPos();
                return !deleted && (Count == 0 || pos >= Count);
            }
        }

        public bool BOF
        {
            get
            {
                if (!posKnown && !deleted) return cur == null;
                FindPos();
                return Count == 0 || pos < 0;
            }
        }

        public bool NoMatch { get; private set; }

        public EditModeEnum EditMode { get { return mode; } }

        public int RecordCount
        {
            get
            {
                if (source == null) return Convert.ToInt32(Db.Scalar("SELECT count(*) FROM " + JetSql.Quote(table)));
                // A dynaset or snapshot reports all its rows at once here, since Requery reads
                // them all; DAO counts only the records reached so far until MoveLast.
                return rows.Count;
            }
        }

        public string Index
        {
            get { return index == null ? "" : index.Name; }
            set
            {
                if (source != null) throw JetError.Make(3251, "Operation is not supported for this type of object.");
                index = Db.Index(Db.Model(table), value);
                First();
            }
        }

        void NeedCurrent()
        {
            if (deleted || cur == null) throw JetError.Make(3021, "No current record.");
        }

        public void MoveNext()
        {
            FindPos();
            if (deleted) { Go(pos); return; }
            if (Count == 0 || pos >= Count) throw JetError.Make(3021, "No current record.");
            Go(pos + 1);
        }

        public void MovePrevious()
        {
            FindPos();
            if (Count == 0 || pos < 0) throw JetError.Make(3021, "No current record.");
            Go(pos - 1);
        }

        public void MoveFirst()
        {
            if (source == null) LoadOrder();
            if (Count == 0) throw JetError.Make(3021, "No current record.");
            Go(0);
        }

        public void MoveLast([Optional] object Options)
        {
            if (source == null) LoadOrder();
            if (Count == 0) throw JetError.Make(3021, "No current record.");
            Go(Count - 1);
        }

        /// <summary>Runs the query again (a table-type recordset re-reads its table).</summary>
        public void Requery([Optional] object NewQueryDef)
        {
            // NewQueryDef is ignored; the recordset reruns its own SQL with the parameters'
            // current values.
            mode = EditModeEnum.dbEditNone;
            if (source == null) { First(); return; }
            SqlPlan plan = JetSql.Translate(source, parameters == null ? null : parameters.Names, ansi92);
            QueryResult q = Db.Query(plan, JetDb.Args(plan, parameters == null ? (Func<string, object>)(p => { throw JetError.Make(3061, "Too few parameters. Expected " + plan.Params.Count + "."); }) : parameters.ValueOf, null));
            rows = q.Rows;
            ids = q.RowIds;
            table = readOnly ? null : q.Table;
            Columns(q.Names, q.Decls, q.Rows);
            Go(0);
        }

        /// <summary>Looks a key up in the current index: "=", "&gt;=", "&gt;", "&lt;=" or "&lt;"; omitted keys match anything.</summary>
        public void Seek(string Comparison, object Key1, [Optional] object Key2, [Optional] object Key3, [Optional] object Key4,
            [Optional] object Key5, [Optional] object Key6, [Optional] object Key7, [Optional] object Key8, [Optional] object Key9,
            [Optional] object Key10, [Optional] object Key11, [Optional] object Key12, [Optional] object Key13)
        {
            if (source != null || index == null) throw JetError.Make(3019, "Operation invalid without a current index.");
            object[] keys = { Key1, Key2, Key3, Key4, Key5, Key6, Key7, Key8, Key9, Key10, Key11, Key12, Key13 };
            string op = Comparison.Trim();
            var cols = new List<string>();
            var args = new List<object>();
            for (int i = 0; i < index.Cols.Count; i++)
            {
                if (keys[i] is System.Reflection.Missing) continue;
                cols.Add(JetSql.Quote(index.Cols[i]));
                args.Add(keys[i]);
            }
            string where;
            if (op == "=") where = string.Join(" AND ", cols.Select(c => c + " = ?"));
            else where = "(" + string.Join(", ", cols) + ") " + op + " (" + string.Join(", ", cols.Select(c => "?")) + ")";
            string dir = op.StartsWith("<") ? " DESC" : "";
            string order = string.Join(", ", index.Cols.Select(c => JetSql.Quote(c) + dir)) + ", rowid" + dir;
            object id = Db.Scalar("SELECT rowid FROM " + JetSql.Quote(table) + (cols.Count > 0 ? " WHERE " + where : "") + " ORDER BY " + order + " LIMIT 1", args.ToArray());
            NoMatch = id == null;
            if (NoMatch) return;
            curId = Convert.ToInt64(id);
            cur = FetchRow(curId);
            deleted = false;
            posKnown = false;
        }

        /// <summary>Moves to the first record that meets a Jet criteria expression.</summary>
        public void FindFirst(string Criteria)
        {
            SqlPlan plan = JetSql.Translate("SELECT 1 WHERE " + Criteria, null, ansi92);
            string expr = plan.Sql.Substring("SELECT 1 WHERE ".Length);
            if (table != null && ids != null)
            {
                var hit = new HashSet<long>(Db.Rows("SELECT rowid FROM " + JetSql.Quote(table) + " WHERE " + expr).Select(r => Convert.ToInt64(r[0])));
                int p = ids.FindIndex(id => hit.Contains(id));
                NoMatch = p < 0;
                if (!NoMatch) Go(p);
                return;
            }
            string row = "SELECT " + string.Join(", ", names.Select(n => "? AS " + JetSql.Quote(n)));
            for (int p = 0; p < rows.Count; p++)
                if (Db.Scalar("SELECT 1 FROM (" + row + ") WHERE " + expr, rows[p]) != null) { NoMatch = false; Go(p); return; }
            NoMatch = true;
        }

        // ---- editing ----------------------------------------------------------------------

        internal object Get(int i)
        {
            if (mode != EditModeEnum.dbEditNone) return buf[i];
            NeedCurrent();
            return cur[i];
        }

        internal void Set(int i, object v)
        {
            if (mode == EditModeEnum.dbEditNone) throw JetError.Make(3020, "Update or CancelUpdate without AddNew or Edit.");
            buf[i] = JetTypes.Coerce(v, types[i]);
            dirty[i] = true;
        }

        internal void Append(int i, byte[] data)
        {
            if (mode == EditModeEnum.dbEditNone) throw JetError.Make(3020, "Update or CancelUpdate without AddNew or Edit.");
            byte[] old = chunked[i] && buf[i] is byte[] ? (byte[])buf[i] : new byte[0];
            var b = new byte[old.Length + data.Length];
            old.CopyTo(b, 0);
            data.CopyTo(b, old.Length);
            buf[i] = b;
            dirty[i] = chunked[i] = true;
        }

        void Writable()
        {
            if (readOnly || table == null) throw JetError.Make(3027, "Cannot update. Database or object is read-only.");
        }

        void Begin(EditModeEnum m, object[] start)
        {
            mode = m;
            buf = start;
            dirty = new bool[names.Length];
            chunked = new bool[names.Length];
        }

        public void AddNew()
        {
            Writable();
            Begin(EditModeEnum.dbEditAdd, Enumerable.Repeat((object)DBNull.Value, names.Length).ToArray());
        }

        public void Edit()
        {
            Writable();
            FindPos();
            NeedCurrent();
            Begin(EditModeEnum.dbEditInProgress, (object[])cur.Clone());
        }

        /// <summary>Writes the record being added or edited to the file.</summary>
        public void Update([Optional] object UpdateType, [Optional] object Force)
        {
            if (mode == EditModeEnum.dbEditNone) throw JetError.Make(3020, "Update or CancelUpdate without AddNew or Edit.");
            var set = Enumerable.Range(0, names.Length).Where(i => dirty[i]).ToList();
            var args = set.Select(i => buf[i]).ToList();
            string t = JetSql.Quote(table);
            if (mode == EditModeEnum.dbEditAdd)
            {
                Db.Run(set.Count == 0 ? "INSERT INTO " + t + " DEFAULT VALUES"
                    : "INSERT INTO " + t + " (" + string.Join(", ", set.Select(i => JetSql.Quote(names[i]))) + ") VALUES (" + string.Join(", ", set.Select(i => "?")) + ")", args.ToArray());
                long id = Convert.ToInt64(Db.Scalar("SELECT last_insert_rowid()"));
                object[] row = FetchOf(id);
                if (source != null) { rows.Add(row); ids.Add(id); }
                else { ids = null; posKnown = false; }
            }
            else if (set.Count > 0)
            {
                args.Add(curId);
                Db.Run("UPDATE " + t + " SET " + string.Join(", ", set.Select(i => JetSql.Quote(names[i]) + " = ?")) + " WHERE rowid = ?", args.ToArray());
                cur = FetchOf(curId);
                if (source != null) rows[pos] = cur;
            }
            mode = EditModeEnum.dbEditNone;
            buf = null;
        }

        // A written row as this recordset shows it (its own columns, in its order).
        object[] FetchOf(long id)
        {
            if (source == null) return FetchRow(id);
            var all = Db.Rows("SELECT * FROM " + JetSql.Quote(table) + " WHERE rowid = ?", id);
            TableModel m = Db.Model(table);
            var row = new object[names.Length];
            for (int i = 0; i < names.Length; i++)
            {
                int c = m.Cols.FindIndex(x => string.Equals(x.Name, names[i], StringComparison.OrdinalIgnoreCase));
                row[i] = c < 0 || all.Count == 0 ? DBNull.Value : all[0][c];
            }
            return row;
        }

        public void CancelUpdate() { mode = EditModeEnum.dbEditNone; buf = null; }

        public void Delete()
        {
            Writable();
            FindPos();
            NeedCurrent();
            Db.Run("DELETE FROM " + JetSql.Quote(table) + " WHERE rowid = ?", curId);
            if (source != null) rows.RemoveAt(pos);
            ids.RemoveAt(pos);
            cur = null;
            deleted = true;
        }

        public void Close()
        {
            closed = true;
            rows = null;
            cur = null;
        }
    }
}
