// Stand-in for Crystal Reports for .NET (CrystalDecisions.Shared, .CrystalReports.Engine,
// .ReportSource, .Windows.Forms), a report renderer this machine can't have. A report's layout
// (.rpt) is not read: a report knows the tables, parameters, formulas and sort fields the parts
// hand it, and the viewer shows the parameters and each table as a plain grid, sorted by the sort
// fields. Printing sends the same as lines of text to the default printer. Only the members the
// parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using System.Windows.Forms;
using CrystalDecisions.CrystalReports.Engine;

namespace CrystalDecisions.Shared
{
    public enum ReportObjectKind { SubreportObject }
    public enum SortDirection { AscendingOrder, DescendingOrder }

    public interface IParameterField
    {
        string Name { get; }
        ParameterValues CurrentValues { get; }
    }

    public class ParameterValues : List<object> { }

    public class ParameterField : IParameterField
    {
        public string Name { get; set; }
        public ParameterValues CurrentValues { get; set; } = new ParameterValues();
    }

    public class ParameterFields : List<ParameterField> { }

    /// <summary>Named by the report classes' toolbox attributes only.</summary>
    public class ExportOptions { }

    public class RequestContext { }

    public class ConnectionInfo
    {
        public string ServerName { get; set; }
        public string DatabaseName { get; set; }
        public string UserID { get; set; }
        public string Password { get; set; }
    }

    public class TableLogOnInfo
    {
        public ConnectionInfo ConnectionInfo { get; set; } = new ConnectionInfo();
    }
}

namespace CrystalDecisions.ReportSource
{
    using CrystalDecisions.Shared;

    public interface ISupportsCaching
    {
        ReportDocument CreateReport();
        string GetCustomizedCacheKey(RequestContext request);
    }

    public interface ICachedReport : ISupportsCaching
    {
        bool IsCacheable { get; set; }
        bool ShareDBLogonInfo { get; set; }
        TimeSpan CacheTimeOut { get; set; }
    }

    public static class CachedReportConstants
    {
        public static readonly TimeSpan DEFAULT_TIMEOUT = TimeSpan.FromMinutes(30);
    }
}

namespace CrystalDecisions.CrystalReports.Engine
{
    using CrystalDecisions.Shared;

    public class Section { public string Name { get; set; } }

    public class Sections : List<Section> { }

    public abstract class ReportObject
    {
        public string Name { get; set; }
        public abstract ReportObjectKind Kind { get; }
    }

    public class SubreportObject : ReportObject
    {
        public string SubreportName { get; set; }
        public override ReportObjectKind Kind => ReportObjectKind.SubreportObject;
    }

    public class ReportObjects : List<ReportObject> { }

    public class ReportDefinition
    {
        public Sections Sections { get; } = new Sections();
        public ReportObjects ReportObjects { get; } = new ReportObjects();
    }

    public class FieldDefinition { public string Name { get; internal set; } }

    public class DatabaseFieldDefinition : FieldDefinition { public string TableName { get; internal set; } }

    public class DatabaseFieldDefinitions : List<DatabaseFieldDefinition>
    {
        public DatabaseFieldDefinition this[string name] =>
            this.FirstOrDefault(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
            ?? throw new ArgumentException("No field " + name + " in this table.");
    }

    public class FormulaFieldDefinition : FieldDefinition { public string Text { get; set; } }

    /// <summary>Without a layout a formula field comes into being when it is first named.</summary>
    public class FormulaFieldDefinitions : List<FormulaFieldDefinition>
    {
        public FormulaFieldDefinition this[string name]
        {
            get
            {
                var f = this.FirstOrDefault(x => string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
                if (f == null) Add(f = new FormulaFieldDefinition { Name = name });
                return f;
            }
        }
    }

    public class ParameterFieldDefinition : FieldDefinition, IParameterField
    {
        public ParameterValues CurrentValues { get; } = new ParameterValues();
    }

    public class ParameterFieldDefinitions : List<ParameterFieldDefinition>
    {
        public ParameterFieldDefinition this[string name] =>
            this.FirstOrDefault(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    public class SortField
    {
        public FieldDefinition Field { get; set; }
        public SortDirection SortDirection { get; set; }
    }

    /// <summary>Without a layout there is no sort field until one is asked for: asking for index n
    /// makes the report sortable on n + 1 fields.</summary>
    public class SortFields : List<SortField>
    {
        public new SortField this[int index]
        {
            get { while (Count <= index) Add(new SortField()); return base[index]; }
        }
    }

    public class DataDefinition
    {
        public ParameterFieldDefinitions ParameterFields { get; } = new ParameterFieldDefinitions();
        public FormulaFieldDefinitions FormulaFields { get; } = new FormulaFieldDefinitions();
        public SortFields SortFields { get; } = new SortFields();
    }

    public class Table
    {
        public string Name { get; internal set; }
        public TableLogOnInfo LogOnInfo { get; private set; } = new TableLogOnInfo();
        internal DataTable Data { get; private set; }

        public DatabaseFieldDefinitions Fields
        {
            get
            {
                var fields = new DatabaseFieldDefinitions();
                if (Data != null)
                    foreach (DataColumn c in Data.Columns)
                        fields.Add(new DatabaseFieldDefinition { Name = c.ColumnName, TableName = Name });
                return fields;
            }
        }

        /// <summary>
        /// Only a DataTable, or a DataView copied into one, is accepted here. The library's
        /// Table.SetDataSource also takes a DataSet or a collection of objects, which raise
        /// ArgumentException in this stub.
        /// </summary>
        public void SetDataSource(object source)
        {
            if (source is DataView view) source = view.ToTable();
            Data = source as DataTable ?? throw new ArgumentException("A table's data source must be a DataTable.");
        }

        public void ApplyLogOnInfo(TableLogOnInfo logOnInfo) { LogOnInfo = logOnInfo; }
    }

    public class Tables : List<Table>
    {
        public Table this[string name] =>
            this.FirstOrDefault(t => string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>The report's database (named by the parts only as ReportDocument.Database).</summary>
    public class ReportDatabase
    {
        public Tables Tables { get; } = new Tables();
    }

    /// <summary>A report: its tables, parameters, formulas and sort fields, as the parts set them.</summary>
    public class ReportDocument : Component
    {
        private readonly Dictionary<string, ReportDocument> subreports = new Dictionary<string, ReportDocument>(StringComparer.OrdinalIgnoreCase);

        public ReportDefinition ReportDefinition { get; } = new ReportDefinition();
        public DataDefinition DataDefinition { get; } = new DataDefinition();
        public ReportDatabase Database { get; } = new ReportDatabase();

        /// <summary>A copy of the parameters with their current values.</summary>
        public ParameterFields ParameterFields
        {
            get
            {
                var fields = new ParameterFields();
                foreach (var p in DataDefinition.ParameterFields)
                {
                    var f = new ParameterField { Name = p.Name };
                    f.CurrentValues.AddRange(p.CurrentValues);
                    fields.Add(f);
                }
                return fields;
            }
        }

        public void SetParameterValue(string name, object value)
        {
            var p = DataDefinition.ParameterFields[name];
            if (p == null) DataDefinition.ParameterFields.Add(p = new ParameterFieldDefinition { Name = name });
            p.CurrentValues.Clear();
            if (value is ParameterValues values) p.CurrentValues.AddRange(values);
            else p.CurrentValues.Add(value);
        }

        /// <summary>Binds each table of the data set to the report's table of that name (made if the
        /// report has none).</summary>
        public void SetDataSource(DataSet dataSet)
        {
            foreach (DataTable data in dataSet.Tables)
            {
                var table = Database.Tables[data.TableName];
                if (table == null) Database.Tables.Add(table = new Table { Name = data.TableName });
                table.SetDataSource(data);
            }
        }

        public ReportDocument OpenSubreport(string name)
        {
            if (!subreports.TryGetValue(name, out var sub)) subreports[name] = sub = new ReportDocument();
            return sub;
        }

        internal IEnumerable<ReportDocument> Subreports => subreports.Values;

        /// <summary>Data bound to a table is kept; there is no database to read again.</summary>
        public void Refresh() { }

        public void Close()
        {
            foreach (var t in Database.Tables) t.SetDataSource(new DataTable(t.Name));
        }

        /// <summary>The table's rows in the order of the report's sort fields on that table.</summary>
        internal DataView SortedView(Table table)
        {
            var view = new DataView(table.Data);
            var keys = DataDefinition.SortFields
                .Where(s => s.Field is DatabaseFieldDefinition d && string.Equals(d.TableName, table.Name, StringComparison.OrdinalIgnoreCase)
                            && table.Data.Columns.Contains(d.Name))
                .Select(s => "[" + s.Field.Name + "]" + (s.SortDirection == SortDirection.DescendingOrder ? " DESC" : " ASC"));
            view.Sort = string.Join(", ", keys);
            return view;
        }

        internal IEnumerable<Table> BoundTables =>
            Database.Tables.Where(t => t.Data != null).Concat(Subreports.SelectMany(s => s.Database.Tables.Where(t => t.Data != null)));

        internal IEnumerable<string> ParameterLines =>
            DataDefinition.ParameterFields.Select(p => p.Name + ": " + string.Join(", ", p.CurrentValues.Select(v => Convert.ToString(v))));

        /// <summary>The report as lines of text: the parameters, then each table's header and rows.</summary>
        internal List<string> TextLines()
        {
            var lines = new List<string>(ParameterLines);
            foreach (var table in BoundTables)
            {
                lines.Add("");
                lines.Add(table.Name);
                lines.Add(string.Join("\t", table.Data.Columns.Cast<DataColumn>().Select(c => c.ColumnName)));
                foreach (DataRowView row in SortedView(table))
                    lines.Add(string.Join("\t", row.Row.ItemArray.Select(v => Convert.ToString(v))));
            }
            return lines;
        }

        /// <summary>Prints the report's text on the default printer; page 0 to 0 prints every page.</summary>
        public void PrintToPrinter(int nCopies, bool collated, int startPageN, int endPageN)
        {
            var lines = TextLines();
            int next = 0, page = 0;
            using (var doc = new PrintDocument())
            using (var font = new Font(FontFamily.GenericMonospace, 8f))
            {
                doc.PrinterSettings.Copies = (short)Math.Max(1, nCopies);
                doc.PrinterSettings.Collate = collated;
                doc.PrintPage += (s, e) =>
                {
                    page++;
                    float y = e.MarginBounds.Top, h = font.GetHeight(e.Graphics);
                    // Pages before startPageN are still laid out and sent to the printer, only
                    // left blank, whereas the library prints just the requested range.
                    bool skip = startPageN > 0 && page < startPageN;
                    while (next < lines.Count && y + h <= e.MarginBounds.Bottom)
                    {
                        if (!skip) e.Graphics.DrawString(lines[next].Replace("\t", "  "), font, Brushes.Black, e.MarginBounds.Left, y);
                        next++;
                        y += h;
                    }
                    e.HasMorePages = next < lines.Count && (endPageN <= 0 || page < endPageN);
                };
                doc.Print();
            }
        }
    }

    /// <summary>A report class of the parts: its layout would be the embedded resource it names.</summary>
    public class ReportClass : ReportDocument
    {
        public virtual string ResourceName { get; set; }
        public virtual bool NewGenerator { get; set; }
        public virtual string FullResourceName { get; set; }
    }
}

namespace CrystalDecisions.Windows.Forms
{
    /// <summary>Shows the report source's parameters and, one tab per table, its rows in a grid.</summary>
    public class CrystalReportViewer : UserControl
    {
        private readonly TextBox header = new TextBox { Multiline = true, ReadOnly = true, Dock = DockStyle.Top, ScrollBars = ScrollBars.Vertical, Height = 80 };
        private readonly TabControl tables = new TabControl { Dock = DockStyle.Fill };
        private object reportSource;

        public CrystalReportViewer()
        {
            Controls.Add(tables);
            Controls.Add(header);
        }

        /// <summary>
        /// These settings are only stored. This viewer has no group tree, toolbar or drill-down,
        /// and the selection formulas do not filter the grids, which show every row of each bound
        /// table. The library's viewer applies them.
        /// </summary>
        public int ActiveViewIndex { get; set; }
        public bool DisplayGroupTree { get; set; }
        public bool DisplayBackgroundEdge { get; set; }
        public bool ShowGroupTreeButton { get; set; }
        public bool ShowRefreshButton { get; set; }
        public bool EnableDrillDown { get; set; }
        public string SelectionFormula { get; set; }
        public string ViewTimeSelectionFormula { get; set; }

        public object ReportSource
        {
            get { return reportSource; }
            // Any value that is not a ReportDocument leaves the viewer empty; the library's viewer
            // also accepts a report file path and loads it.
            set { reportSource = value; ShowReport(); }
        }

        private void ShowReport()
        {
            tables.TabPages.Clear();
            header.Text = "";
            if (!(reportSource is ReportDocument report)) return;
            header.Text = string.Join(Environment.NewLine, report.ParameterLines);
            foreach (var table in report.BoundTables)
            {
                var grid = new DataGridView
                {
                    Dock = DockStyle.Fill, ReadOnly = true, AllowUserToAddRows = false, AllowUserToDeleteRows = false,
                    DataSource = report.SortedView(table)
                };
                var page = new TabPage(table.Name);
                page.Controls.Add(grid);
                tables.TabPages.Add(page);
            }
        }
    }
}
