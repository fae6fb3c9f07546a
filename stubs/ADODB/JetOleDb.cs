// Stand-in for System.Data.OleDb with the Jet 4.0 OLE DB provider ("Provider=Microsoft.Jet.OLEDB.4.0;
// Data Source=file"): classes of the same names that reach the same SQLite file through the Jet
// engine of the DAO stand-in. Jet OLE DB binds parameters by position (? or @name) and uses ANSI-92
// wildcards; its SQL is translated like DAO's.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using JetSqlite;
using Mono.Data.Sqlite;

namespace OleDb
{
    public enum OleDbType
    {
        SmallInt = 2, Integer = 3, Single = 4, Double = 5, Currency = 6, Date = 7, BSTR = 8, Boolean = 11,
        TinyInt = 16, UnsignedTinyInt = 17, UnsignedInt = 19, BigInt = 20, UnsignedBigInt = 21, Guid = 72,
        Binary = 128, Char = 129, WChar = 130, Numeric = 131, VarChar = 200, VarWChar = 202
    }

    public static class OleDbSchemaGuid
    {
        public static readonly Guid Tables = new Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d");
        public static readonly Guid Columns = new Guid("c8b52214-5cf3-11ce-ade5-00aa0044773d");
        public static readonly Guid Primary_Keys = new Guid("c8b5222c-5cf3-11ce-ade5-00aa0044773d");
    }

    public sealed class OleDbError
    {
        internal OleDbError(string message, int native) { Message = message; NativeError = native; }
        public string Message { get; private set; }
        public int NativeError { get; private set; }
        /// <summary>
        /// Source and SQLState are the same for every error here; in System.Data.OleDb they are
        /// taken from the provider's error record.
        /// </summary>
        public string Source { get { return "Microsoft JET Database Engine"; } }
        public string SQLState { get { return "3000"; } }
    }

    public sealed class OleDbErrorCollection : IEnumerable
    {
        readonly List<OleDbError> list = new List<OleDbError>();
        /// <summary>
        /// The collection always holds just the one error it is built with, where System.Data.OleDb
        /// can report several error records for one failure.
        /// </summary>
        internal OleDbErrorCollection(OleDbError e) { list.Add(e); }
        public int Count { get { return list.Count; } }
        public OleDbError this[int index] { get { return list[index]; } }
        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }

    /// <summary>A Jet error; NativeError holds the Jet error number.</summary>
    public sealed class OleDbException : ExternalException
    {
        internal OleDbException(string message, int jetCode) : base(message, unchecked((int)0x80004005))
        {
            Errors = new OleDbErrorCollection(new OleDbError(message, jetCode));
        }

        public OleDbErrorCollection Errors { get; private set; }

        internal static Exception Wrap(Exception ex, string sql)
        {
            var se = ex as SqliteException;
            if (se != null) ex = JetError.From(se, sql);
            var ce = ex as COMException;
            // Any exception that fails this test is returned unchanged, so callers can receive
            // something other than an OleDbException, where System.Data.OleDb raises provider
            // errors as OleDbException.
            if (ce != null && (ce.ErrorCode & 0xFFFF0000) == 0x800A0000) return new OleDbException(ce.Message, ce.ErrorCode & 0xFFFF);
            return ex;
        }
    }

    public sealed class OleDbConnection : DbConnection
    {
        string cs = "";
        internal JetDb Db;

        public OleDbConnection() { }
        public OleDbConnection(string connectionString) { cs = connectionString ?? ""; }

        public override string ConnectionString { get { return cs; } set { cs = value ?? ""; } }

        public override string DataSource
        {
            get { Match m = Regex.Match(cs, @"Data Source\s*=\s*""?([^;""]*)", RegexOptions.IgnoreCase); return m.Success ? m.Groups[1].Value.Trim() : ""; }
        }

        public string Provider
        {
            get { Match m = Regex.Match(cs, @"Provider\s*=\s*""?([^;""]*)", RegexOptions.IgnoreCase); return m.Success ? m.Groups[1].Value.Trim() : ""; }
        }

        public override string Database { get { return ""; } }
        public override string ServerVersion { get { return "04.00.0000"; } }
        public override ConnectionState State { get { return Db == null ? ConnectionState.Closed : ConnectionState.Open; } }

        public override void Open()
        {
            if (Db != null) throw new InvalidOperationException("The connection is already open.");
            // Only a SQLOLEDB provider is refused; every other Provider value is ignored and Data
            // Source is opened as a Jet file, whereas System.Data.OleDb loads whichever provider
            // is named.
            if (Regex.IsMatch(cs, @"Provider\s*=\s*""?SQLOLEDB", RegexOptions.IgnoreCase))
                throw new OleDbException("Only Jet databases are available here.", 3000);
            try { Db = JetDb.Open(DataSource, false, false); }
            catch (Exception ex) { throw OleDbException.Wrap(ex, null); }
        }

        public override void Close()
        {
            if (Db != null) { Db.Dispose(); Db = null; }
        }

        // As the real provider's, Dispose closes the connection (DbConnection's own Dispose does not).
        protected override void Dispose(bool disposing)
        {
            if (disposing) Close();
            base.Dispose(disposing);
        }

        internal JetDb Jet { get { if (Db == null) throw new InvalidOperationException("The connection is not open."); return Db; } }

        public override void ChangeDatabase(string databaseName) { throw new NotSupportedException(); }

        public new OleDbTransaction BeginTransaction() { return (OleDbTransaction)BeginDbTransaction(IsolationLevel.ReadCommitted); }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            // The isolation level is ignored; the transaction is a plain BEGIN on the connection's
            // Jet database.
            Jet.Run("BEGIN");
            return new OleDbTransaction(this);
        }

        public new OleDbCommand CreateCommand() { return new OleDbCommand(null, this); }
        protected override DbCommand CreateDbCommand() { return CreateCommand(); }

        /// <summary>Tables (TABLE_NAME, TABLE_TYPE), Columns (COLUMN_NAME, DATA_TYPE, IS_NULLABLE, ...) or Primary_Keys of the database.</summary>
        public DataTable GetOleDbSchemaTable(Guid schema, object[] restrictions)
        {
            Func<int, string> r = i => restrictions != null && i < restrictions.Length && restrictions[i] != null && !(restrictions[i] is DBNull) ? Convert.ToString(restrictions[i]) : null;
            Func<string, string, bool> match = (v, want) => want == null || string.Equals(v, want, StringComparison.OrdinalIgnoreCase);
            var t = new DataTable(schema == OleDbSchemaGuid.Tables ? "Tables" : schema == OleDbSchemaGuid.Columns ? "Columns" : "Primary_Keys");
            t.Columns.Add("TABLE_CATALOG", typeof(string));
            t.Columns.Add("TABLE_SCHEMA", typeof(string));
            t.Columns.Add("TABLE_NAME", typeof(string));
            List<string> tables = Jet.TableNames().Where(n => match(n, r(2))).ToList();
            if (schema == OleDbSchemaGuid.Tables)
            {
                t.Columns.Add("TABLE_TYPE", typeof(string));
                foreach (string n in tables)
                {
                    // Only TABLE and LINK rows come back, with no further columns;
                    // System.Data.OleDb over Jet also lists system tables, access tables and saved
                    // queries (as VIEW) and adds columns such as TABLE_GUID, DESCRIPTION and
                    // DATE_CREATED.
                    string type = Jet.IsLink(n) ? "LINK" : "TABLE";
                    if (match(type, r(3))) t.Rows.Add(null, null, n, type);
                }
            }
            else if (schema == OleDbSchemaGuid.Columns)
            {
                t.Columns.Add("COLUMN_NAME", typeof(string));
                t.Columns.Add("ORDINAL_POSITION", typeof(long));
                t.Columns.Add("COLUMN_HASDEFAULT", typeof(bool));
                t.Columns.Add("COLUMN_DEFAULT", typeof(string));
                t.Columns.Add("IS_NULLABLE", typeof(bool));
                t.Columns.Add("DATA_TYPE", typeof(int));
                t.Columns.Add("CHARACTER_MAXIMUM_LENGTH", typeof(long));
                foreach (string n in tables.Where(x => !Jet.IsLink(x)))
                {
                    TableModel m = Jet.Model(n);
                    for (int i = 0; i < m.Cols.Count; i++)
                    {
                        ColModel c = m.Cols[i];
                        if (!match(c.Name, r(3))) continue;
                        int dao = JetTypes.DaoType(c.Decl, null);
                        object len = dao == JetTypes.Text ? (object)(long)JetTypes.Size(c.Decl) : dao == JetTypes.Memo ? (object)0L : DBNull.Value;
                        t.Rows.Add(null, null, m.Name, c.Name, (long)(i + 1), c.Default != null, (object)c.Default ?? DBNull.Value,
                            !c.NotNull && !(m.Pk != null && m.Pk.Cols.Contains(c.Name, StringComparer.OrdinalIgnoreCase)), (int)TypeOf(dao), len);
                    }
                }
            }
            else if (schema == OleDbSchemaGuid.Primary_Keys)
            {
                t.Columns.Add("COLUMN_NAME", typeof(string));
                t.Columns.Add("ORDINAL", typeof(long));
                t.Columns.Add("PK_NAME", typeof(string));
                foreach (string n in tables.Where(x => !Jet.IsLink(x)))
                {
                    TableModel m = Jet.Model(n);
                    if (m.Pk == null) continue;
                    for (int i = 0; i < m.Pk.Cols.Count; i++) t.Rows.Add(null, null, m.Name, m.Pk.Cols[i], (long)(i + 1), m.Pk.Name);
                }
            }
            else throw new ArgumentException("Schema not available: " + schema);
            return t;
        }

        static OleDbType TypeOf(int daoType)
        {
            switch (daoType)
            {
                case JetTypes.Boolean: return OleDbType.Boolean;
                case JetTypes.Byte: return OleDbType.UnsignedTinyInt;
                case JetTypes.Integer: return OleDbType.SmallInt;
                case JetTypes.Long: return OleDbType.Integer;
                case JetTypes.Currency: return OleDbType.Currency;
                case JetTypes.Single: return OleDbType.Single;
                case JetTypes.Double: return OleDbType.Double;
                case JetTypes.Date: return OleDbType.Date;
                case JetTypes.Binary: case JetTypes.LongBinary: return OleDbType.Binary;
                case JetTypes.Guid: return OleDbType.Guid;
                case JetTypes.BigInt: return OleDbType.BigInt;
                case JetTypes.Decimal: return OleDbType.Numeric;
            }
            return OleDbType.WChar;
        }
    }

    public sealed class OleDbTransaction : DbTransaction
    {
        OleDbConnection cn;
        internal OleDbTransaction(OleDbConnection cn) { this.cn = cn; }
        protected override DbConnection DbConnection { get { return cn; } }
        public override IsolationLevel IsolationLevel { get { return IsolationLevel.ReadCommitted; } }
        /// <summary>
        /// Commit and Rollback clear cn, so a second call on the same transaction throws
        /// NullReferenceException rather than System.Data.OleDb's InvalidOperationException.
        /// </summary>
        public override void Commit() { cn.Jet.Run("COMMIT"); cn = null; }
        public override void Rollback() { cn.Jet.Run("ROLLBACK"); cn = null; }
    }

    public sealed class OleDbCommand : DbCommand
    {
        OleDbConnection cn;
        readonly OleDbParameterCollection parameters = new OleDbParameterCollection();

        public OleDbCommand() { }
        public OleDbCommand(string cmdText) { CommandText = cmdText; }
        public OleDbCommand(string cmdText, OleDbConnection connection) { CommandText = cmdText; cn = connection; }
        public OleDbCommand(string cmdText, OleDbConnection connection, OleDbTransaction transaction) : this(cmdText, connection) { Transaction = transaction; }

        public override string CommandText { get; set; }
        /// <summary>
        /// CommandTimeout is stored but never applied, and a new command reports 0 where
        /// System.Data.OleDb starts at 30; CommandType likewise starts at 0, not Text.
        /// </summary>
        public override int CommandTimeout { get; set; }
        public override CommandType CommandType { get; set; }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }

        public new OleDbConnection Connection { get { return cn; } set { cn = value; } }
        protected override DbConnection DbConnection { get { return cn; } set { cn = (OleDbConnection)value; } }

        public new OleDbTransaction Transaction { get; set; }
        protected override DbTransaction DbTransaction { get { return Transaction; } set { Transaction = (OleDbTransaction)value; } }

        public new OleDbParameterCollection Parameters { get { return parameters; } }
        protected override DbParameterCollection DbParameterCollection { get { return parameters; } }

        public override void Cancel() { }
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() { return new OleDbParameter(); }

        /// <summary>
        /// A command runs inside whatever transaction the connection has begun, whether or not
        /// Transaction is set; System.Data.OleDb throws InvalidOperationException when a command on
        /// a connection with a pending transaction lacks it.
        /// </summary>
        SqlPlan Plan(out object[] args)
        {
            if (cn == null) throw new InvalidOperationException("ExecuteReader: Connection property has not been initialized.");
            string sql = CommandText;
            // Only TableDirect changes the text; StoredProcedure text is translated as plain SQL
            // here rather than called as a stored query.
            if (CommandType == CommandType.TableDirect) sql = "SELECT * FROM " + JetSql.Quote(sql);
            SqlPlan plan = JetSql.Translate(sql, null, true);
            // Only each parameter's Value is bound, by position; Direction, OleDbType and Size are
            // ignored, so output parameters never receive a value as they can in
            // System.Data.OleDb.
            args = JetDb.Args(plan, n => DBNull.Value, parameters.Cast<OleDbParameter>().Select(p => p.Value).ToList());
            return plan;
        }

        public override int ExecuteNonQuery()
        {
            object[] args;
            SqlPlan plan = Plan(out args);
            try
            {
                if (plan.Kind == "SELECT") { using (ExecuteReader()) return -1; }
                return cn.Jet.Execute(plan, args);
            }
            catch (Exception ex) { throw OleDbException.Wrap(ex, CommandText); }
        }

        public override object ExecuteScalar()
        {
            using (DbDataReader rd = ExecuteReader())
                return rd.Read() && rd.FieldCount > 0 ? rd.GetValue(0) : null;
        }

        public new OleDbDataReader ExecuteReader() { return (OleDbDataReader)ExecuteDbDataReader(CommandBehavior.Default); }
        public new OleDbDataReader ExecuteReader(CommandBehavior behavior) { return (OleDbDataReader)ExecuteDbDataReader(behavior); }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            object[] args;
            SqlPlan plan = Plan(out args);
            try
            {
                string sql = plan.Sql;
                // After running a non-SELECT, the reader reads an empty SELECT, so its
                // RecordsAffected describes that query, not the rows the statement changed as in
                // System.Data.OleDb.
                if (plan.Kind != "SELECT") { cn.Jet.Execute(plan, args); sql = "SELECT 1 WHERE 0"; args = new object[0]; }
                JetDb jet = cn.Jet;
                Func<DataTable> schema = () =>
                {
                    using (SqliteCommand sc = jet.Command(sql, args))
                    using (SqliteDataReader sr = sc.ExecuteReader(CommandBehavior.SchemaOnly | CommandBehavior.KeyInfo))
                        return sr.GetSchemaTable();
                };
                bool keyInfo = (behavior & (CommandBehavior.KeyInfo | CommandBehavior.SchemaOnly)) != 0;
                using (SqliteCommand c = jet.Command(sql, args))
                    return new OleDbDataReader(c.ExecuteReader(behavior & ~CommandBehavior.CloseConnection), keyInfo, schema, (behavior & CommandBehavior.CloseConnection) != 0 ? cn : null);
            }
            catch (Exception ex) { throw OleDbException.Wrap(ex, CommandText); }
        }
    }

    public sealed class OleDbParameter : DbParameter
    {
        public OleDbParameter() { }
        public OleDbParameter(string name, object value) { ParameterName = name; Value = value; }
        public OleDbParameter(string name, OleDbType type, int size, string sourceColumn)
        {
            ParameterName = name; OleDbType = type; Size = size; SourceColumn = sourceColumn;
        }

        public OleDbType OleDbType { get; set; }
        public override DbType DbType { get; set; }
        public override ParameterDirection Direction { get; set; }
        public override bool IsNullable { get; set; }
        public override string ParameterName { get; set; }
        public override int Size { get; set; }
        public override string SourceColumn { get; set; }
        public override bool SourceColumnNullMapping { get; set; }
        public override DataRowVersion SourceVersion { get; set; } = DataRowVersion.Current;
        public override object Value { get; set; }
        public override void ResetDbType() { }
    }

    public sealed class OleDbParameterCollection : DbParameterCollection
    {
        readonly List<OleDbParameter> list = new List<OleDbParameter>();

        public new OleDbParameter this[int index] { get { return list[index]; } set { list[index] = value; } }
        public new OleDbParameter this[string name] { get { return list[IndexOf(name)]; } set { list[IndexOf(name)] = value; } }

        public OleDbParameter Add(OleDbParameter p) { list.Add(p); return p; }
        public OleDbParameter Add(string name, OleDbType type) { return Add(new OleDbParameter(name, type, 0, null)); }
        public OleDbParameter Add(string name, OleDbType type, int size) { return Add(new OleDbParameter(name, type, size, null)); }
        public OleDbParameter Add(string name, OleDbType type, int size, string sourceColumn) { return Add(new OleDbParameter(name, type, size, sourceColumn)); }
        public OleDbParameter AddWithValue(string name, object value) { return Add(new OleDbParameter(name, value)); }

        public override int Add(object value) { list.Add((OleDbParameter)value); return list.Count - 1; }
        public override void AddRange(Array values) { foreach (object v in values) Add(v); }
        public override void Clear() { list.Clear(); }
        public override bool Contains(object value) { return list.Contains((OleDbParameter)value); }
        public override bool Contains(string value) { return IndexOf(value) >= 0; }
        public override void CopyTo(Array array, int index) { ((ICollection)list).CopyTo(array, index); }
        public override int Count { get { return list.Count; } }
        public override IEnumerator GetEnumerator() { return list.GetEnumerator(); }
        protected override DbParameter GetParameter(int index) { return list[index]; }
        protected override DbParameter GetParameter(string parameterName) { return this[parameterName]; }
        public override int IndexOf(object value) { return list.IndexOf((OleDbParameter)value); }
        public override int IndexOf(string parameterName) { return list.FindIndex(p => string.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase)); }
        public override void Insert(int index, object value) { list.Insert(index, (OleDbParameter)value); }
        public override bool IsFixedSize { get { return false; } }
        public override bool IsReadOnly { get { return false; } }
        public override bool IsSynchronized { get { return false; } }
        public override void Remove(object value) { list.Remove((OleDbParameter)value); }
        public override void RemoveAt(int index) { list.RemoveAt(index); }
        public override void RemoveAt(string parameterName) { list.RemoveAt(IndexOf(parameterName)); }
        protected override void SetParameter(int index, DbParameter value) { list[index] = (OleDbParameter)value; }
        protected override void SetParameter(string parameterName, DbParameter value) { list[IndexOf(parameterName)] = (OleDbParameter)value; }
        public override object SyncRoot { get { return list; } }
    }

    /// <summary>
    /// Rows of a query, with the values Jet gives (dates as DateTime, Yes/No as Boolean). The rows are
    /// read at once, so an open reader holds no lock on the file while other connections write to it.
    /// </summary>
    public sealed class OleDbDataReader : DbDataReader
    {
        readonly string[] names, decls;
        readonly Type[] types;
        readonly List<object[]> rows = new List<object[]>();
        readonly DataTable schema;
        readonly Func<DataTable> schemaSource;
        readonly OleDbConnection closeWith;
        int pos = -1;
        bool closed;

        internal OleDbDataReader(SqliteDataReader rd, bool keyInfo, Func<DataTable> schemaSource, OleDbConnection closeWith)
        {
            this.closeWith = closeWith;
            this.schemaSource = schemaSource;
            int n = rd.VisibleFieldCount;
            names = new string[n];
            decls = new string[n];
            types = new Type[n];
            for (int i = 0; i < n; i++) { names[i] = rd.GetName(i); decls[i] = rd.GetDataTypeName(i); types[i] = TypeOf(decls[i], rd.GetFieldType(i)); }
            if (keyInfo) schema = Schema(rd.GetSchemaTable());
            while (rd.Read())
            {
                var row = new object[n];
                for (int i = 0; i < n; i++) row[i] = JetDb.Value(rd, i, decls[i]);
                rows.Add(row);
            }
            RecordsAffected = rd.RecordsAffected;
            rd.Close();
        }

        static Type TypeOf(string decl, Type sqlite)
        {
            if (string.IsNullOrEmpty(decl)) return sqlite == typeof(long) ? typeof(int) : sqlite;
            switch (JetTypes.DaoType(decl, null))
            {
                case JetTypes.Boolean: return typeof(bool);
                case JetTypes.Byte: return typeof(byte);
                case JetTypes.Integer: return typeof(short);
                case JetTypes.Long: return typeof(int);
                case JetTypes.Currency: case JetTypes.Decimal: return typeof(decimal);
                case JetTypes.Single: return typeof(float);
                case JetTypes.Double: return typeof(double);
                case JetTypes.Date: return typeof(DateTime);
                case JetTypes.Binary: case JetTypes.LongBinary: return typeof(byte[]);
                case JetTypes.BigInt: return typeof(long);
            }
            return typeof(string);
        }

        DataTable Schema(DataTable t)
        {
            if (t == null) return null;
            t.Columns["DataType"].ReadOnly = false;
            for (int i = 0; i < t.Rows.Count && i < types.Length; i++) t.Rows[i]["DataType"] = types[i];
            return t;
        }

        object[] Row
        {
            get { if (pos < 0 || pos >= rows.Count) throw new InvalidOperationException("No data exists for the row/column."); return rows[pos]; }
        }

        public override object GetValue(int i) { return Row[i]; }
        public override object this[int i] { get { return GetValue(i); } }
        public override object this[string name] { get { return GetValue(GetOrdinal(name)); } }
        public override Type GetFieldType(int i) { return types[i]; }
        public override DataTable GetSchemaTable() { return schema ?? Schema(schemaSource()); }
        public override bool Read() { if (closed) throw new InvalidOperationException("The reader is closed."); return ++pos < rows.Count; }
        public override bool NextResult() { return false; }
        public override int Depth { get { return 0; } }
        public override int FieldCount { get { return names.Length; } }
        public override bool HasRows { get { return rows.Count > 0; } }
        public override bool IsClosed { get { return closed; } }
        public override int RecordsAffected { get; }
        public override string GetName(int i) { return names[i]; }
        public override string GetDataTypeName(int i) { return decls[i]; }
        public override bool IsDBNull(int i) { return Row[i] is DBNull; }

        public override int GetOrdinal(string name)
        {
            int i = Array.FindIndex(names, x => string.Equals(x, name, StringComparison.OrdinalIgnoreCase));
            if (i < 0) throw new IndexOutOfRangeException(name);
            return i;
        }

        public override int GetValues(object[] values)
        {
            int n = Math.Min(values.Length, FieldCount);
            Array.Copy(Row, values, n);
            return n;
        }

        /// <summary>
        /// Each typed getter converts with Convert, so a value of another type (a number read by
        /// GetString, say) succeeds here where System.Data.OleDb throws InvalidCastException.
        /// </summary>
        public override bool GetBoolean(int i) { return Convert.ToBoolean(GetValue(i)); }
        public override byte GetByte(int i) { return Convert.ToByte(GetValue(i)); }
        public override char GetChar(int i) { return Convert.ToChar(GetValue(i)); }
        public override DateTime GetDateTime(int i) { return Convert.ToDateTime(GetValue(i)); }
        public override decimal GetDecimal(int i) { return Convert.ToDecimal(GetValue(i)); }
        public override double GetDouble(int i) { return Convert.ToDouble(GetValue(i)); }
        public override float GetFloat(int i) { return Convert.ToSingle(GetValue(i)); }
        public override Guid GetGuid(int i) { object v = GetValue(i); return v is Guid ? (Guid)v : new Guid(Convert.ToString(v)); }
        public override short GetInt16(int i) { return Convert.ToInt16(GetValue(i)); }
        public override int GetInt32(int i) { return Convert.ToInt32(GetValue(i)); }
        public override long GetInt64(int i) { return Convert.ToInt64(GetValue(i)); }
        public override string GetString(int i) { return Convert.ToString(GetValue(i)); }

        public override long GetBytes(int i, long offset, byte[] buffer, int bufferOffset, int length)
        {
            var b = (byte[])GetValue(i);
            if (buffer == null) return b.Length;
            int n = (int)Math.Max(0, Math.Min(length, b.Length - offset));
            Array.Copy(b, offset, buffer, bufferOffset, n);
            return n;
        }

        public override long GetChars(int i, long offset, char[] buffer, int bufferOffset, int length)
        {
            string s = GetString(i);
            if (buffer == null) return s.Length;
            int n = (int)Math.Max(0, Math.Min(length, s.Length - offset));
            s.CopyTo((int)offset, buffer, bufferOffset, n);
            return n;
        }

        public override IEnumerator GetEnumerator() { return new DbEnumerator(this); }

        public override void Close()
        {
            closed = true;
            if (closeWith != null) closeWith.Close();
        }
    }

    public sealed class OleDbRowUpdatedEventArgs : RowUpdatedEventArgs
    {
        public OleDbRowUpdatedEventArgs(DataRow dataRow, IDbCommand command, StatementType statementType, DataTableMapping tableMapping)
            : base(dataRow, command, statementType, tableMapping) { }
    }

    public delegate void OleDbRowUpdatedEventHandler(object sender, OleDbRowUpdatedEventArgs e);

    public sealed class OleDbDataAdapter : DbDataAdapter
    {
        /// <summary>
        /// RowUpdating is internal here and serves only OleDbCommandBuilder, with plain
        /// RowUpdatingEventArgs; System.Data.OleDb has a public RowUpdating event with its own
        /// OleDbRowUpdatingEventArgs.
        /// </summary>
        internal event EventHandler<RowUpdatingEventArgs> Updating;
        public event OleDbRowUpdatedEventHandler RowUpdated;

        public OleDbDataAdapter() { }
        public OleDbDataAdapter(OleDbCommand selectCommand) { SelectCommand = selectCommand; }
        public OleDbDataAdapter(string selectCommandText, OleDbConnection selectConnection) { SelectCommand = new OleDbCommand(selectCommandText, selectConnection); }

        public new OleDbCommand SelectCommand { get { return (OleDbCommand)base.SelectCommand; } set { base.SelectCommand = value; } }
        public new OleDbCommand InsertCommand { get { return (OleDbCommand)base.InsertCommand; } set { base.InsertCommand = value; } }
        public new OleDbCommand UpdateCommand { get { return (OleDbCommand)base.UpdateCommand; } set { base.UpdateCommand = value; } }
        public new OleDbCommand DeleteCommand { get { return (OleDbCommand)base.DeleteCommand; } set { base.DeleteCommand = value; } }

        protected override RowUpdatedEventArgs CreateRowUpdatedEvent(DataRow dataRow, IDbCommand command, StatementType statementType, DataTableMapping tableMapping)
        {
            return new OleDbRowUpdatedEventArgs(dataRow, command, statementType, tableMapping);
        }

        protected override RowUpdatingEventArgs CreateRowUpdatingEvent(DataRow dataRow, IDbCommand command, StatementType statementType, DataTableMapping tableMapping)
        {
            return new RowUpdatingEventArgs(dataRow, command, statementType, tableMapping);
        }

        protected override void OnRowUpdating(RowUpdatingEventArgs value) { if (Updating != null) Updating(this, value); }
        protected override void OnRowUpdated(RowUpdatedEventArgs value) { if (RowUpdated != null) RowUpdated(this, (OleDbRowUpdatedEventArgs)value); }
    }

    /// <summary>Writes the INSERT, UPDATE and DELETE statements of an adapter from its SELECT of one table.</summary>
    public sealed class OleDbCommandBuilder : DbCommandBuilder
    {
        public OleDbCommandBuilder() { QuotePrefix = "["; QuoteSuffix = "]"; }
        public OleDbCommandBuilder(OleDbDataAdapter adapter) : this() { DataAdapter = adapter; }

        public new OleDbCommand GetInsertCommand() { return (OleDbCommand)base.GetInsertCommand(); }
        public new OleDbCommand GetUpdateCommand() { return (OleDbCommand)base.GetUpdateCommand(); }
        public new OleDbCommand GetDeleteCommand() { return (OleDbCommand)base.GetDeleteCommand(); }

        /// <summary>
        /// Parameters get no type, size or precision from the schema here, unlike
        /// System.Data.OleDb, which sets them; only values are bound.
        /// </summary>
        protected override void ApplyParameterInfo(DbParameter parameter, DataRow row, StatementType statementType, bool whereClause) { }
        protected override string GetParameterName(int parameterOrdinal) { return "@p" + parameterOrdinal; }
        protected override string GetParameterName(string parameterName) { return "@" + parameterName; }
        protected override string GetParameterPlaceholder(int parameterOrdinal) { return "?"; }

        protected override void SetRowUpdatingHandler(DbDataAdapter adapter)
        {
            // Called with the old adapter (to let go of it) or the new one, before DataAdapter changes.
            var a = (OleDbDataAdapter)adapter;
            if (adapter == DataAdapter) a.Updating -= Handler;
            else a.Updating += Handler;
        }

        void Handler(object sender, RowUpdatingEventArgs e) { RowUpdatingHandler(e); }
    }
}
