// Stand-in for kernel32's private profile functions (GetPrivateProfileStringA,
// WritePrivateProfileStringA, WritePrivateProfileSectionA), which don't exist under Mono: they read
// and write INI files ([section] lines, key=value lines, ';' comments) with kernel32's rules:
// section and key names ignore case, values are trimmed and lose one pair of surrounding quotes,
// a missing file or key gives the default, and the answer is written into the caller's buffer
// string, cut to its size, as the API writes into the buffer it is handed.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace Kernel32
{
    public static class PrivateProfile
    {
        static readonly Encoding Ansi = Encoding.GetEncoding(1252);
        static readonly object Gate = new object();

        static string NativePath(string path)
        {
            return Path.DirectorySeparatorChar == '\\' ? path : path.Replace('\\', '/');
        }

        static List<string> ReadLines(string file)
        {
            // No file named: Windows reads win.ini, which holds none of the program's keys.
            if (file == null) return new List<string>();
            file = NativePath(file);
            return File.Exists(file) ? File.ReadAllLines(file, Ansi).ToList() : new List<string>();
        }

        static string SectionName(string line)
        {
            string t = line.Trim();
            return t.StartsWith("[") && t.IndexOf(']') > 0 ? t.Substring(1, t.IndexOf(']') - 1).Trim() : null;
        }

        /// <summary>Index of the section's header line, or -1; and the end (exclusive) of its lines.</summary>
        static int FindSection(List<string> lines, string section, out int end)
        {
            end = -1;
            for (int i = 0; i < lines.Count; i++)
            {
                if (!string.Equals(SectionName(lines[i]), section, StringComparison.OrdinalIgnoreCase)) continue;
                end = i + 1;
                while (end < lines.Count && SectionName(lines[end]) == null) end++;
                return i;
            }
            return -1;
        }

        static bool SplitEntry(string line, out string key, out string value)
        {
            key = value = null;
            string t = line.TrimStart();
            if (t.Length == 0 || t[0] == ';' || t.IndexOf('=') < 0) return false;
            key = t.Substring(0, t.IndexOf('=')).Trim();
            value = t.Substring(t.IndexOf('=') + 1).Trim();
            if (value.Length >= 2 && (value[0] == '"' || value[0] == '\'') && value[value.Length - 1] == value[0])
                value = value.Substring(1, value.Length - 2);
            return true;
        }

        /// <summary>
        /// With a key: its value (or the default). Without a key: the section's key names, each
        /// ending in a null, then a final null. Without a section: the section names so. Returns the
        /// characters written before the final null; a value cut short returns nSize - 1, a list cut
        /// short nSize - 2.
        /// </summary>
        public static int GetPrivateProfileStringA(string section, string key, string defaultValue, ref string returnedString, int size, string file)
        {
            List<string> lines;
            lock (Gate) lines = ReadLines(file);
            if (section == null || key == null)
            {
                IEnumerable<string> names;
                if (section == null)
                    names = lines.Select(SectionName).Where(n => n != null);
                else
                {
                    int end, start = FindSection(lines, section, out end);
                    var keys = new List<string>();
                    for (int i = start + 1; start >= 0 && i < end; i++)
                    {
                        string k, v;
                        if (SplitEntry(lines[i], out k, out v)) keys.Add(k);
                    }
                    names = keys;
                }
                var list = new StringBuilder();
                foreach (string n in names) list.Append(n).Append('\0');
                string text = list.ToString();
                if (size < 2) { returnedString = size == 1 ? "\0" : ""; return 0; }
                if (text.Length + 1 > size)
                {
                    returnedString = text.Substring(0, size - 2) + "\0\0";
                    return size - 2;
                }
                returnedString = text + "\0";
                return text.Length;
            }
            string value = defaultValue ?? "";
            {
                int end, start = FindSection(lines, section, out end);
                for (int i = start + 1; start >= 0 && i < end; i++)
                {
                    string k, v;
                    if (SplitEntry(lines[i], out k, out v) && string.Equals(k, key, StringComparison.OrdinalIgnoreCase)) { value = v; break; }
                }
            }
            if (size < 1) { returnedString = ""; return 0; }
            if (value.Length + 1 > size)
            {
                returnedString = value.Substring(0, size - 1) + "\0";
                return size - 1;
            }
            returnedString = value + "\0";
            return value.Length;
        }

        static void WriteLines(string file, List<string> lines)
        {
            file = NativePath(file);
            string dir = Path.GetDirectoryName(file);
            if (!string.IsNullOrEmpty(dir) && !Directory.Exists(dir)) Directory.CreateDirectory(dir);
            File.WriteAllLines(file, lines, Ansi);
        }

        /// <summary>
        /// Sets the key's value, adding the section and key where missing; a null value removes
        /// the key, a null key the whole section. Returns 1, or 0 when the file can't be written.
        /// </summary>
        public static int WritePrivateProfileStringA(string section, string key, string value, string file)
        {
            try
            {
                lock (Gate)
                {
                    List<string> lines = ReadLines(file);
                    int end, start = FindSection(lines, section, out end);
                    if (key == null)
                    {
                        if (start >= 0) lines.RemoveRange(start, end - start);
                    }
                    else
                    {
                        if (start < 0)
                        {
                            if (value == null) return 1;
                            lines.Add("[" + section + "]");
                            start = lines.Count - 1;
                            end = lines.Count;
                        }
                        int at = -1;
                        for (int i = start + 1; i < end; i++)
                        {
                            string k, v;
                            if (SplitEntry(lines[i], out k, out v) && string.Equals(k, key, StringComparison.OrdinalIgnoreCase)) { at = i; break; }
                        }
                        if (value == null) { if (at >= 0) lines.RemoveAt(at); }
                        else if (at >= 0) lines[at] = key + "=" + value;
                        else
                        {
                            int insert = end;
                            while (insert > start + 1 && lines[insert - 1].Trim().Length == 0) insert--;
                            lines.Insert(insert, key + "=" + value);
                        }
                    }
                    WriteLines(file, lines);
                }
                return 1;
            }
            catch (IOException) { return 0; }
            catch (UnauthorizedAccessException) { return 0; }
        }

        /// <summary>
        /// Replaces the section's lines with the key=value pairs of data (each ending in a null),
        /// adding the section where missing. Returns 1, or 0 when the file can't be written.
        /// </summary>
        public static long WritePrivateProfileSectionA(string section, string data, string file)
        {
            try
            {
                lock (Gate)
                {
                    List<string> lines = ReadLines(file);
                    var entries = (data ?? "").Split('\0').Where(e => e.Length > 0).ToList();
                    int end, start = FindSection(lines, section, out end);
                    if (start < 0) { lines.Add("[" + section + "]"); lines.AddRange(entries); }
                    else { lines.RemoveRange(start + 1, end - start - 1); lines.InsertRange(start + 1, entries); }
                    WriteLines(file, lines);
                }
                return 1;
            }
            catch (IOException) { return 0; }
            catch (UnauthorizedAccessException) { return 0; }
        }
    }
}
