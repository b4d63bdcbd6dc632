// Stand-in for Windows' Add/Remove Programs (the uninstall entries under the Windows registry's
// ...\CurrentVersion\Uninstall key) and for the host facts Setup asks Windows about: whether Setup may
// run from where it is, and whether a prior uninstall waits for a reboot. Entries and facts are kept
// in arp.xml under HostState.Folder (attributes installCapable and rebootPending, default true/false).
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Setup.Host
{
    public static class AddRemovePrograms
    {
        const string File = "arp.xml";

        public static bool IsInstallCapable { get { return HostState.Flag(HostState.Load(File, "Arp").Root, "installCapable", true); } }

        public static bool RebootPending { get { return HostState.Flag(HostState.Load(File, "Arp").Root, "rebootPending", false); } }

        /// <summary>The entry's values, or null when there is no entry for the key.</summary>
        public static IDictionary<string, string> Get(string key)
        {
            var e = HostState.Load(File, "Arp").Root.Elements("Entry").FirstOrDefault(x => (string)x.Attribute("key") == key);
            return e == null ? null : e.Attributes().ToDictionary(a => a.Name.LocalName, a => a.Value);
        }

        /// <summary>Writes an entry with exactly these values; null removes the entry.</summary>
        public static void Set(string key, IDictionary<string, string> values)
        {
            var doc = HostState.Load(File, "Arp");
            doc.Root.Elements("Entry").Where(x => (string)x.Attribute("key") == key).Remove();
            if (values != null)
                doc.Root.Add(new XElement("Entry", values.Where(v => v.Key != "key").Select(v => new XAttribute(v.Key, v.Value ?? "")), new XAttribute("key", key)));
            HostState.Save(File, doc);
        }
    }
}
