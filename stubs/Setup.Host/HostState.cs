// Stand-in support: where the host stand-ins (IIS, SQL Server, GAC/ngen, Add/Remove Programs) keep their
// state. The folder is the SETUP_HOST_STATE environment variable, else "ElviRa.Setup.Host" under this
// machine's temp folder. Each stand-in keeps one XML file there.
using System;
using System.IO;
using System.Xml.Linq;

namespace Setup.Host
{
    public static class HostState
    {
        public static string Folder
        {
            get
            {
                string folder = Environment.GetEnvironmentVariable("SETUP_HOST_STATE")
                    ?? Path.Combine(Path.GetTempPath(), "ElviRa.Setup.Host");
                Directory.CreateDirectory(folder);
                return folder;
            }
        }

        public static string PathOf(string name) { return Path.Combine(Folder, name); }

        /// <summary>Loads a stand-in's state file, or a new document with the given root when there is none.</summary>
        public static XDocument Load(string file, string root)
        {
            string path = PathOf(file);
            return File.Exists(path) ? XDocument.Load(path) : new XDocument(new XElement(root));
        }

        public static void Save(string file, XDocument doc) { doc.Save(PathOf(file)); }

        public static void Append(string file, string text) { File.AppendAllText(PathOf(file), text); }

        public static bool Flag(XElement e, string name, bool dflt)
        {
            var a = e.Attribute(name);
            return a == null ? dflt : bool.Parse(a.Value);
        }
    }
}
