// Stand-in for the PowerShell objects that Form1.cs reads.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace System.Management.Automation
{
    public class PSObject
    {
        public PSObject(object baseObject, IDictionary<string, object> properties)
        {
            BaseObject = baseObject;
            Properties = new PSMemberInfoCollection<PSPropertyInfo>(properties.Select(p => new PSPropertyInfo(p.Key, p.Value)));
        }

        public object BaseObject { get; private set; }

        public PSMemberInfoCollection<PSPropertyInfo> Properties { get; private set; }

        public override string ToString() { return BaseObject.ToString(); }
    }

    public class PSPropertyInfo
    {
        public PSPropertyInfo(string name, object value) { Name = name; Value = value; }

        public string Name { get; private set; }

        public object Value { get; private set; }
    }

    /// <summary>Members found by name, ignoring case as PowerShell does; a missing one is null.</summary>
    public class PSMemberInfoCollection<T> : ReadOnlyCollection<T> where T : PSPropertyInfo
    {
        public PSMemberInfoCollection(IEnumerable<T> members) : base(members.ToList()) { }

        public T this[string name]
        {
            get { return this.FirstOrDefault(m => m.Name.Equals(name, StringComparison.OrdinalIgnoreCase)); }
        }
    }

    public class PSSnapInException : Exception { }

    /// <summary>A snap-in: runs its cmdlets by name with their named parameters.</summary>
    public abstract class PSSnapIn
    {
        public abstract IEnumerable<PSObject> Invoke(string cmdlet, IDictionary<string, object> parameters);
    }
}
