// Stand-in for the runspace members that Form1.cs calls: pipelines of one cmdlet of an added
// snap-in, optionally followed by Where-Object { $_.Prop -eq value } stages.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text.RegularExpressions;

namespace System.Management.Automation.Runspaces
{
    public class RunspaceConfiguration
    {
        internal readonly List<PSSnapIn> SnapIns = new List<PSSnapIn>();

        public static RunspaceConfiguration Create() { return new RunspaceConfiguration(); }

        /// <summary>Fails, as PowerShell does for a snap-in that is not installed, when the type is
        /// unknown or no Exchange server is present.</summary>
        public void AddPSSnapIn(string name, out PSSnapInException warning)
        {
            warning = null;
            Type type = typeof(PSSnapIn).Assembly.GetType(name);
            if (type == null || StandIn.Server.Root == null)
                throw new ArgumentException("The Windows PowerShell snap-in '" + name + "' is not installed on this computer.");
            SnapIns.Add((PSSnapIn)Activator.CreateInstance(type));
        }
    }

    public static class RunspaceFactory
    {
        public static Runspace CreateRunspace(RunspaceConfiguration configuration) { return new Runspace(configuration); }
    }

    public class Runspace
    {
        internal readonly RunspaceConfiguration Configuration;

        internal Runspace(RunspaceConfiguration configuration) { Configuration = configuration; }

        /// <summary>
        /// Open does nothing here, whereas PowerShell refuses to invoke a pipeline on a runspace
        /// that was never opened.
        /// </summary>
        public void Open() { }

        public Pipeline CreatePipeline() { return new Pipeline(this, null); }

        public Pipeline CreatePipeline(string command) { return new Pipeline(this, command); }
    }

    public class Pipeline
    {
        readonly Runspace runspace;
        readonly string text;

        internal Pipeline(Runspace runspace, string text)
        {
            this.runspace = runspace;
            this.text = text;
            Commands = new CommandCollection();
        }

        public CommandCollection Commands { get; private set; }

        public Collection<PSObject> Invoke()
        {
            var stages = new List<string>();
            if (text != null) stages.AddRange(text.Split('|').Select(s => s.Trim()));
            IEnumerable<PSObject> output = null;
            // Each added command runs alone with its own parameters, and only the last one's
            // output is kept. PowerShell would pipe each command's output into the next.
            foreach (Command command in Commands)
                output = Run(command.CommandText, command.Parameters.ToDictionary(p => p.Name, p => p.Value, StringComparer.OrdinalIgnoreCase));
            foreach (string stage in stages)
            {
                // Only Where-Object stages of the form { $_.Prop -eq value } are understood. Any
                // other stage runs as a cmdlet with -Name value parameters.
                Match where = Regex.Match(stage, @"^where-object\s*\{\s*\$_\.(\w+)\s+-eq\s+(\S+)\s*\}$", RegexOptions.IgnoreCase);
                if (output != null && where.Success)
                {
                    string property = where.Groups[1].Value, value = Literal(where.Groups[2].Value);
                    output = output.Where(o => Equal(o.Properties[property] == null ? null : o.Properties[property].Value, value)).ToList();
                }
                else
                {
                    string[] words = stage.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                    var parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                    for (int i = 1; i < words.Length; i++)
                        if (words[i].StartsWith("-"))
                            parameters[words[i].Substring(1)] = i + 1 < words.Length && !words[i + 1].StartsWith("-") ? Literal(words[++i]) : (object)true;
                    output = Run(words[0], parameters);
                }
            }
            return new Collection<PSObject>((output ?? new PSObject[0]).ToList());
        }

        IEnumerable<PSObject> Run(string cmdlet, IDictionary<string, object> parameters)
        {
            foreach (PSSnapIn snapIn in runspace.Configuration.SnapIns)
            {
                IEnumerable<PSObject> output = snapIn.Invoke(cmdlet, parameters);
                if (output != null) return output.ToList();
            }
            throw new InvalidOperationException("The term '" + cmdlet + "' is not recognized as the name of a cmdlet.");
        }

        /// <summary>$true, $false, $null (or any unset variable), a quoted or a bare word.</summary>
        static string Literal(string word)
        {
            if (word.Equals("$true", StringComparison.OrdinalIgnoreCase)) return "True";
            if (word.Equals("$false", StringComparison.OrdinalIgnoreCase)) return "False";
            if (word.StartsWith("$")) return null;
            return word.Trim('"', '\'');
        }

        static bool Equal(object left, string right)
        {
            string value = left == null ? null : left.ToString();
            if (string.IsNullOrEmpty(value) || right == null) return string.IsNullOrEmpty(value) && right == null;
            return value.Equals(right, StringComparison.OrdinalIgnoreCase);
        }
    }

    public class Command
    {
        public Command(string command)
        {
            CommandText = command;
            Parameters = new CommandParameterCollection();
        }

        public string CommandText { get; private set; }

        public CommandParameterCollection Parameters { get; private set; }
    }

    public class CommandCollection : Collection<Command> { }

    public class CommandParameter
    {
        public CommandParameter(string name, object value) { Name = name; Value = value; }

        public string Name { get; private set; }

        public object Value { get; private set; }
    }

    public class CommandParameterCollection : Collection<CommandParameter>
    {
        public void Add(string name, object value) { Add(new CommandParameter(name, value)); }
    }
}
