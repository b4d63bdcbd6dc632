/*
 * Install steps that deploy and remove the IIS web application. InstallWeb copies the payload
 * first, then creates the IIS application that points at it, then records the site, app, folder
 * and root flag under the instance key. Each step keeps what it needs to undo itself: the folder
 * moved aside, the previous physical path, or whether the app was running. Deleting the old folder
 * is left to Commit. ConfigureSharedStatic adds a web.config fixup to a dictionary that
 * FixupWebConfig reads later. CopySharedStaticContent creates the shared virtual directory when it
 * is missing and fills the release folder only when that folder does not exist yet.
 */
using System.Configuration;
using System.IO;
using System.Runtime.Framework;
using ElviRa.Setup.Utility.IIS;
using Setup.Configuration;

namespace ElviRa.Setup.Install
{
    /// <summary>
    /// Copies the web payload to the instance's folder (an existing folder is kept aside until commit),
    /// makes it an IIS application, and records where it is under the instance key.
    /// </summary>
    public class InstallWeb : InstallSequence
    {
        public InstallWeb(string webSource, string webDir, string webSiteRootPath, string vroot, string instanceKey, string sharedStatic,
            FrameworkInfo fw, string protocol, string ipBinding, bool rootDeployment) : base("Install web application " + vroot)
        {
            Add(new CopyWebFiles(webSource, webDir));
            // The virtual root is trimmed so it carries exactly one leading slash for IIS ("/app"
            // and "app" both give "/app"), while the registry value below keeps it without a
            // slash.
            Add(new IisApplication(webSiteRootPath, "/" + vroot.TrimStart('/'), webDir, fw.Name, protocol, ipBinding));
            Add(new InstallReg(instanceKey, "WebSite", webSiteRootPath));
            Add(new InstallReg(instanceKey, "WebApp", vroot.TrimStart('/')));
            Add(new InstallReg(instanceKey, "WebDir", webDir));
            // Stored as the text of the bool, "True" or "False".
            Add(new InstallReg(instanceKey, "RootDeployment", rootDeployment.ToString()));
        }
    }

    class CopyWebFiles : InstallStep
    {
        readonly string _source, _target;
        string _aside;
        bool _copied;

        public CopyWebFiles(string source, string target)
        {
            _source = source;
            _target = target;
        }

        public override string Description { get { return "Copy " + _source + " to " + _target; } }

        protected override void Execute()
        {
            // The existing folder is renamed rather than deleted, so rollback can bring it back.
            // Its deletion is left to Commit.
            if (Directory.Exists(_target))
                Directory.Move(_target, _aside = Files.AsideName(_target));
            // This is set before copying so that a copy that fails partway is still deleted on
            // rollback.
            _copied = true;
            Files.CopyTree(_source, _target);
        }

        protected override void Rollback()
        {
            // The new tree is deleted first, so the folder set aside can be moved back under its
            // old name.
            if (_copied && Directory.Exists(_target))
                Directory.Delete(_target, true);
            if (_aside != null)
                Directory.Move(_aside, _target);
        }

        protected override void Commit()
        {
            if (_aside != null)
                Directory.Delete(_aside, true);
        }
    }

    class IisApplication : InstallStep
    {
        readonly string _site, _path, _physicalPath, _framework, _protocol, _binding;
        string _old;

        public IisApplication(string site, string path, string physicalPath, string framework, string protocol, string binding)
        {
            _site = site;
            _path = path;
            _physicalPath = physicalPath;
            _framework = framework;
            _protocol = protocol;
            _binding = binding;
        }

        public override string Description { get { return "IIS application " + _site + _path; } }

        protected override void Execute()
        {
            // A null path means no application existed here; Rollback then removes the application
            // instead of resetting it.
            _old = IisServer.GetPhysicalPath(_site, _path);
            IisServer.SetApplication(_site, _path, _physicalPath, _framework, _protocol, _binding);
        }

        protected override void Rollback()
        {
            // When an application existed, it is restored with its old physical path but with this
            // step's framework, protocol and binding.
            if (_old == null)
                IisServer.RemoveApplication(_site, _path);
            else
                IisServer.SetApplication(_site, _path, _old, _framework, _protocol, _binding);
        }
    }

    public class UninstallVirtualDir : InstallStep
    {
        readonly string _site, _path;
        string _old;

        public UninstallVirtualDir(string webSiteRootPath, string webApp)
        {
            _site = webSiteRootPath;
            // The app name gets a leading slash here. If the name already starts with one, the
            // path ends up with two.
            _path = "/" + webApp;
        }

        public override string Description { get { return "Remove IIS application " + _site + _path; } }

        protected override void Execute()
        {
            // The physical path is read before removal, so rollback can recreate the application
            // with the installed framework and no protocol or binding.
            _old = IisServer.GetPhysicalPath(_site, _path);
            IisServer.RemoveApplication(_site, _path);
        }

        protected override void Rollback()
        {
            if (_old != null)
                IisServer.SetApplication(_site, _path, _old, FrameworkInfo.Installed.Name, null, null);
        }
    }

    public class StopWebApp : InstallStep
    {
        readonly string _webDir, _webApp;
        bool _wasStarted;

        public StopWebApp(string webDir, string webApp)
        {
            _webDir = webDir;
            _webApp = webApp;
        }

        public override string Description { get { return "Stop web application " + _webApp; } }

        /// <summary>
        /// The value SetStarted returns is kept, and Rollback starts the app again only when that
        /// value is true.
        /// </summary>
        protected override void Execute() { _wasStarted = IisServer.SetStarted(_webDir, false); }

        protected override void Rollback()
        {
            if (_wasStarted)
                IisServer.SetStarted(_webDir, true);
        }
    }

    public class CommitIISConfigChanges : InstallStep
    {
        public override string Description { get { return "Apply IIS configuration"; } }

        /// <summary>
        /// This step has no Rollback, so once the IIS configuration is committed it stays in place
        /// even if a later step fails.
        /// </summary>
        protected override void Execute() { IisServer.CommitChanges(); }
    }

    /// <summary>Points the instance at its shared static content: registry values and a web.config setting.</summary>
    public class ConfigureSharedStatic : InstallSequence
    {
        public ConfigureSharedStatic(string instanceKey, string sharedStatic, string virtualPath, string webDirectory, System.Collections.IDictionary fixups)
            : base("Configure shared static content " + virtualPath)
        {
            Add(new InstallReg(instanceKey, "SharedStatic", sharedStatic));
            Add(new InstallReg(instanceKey, "SharedStaticVDir", virtualPath));
            // Uses delegates so the folder is mapped through GlobalSetupBase.WebSite only when the
            // step runs, and WebSite must be set by then.
            Add(new InstallReg(instanceKey, () => "SharedStaticDir", () => GlobalSetupBase.WebSite.MapPath(virtualPath)));
            // The fixup is added when the sequence is built and is applied later by
            // FixupWebConfig. IDictionary.Add throws if this key is already present, so only one
            // such sequence can share a dictionary.
            fixups.Add("//appSettings/add[@key='SharedStatic']/@value", virtualPath);
        }
    }

    /// <summary>
    /// Copies the StaticContent folders (Setup.exe.config) of the payload to the shared static
    /// location virtualPath of the web site, a virtual directory made for sharedStatic if there is
    /// none. Content already there for this release is left as it is.
    /// </summary>
    public class CopySharedStaticContent : InstallStep
    {
        readonly string _source, _sharedStatic, _virtualPath;
        readonly WebSite _website;
        string _created;
        bool _vdirCreated;

        public CopySharedStaticContent(string sourceDirectory, string sharedStatic, string webDirectory, WebSite website, string webapp,
            string virtualPath, FrameworkInfo fw, bool rootDeployment)
        {
            _source = sourceDirectory;
            // Both paths are reduced to one leading slash and no trailing slash, so "static/"
            // becomes "/static".
            _sharedStatic = "/" + sharedStatic.Trim('/');
            _website = website;
            _virtualPath = "/" + virtualPath.Trim('/');
        }

        public override string Description { get { return "Copy shared static content to " + _website.Name + _virtualPath; } }

        protected override void Execute()
        {
            // The shared virtual directory is created only when IIS has no physical path for it,
            // and the flag lets Rollback remove only what this step made.
            if (IisServer.GetPhysicalPath(_website.RootPath, _sharedStatic) == null)
            {
                _vdirCreated = true;
                IisServer.SetApplication(_website.RootPath, _sharedStatic, _website.MapPath(_sharedStatic), null, null, null);
            }
            string target = _website.MapPath(_virtualPath);
            // An existing target folder counts as this release's content, and it is neither copied
            // over nor deleted on rollback.
            if (Directory.Exists(target))
                return;
            // The target is recorded before copying, so a copy that fails partway is still removed
            // on rollback.
            _created = target;
            var content = (StaticContent)ConfigurationManager.GetSection("StaticContent");
            foreach (string folder in content.Folders)
                Files.CopyTree(Path.Combine(_source, folder), Path.Combine(target, folder));
        }

        protected override void Rollback()
        {
            // Rollback works in reverse order: it deletes the copied content first and then
            // removes the virtual directory this step created.
            if (_created != null && Directory.Exists(_created))
                Directory.Delete(_created, true);
            if (_vdirCreated)
                IisServer.RemoveApplication(_website.RootPath, _sharedStatic);
        }
    }
}
