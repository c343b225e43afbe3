using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace WindowsApplication4.Tests
{
    /// <summary>A copy of the program's folder and a stand-in server of its own, laid out by
    /// stubs/setup-server; runs the program as its users do.</summary>
    public sealed class StandInHost : IDisposable
    {
        /// <summary>
        /// A new GUID per instance keeps hosts from sharing files.
        /// </summary>
        public readonly string Dir = Path.Combine(Path.GetTempPath(), "wa4-" + Guid.NewGuid().ToString("N"));
        public string App { get { return Path.Combine(Dir, "app"); } }
        public string Root { get { return Path.Combine(Dir, "root"); } }

        /// <summary>
        /// Found once, by searching upward from the test assembly's folder.
        /// </summary>
        static readonly string Repo = FindRepo();

        /// <summary>databases: "NAME=Type,Storage group,EDB drive,Log drive"; none: no server.</summary>
        public StandInHost(params string[] databases)
        {
            Copy(Path.Combine(Repo, "WindowsApplication4", "bin"), App);
            // With no databases, setup-server never runs, so Root holds no exchange.ini and
            // StandIn.Server.Root reports that no Exchange server is installed.
            if (databases.Length > 0)
                Assert.Equal(0, Start(Path.Combine(Repo, "stubs", "setup-server"), new[] { Root }.Concat(databases), Dir));
        }

        public int Run(params string[] args)
        {
            // xvfb-run -a picks a free display, letting the Windows Forms program start with no
            // screen.
            return Start("xvfb-run", new[] { "-a", "mono", "WindowsApplication4.exe" }.Concat(args), App);
        }

        int Start(string file, System.Collections.Generic.IEnumerable<string> args, string dir)
        {
            // Each argument is wrapped in quotes, so paths and lists containing spaces stay one
            // argument.
            var info = new ProcessStartInfo(file, string.Join(" ", args.Select(a => "\"" + a + "\""))) { UseShellExecute = false, WorkingDirectory = dir };
            info.EnvironmentVariables["EXCHANGE_STANDIN"] = Root;
            // MONO_IOMAP=all lets Mono accept the program's backslashed, case-insensitive paths,
            // and MONO_REGISTRY_PATH keeps each host's registry apart.
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            info.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(Dir, "registry");
            using (Process process = Process.Start(info))
            {
                // 600000 ms is ten minutes; a run that hangs fails the test instead of blocking
                // it.
                Assert.True(process.WaitForExit(600000), file + " did not end");
                return process.ExitCode;
            }
        }

        /// <summary>A file of the program's folder or the server's, by a path with '/'.</summary>
        public string AppFile(string name) { return Path.Combine(App, name); }
        public string ServerFile(string name) { return Path.Combine(Root, name); }

        public static string Ini(string file, string section, string key)
        {
            // Sections and keys match case-sensitively, and the first matching key wins. Null
            // means the section or key is missing.
            string current = null;
            foreach (string line in File.ReadAllLines(file).Select(l => l.Trim()))
            {
                if (line.StartsWith("[")) current = line.Trim('[', ']');
                else if (current == section && line.StartsWith(key + "=")) return line.Substring(key.Length + 1);
            }
            return null;
        }

        /// <summary>Changes a key of a database or the server in exchange.ini.</summary>
        public void SetServer(string section, string key, string value)
        {
            string file = ServerFile("exchange.ini"), text = File.ReadAllText(file);
            // The pattern captures from "[section]" up to the key's line without crossing another
            // '[', so the key must lie in that section. For section DB2 and key Mounted, "[DB2]
            // ... Mounted=True" becomes "[DB2] ... Mounted=False".
            var block = new Regex(@"(\[" + Regex.Escape(section) + @"\][^\[]*?)^" + key + "=.*$", RegexOptions.Multiline);
            // A missing key fails here rather than leaving the file unchanged.
            Assert.Matches(block, text);
            // A count of 1 changes only the first match, and ${1} keeps the captured section text.
            File.WriteAllText(file, block.Replace(text, "${1}" + key + "=" + value, 1));
        }

        /// <summary>The build's files, with the empty IBWIN folder, and none that a run left.</summary>
        static void Copy(string from, string to)
        {
            Directory.CreateDirectory(Path.Combine(to, "IBWIN"));
            // Only top-level files with these extensions are copied, so nothing an earlier run
            // left in bin comes along.
            foreach (string file in Directory.GetFiles(from).Where(f => new[] { ".exe", ".dll", ".so", ".config" }.Contains(Path.GetExtension(f))))
                File.Copy(file, Path.Combine(to, Path.GetFileName(file)));
        }

        static string FindRepo()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(dir, "stubs", "setup-server"))) dir = Path.GetDirectoryName(dir.TrimEnd('/'));
            return dir;
        }

        public void Dispose()
        {
            if (Directory.Exists(Dir)) Directory.Delete(Dir, true);
        }
    }
}
