// Stand-in for Microsoft ActiveX Data Objects (ADODB, the ADO COM library) over the Jet OLE DB
// provider: the members the program calls, working on SQLite files through the Jet engine of the
// DAO stand-in (JetSql.cs, JetDb.cs). Jet SQL sent through ADO uses ANSI-92 wildcards (% and _).
using System;
using System.Collections;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using JetSqlite;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ADOX")]

namespace ADODB
{
    public enum CursorLocationEnum { adUseServer = 2, adUseClient = 3 }
    public enum CursorTypeEnum { adOpenForwardOnly = 0, adOpenDynamic = 2, adOpenStatic = 3 }
    public enum LockTypeEnum { adLockReadOnly = 1, adLockPessimistic = 2, adLockOptimistic = 3 }
    public enum ObjectStateEnum { adStateClosed = 0, adStateOpen = 1 }
    public enum SchemaEnum { adSchemaTables = 20 }
    public enum DataTypeEnum { adInteger = 3, adDate = 7, adBoolean = 11 }

    internal static class AdoError
    {
        // Jet OLE DB reports its errors as E_FAIL.
        public static COMException Fail(string message) { return new COMException(message, unchecked((int)0x80004005)); }
    }

    public class Connection
    {
        internal DAO.Database Db;

        public string Provider { get; set; }
        public string ConnectionString { get; set; }
        public CursorLocationEnum CursorLocation { get; set; }

        public int State { get { return Db == null ? (int)ObjectStateEnum.adStateClosed : (int)ObjectStateEnum.adStateOpen; } }

        /// <summary>Opens the Jet database named by "Data Source=" (an Excel workbook is not a Jet database here).</summary>
        public void Open([Optional] object ConnectionString, [Optional] object UserID, [Optional] object Password, [Optional] object Options)
        {
            if (ConnectionString is string && ((string)ConnectionString).Length > 0) this.ConnectionString = (string)ConnectionString;
            string cs = this.ConnectionString ?? "";
            Match ext = Regex.Match(cs, @"Extended Properties\s*=\s*""?([^;""]*)", RegexOptions.IgnoreCase);
            if (ext.Success && ext.Groups[1].Value.Trim().Length > 0) throw AdoError.Fail("Unrecognized database format: " + ext.Groups[1].Value);
            Match ds = Regex.Match(cs, @"Data Source\s*=\s*""?([^;""]*)", RegexOptions.IgnoreCase);
            if (!ds.Success) throw AdoError.Fail("No Data Source in the connection string.");
            try { Db = new DAO.Database(JetDb.Open(ds.Groups[1].Value.Trim(), false, false)); }
            catch (COMException ex) { throw AdoError.Fail(ex.Message); }
        }

        internal DAO.Database Open_
        {
            get { if (Db == null) throw AdoError.Fail("Operation is not allowed when the object is closed."); return Db; }
        }

        public void Close()
        {
            if (Db == null) throw AdoError.Fail("Operation is not allowed when the object is closed.");
            Db.Close();
            Db = null;
        }

        /// <summary>Runs a statement; a SELECT returns its rows.</summary>
        public Recordset Execute(string CommandText, [Optional] object RecordsAffected, [Optional] object Options)
        {
            SqlPlan plan = JetSql.Translate(CommandText, null, true);
            if (plan.Kind == "SELECT") return new Recordset(this, DAO.Recordset.ForQuery(Open_, CommandText, CommandText, null, 4, 0, true), false);
            // RecordsAffected and Options are ignored, and a non-SELECT returns null; ADO reports
            // the row count through RecordsAffected and returns a closed Recordset.
            Open_.Open.Execute(plan, JetDb.Args(plan, p => DBNull.Value, null));
            return null;
        }

        /// <summary>adSchemaTables: TABLE_NAME and TABLE_TYPE of each table.</summary>
        public Recordset OpenSchema(SchemaEnum Schema, [Optional] object Restrictions, [Optional] object SchemaID)
        {
            // Schema and Restrictions are ignored, so every call lists all tables; ADO filters by
            // Restrictions, offers other schemas and adds columns such as TABLE_CATALOG and
            // DESCRIPTION.
            string sql = "SELECT name AS TABLE_NAME, 'TABLE' AS TABLE_TYPE FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite~_%' ESCAPE '~' AND name <> '" + JetDb.QueryTable + "' ORDER BY name";
            return new Recordset(this, DAO.Recordset.ForQuery(Open_, "", sql, null, 4, 0, true), false);
        }
    }

    public class Recordset
    {
        DAO.Recordset rs;
        bool readOnly;
        Fields fields;

        public Recordset() { }

        internal Recordset(Connection cn, DAO.Recordset rs, bool writable) { Attach(rs, !writable); }

        void Attach(DAO.Recordset r, bool ro)
        {
            rs = r;
            readOnly = ro;
            fields = new Fields(this);
        }

        internal DAO.Recordset Dao
        {
            get { if (rs == null) throw AdoError.Fail("Operation is not allowed when the object is closed."); return rs; }
        }

        internal bool ReadOnly { get { return readOnly; } }

        public CursorLocationEnum CursorLocation { get; set; }

        public void Open([Optional] object Source, [Optional] object ActiveConnection, CursorTypeEnum CursorType = CursorTypeEnum.adOpenForwardOnly,
            LockTypeEnum LockType = LockTypeEnum.adLockReadOnly, int Options = -1)
        {
            var cn = ActiveConnection as Connection;
            // Only a Connection object is accepted, and CursorType and Options are ignored; ADO
            // also takes a connection string here and opens its own connection.
            if (cn == null) throw AdoError.Fail("The connection cannot be used to perform this operation.");
            string sql = (string)Source;
            Attach(DAO.Recordset.ForQuery(cn.Open_, sql, sql, null, (int)DAO.RecordsetTypeEnum.dbOpenDynaset, 0, true), LockType == LockTypeEnum.adLockReadOnly);
        }

        public int State { get { return rs == null ? (int)ObjectStateEnum.adStateClosed : (int)ObjectStateEnum.adStateOpen; } }

        public bool EOF { get { return Dao.EOF; } }
        public int RecordCount { get { return Dao.RecordCount; } }
        public bool BOF { get { return Dao.BOF; } }

        public Fields Fields { get { if (rs == null) throw AdoError.Fail("Operation is not allowed when the object is closed."); return fields; } }

        public void MoveNext() { Flush(); Dao.MoveNext(); }
        public void MoveFirst() { Flush(); Dao.MoveFirst(); }

        /// <summary>Writes the changes made to the current record's fields.</summary>
        public void Update([Optional] object Fields, [Optional] object Values)
        {
            // The Fields and Values arguments are ignored; ADO assigns them to the record before
            // saving it.
            if (Dao.EditMode != DAO.EditModeEnum.dbEditNone) Dao.Update();
        }

        void Flush()
        {
            if (rs != null && rs.EditMode != DAO.EditModeEnum.dbEditNone) rs.Update();
        }

        public void Close()
        {
            Flush();
            Dao.Close();
            rs = null;
        }
    }

    public class Fields : IEnumerable
    {
        readonly Recordset owner;
        internal Fields(Recordset owner) { this.owner = owner; }

        public int Count { get { return owner.Dao.Fields.Count; } }

        public Field this[object Index] { get { return new Field(owner, owner.Dao.Fields[Index]); } }

        public IEnumerator GetEnumerator()
        {
            return owner.Dao.Fields.Cast<DAO.Field>().Select(f => new Field(owner, f)).ToList().GetEnumerator();
        }
    }

    /// <summary>A field of the current record; setting its value starts an edit of the record, as in ADO.</summary>
    public class Field : IJetValue
    {
        readonly Recordset owner;
        readonly DAO.Field f;
        internal Field(Recordset owner, DAO.Field f) { this.owner = owner; this.f = f; }

        public string Name { get { return f.Name; } }

        public object Value
        {
            get { return f.Value; }
            set
            {
                if (owner.ReadOnly) throw AdoError.Fail("Current Recordset does not support updating.");
                if (owner.Dao.EditMode == DAO.EditModeEnum.dbEditNone) owner.Dao.Edit();
                f.Value = value;
            }
        }

        object IJetValue.JetValue { get { return f.Value; } }
    }
}
