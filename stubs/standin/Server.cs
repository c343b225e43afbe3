// Shared by the managed stand-ins: the stand-in server's folder and state (ROOT/exchange.ini),
// Windows paths mapped onto this machine, and INI files as Windows reads and writes them.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace StandIn
{
    internal static class Server
    {
        /// <summary>ROOT, or null when no Exchange is installed on this machine.</summary>
        public static string Root
        {
            get
            {
                string root = Environment.GetEnvironmentVariable("EXCHANGE_STANDIN");
                return !string.IsNullOrEmpty(root) && File.Exists(Path.Combine(root, "exchange.ini")) ? root : null;
            }
        }

        public static string IniPath { get { return Path.Combine(Root, "exchange.ini"); } }

        /// <summary>The databases: every section of exchange.ini but [Server].</summary>
        public static IEnumerable<string> Databases
        {
            get { return Ini.Sections(IniPath).Where(s => !s.Equals("Server", StringComparison.OrdinalIgnoreCase)); }
        }

        public static string Get(string section, string key) { return Ini.Get(IniPath, section, key); }

        /// <summary>X:\a is ROOT/X/a, a shadow copy device is ROOT/shadows/..., any other path is this
        /// machine's with backslashes as separators; existing names match case-insensitively.</summary>
        public static string MapPath(string win)
        {
            string path = win.Trim('"').Replace('\\', '/');
            Match shadow = Regex.Match(path, @"^/*\?/GLOBALROOT/Device/", RegexOptions.IgnoreCase);
            if (shadow.Success)
                path = Root + "/shadows/" + path.Substring(shadow.Length);
            else if (Regex.IsMatch(path, "^[A-Za-z]:"))
                path = Root + "/" + char.ToUpperInvariant(path[0]) + "/" + path.Substring(2);
            string result = path.StartsWith("/") ? "/" : "";
            foreach (string name in path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string dir = result == "" ? "." : result;
                string match = Directory.Exists(dir) && !File.Exists(Path.Combine(dir, name)) && !Directory.Exists(Path.Combine(dir, name))
                    ? Directory.GetFileSystemEntries(dir).Select(Path.GetFileName).FirstOrDefault(n => n.Equals(name, StringComparison.OrdinalIgnoreCase))
                    : null;
                result = (result == "" || result.EndsWith("/") ? result : result + "/") + (match ?? name);
            }
            return result;
        }
    }

    internal static class Ini
    {
        public static IEnumerable<string> Sections(string file)
        {
            return Lines(file).Select(SectionOf).Where(s => s != null);
        }

        /// <summary>The key's trimmed value, or null when the file, section or key is missing.</summary>
        public static string Get(string file, string section, string key)
        {
            string[] lines = Lines(file);
            int end, at = Find(lines, section, key, out end);
            return at < 0 ? null : lines[at].Substring(lines[at].IndexOf('=') + 1).Trim();
        }

        /// <summary>Adds or replaces the key, creating the file and section as needed.</summary>
        public static void Set(string file, string section, string key, string value)
        {
            var lines = Lines(file).ToList();
            int end, at = Find(lines, section, key, out end);
            if (at >= 0)
                lines[at] = key + "=" + value;
            else
            {
                if (end < 0) { lines.Add("[" + section + "]"); end = lines.Count - 1; }
                lines.Insert(end + 1, key + "=" + value);
            }
            File.WriteAllLines(file, lines);
        }

        /// <summary>The index of the key's line, or -1; end is the section's last non-blank line
        /// (-1 when there is no such section).</summary>
        static int Find(IList<string> lines, string section, string key, out int end)
        {
            string current = null;
            end = -1;
            for (int i = 0; i < lines.Count; i++)
            {
                string line = lines[i].Trim();
                int eq = line.IndexOf('=');
                current = SectionOf(line) ?? current;
                if (SectionOf(line) == null && eq > 0 && Same(current, section) && Same(line.Substring(0, eq).Trim(), key))
                    return i;
                if (Same(current, section) && line != "") end = i;
            }
            return -1;
        }

        /// <summary>The name of a "[section]" line, or null for any other line.</summary>
        static string SectionOf(string line)
        {
            line = line.Trim();
            return line.StartsWith("[") && line.Contains("]") ? line.Substring(1, line.IndexOf(']') - 1).Trim() : null;
        }

        static bool Same(string a, string b) { return a != null && a.Equals(b, StringComparison.OrdinalIgnoreCase); }

        static string[] Lines(string file) { return File.Exists(file) ? File.ReadAllLines(file) : new string[0]; }
    }
}
