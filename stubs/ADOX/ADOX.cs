// Stand-in for Microsoft ADOX (ADO Extensions for DDL and Security) over the Jet OLE DB provider:
// the catalog of a Jet database opened through the ADODB stand-in, its tables and their columns.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using JetSqlite;

namespace ADOX
{
    public class Catalog
    {
        ADODB.Connection cn;

        /// <summary>The open ADODB.Connection whose database this catalog describes.</summary>
        public object ActiveConnection
        {
            get { return cn; }
            set { cn = (ADODB.Connection)value; }
        }

        internal JetDb Jet { get { return cn.Open_.Open; } }

        public Tables Tables { get { return new Tables(this); } }
    }

    public class Tables : IEnumerable
    {
        readonly List<Table> list;

        internal Tables(Catalog c) { list = c.Jet.TableNames().Select(n => new Table(c, n)).ToList(); }

        public int Count { get { return list.Count; } }

        public Table this[object Item]
        {
            get
            {
                Table t = Item is string ? list.FirstOrDefault(x => string.Equals(x.Name, (string)Item, StringComparison.OrdinalIgnoreCase))
                                         : list.ElementAtOrDefault(Convert.ToInt32(Item));
                if (t == null) throw new System.Runtime.InteropServices.COMException("Item cannot be found in the collection.", unchecked((int)0x800A0CC1));
                return t;
            }
        }

        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }

    public class Table
    {
        readonly Catalog c;
        internal Table(Catalog c, string name) { this.c = c; Name = name; }

        public string Name { get; private set; }

        public Columns Columns { get { return new Columns(c, Name); } }
    }

    public class Columns : IEnumerable
    {
        readonly Catalog c;
        readonly string table;
        readonly List<Column> list;

        internal Columns(Catalog c, string table)
        {
            this.c = c;
            this.table = table;
            // A linked table gets an empty column list in this stub, unlike ADOX, which lists the
            // columns of linked tables too.
            list = c.Jet.IsLink(table) ? new List<Column>() : c.Jet.Model(table).Cols.Select(x => new Column { ParentCatalog = c, table = table, Name = x.Name }).ToList();
        }

        public int Count { get { return list.Count; } }

        public Column this[object Item]
        {
            get
            {
                Column col = Item is string ? list.FirstOrDefault(x => string.Equals(x.Name, (string)Item, StringComparison.OrdinalIgnoreCase))
                                            : list.ElementAtOrDefault(Convert.ToInt32(Item));
                if (col == null) throw new System.Runtime.InteropServices.COMException("Item cannot be found in the collection.", unchecked((int)0x800A0CC1));
                return col;
            }
        }

        /// <summary>Adds a new column, with its Default and Nullable properties, to the table.</summary>
        public void Append(object Item)
        {
            // Item must be a Column here, so a column name fails the cast, unlike ADOX, which also
            // takes a name with its Type and DefinedSize arguments.
            var col = (Column)Item;
            c.Jet.AddColumn(table, new ColModel { Name = col.Name, Decl = Column.Declare(col.Type), NotNull = !col.nullable, Default = col.defaultSql });
            col.table = table;
            col.ParentCatalog = c;
            list.Add(col);
        }

        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }

    public class Column
    {
        internal string table;          // set once the column belongs to a table
        internal bool nullable = true;
        internal string defaultSql;
        readonly Properties props;

        public Column() { props = new Properties(this); }

        public string Name { get; set; }
        public ADODB.DataTypeEnum Type { get; set; }
        public Catalog ParentCatalog { get; set; }

        public Properties Properties { get { return props; } }

        /// <summary>
        /// Only adInteger, adDate and adBoolean map to a Jet type in this stub, and any other type
        /// throws NotSupportedException, where ADOX supports many more.
        /// </summary>
        internal static string Declare(ADODB.DataTypeEnum t)
        {
            switch (t)
            {
                case ADODB.DataTypeEnum.adInteger: return "INT";
                case ADODB.DataTypeEnum.adDate: return "DATETIME";
                case ADODB.DataTypeEnum.adBoolean: return "BIT";
            }
            throw new NotSupportedException("Column type " + t);
        }

        /// <summary>Sets a Jet column property: Default and Nullable are kept; the others have no effect here.</summary>
        internal void Set(string name, object value)
        {
            if (string.Equals(name, "Nullable", StringComparison.OrdinalIgnoreCase)) nullable = Convert.ToBoolean(value);
            if (!string.Equals(name, "Default", StringComparison.OrdinalIgnoreCase)) return;
            string jet;
            DateTime d;
            if (value is bool) jet = (bool)value ? "True" : "False";
            else if (value is DateTime) jet = "#" + ((DateTime)value).ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) + "#";
            else if (value is string && Type == ADODB.DataTypeEnum.adDate && DateTime.TryParse((string)value, new CultureInfo("en-US"), DateTimeStyles.None, out d))
                jet = "#" + d.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) + "#";
            else if (value is string) jet = "'" + ((string)value).Replace("'", "''") + "'";
            else jet = Convert.ToString(value, CultureInfo.InvariantCulture);
            defaultSql = JetSql.Translate("SELECT " + jet, null, true).Sql.Substring(7);
            if (table == null) return;
            JetDb db = ParentCatalog.Jet;
            TableModel m = db.Model(table);
            m.Col(Name).Default = defaultSql;
            db.Rebuild(m);
        }
    }

    public class Properties
    {
        readonly Column owner;
        internal Properties(Column owner) { this.owner = owner; }

        /// <summary>
        /// Any name gives a new Property whose Value reads null until it is set, unlike ADOX, whose
        /// provider properties report their current value and which throws for a name it lacks.
        /// </summary>
        public Property this[object Item] { get { return new Property(owner, Convert.ToString(Item)); } }

    }

    public class Property
    {
        readonly Column owner;
        readonly string name;
        object value;
        internal Property(Column owner, string name) { this.owner = owner; this.name = name; }

        public string Name { get { return name; } }

        public object Value
        {
            get { return value; }
            set { this.value = value; owner.Set(name, value); }
        }
    }
}
