/*
 * Steps that change machine state outside the database: the instance's Add/Remove Programs entry,
 * GAC references and native images. The entry steps save the previous entry in Execute and write
 * it back on Rollback. GAC and native-image installs undo themselves on rollback, while the
 * uninstall variants do nothing on Execute and act only on Commit. CreateNgenRoot must execute
 * before InstallNgen, which reads its StrongName and FileName when it runs.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using ElviRa.Setup.Progress;
using Setup.Host;

namespace ElviRa.Setup.Install
{
    /// <summary>Adds (or on upgrade replaces) the instance's Add/Remove Programs entry, which runs this Setup to uninstall.</summary>
    public class InstallArp : InstallStep
    {
        readonly string _key;
        readonly Dictionary<string, string> _entry;
        IDictionary<string, string> _old;

        public InstallArp(string uninstallKey, string setupDir, string displayName, ISetupContext ctx)
        {
            _key = uninstallKey;
            // GlobalSetupBase.Instance is read when the step is built. With instance "Prod",
            // DisplayName ends in " (Prod)".
            _entry = new Dictionary<string, string> {
                { "DisplayName", displayName + " (" + GlobalSetupBase.Instance + ")" },
                { "SetupDir", setupDir },
                { "UninstallString", "\"" + Path.Combine(setupDir, "Setup.exe") + "\" \"" + GlobalSetupBase.Instance + "\" /Uninstall" },
                { "Product", ctx.NewProduct.Name }
            };
        }

        public override string Description { get { return "Add/Remove Programs entry " + _key; } }

        protected override void Execute()
        {
            // _old is the entry from before this step. Rollback writes it back, and UninstallArp
            // uses a null value with Set to remove an entry.
            _old = AddRemovePrograms.Get(_key);
            AddRemovePrograms.Set(_key, _entry);
        }

        protected override void Rollback() { AddRemovePrograms.Set(_key, _old); }
    }

    public class UninstallArp : InstallStep
    {
        readonly string _key;
        IDictionary<string, string> _old;

        public UninstallArp(string uninstallKey, string setupDir, ISetupContext ctx) { _key = uninstallKey; }

        public override string Description { get { return "Remove Add/Remove Programs entry " + _key; } }

        protected override void Execute()
        {
            _old = AddRemovePrograms.Get(_key);
            AddRemovePrograms.Set(_key, null);
        }

        protected override void Rollback() { AddRemovePrograms.Set(_key, _old); }
    }

    /// <summary>Brings the instance's Add/Remove Programs entry up to date: release and location.</summary>
    public class UpdateRegistry : InstallStep
    {
        IDictionary<string, string> _old;

        public override string Description { get { return "Update uninstall information"; } }

        protected override void Execute()
        {
            _old = AddRemovePrograms.Get(GlobalSetupBase.UninstallKey);
            // Starts from a copy of the existing entry, so the other values are kept. An entry
            // must already exist, because a null _old makes this constructor throw.
            var entry = new Dictionary<string, string>(_old);
            entry["DisplayVersion"] = GlobalSetupBase.NewAppVersion.ToString();
            // WebDir is read when the step executes, so it reflects the final value for the run.
            entry["InstallLocation"] = GlobalSetupBase.WebDir;
            AddRemovePrograms.Set(GlobalSetupBase.UninstallKey, entry);
        }

        protected override void Rollback() { AddRemovePrograms.Set(GlobalSetupBase.UninstallKey, _old); }
    }

    /// <summary>
    /// Installs the trial licence that ships beside Setup (TrialLicense.lic) into the web folder's
    /// bin. None ships with this build: the instance then stays unlicensed, and the step says so.
    /// </summary>
    public class InstallTrialLicense : InstallStep
    {
        readonly string _webDir;

        public InstallTrialLicense(string webDir) { _webDir = webDir; }

        public override string Description { get { return "Install trial license"; } }

        protected override void Execute()
        {
            string source = Path.Combine(GlobalSetupBase.SetupDir, "TrialLicense.lic");
            // The licence overwrites any existing copy and is written into the web folder's bin
            // subfolder.
            if (File.Exists(source))
                File.Copy(source, Path.Combine(_webDir, "bin", "TrialLicense.lic"), true);
            else
                Monitor.Message("No trial license ships with this Setup; the instance stays unlicensed.", ProgressMonitor.Severity.Warning, null);
        }
    }

    public class InstallGac : InstallStep
    {
        readonly string _file, _fullName, _reference;

        public InstallGac(string file, string fullName, string reference)
        {
            _file = file;
            _fullName = fullName;
            _reference = reference;
        }

        public override string Description { get { return "GAC install " + _fullName; } }

        protected override void Execute() { GlobalAssemblyCache.Install(_file, _fullName, _reference); }

        /// <summary>
        /// Rollback removes the same reference that Execute installed.
        /// </summary>
        protected override void Rollback() { GlobalAssemblyCache.Uninstall(_fullName, _reference); }
    }

    /// <summary>Removes a reference from the GAC on commit; the assembly goes with its last reference.</summary>
    public class UninstallGac : InstallStep
    {
        readonly string _fullName, _reference;

        public UninstallGac(string fullName, string reference)
        {
            _fullName = fullName;
            _reference = reference;
        }

        public override string Description { get { return "GAC uninstall " + _fullName; } }

        /// <summary>
        /// Nothing changes before commit, so there is nothing to roll back.
        /// </summary>
        protected override void Execute() { }

        protected override void Commit() { GlobalAssemblyCache.Uninstall(_fullName, _reference); }
    }

    /// <summary>
    /// Writes the root that native image generation starts from: a file naming every assembly of the
    /// release, with the binding configuration of sampleConfig (the payload's web.config).
    /// </summary>
    public class CreateNgenRoot : InstallStep
    {
        readonly System.Version _version;
        readonly IEnumerable<string> _fullNames;
        readonly string _sampleConfig;

        public CreateNgenRoot(System.Version version, IEnumerable<string> fullNames, string sampleConfig)
        {
            _version = version;
            _fullNames = fullNames;
            _sampleConfig = sampleConfig;
        }

        public string StrongName { get; private set; }
        public string FileName { get; private set; }

        public override string Description { get { return "Create NGEN root for release " + _version; } }

        protected override void Execute()
        {
            // StrongName and FileName stay null until Execute runs, and InstallNgen and Rollback
            // read them afterwards.
            StrongName = "ElviRa.NgenRoot, Version=" + _version + ", Culture=neutral, PublicKeyToken=null";
            // The file goes to the temp folder, one per release, for example
            // ElviRa.NgenRoot.5.2.0.0.xml.
            FileName = Path.Combine(Path.GetTempPath(), "ElviRa.NgenRoot." + _version + ".xml");
            XElement runtime = XDocument.Load(_sampleConfig).Root.Element("runtime");
            // Writes an NgenRoot element with one Reference child per full name, followed by a
            // copy of the sample config's runtime element. If that element is missing, the null
            // content is ignored.
            new XElement("NgenRoot", new XAttribute("name", StrongName), _fullNames.Select(n => new XElement("Reference", n)), runtime).Save(FileName);
        }

        protected override void Rollback()
        {
            // The file is deleted only if Execute got as far as setting FileName.
            if (FileName != null)
                File.Delete(FileName);
        }
    }

    public class InstallNgen : InstallStep
    {
        readonly CreateNgenRoot _root;
        readonly int _bits;

        public InstallNgen(CreateNgenRoot root, int bits = 32)
        {
            _root = root;
            _bits = bits;
        }

        public override string Description { get { return "NGEN install (" + _bits + " bit)"; } }

        /// <summary>
        /// Uses the root's StrongName and FileName as they are when this step executes, with 32
        /// bits unless told otherwise.
        /// </summary>
        protected override void Execute() { GlobalAssemblyCache.InstallNativeImage(_root.StrongName, _root.FileName, _bits); }

        protected override void Rollback() { GlobalAssemblyCache.UninstallNativeImage(_root.StrongName, _bits); }
    }

    /// <summary>Removes native images on commit.</summary>
    public class UninstallNgen : InstallStep
    {
        readonly string _name;
        readonly int _bits;

        public UninstallNgen(string name, int bits = 32)
        {
            _name = name;
            _bits = bits;
        }

        public override string Description { get { return "NGEN uninstall " + _name + " (" + _bits + " bit)"; } }

        protected override void Execute() { }

        /// <summary>
        /// Removal waits for commit, so Execute does nothing and a rollback leaves the images in
        /// place.
        /// </summary>
        protected override void Commit() { GlobalAssemblyCache.UninstallNativeImage(_name, _bits); }
    }
}
