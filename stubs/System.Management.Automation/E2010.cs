// Stand-in for the Exchange 2010 snap-in: its cmdlets answer from the stand-in server's
// exchange.ini (see ../../shared standins: [Server] and one section per database).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Management.Automation;
using StandIn;

namespace Microsoft.Exchange.Management.PowerShell
{
    public class E2010 : PSSnapIn
    {
        static readonly string[] DatabaseProperties =
            { "Server", "StorageGroup", "Guid", "EdbFilePath", "LogFolderPath", "LogFilePrefix", "Recovery", "AllowFileRestore" };

        /// <summary>The cmdlet's output, or null when the snap-in has no such cmdlet.</summary>
        public override IEnumerable<PSObject> Invoke(string cmdlet, IDictionary<string, object> parameters)
        {
            // Every parameter is ignored except -Status on the two database listings. An -Identity
            // or -Server filter, which Exchange applies, still returns every database of that type
            // here.
            switch (cmdlet.ToLowerInvariant())
            {
                case "get-mailboxserver":
                    return new[] { Item(Server.Get("Server", "Name"), new Dictionary<string, object> { { "RedundantMachines", Server.Get("Server", "RedundantMachines") } }) };
                case "get-mailboxdatabase":
                    return Databases("Mailbox", parameters.ContainsKey("Status"));
                case "get-publicfolderdatabase":
                    return Databases("PublicFolder", parameters.ContainsKey("Status"));
                case "mount-database":
                    string name = parameters["Identity"].ToString();
                    string edb = Server.Databases.Contains(name, StringComparer.OrdinalIgnoreCase) ? Server.Get(name, "EdbFilePath") : null;
                    if (edb == null || !File.Exists(Server.MapPath(edb)))
                        throw new InvalidOperationException("Couldn't mount the database '" + name + "'.");
                    Ini.Set(Server.IniPath, name, "Mounted", "True");
                    return new PSObject[0];
            }
            return null;
        }

        /// <summary>Mounted is known only to -Status, as in Exchange.</summary>
        static IEnumerable<PSObject> Databases(string type, bool status)
        {
            foreach (string name in Server.Databases.Where(d => type.Equals(Server.Get(d, "Type"), StringComparison.OrdinalIgnoreCase)).ToList())
            {
                var properties = DatabaseProperties.ToDictionary(p => p, p => (object)Server.Get(name, p));
                properties["Mounted"] = status ? Server.Get(name, "Mounted") : null;
                yield return Item(name, properties);
            }
        }

        static PSObject Item(string name, Dictionary<string, object> properties)
        {
            properties["Name"] = name;
            return new PSObject(new ExchangeObject(name), properties);
        }

        class ExchangeObject
        {
            readonly string name;

            public ExchangeObject(string name) { this.name = name; }

            public override string ToString() { return name; }
        }
    }
}
