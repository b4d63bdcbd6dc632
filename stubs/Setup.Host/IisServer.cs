// Stand-in for IIS (the web server Setup configures on Windows). It keeps a list of web sites, with
// their URLs and physical root folders, and the applications and virtual directories Setup asks for,
// in iis.xml under HostState.Folder; every request is also written to iis.log. Nothing is served.
// With no state yet, one site "Default Web Site" (id 1, http://localhost, root inetpub/wwwroot beside
// the state) exists; a test or a user adds sites by editing iis.xml.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Setup.Host;

namespace ElviRa.Setup.Utility.IIS
{
    /// <summary>A web site of the IIS stand-in.</summary>
    public class WebSite
    {
        internal WebSite(XElement e)
        {
            Id = (int)e.Attribute("id");
            Name = (string)e.Attribute("name");
            Url = (string)e.Attribute("url");
            PhysicalPath = (string)e.Attribute("path");
        }

        public int Id { get; private set; }
        public string Name { get; private set; }
        public string Url { get; private set; }
        public string PhysicalPath { get; private set; }
        /// <summary>The site's configuration path, as IIS names it ("/LM/W3SVC/1/ROOT").</summary>
        public string RootPath { get { return "/LM/W3SVC/" + Id + "/ROOT"; } }

        /// <summary>The physical folder a virtual path of this site maps to.</summary>
        public string MapPath(string virtualPath)
        {
            var vdir = IisServer.Find(RootPath, virtualPath);
            return vdir != null ? (string)vdir.Attribute("physicalPath")
                : Path.Combine(PhysicalPath, virtualPath.Trim('/').Replace('/', Path.DirectorySeparatorChar));
        }
    }

    public static class IisServer
    {
        const string File = "iis.xml";

        static XDocument Load()
        {
            var doc = HostState.Load(File, "Iis");
            if (!doc.Root.Elements("Site").Any())
                doc.Root.Add(new XElement("Site", new XAttribute("id", 1), new XAttribute("name", "Default Web Site"),
                    new XAttribute("url", "http://localhost"), new XAttribute("path", HostState.PathOf(Path.Combine("inetpub", "wwwroot")))));
            return doc;
        }

        static void Log(string what) { HostState.Append("iis.log", DateTime.Now.ToString("s") + " " + what + Environment.NewLine); }

        /// <summary>The IIS version, or null when the iis.xml state says IIS is not installed.</summary>
        public static Version Version
        {
            get
            {
                var a = Load().Root.Attribute("version");
                return a == null ? new Version(10, 0) : a.Value == "" ? null : new Version(a.Value);
            }
        }

        public static bool WindowsAuthenticationInstalled { get { return HostState.Flag(Load().Root, "windowsAuthentication", true); } }

        public static IList<WebSite> Sites { get { return Load().Root.Elements("Site").Select(e => new WebSite(e)).ToList(); } }

        internal static XElement Find(string siteRootPath, string virtualPath)
        {
            return Load().Root.Elements("Application")
                .FirstOrDefault(e => (string)e.Attribute("site") == siteRootPath && (string)e.Attribute("path") == virtualPath);
        }

        /// <summary>The physical folder of an application or virtual directory, or null when there is none.</summary>
        public static string GetPhysicalPath(string siteRootPath, string virtualPath)
        {
            var e = Find(siteRootPath, virtualPath);
            return e == null ? null : (string)e.Attribute("physicalPath");
        }

        /// <summary>Creates or replaces an application (or, with no framework, a virtual directory).</summary>
        public static void SetApplication(string siteRootPath, string virtualPath, string physicalPath, string framework, string protocol, string binding)
        {
            var doc = Load();
            RemoveFrom(doc, siteRootPath, virtualPath);
            doc.Root.Add(new XElement("Application", new XAttribute("site", siteRootPath), new XAttribute("path", virtualPath),
                new XAttribute("physicalPath", physicalPath), new XAttribute("framework", framework ?? ""),
                new XAttribute("protocol", protocol ?? ""), new XAttribute("binding", binding ?? ""), new XAttribute("started", true)));
            HostState.Save(File, doc);
            Log(string.Format("set application {0}{1} -> {2} ({3}, {4}, {5})", siteRootPath, virtualPath, physicalPath, framework, protocol, binding));
        }

        public static void RemoveApplication(string siteRootPath, string virtualPath)
        {
            var doc = Load();
            RemoveFrom(doc, siteRootPath, virtualPath);
            HostState.Save(File, doc);
            Log("remove application " + siteRootPath + virtualPath);
        }

        static void RemoveFrom(XDocument doc, string site, string path)
        {
            doc.Root.Elements("Application").Where(e => (string)e.Attribute("site") == site && (string)e.Attribute("path") == path).Remove();
        }

        /// <summary>Stops or starts every application whose folder is physicalPath; returns whether any was started.</summary>
        public static bool SetStarted(string physicalPath, bool started)
        {
            var doc = Load();
            var apps = doc.Root.Elements("Application").Where(e => (string)e.Attribute("physicalPath") == physicalPath).ToList();
            bool wasStarted = apps.Any(e => HostState.Flag(e, "started", true));
            apps.ForEach(e => e.SetAttributeValue("started", started));
            HostState.Save(File, doc);
            Log((started ? "start " : "stop ") + physicalPath);
            return wasStarted;
        }

        public static void CommitChanges() { Log("commit configuration changes"); }
    }
}
