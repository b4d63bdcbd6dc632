// Stand-in for the Windows global assembly cache (gacutil) and the native image generator (ngen).
// An installed assembly is listed, with its file and the references that hold it, in gac.xml under
// HostState.Folder; it leaves the list when its last reference is removed. Native images are only
// listed (name, root file, 32 or 64 bits); nothing is copied or compiled.
using System.Linq;
using System.Xml.Linq;

namespace Setup.Host
{
    public static class GlobalAssemblyCache
    {
        const string File = "gac.xml";

        static XElement Assembly(XDocument doc, string fullName)
        {
            return doc.Root.Elements("Assembly").FirstOrDefault(e => (string)e.Attribute("name") == fullName);
        }

        public static void Install(string file, string fullName, string reference)
        {
            var doc = HostState.Load(File, "Gac");
            var asm = Assembly(doc, fullName);
            if (asm == null)
                doc.Root.Add(asm = new XElement("Assembly", new XAttribute("name", fullName), new XAttribute("file", file)));
            if (!asm.Elements("Reference").Any(r => (string)r.Attribute("name") == reference))
                asm.Add(new XElement("Reference", new XAttribute("name", reference)));
            HostState.Save(File, doc);
        }

        public static void Uninstall(string fullName, string reference)
        {
            var doc = HostState.Load(File, "Gac");
            var asm = Assembly(doc, fullName);
            if (asm == null)
                return;
            asm.Elements("Reference").Where(r => (string)r.Attribute("name") == reference).Remove();
            if (!asm.Elements("Reference").Any())
                asm.Remove();
            HostState.Save(File, doc);
        }

        public static void InstallNativeImage(string name, string rootFile, int bits)
        {
            var doc = HostState.Load(File, "Gac");
            doc.Root.Add(new XElement("NativeImage", new XAttribute("name", name), new XAttribute("file", rootFile), new XAttribute("bits", bits)));
            HostState.Save(File, doc);
        }

        public static void UninstallNativeImage(string name, int bits)
        {
            var doc = HostState.Load(File, "Gac");
            doc.Root.Elements("NativeImage").Where(e => (string)e.Attribute("name") == name && (int)e.Attribute("bits") == bits).Remove();
            HostState.Save(File, doc);
        }
    }
}
