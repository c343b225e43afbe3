// Stand-ins of the Windows tools that the programs run, on the stand-in server (Server.cs):
// diskshadow, vssadmin, eseutil, ldifde, and wscript for the wait script that diskshadow's exec
// starts. stubs/setup-server installs a wrapper for each that passes the tool's name first.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;

namespace StandIn
{
    static class Tools
    {
        static int Main(string[] args)
        {
            string[] rest = args.Skip(1).ToArray();
            switch (args[0])
            {
                case "diskshadow": return DiskShadow(rest);
                case "vssadmin": return VssAdmin(rest);
                case "eseutil": return EseUtil(rest);
                case "ldifde": return Ldifde(rest);
                case "wscript": return WScript(rest);
            }
            return 1;
        }

        static void Say(string line)
        {
            Console.Write(line + "\r\n");
            Console.Out.Flush();
        }

        /// <summary>vssadmin list writers: a "Writer name:" line, then its "Writer Id:" line.</summary>
        static int VssAdmin(string[] args)
        {
            if (args.Length < 2 || args[0] != "list" || args[1] != "writers") return 1;
            // Lists at most two writers, always Stable, without the instance id and last error
            // lines that vssadmin prints for each writer.
            var writers = new List<string[]> { new[] { "System Writer", "{e8132975-6f93-4464-a53e-1050253ae220}" } };
            if (Server.Root != null)
                writers.Add(new[] { "Microsoft Exchange Writer", "{76fe1ac4-15f7-4bcd-987e-8e1acb462fb7}" });
            Say("vssadmin 1.1 - Volume Shadow Copy Service administrative command-line tool");
            foreach (string[] writer in writers)
            {
                Say("");
                Say("Writer name: '" + writer[0] + "'");
                Say("   Writer Id: " + writer[1]);
                Say("   State: [1] Stable");
            }
            return 0;
        }

        /// <summary>eseutil /mk CHK: the checkpoint generation that the file holds in hex.</summary>
        static int EseUtil(string[] args)
        {
            string file = args.Length == 2 && args[0].Equals("/mk", StringComparison.OrdinalIgnoreCase) ? Server.MapPath(args[1]) : null;
            if (file == null || !File.Exists(file))
            {
                Say("Operation terminated with error -1811 (JET_errFileNotFound, File not found)");
                return 1;
            }
            Say("Checkpoint file: " + args[1]);
            Say("");
            // The generation is read as hex text from the file's first line, and the other fields
            // are fixed; a real checkpoint file is binary.
            Say("      Checkpoint: (0x" + File.ReadAllLines(file)[0].Trim() + ",8,16)");
            return 0;
        }

        /// <summary>ldifde -f FILE -d BASE -r FILTER -l ATTRIBUTES: the root entry's
        /// rootDomainNamingContext, or each storage group's msExchESEParamSystemPath.</summary>
        static int Ldifde(string[] args)
        {
            var options = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            // The -r filter is never applied, and only the two attribute queries below are
            // answered.
            for (int i = 0; i + 1 < args.Length; i += 2) options[args[i]] = args[i + 1];
            if (Server.Root == null || !options.ContainsKey("-f")) return 1;
            string root = Server.Get("Server", "RootDomain"), attribute = options.ContainsKey("-l") ? options["-l"] : "";
            string scope = options.ContainsKey("-d") ? options["-d"] : "";
            var entries = new List<string>();
            if (attribute.Equals("rootDomainNamingContext", StringComparison.OrdinalIgnoreCase) && scope == "")
                entries.Add("dn: \r\nchangetype: add\r\nrootDomainNamingContext: " + root);
            else if (attribute.Equals("msExchESEParamSystemPath", StringComparison.OrdinalIgnoreCase))
            {
                string server = Server.Get("Server", "Name");
                foreach (var group in Server.Databases.GroupBy(db => Server.Get(db, "StorageGroup"), StringComparer.OrdinalIgnoreCase))
                {
                    string dn = "CN=" + group.Key + ",CN=InformationStore,CN=" + server + ",CN=Servers,CN=Administrative Groups,CN=Configuration," + root;
                    if (dn.EndsWith(scope, StringComparison.OrdinalIgnoreCase))
                        entries.Add("dn: " + dn + "\r\nchangetype: add\r\nmsExchESEParamSystemPath: " + Server.Get(group.First(), "LogFolderPath"));
                }
            }
            Thread.Sleep(int.Parse(Server.Get("Server", "DirectoryDelay") ?? "0")); // the directory's answer time, in ms
            File.WriteAllText(Server.MapPath(options["-f"]), string.Concat(entries.Select(e => e + "\r\n\r\n")));
            Say("Exporting directory to file " + options["-f"]);
            Say(entries.Count + " entries exported");
            return 0;
        }

        /// <summary>Runs the wait script that Form1.Create_waitscript writes: every WScript.Sleep
        /// it reads the status file, and ends once its last line reads 2.</summary>
        static int WScript(string[] args)
        {
            string file = Server.MapPath(args[0]);
            if (!File.Exists(file)) return 1; // wscript: "Can not find script file"
            // The script is never run; only its status file path and sleep time are taken from it.
            string script = File.ReadAllText(file);
            string status = Regex.Match(script, "OpenTextFile\\(\"([^\"]*)\"").Groups[1].Value;
            int sleep = int.Parse(Regex.Match(script, @"WScript\.Sleep\((\d+)\)").Groups[1].Value);
            string line = "1";
            while (line != "2")
            {
                Thread.Sleep(sleep);
                string[] lines = File.ReadAllLines(Server.MapPath(status));
                if (lines.Length > 0) line = lines.Last();
            }
            return 0;
        }

        /// <summary>diskshadow -s SCRIPT. A shadow copy of drive X: is a copy of ROOT/X in
        /// ROOT/shadows/HarddiskVolumeShadowCopyN; the metadata cab lists "X:=device" lines.</summary>
        static int DiskShadow(string[] args)
        {
            if (args.Length != 2 || args[0] != "-s") return 1;
            var volumes = new List<string>();
            var shadows = new Dictionary<string, string>();
            var created = new List<string>();
            string metadata = null, context = "persistent";
            foreach (string raw in File.ReadAllLines(Server.MapPath(args[1])))
            {
                string line = raw.Trim();
                string[] words = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (words.Length == 0) continue;
                Say("-> " + line);
                string verb = (words[0] + " " + (words.Length > 1 ? words[1] : "")).ToLowerInvariant();
                string rest = words.Length > 2 ? string.Join(" ", words.Skip(2)) : "";
                if (verb == "set context") context = rest.ToLowerInvariant();
                else if (verb == "set metadata") metadata = rest;
                else if (verb == "add volume") volumes.Add(words[2].ToUpperInvariant());
                else if (verb == "load metadata")
                {
                    if (!File.Exists(Server.MapPath(rest)))
                    {
                        Say("The metadata file " + rest + " could not be loaded.");
                        return 2;
                    }
                    foreach (string entry in File.ReadAllLines(Server.MapPath(rest)))
                        shadows[entry.Split('=')[0]] = entry.Split('=')[1];
                }
                else if (words[0].ToLowerInvariant() == "create")
                {
                    Directory.CreateDirectory(Path.Combine(Server.Root, "shadows"));
                    foreach (string volume in volumes)
                    {
                        int n = 1;
                        while (Directory.Exists(Path.Combine(Server.Root, "shadows", "HarddiskVolumeShadowCopy" + n))) n++;
                        string device = "HarddiskVolumeShadowCopy" + n;
                        CopyTree(Path.Combine(Server.Root, volume.Substring(0, 1)), Path.Combine(Server.Root, "shadows", device));
                        shadows[volume] = device;
                        created.Add(device);
                        Say("\t* Shadow copy ID = {" + Guid.NewGuid() + "}\t\t%shadow_" + volume.Substring(0, 1) + "%");
                        Say("\t\t- Original volume name: [" + volume + "\\]");
                        Say("\t\t- Shadow copy device name: \\\\?\\GLOBALROOT\\Device\\" + device);
                    }
                    Say("Number of shadow copies listed: " + volumes.Count);
                    if (metadata != null)
                        File.WriteAllLines(Server.MapPath(metadata), shadows.Select(s => s.Key + "=" + s.Value));
                }
                else if (words[0].ToLowerInvariant() == "exec")
                {
                    // Only the START /Wait lines of the exec file are run and the rest are
                    // skipped, whereas diskshadow runs the file itself as a script.
                    foreach (string command in File.ReadAllLines(Server.MapPath(line.Substring(4).Trim())))
                    {
                        Match start = Regex.Match(command, @"^START\s+/Wait\s+(\S+)\s+(.*)$", RegexOptions.IgnoreCase);
                        if (!start.Success) continue;
                        string script = WindowsArgument(start.Groups[2].Value);
                        var info = new ProcessStartInfo(start.Groups[1].Value, "\"" + script.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"") { UseShellExecute = false };
                        using (Process process = Process.Start(info))
                        {
                            process.WaitForExit();
                            if (process.ExitCode == 0) continue;
                        }
                        // A script that fails ends diskshadow, and a volatile context's shadows with it.
                        Say("The script " + command + " failed.");
                        DeleteShadows(context, created);
                        return 3;
                    }
                }
                else if (verb == "begin restore")
                    Say("The restore operation has started. Please issue END RESTORE when it is complete.");
                else if (verb == "end backup" || verb == "end restore")
                {
                    DeleteShadows(context, created);
                    Say("The " + words[1].ToLowerInvariant() + " operation has ended.");
                }
            }
            return 0;
        }

        static void DeleteShadows(string context, List<string> created)
        {
            // Volatile shadows are deleted only at END BACKUP, END RESTORE or a failed exec, so
            // they outlive a script that ends without these. Diskshadow deletes them when it
            // exits.
            if (context == "volatile")
                foreach (string device in created)
                    Directory.Delete(Path.Combine(Server.Root, "shadows", device), true);
        }

        /// <summary>The first argument of a Windows command line as a program reads it: quotes
        /// group spaces, and a backslash before a quote makes that quote part of the argument.</summary>
        static string WindowsArgument(string commandLine)
        {
            var argument = new System.Text.StringBuilder();
            bool quoted = false;
            for (int i = 0; i < commandLine.Length && (quoted || commandLine[i] != ' '); i++)
            {
                if (commandLine[i] == '\\' && i + 1 < commandLine.Length && commandLine[i + 1] == '"') argument.Append(commandLine[++i]);
                else if (commandLine[i] == '"') quoted = !quoted;
                else argument.Append(commandLine[i]);
            }
            return argument.ToString();
        }

        static void CopyTree(string from, string to)
        {
            Directory.CreateDirectory(to);
            if (!Directory.Exists(from)) return;
            foreach (string dir in Directory.GetDirectories(from, "*", SearchOption.AllDirectories))
                Directory.CreateDirectory(to + dir.Substring(from.Length));
            foreach (string file in Directory.GetFiles(from, "*", SearchOption.AllDirectories))
                File.Copy(file, to + file.Substring(from.Length));
        }
    }
}
