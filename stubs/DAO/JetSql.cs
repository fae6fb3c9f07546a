// Stand-in for the Microsoft Jet database engine, shared by the DAO, ADODB, ADOX and JetOleDb
// stand-ins: a Jet database (.mdb, .otd, ...) is kept as a SQLite file at the same path, through
// Mono.Data.Sqlite, and the Jet SQL the program sends is turned into SQLite's form here.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace JetSqlite
{
    /// <summary>A Jet error: VB's Err.Number reads the Jet error number (3022, 3078, ...).</summary>
    internal static class JetError
    {
        /// <summary>
        /// Turns Jet SQL into SQLite SQL and converts values between the program, Jet's types and
        /// the SQLite file. Translate lexes the text into tokens, takes out a leading PARAMETERS
        /// clause, and rewrites expressions one token at a time: named and positional parameters,
        /// True and False, &amp;, LIKE patterns and some functions. Top and Plus then rewrite the
        /// tokens, and DELETE, INSERT, UPDATE and SELECT INTO get reshaped for their kind. Emit
        /// rebuilds the SQLite text into a SqlPlan, along with the parameter order, any IN 'path'
        /// database and any SELECT INTO target. JetTypes maps Jet type names and DAO numbers to
        /// SQLite declarations, and moves values in and out with ToDb, FromDb and Coerce. JetError
        /// wraps failures as a COMException whose HRESULT is 0x800A0000 ORed with the Jet error
        /// number.
        /// </summary>
        public static COMException Make(int code, string message)
        {
            return new COMException(message, unchecked((int)0x800A0000) | code);
        }

        public static Exception From(SqliteException ex, string sql)
        {
            string m = ex.Message;
            int code = 3000;
            // Jet reports its own error numbers directly. Here the number is guessed from the
            // wording of SQLite's message, and any message that matches none of these checks gets
            // 3000.
            if (m.Contains("UNIQUE constraint") || m.Contains("PRIMARY KEY must be unique") || m.Contains("is not unique")) code = 3022;
            else if (m.Contains("no such table")) code = 3078;
            else if (m.Contains("already exists")) code = 3010;
            else if (m.Contains("NOT NULL constraint")) code = 3314;
            else if (m.Contains("no such column")) code = 3061;
            else if (m.Contains("not a database") || m.Contains("malformed")) code = 3343;
            else if (m.Contains("locked") || m.Contains("busy")) code = 3218;
            else if (m.Contains("unable to open")) code = 3044;
            else if (m.Contains("syntax error")) code = 3134;
            return Make(code, m + (sql == null ? "" : " [" + sql + "]"));
        }
    }

    /// <summary>Jet column types, their SQLite declaration here, and the values they hold.</summary>
    internal static class JetTypes
    {
        // DAO DataTypeEnum numbers.
        public const int Boolean = 1, Byte = 2, Integer = 3, Long = 4, Currency = 5, Single = 6, Double = 7,
            Date = 8, Binary = 9, Text = 10, LongBinary = 11, Memo = 12, Guid = 15, BigInt = 16, Char = 18, Decimal = 20;

        /// <summary>A Jet type name (with its size, if any) as the SQLite declaration stored in the file.</summary>
        public static string Declare(string jetType, string size, out bool counter)
        {
            counter = false;
            switch (jetType.ToUpperInvariant())
            {
                case "TEXT": case "VARCHAR": case "CHAR": case "CHARACTER": case "STRING": case "NVARCHAR": case "NCHAR": case "ALPHANUMERIC":
                    return "TEXT(" + (string.IsNullOrEmpty(size) ? "255" : size) + ")";
                case "MEMO": case "LONGTEXT": case "LONGCHAR": case "NOTE": case "NTEXT":
                    return "LONGTEXT";
                case "BYTE": case "TINYINT": case "INTEGER1":
                    return "TINYINT";
                case "SHORT": case "SMALLINT": case "INTEGER2":
                    return "SMALLINT";
                case "LONG": case "INT": case "INTEGER": case "INTEGER4":
                    return "INT";
                case "COUNTER": case "AUTOINCREMENT": case "IDENTITY":
                    counter = true; return "INTEGER";
                case "BIT": case "YESNO": case "BOOLEAN": case "LOGICAL": case "LOGICAL1":
                    return "BIT";
                case "DATETIME": case "DATE": case "TIME": case "TIMESTAMP":
                    return "DATETIME";
                case "DOUBLE": case "FLOAT": case "FLOAT8": case "IEEEDOUBLE": case "NUMBER":
                    return "DOUBLE";
                case "SINGLE": case "REAL": case "FLOAT4": case "IEEESINGLE":
                    return "REAL";
                case "CURRENCY": case "MONEY":
                    return "CURRENCY";
                case "LONGBINARY": case "IMAGE": case "OLEOBJECT": case "GENERAL": case "BLOB":
                    return "LONGBLOB";
                case "BINARY": case "VARBINARY":
                    return "BLOB(" + (string.IsNullOrEmpty(size) ? "255" : size) + ")";
                case "GUID": case "UNIQUEIDENTIFIER":
                    return "GUID";
                case "DECIMAL": case "NUMERIC": case "DEC":
                    return "DECIMAL";
                case "BIGINT":
                    return "BIGINT";
            }
            throw JetError.Make(3292, "Syntax error in field definition: unknown type " + jetType);
        }

        /// <summary>A DAO type number as the SQLite declaration.</summary>
        public static string Declare(int daoType, int size)
        {
            switch (daoType)
            {
                case Boolean: return "BIT";
                case Byte: return "TINYINT";
                case Integer: return "SMALLINT";
                case Long: return "INT";
                case Currency: return "CURRENCY";
                case Single: return "REAL";
                case Double: return "DOUBLE";
                case Date: return "DATETIME";
                case Binary: return "BLOB(" + (size > 0 ? size : 255) + ")";
                case Text: case Char: return "TEXT(" + (size > 0 ? size : 255) + ")";
                case LongBinary: return "LONGBLOB";
                case Memo: return "LONGTEXT";
                case Guid: return "GUID";
                case BigInt: return "BIGINT";
                case Decimal: return "DECIMAL";
            }
            return "DOUBLE";
        }

        public static bool IsText(string decl)
        {
            decl = (decl ?? "").ToUpperInvariant();
            return decl.StartsWith("TEXT") || decl == "LONGTEXT" || decl.Contains("CHAR");
        }

        /// <summary>The DAO type number of a stored declaration (or of a value when there is none).</summary>
        public static int DaoType(string decl, object sample)
        {
            string d = (decl ?? "").ToUpperInvariant();
            int p = d.IndexOf('(');
            if (p >= 0) d = d.Substring(0, p);
            switch (d.Trim())
            {
                case "TEXT": case "VARCHAR": case "CHAR": return Text;
                case "LONGTEXT": case "MEMO": return Memo;
                case "TINYINT": return Byte;
                case "SMALLINT": return Integer;
                case "INT": case "INTEGER": case "COUNTER": return Long;
                case "BIT": return Boolean;
                case "DATETIME": return Date;
                case "DOUBLE": return Double;
                case "REAL": return Single;
                case "CURRENCY": return Currency;
                case "LONGBLOB": return LongBinary;
                case "BLOB": return Binary;
                case "GUID": return Guid;
                case "DECIMAL": return Decimal;
                case "BIGINT": return BigInt;
            }
            if (sample is string) return Memo;
            if (sample is int || sample is long) return Long;
            if (sample is DateTime) return Date;
            if (sample is bool) return Boolean;
            if (sample is byte[]) return LongBinary;
            return Double;
        }

        public static int Size(string decl)
        {
            Match m = Regex.Match(decl ?? "", @"\((\d+)");
            if (m.Success) return int.Parse(m.Groups[1].Value);
            switch (DaoType(decl, null))
            {
                case Boolean: case Byte: return 1;
                case Integer: return 2;
                case Long: case Single: return 4;
                case Currency: case Double: case Date: case BigInt: return 8;
                case Guid: return 16;
            }
            return 0;
        }

        public const string DateFormat = "yyyy-MM-dd HH:mm:ss";

        public static string DateText(DateTime d)
        {
            return d.Millisecond == 0 ? d.ToString(DateFormat, CultureInfo.InvariantCulture)
                                      : d.ToString(DateFormat + ".fff", CultureInfo.InvariantCulture);
        }

        /// <summary>A program value as it is stored: dates as sortable text, True as Jet's -1.</summary>
        public static object ToDb(object v)
        {
            if (v == null || v is DBNull || v is System.Reflection.Missing) return DBNull.Value;
            if (v is IJetValue) return ToDb(((IJetValue)v).JetValue);
            if (v is bool) return (bool)v ? -1L : 0L;
            // Jet keeps a Date/Time value as a double counting days from 1899-12-30. This stub
            // stores it as text in the yyyy-MM-dd HH:mm:ss form, with .fff added when there are
            // milliseconds, and FromDb parses it back.
            if (v is DateTime) return DateText((DateTime)v);
            // Jet keeps Currency as an exact fixed-point number with four decimal places, and
            // Decimal exactly. Here both are stored as a double, and FromDb turns Currency back
            // into a decimal only from that double.
            if (v is decimal) return (double)(decimal)v;
            if (v is float) return (double)(float)v;
            if (v is Enum) return Convert.ToInt64(v);
            if (v is char) return v.ToString();
            // Jet stores a GUID as 16 bytes. This stub stores its braced text form instead, so the
            // file holds a string for it.
            if (v is Guid) return ((Guid)v).ToString("B");
            return v;
        }

        /// <summary>A value read from the file as Jet hands it out for the column's type.</summary>
        public static object FromDb(object v, string decl)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            switch (DaoType(decl, v))
            {
                case Long:
                    if (v is long && (long)v >= int.MinValue && (long)v <= int.MaxValue) return (int)(long)v;
                    if (v is string || v is double) return Convert.ToInt32(v, CultureInfo.InvariantCulture);
                    return v;
                case Date:
                    if (v is string) { DateTime d; if (TryParseStored((string)v, out d)) return d; }
                    return v;
                case Boolean:
                    if (v is long) return (long)v != 0;
                    return v;
                case Currency:
                    if (v is double || v is long) return Convert.ToDecimal(v, CultureInfo.InvariantCulture);
                    return v;
                case Memo:
                    if (v is string && string.IsNullOrEmpty(decl)) { DateTime d; if (TryParseStored((string)v, out d)) return d; }
                    return v;
            }
            return v;
        }

        public static bool TryParseStored(string s, out DateTime d)
        {
            return DateTime.TryParseExact(s, new[] { DateFormat, DateFormat + ".fff", "yyyy-MM-dd" },
                CultureInfo.InvariantCulture, DateTimeStyles.None, out d);
        }

        /// <summary>Converts a value set into a field to the field's type, as Jet does on assignment.</summary>
        public static object Coerce(object v, int daoType)
        {
            if (v == null || v is DBNull || v is System.Reflection.Missing) return DBNull.Value;
            if (v is IJetValue) return Coerce(((IJetValue)v).JetValue, daoType);
            try
            {
                switch (daoType)
                {
                    case Boolean:
                        bool b;
                        if (v is string) return bool.TryParse((string)v, out b) ? b : double.Parse((string)v) != 0;
                        return Convert.ToBoolean(v);
                    case Byte: return Convert.ToByte(v);
                    case Integer: return Convert.ToInt16(v);
                    case Long: return Convert.ToInt32(v);
                    case BigInt: return Convert.ToInt64(v);
                    case Single: return Convert.ToSingle(v);
                    case Double: return Convert.ToDouble(v);
                    case Currency: case Decimal: return Convert.ToDecimal(v);
                    case Date: return v is double ? DateTime.FromOADate((double)v) : Convert.ToDateTime(v);
                    case Text: case Memo: case Char: return v is byte[] ? Encoding.Unicode.GetString((byte[])v) : Convert.ToString(v);
                }
            }
            catch (FormatException) { throw JetError.Make(3421, "Data type conversion error."); }
            catch (InvalidCastException) { throw JetError.Make(3421, "Data type conversion error."); }
            catch (OverflowException) { throw JetError.Make(3421, "Data type conversion error."); }
            return v;
        }
    }

    /// <summary>Something that stands for a value in SQL or in a field (a DAO or ADO Field).</summary>
    internal interface IJetValue
    {
        object JetValue { get; }
    }

    internal enum TK { Ws, Str, Brk, Word, Num, Date, Op, LP, RP, Comma, Semi, Param }

    internal sealed class Tok
    {
        public TK K;
        public string S;      // text as written (Word/Num/Op), or the value (Str/Brk/Date/Param name)
        public Tok(TK k, string s) { K = k; S = s; }
        public bool Is(string w) { return K == TK.Word && string.Equals(S, w, StringComparison.OrdinalIgnoreCase); }
        public string Name { get { return K == TK.Brk || K == TK.Word ? S : null; } }
        public override string ToString() { return JetSql.Emit(new List<Tok> { this }); }
    }

    /// <summary>A translated statement: the SQLite text, and where its parameters go, in order.</summary>
    internal sealed class SqlPlan
    {
        public string Kind;              // SELECT, INSERT, UPDATE, DELETE, DDL, SELECTINTO, ...
        public string Sql;
        public List<string> Params = new List<string>();   // a name, or "?" for the next positional value
        public List<string> Declared = new List<string>(); // PARAMETERS declarations, in order
        public List<string> DeclaredTypes = new List<string>();
        public List<Tok> Toks;           // the translated tokens (DDL is interpreted from these)
        public string Attach;            // IN 'path' database of INSERT INTO / SELECT INTO
        public string IntoTable;         // target of SELECT ... INTO
    }

    /// <summary>Turns Jet SQL into SQLite SQL.</summary>
    internal static class JetSql
    {
        static readonly CultureInfo US = new CultureInfo("en-US");

        public static List<Tok> Lex(string s)
        {
            var r = new List<Tok>();
            int i = 0, n = s.Length;
            while (i < n)
            {
                char c = s[i];
                int st = i;
                if (char.IsWhiteSpace(c)) { while (i < n && char.IsWhiteSpace(s[i])) i++; r.Add(new Tok(TK.Ws, " ")); continue; }
                if (c == '\'' || c == '"')
                {
                    var sb = new StringBuilder();
                    i++;
                    while (i < n)
                    {
                        if (s[i] == c) { if (i + 1 < n && s[i + 1] == c) { sb.Append(c); i += 2; continue; } i++; break; }
                        sb.Append(s[i++]);
                    }
                    r.Add(new Tok(TK.Str, sb.ToString()));
                    continue;
                }
                if (c == '[')
                {
                    var sb = new StringBuilder();
                    i++;
                    while (i < n)
                    {
                        if (s[i] == ']') { if (i + 1 < n && s[i + 1] == ']') { sb.Append(']'); i += 2; continue; } i++; break; }
                        sb.Append(s[i++]);
                    }
                    r.Add(new Tok(TK.Brk, sb.ToString()));
                    continue;
                }
                if (c == '#')
                {
                    int e = s.IndexOf('#', i + 1);
                    DateTime d;
                    if (e > i && ParseDateLiteral(s.Substring(i + 1, e - i - 1), out d))
                    {
                        r.Add(new Tok(TK.Date, JetTypes.DateText(d)));
                        i = e + 1;
                        continue;
                    }
                    r.Add(new Tok(TK.Op, "#")); i++; continue;
                }
                if (char.IsLetter(c) || c == '_' || c == '@' || c == '$')
                {
                    while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '@' || s[i] == '$')) i++;
                    r.Add(new Tok(TK.Word, s.Substring(st, i - st)));
                    continue;
                }
                if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
                {
                    while (i < n && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                    if (i < n && (s[i] == 'e' || s[i] == 'E') && i + 1 < n && (char.IsDigit(s[i + 1]) || ((s[i + 1] == '-' || s[i + 1] == '+') && i + 2 < n && char.IsDigit(s[i + 2]))))
                    {
                        i += 2;
                        while (i < n && char.IsDigit(s[i])) i++;
                    }
                    r.Add(new Tok(TK.Num, s.Substring(st, i - st)));
                    continue;
                }
                i++;
                switch (c)
                {
                    case '(': r.Add(new Tok(TK.LP, "(")); break;
                    case ')': r.Add(new Tok(TK.RP, ")")); break;
                    case ',': r.Add(new Tok(TK.Comma, ",")); break;
                    case ';': r.Add(new Tok(TK.Semi, ";")); break;
                    case '?': r.Add(new Tok(TK.Param, "?")); break;
                    default:
                        if (i < n && ((c == '<' && (s[i] == '>' || s[i] == '=')) || (c == '>' && s[i] == '=') || (c == '!' && s[i] == '=') || (c == '|' && s[i] == '|')))
                        { r.Add(new Tok(TK.Op, s.Substring(st, 2))); i++; }
                        else r.Add(new Tok(TK.Op, c.ToString()));
                        break;
                }
            }
            return r;
        }

        static bool ParseDateLiteral(string s, out DateTime d)
        {
            s = s.Trim();
            if (s.IndexOf('/') < 0 && s.IndexOf('-') < 0)
            {
                // A time alone is a time on Jet's day zero.
                DateTime t;
                if (DateTime.TryParse(s, US, DateTimeStyles.NoCurrentDateDefault, out t))
                { d = new DateTime(1899, 12, 30) + t.TimeOfDay; return true; }
                d = default(DateTime);
                return false;
            }
            return DateTime.TryParse(s, US, DateTimeStyles.None, out d);
        }

        public static string Quote(string name)
        {
            return name.IndexOf(']') >= 0 ? "\"" + name.Replace("\"", "\"\"") + "\"" : "[" + name + "]";
        }

        public static string Emit(List<Tok> t)
        {
            var sb = new StringBuilder();
            foreach (Tok k in t)
            {
                switch (k.K)
                {
                    case TK.Str: case TK.Date: sb.Append('\'').Append(k.S.Replace("'", "''")).Append('\''); break;
                    case TK.Brk: sb.Append(Quote(k.S)); break;
                    case TK.Param: sb.Append('?'); break;
                    default: sb.Append(k.S); break;
                }
            }
            return sb.ToString();
        }

        /// <summary>Index of the next token that is not white space, or -1.</summary>
        public static int Next(List<Tok> t, int i)
        {
            for (i++; i < t.Count; i++) if (t[i].K != TK.Ws) return i;
            return -1;
        }

        static int FindWord(List<Tok> t, int from, string w)
        {
            int depth = 0;
            for (int i = from; i < t.Count; i++)
            {
                if (t[i].K == TK.LP) depth++;
                else if (t[i].K == TK.RP) depth--;
                else if (depth == 0 && t[i].Is(w)) return i;
            }
            return -1;
        }

        /// <summary>
        /// Translates one Jet statement. paramNames are the names a DAO query's caller gives values for;
        /// ansi92 is true for ADO/OLE DB (% and _ wildcards, @names are positional parameters).
        /// </summary>
        public static SqlPlan Translate(string jet, IEnumerable<string> paramNames, bool ansi92)
        {
            var plan = new SqlPlan();
            List<Tok> t = Lex(jet);

            // PARAMETERS a Text, [b] Long; declares the query's parameters.
            int f = Next(t, -1);
            if (f >= 0 && t[f].Is("PARAMETERS"))
            {
                int semi = t.FindIndex(f, x => x.K == TK.Semi);
                if (semi < 0) semi = t.Count - 1;
                int depth = 0;
                bool expectName = true;
                for (int i = f + 1; i < semi; i++)
                {
                    Tok k = t[i];
                    if (k.K == TK.LP) depth++;
                    else if (k.K == TK.RP) depth--;
                    else if (k.K == TK.Comma && depth == 0) expectName = true;
                    else if (expectName && (k.K == TK.Brk || k.K == TK.Word)) { plan.Declared.Add(k.S); plan.DeclaredTypes.Add(""); expectName = false; }
                    else if (!expectName && depth == 0 && k.K == TK.Word && plan.DeclaredTypes[plan.DeclaredTypes.Count - 1] == "") plan.DeclaredTypes[plan.DeclaredTypes.Count - 1] = k.S;
                }
                t.RemoveRange(0, semi + 1);
            }
            // One statement: a trailing ';' goes.
            while (t.Count > 0 && (t[t.Count - 1].K == TK.Ws || t[t.Count - 1].K == TK.Semi)) t.RemoveAt(t.Count - 1);
            while (t.Count > 0 && t[0].K == TK.Ws) t.RemoveAt(0);

            var names = new HashSet<string>(plan.Declared, StringComparer.OrdinalIgnoreCase);
            if (paramNames != null) foreach (string p in paramNames) names.Add(p);

            // Expressions.
            for (int i = 0; i < t.Count; i++)
            {
                Tok k = t[i];
                int nx = Next(t, i);
                bool call = nx >= 0 && t[nx].K == TK.LP;
                bool qualified = (i > 0 && t[i - 1].K == TK.Op && t[i - 1].S == ".") || (nx >= 0 && t[nx].K == TK.Op && t[nx].S == ".");
                // Jet's & treats a Null operand as an empty string. SQLite's || gives NULL when
                // either side is NULL, so the rewritten concatenation differs from Jet whenever an
                // operand is Null.
                if (k.K == TK.Op && k.S == "&") k.S = "||";
                else if (k.K == TK.Param) plan.Params.Add("?");
                else if ((k.K == TK.Word || k.K == TK.Brk) && !qualified && names.Contains(k.S))
                {
                    t[i] = new Tok(TK.Param, k.S);
                    plan.Params.Add(k.S);
                }
                else if (k.K == TK.Word && ansi92 && k.S.StartsWith("@") && !k.S.StartsWith("@@"))
                {
                    t[i] = new Tok(TK.Param, k.S);
                    plan.Params.Add("?");
                }
                else if (k.K == TK.Word && !qualified)
                {
                    if (k.Is("True") && !call) t[i] = new Tok(TK.Num, "-1");
                    else if (k.Is("False") && !call) t[i] = new Tok(TK.Num, "0");
                    else if (k.Is("@@IDENTITY")) k.S = "last_insert_rowid()";
                    else if (call && (k.Is("Left") || k.Is("Right") || k.Is("UCase") || k.Is("Fix"))) k.S = "JET" + k.S.ToUpperInvariant();
                    else if (k.Is("LIKE") && !ansi92 && nx >= 0 && t[nx].K == TK.Str)
                    {
                        bool esc;
                        t[nx] = new Tok(TK.Str, LikePattern(t[nx].S, out esc));
                        if (esc) t.Insert(nx + 1, new Tok(TK.Word, " ESCAPE '\\'"));
                    }
                }
            }

            Top(t);
            Plus(t);
            f = Next(t, -1);
            plan.Kind = f < 0 ? "" : t[f].S.ToUpperInvariant();
            switch (plan.Kind)
            {
                case "SELECT": Select(t, plan); break;
                case "DELETE":
                    {
                        // DELETE * FROM t, DELETE t.* FROM t
                        int from = FindWord(t, f, "FROM");
                        if (from > f + 1) t.RemoveRange(f + 1, from - f - 1);
                        t.Insert(f + 1, new Tok(TK.Ws, " "));
                        // DELETE FROM t INNER JOIN u ON ... WHERE w: the rows of t that the join finds
                        int tbl = Next(t, Next(t, f));
                        if (tbl >= 0 && FindWord(t, tbl, "JOIN") >= 0)
                        {
                            var join = t.GetRange(tbl, t.Count - tbl);
                            t.RemoveRange(tbl + 1, t.Count - tbl - 1);
                            t.Add(new Tok(TK.Word, " WHERE rowid IN (SELECT "));
                            t.Add(join[0]);
                            t.Add(new Tok(TK.Word, ".rowid FROM "));
                            t.AddRange(join);
                            t.Add(new Tok(TK.RP, ")"));
                        }
                        break;
                    }
                case "INSERT":
                    {
                        int into = Next(t, f);
                        int tbl = into >= 0 ? Next(t, into) : -1;
                        // INSERT INTO t [(fields)] IN 'file' SELECT ...
                        int inw = tbl >= 0 ? Next(t, tbl) : -1;
                        if (inw >= 0 && t[inw].K == TK.LP) inw = Next(t, t.FindIndex(inw, x => x.K == TK.RP));
                        if (inw >= 0 && t[inw].Is("IN") && Next(t, inw) >= 0 && t[Next(t, inw)].K == TK.Str)
                        {
                            int p = Next(t, inw);
                            plan.Attach = t[p].S;
                            t.RemoveRange(inw, p - inw + 1);
                            t.Insert(tbl, new Tok(TK.Word, "jetin."));
                        }
                        break;
                    }
                case "UPDATE": Update(t, f); break;
                case "CREATE": case "ALTER": case "DROP": plan.Kind = "DDL"; break;
            }
            plan.Toks = t;
            plan.Sql = Emit(t);
            return plan;
        }

        /// <summary>SELECT [DISTINCT] TOP n ... becomes SELECT ... LIMIT n, also in a subquery.</summary>
        static void Top(List<Tok> t)
        {
            // Jet's TOP n also returns rows tied with the last one under ORDER BY, and TOP n
            // PERCENT takes a share of the rows. The LIMIT n made here returns at most n rows, and
            // a PERCENT that follows the number is not recognized.
            for (int i = 0; i < t.Count; i++)
            {
                if (!t[i].Is("SELECT")) continue;
                int k = Next(t, i);
                if (k >= 0 && (t[k].Is("DISTINCT") || t[k].Is("DISTINCTROW") || t[k].Is("ALL"))) k = Next(t, k);
                if (k < 0 || !t[k].Is("TOP")) continue;
                int n = Next(t, k);
                string limit = t[n].S;
                t.RemoveRange(k, n - k + 1);
                int depth = 0, end = t.Count;
                for (int j = k; j < t.Count; j++)
                {
                    if (t[j].K == TK.LP) depth++;
                    else if (t[j].K == TK.RP) { if (depth == 0) { end = j; break; } depth--; }
                }
                t.Insert(end, new Tok(TK.Word, " LIMIT " + limit));
            }
        }

        static readonly HashSet<string> Keywords = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
            { "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "IN", "IS", "NULL", "LIKE", "BETWEEN", "SET", "VALUES", "ON", "AS", "ORDER", "BY", "GROUP", "HAVING" };

        /// <summary>
        /// Jet's + joins two texts and adds two numbers: a + b between plain operands (names,
        /// literals, parameters) becomes JETPLUS(a, b), which does the one or the other.
        /// </summary>
        static void Plus(List<Tok> t)
        {
            for (int i = 0; i < t.Count; i++)
            {
                if (t[i].K != TK.Op || t[i].S != "+") continue;
                int ls, le = Prev(t, i), re, rs = Next(t, i);
                if (le < 0 || rs < 0 || !Operand(t, le, -1, out ls) || !Operand(t, rs, 1, out re)) continue;
                int before = Prev(t, ls), after = Next(t, re);
                if ((before >= 0 && t[before].K == TK.Op && "*/-^\\".Contains(t[before].S)) || (after >= 0 && t[after].K == TK.Op && "*/^\\".Contains(t[after].S))) continue;
                var left = t.GetRange(ls, le - ls + 1);
                var right = t.GetRange(rs, re - rs + 1);
                var call = new List<Tok> { new Tok(TK.Word, "JETPLUS"), new Tok(TK.LP, "(") };
                call.AddRange(left);
                call.Add(new Tok(TK.Comma, ","));
                call.AddRange(right);
                call.Add(new Tok(TK.RP, ")"));
                t.RemoveRange(ls, re - ls + 1);
                t.InsertRange(ls, call);
                i = ls;
            }
        }

        static int Prev(List<Tok> t, int i)
        {
            for (i--; i >= 0; i--) if (t[i].K != TK.Ws) return i;
            return -1;
        }

        // A plain operand ending (dir -1) or starting (dir 1) at i: a literal, a parameter, a name or
        // x.y, or a JETPLUS(...) made before; its other end goes to other.
        static bool Operand(List<Tok> t, int i, int dir, out int other)
        {
            other = i;
            Tok k = t[i];
            if (dir < 0 && k.K == TK.RP)
            {
                int d = 0, j = i;
                for (; j >= 0; j--) { if (t[j].K == TK.RP) d++; else if (t[j].K == TK.LP && --d == 0) break; }
                int w = Prev(t, j);
                if (w < 0 || !t[w].Is("JETPLUS")) return false;
                other = w;
                return true;
            }
            if (k.K == TK.Str || k.K == TK.Param || k.K == TK.Date) return true;
            if (k.K != TK.Brk && !(k.K == TK.Word && !Keywords.Contains(k.S))) return false;
            int dot = dir < 0 ? Prev(t, i) : Next(t, i);
            if (dot >= 0 && t[dot].K == TK.Op && t[dot].S == ".")
            {
                int n = dir < 0 ? Prev(t, dot) : Next(t, dot);
                if (n < 0 || (t[n].K != TK.Brk && t[n].K != TK.Word)) return false;
                other = n;
            }
            if (dir > 0)
            {
                int nx = Next(t, other);
                if (nx >= 0 && t[nx].K == TK.LP) return false;   // a function call
            }
            return true;
        }

        /// <summary>Jet's * ? wildcards (and [x] for a literal x) as LIKE's % _ .</summary>
        static string LikePattern(string p, out bool escaped)
        {
            // Jet's LIKE also treats # as one digit and accepts character lists and ranges such as
            // [a-z] or [!x]. Here only *, ? and a one-character [x] are rewritten. Any other
            // bracket text is copied as written, and %, _ and \ are escaped so that SQLite reads
            // them literally.
            var sb = new StringBuilder();
            escaped = false;
            for (int i = 0; i < p.Length; i++)
            {
                char c = p[i];
                if (c == '*') sb.Append('%');
                else if (c == '?') sb.Append('_');
                else if (c == '[' && i + 2 < p.Length && p[i + 2] == ']') { c = p[i + 1]; i += 2; Lit(sb, c, ref escaped); }
                else Lit(sb, c, ref escaped);
            }
            return sb.ToString();
        }

        static void Lit(StringBuilder sb, char c, ref bool escaped)
        {
            if (c == '%' || c == '_' || c == '\\') { sb.Append('\\'); escaped = true; }
            sb.Append(c);
        }

        static void Select(List<Tok> t, SqlPlan plan)
        {
            int f = Next(t, -1);
            int i = Next(t, f);
            if (i >= 0 && (t[i].Is("DISTINCT") || t[i].Is("DISTINCTROW") || t[i].Is("ALL")))
            {
                if (t[i].Is("DISTINCTROW")) t[i].S = "DISTINCT";
                i = Next(t, i);
            }
            // SELECT ... INTO t [IN 'path'] FROM ...
            int into = FindWord(t, f, "INTO");
            int from = FindWord(t, f, "FROM");
            if (into > 0 && (from < 0 || into < from))
            {
                int tbl = Next(t, into);
                plan.IntoTable = t[tbl].S;
                int end = tbl;
                int inw = Next(t, tbl);
                if (inw >= 0 && t[inw].Is("IN") && t[Next(t, inw)].K == TK.Str)
                {
                    end = Next(t, inw);
                    plan.Attach = t[end].S;
                }
                t.RemoveRange(into, end - into + 1);
                plan.Kind = "SELECTINTO";
            }
        }

        /// <summary>
        /// UPDATE a INNER JOIN b ON c SET a.x = ... WHERE w  ->  UPDATE a SET x = ... FROM b WHERE (c) AND (w);
        /// UPDATE a, b SET a.x = ... WHERE w  ->  UPDATE a SET x = ... FROM b WHERE w;
        /// SET's targets lose their table name.
        /// </summary>
        static void Update(List<Tok> t, int f)
        {
            int set = FindWord(t, f, "SET");
            if (set < 0) return;
            int where = FindWord(t, set, "WHERE");
            int end = where < 0 ? t.Count : where;
            // Targets: drop "x." before the column of each assignment.
            int depth = 0;
            bool lhs = true;
            for (int i = set + 1; i < end; i++)
            {
                if (t[i].K == TK.LP) depth++;
                else if (t[i].K == TK.RP) depth--;
                else if (depth == 0 && t[i].K == TK.Comma) lhs = true;
                else if (depth == 0 && t[i].K == TK.Op && t[i].S == "=") lhs = false;
                else if (lhs && depth == 0 && (t[i].K == TK.Brk || t[i].K == TK.Word))
                {
                    int d = Next(t, i);
                    if (d >= 0 && t[d].K == TK.Op && t[d].S == ".") { t.RemoveRange(i, d - i + 1); end -= d - i + 1; if (where >= 0) where -= d - i + 1; i--; }
                }
            }
            int join = -1;
            for (int i = f + 1; i < set; i++) if (t[i].Is("JOIN")) { join = i; break; }
            if (join < 0)
            {
                // UPDATE a, b SET ... WHERE w  ->  UPDATE a SET ... FROM b WHERE w
                int comma = -1;
                for (int i = f + 1; i < set; i++) if (t[i].K == TK.Comma) { comma = i; break; }
                if (comma < 0) return;
                var others = t.GetRange(comma + 1, set - comma - 1);
                var sets = t.GetRange(set, end - set);
                var tail = t.GetRange(end, t.Count - end);
                t.RemoveRange(comma, t.Count - comma);
                t.Add(new Tok(TK.Ws, " "));
                t.AddRange(sets);
                t.Add(new Tok(TK.Word, " FROM "));
                t.AddRange(others);
                t.Add(new Tok(TK.Ws, " "));
                t.AddRange(tail);
                return;
            }
            int on = FindWord(t, join, "ON");
            int kind = join;
            int p = join - 1;
            while (p > f && (t[p].K == TK.Ws || t[p].Is("INNER") || t[p].Is("LEFT") || t[p].Is("OUTER"))) { if (t[p].K != TK.Ws) kind = p; p--; }
            var joined = t.GetRange(join + 1, on - join - 1);
            var cond = t.GetRange(on + 1, set - on - 1);
            var assign = t.GetRange(set, end - set);
            var rest = where < 0 ? new List<Tok>() : t.GetRange(where + 1, t.Count - where - 1);
            var head = t.GetRange(0, kind);
            t.Clear();
            t.AddRange(head);
            t.Add(new Tok(TK.Ws, " "));
            t.AddRange(assign);
            t.Add(new Tok(TK.Word, " FROM "));
            t.AddRange(joined);
            t.Add(new Tok(TK.Word, " WHERE ("));
            t.AddRange(cond);
            t.Add(new Tok(TK.RP, ")"));
            if (rest.Count > 0)
            {
                t.Add(new Tok(TK.Word, " AND ("));
                t.AddRange(rest);
                t.Add(new Tok(TK.RP, ")"));
            }
        }
    }
}
