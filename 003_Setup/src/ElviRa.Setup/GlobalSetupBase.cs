/*
 * Keeps the state of one Setup run in static members that the wizard, the steps and the logging
 * all read. LoadParameters fills it from the command line, and assigning Instance first reloads an
 * installed instance's stored values from its registry key. The switches read after that replace a
 * stored value only when they are given. Web and database values that stay unset are worked out
 * each time they are read: WebApp and DbName from the instance name, WebDir from the site's
 * physical path, and DbServer as "(local)". Connection, Permissions and ServerInfo build new
 * objects from the current values on every read. The Validate methods throw ApplicationException
 * with a message ready to show.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Runtime.Framework;
using ElviRa.Setup.Progress;
using ElviRa.Setup.Utility;
using ElviRa.Setup.Utility.IIS;
using ElviRa.Setup.Wizard;
using Setup.Host;

namespace ElviRa.Setup
{
    /// <summary>
    /// The state of one Setup run: what to do, to which instance, where its web application and
    /// database go. Values come from the command line (LoadParameters), the wizard pages and, for an
    /// installed instance, from its registry key (read when Instance changes).
    /// </summary>
    public class GlobalSetupBase : GlobalBase
    {
        /// <summary>
        /// Each installed instance is a subkey of InstancesKey named after it. Instances lists
        /// those subkey names, and InstanceKey appends one of them to this path.
        /// </summary>
        public const string InstancesKey = @"SOFTWARE\ElviRa\Instances";
        public const string VersionsKey = @"SOFTWARE\ElviRa\Versions";

        /// <summary>
        /// The sender is always null because the event is static. The Instance setter raises it
        /// only after every stored value has been reloaded, so handlers see the new instance's
        /// values.
        /// </summary>
        public static event EventHandler InstanceChanged;

        /// <summary>
        /// A null backing field means "not set". The getters below then derive a default on read,
        /// while LoadParameters reads the fields directly so that a missing switch keeps the stored
        /// value instead of the derived one.
        /// </summary>
        static CommandLine _commandLine;
        static string _instance, _webApp, _webDir, _dbServer, _dbName;
        static WebSite _webSite;

        public static CommandLine CommandLine
        {
            // Parses the process arguments once, on first read, and skips element 0, which is the
            // program itself. The internal setter lets code in this assembly supply a different
            // parsed command line before that first read.
            get { return _commandLine ?? (_commandLine = new CommandLine(Environment.GetCommandLineArgs().Skip(1))); }
            internal set { _commandLine = value; }
        }

        public static readonly FormInfo FormInfo = new FormInfo("ElviRa Setup");
        public static string LogFilename { get { return "Setup.log"; } }
        public static string UniqueId { get { return "ElviRa.Setup"; } }
        /// <summary>
        /// Trimming the trailing separator gives SetupDir one form whether or not BaseDirectory
        /// ends in a separator, for logging and for the Path.Combine calls below.
        /// </summary>
        public static string SetupDir { get { return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar); } }
        public static string SqlSource { get { return Path.Combine(SetupDir, "Upgrade.xml"); } }
        public static string WebSource { get { return Path.Combine(SetupDir, "Web"); } }

        public static bool Quiet { get; set; }
        public static bool DoInstall { get; set; }
        public static bool DoUpgrade { get; set; }
        public static bool DoUninstall { get; set; }
        public static bool ForceDowngrade { get; set; }
        public static bool DoGacNgen { get; set; }
        public static bool DeleteDatabase { get; set; }

        /// <summary>Setting it reads the instance's registry values and raises InstanceChanged.</summary>
        public static string Instance
        {
            get { return _instance; }
            set
            {
                _instance = value;
                // When the instance is not installed, StoredValue returns null and OldAppVersion
                // becomes null, which marks a fresh install. A stored string that Version cannot
                // parse throws here.
                OldAppVersion = StoredValue("Version") == null ? null : new Version(StoredValue("Version"));
                // The site is looked up only for an installed instance, so otherwise _webSite
                // keeps its earlier value. If no site has the stored root path, FirstOrDefault
                // gives null and the WebSite getter falls back to the first site.
                if (IsInstanceInstalled)
                    _webSite = IisServer.Sites.FirstOrDefault(s => s.RootPath == StoredValue("WebSite"));
                // For an instance that is not installed, these fields all become null, which
                // clears values left by a previously chosen instance and lets the getters'
                // defaults apply.
                _webApp = StoredValue("WebApp");
                _webDir = StoredValue("WebDir");
                // The comparison is exact against bool.TrueString ("True"), so a missing value or
                // any other spelling gives false.
                RootDeployment = StoredValue("RootDeployment") == bool.TrueString;
                _dbServer = StoredValue("DbServer");
                _dbName = StoredValue("DbName");
                DbUser = StoredValue("DbUser");
                if (InstanceChanged != null)
                    InstanceChanged(null, EventArgs.Empty);
            }
        }

        public static IEnumerable<string> Instances { get { return Reg.Default.GetSubKeyNames(InstancesKey); } }
        public static string InstanceKey { get { return Instance == null ? null : InstancesKey + @"\" + Instance; } }
        /// <summary>
        /// The existence of the registry key is the only test of whether an instance is installed,
        /// and StoredValue depends on it.
        /// </summary>
        public static bool IsInstanceInstalled { get { return Instance != null && Reg.Default.KeyExists(InstanceKey); } }
        public static string UninstallKey { get { return "ElviRa_" + Instance; } }

        /// <summary>A value under the installed instance's key; null when the instance is not installed.</summary>
        protected static string StoredValue(string name) { return IsInstanceInstalled ? (string)Reg.Default.GetValue(InstanceKey, name) : null; }

        public static Version OldAppVersion { get; private set; }
        public static Version NewAppVersion { get { return typeof(GlobalSetupBase).Assembly.GetName().Version; } }
        /// <summary>
        /// Read from the application's configuration file. When the setting is absent, "0.0" is
        /// used, and every release meets that minimum.
        /// </summary>
        public static Version MinimumUpgradeFromVersion { get { return new Version(ConfigurationManager.AppSettings["MinimumUpgradeFromVersion"] ?? "0.0"); } }
        /// <summary>Lists, as value names, the instances at the old release (the new one on a fresh install).</summary>
        public static string TrackOldVersionKey { get { return VersionsKey + @"\" + (OldAppVersion ?? NewAppVersion); } }
        public static string TrackNewVersionKey { get { return VersionsKey + @"\" + NewAppVersion; } }

        public static bool IsInstallCapable { get { return AddRemovePrograms.IsInstallCapable; } }
        public static bool PriorUninstallRebootRequired { get { return AddRemovePrograms.RebootPending; } }

        //-------------------------------------------------------------------
        // Web

        public static WebSite WebSite
        {
            // With no site chosen or stored, the first IIS site is used. First throws if IIS has
            // no sites.
            get { return _webSite ?? IisServer.Sites.First(); }
            set { _webSite = value; }
        }
        public static string WebSiteRootPath { get { return WebSite.RootPath; } }
        public static bool RootDeployment { get; set; }
        public static string WebApp
        {
            // With Instance "Prod", the application is "/Prod", or "" (the site root) when
            // RootDeployment is on. An explicit or stored value wins over both.
            get { return _webApp ?? (RootDeployment ? "" : Instance); }
            set { _webApp = value; }
        }
        public static string WebDir
        {
            // With a physical path of C:\inetpub\wwwroot and WebApp "Prod", this gives
            // C:\inetpub\wwwroot\Prod. For a root deployment, WebApp is "" and Path.Combine
            // returns the site's own path.
            get { return _webDir ?? (Instance == null ? null : Path.Combine(WebSite.PhysicalPath, WebApp)); }
            set { _webDir = value; }
        }
        public static string HostName { get; set; }
        public static string Protocol { get; set; }
        public static FrameworkInfo InstalledFrameworkInfo { get { return FrameworkInfo.Installed; } }

        public static void ValidateIIS(string appName)
        {
            // Also throws when IisServer reports no version at all.
            if (IisServer.Version == null || IisServer.Version.Major < 7)
                throw new ApplicationException(appName + " requires IIS 7 or later.");
        }

        public static void ValidateUpgradePath(string webApp, bool rootDeployment, string webSiteRootPath)
        {
            // Upgrading requires an existing application at "/" + webApp on the site. For a root
            // deployment webApp is "", so the path checked is "/".
            if (IisServer.GetPhysicalPath(webSiteRootPath, "/" + webApp) == null)
                throw new ApplicationException(string.Format("Cannot upgrade: there is no web application '/{0}' on web site {1}.", webApp, webSiteRootPath));
        }

        public static void ValidateRootPath(bool rootDeployment, string webSiteRootPath)
        {
            // A root install is refused when the site root already maps to a physical path. A
            // non-root install passes without any check.
            if (rootDeployment && IisServer.GetPhysicalPath(webSiteRootPath, "/") != null)
                throw new ApplicationException(string.Format("Cannot install at the root of web site {0}: it already holds an application.", webSiteRootPath));
        }

        //-------------------------------------------------------------------
        // Database

        public static string DbServer
        {
            get { return _dbServer ?? "(local)"; }
            set { _dbServer = value; }
        }
        public static string DbName
        {
            get { return _dbName ?? Instance; }
            set { _dbName = value; }
        }
        public static string DbUser { get; set; }
        public static string DbPassword { get; set; }
        /// <summary>
        /// A new Connection is built on every read, so a later change to DbServer, DbName or DbUser
        /// takes effect on the next use.
        /// </summary>
        public static Connection Connection { get { return new Connection(DbServer, DbName, DbUser); } }
        public static DatabasePermissions Permissions { get { return new DatabasePermissions(Connection); } }
        public static IDictionary ServerInfo { get { return Connection.Server.Info; } }

        /// <summary>
        /// A null name gives false without contacting the server.
        /// </summary>
        public static bool DatabaseExists(string db) { return db != null && Connection.Server.DatabaseExists(db); }

        public static bool IsSystemDatabase(string db)
        {
            // The comparison ignores case, so "Master" is also a system database.
            return new[] { "master", "model", "msdb", "tempdb" }.Contains(db, StringComparer.OrdinalIgnoreCase);
        }

        public static void ValidateEnvironment(Logger logger, IDictionary serverInfo, string appName)
        {
            // ProductVersion "10.50.1600.1" has Major 10 and is rejected. "11.0.2100.60" has Major
            // 11 and passes.
            var version = new Version((string)serverInfo["ProductVersion"]);
            if (version.Major < 11)
                throw new ApplicationException(string.Format("{0} requires SQL Server 2012 or later; {1} runs release {2}.", appName, DbServer, version));
            logger.WriteLine("SQL Server release " + version + " is supported.");
        }

        //-------------------------------------------------------------------
        // Logging and progress

        public static void LogSetupInfo(Logger logger)
        {
            // The "s" format writes a sortable local timestamp such as 2000-01-31T13:45:00.
            logger.WriteLine("Setup " + NewAppVersion + " started " + DateTime.Now.ToString("s") + " from " + SetupDir);
        }

        public static void LogEnvironment(Logger logger)
        {
            logger.WriteLine("Machine: " + Environment.MachineName + ", OS: " + Environment.OSVersion + ", CLR: " + Environment.Version);
            logger.WriteLine("Command line: " + string.Join(" ", Environment.GetCommandLineArgs().Skip(1)));
        }

        public static void LogConnectionInfo(Logger logger, ISetupContext ctx)
        {
            logger.WriteLine("Database: " + ctx.DbName + " on " + Connection);
        }

        public static void LogServerInfo(Logger logger, IDictionary serverInfo)
        {
            foreach (DictionaryEntry entry in serverInfo)
                logger.WriteLine("Server " + entry.Key + ": " + entry.Value);
        }

        public static DisposableProgressMonitor GetProgressMonitor(Logger logger)
        {
            // The monitor is given !Quiet, so a quiet run turns off interactive progress.
            return new DisposableProgressMonitor(logger, !Quiet);
        }

        //-------------------------------------------------------------------
        // Parameters

        /// <summary>Reads the command line; see the README for the switches.</summary>
        public static void LoadParameters(ISetupContext ctx)
        {
            CommandLine args = CommandLine;
            Quiet = args.Flag("Quiet");
            DoInstall = args.Flag("Install");
            DoUpgrade = args.Flag("Upgrade");
            DoUninstall = args.Flag("Uninstall");
            // The positional argument names the instance. Assigning it reloads that instance's
            // registry values before any other switch is read, which is why the "?? _field"
            // fallbacks below keep stored values.
            Instance = args[null];
            if (args["WebSite"] != null)
            {
                // The site name is matched ignoring case. The null test uses _webSite rather than
                // WebSite because the getter falls back to the first site and so never returns
                // null.
                WebSite = IisServer.Sites.FirstOrDefault(s => string.Equals(s.Name, args["WebSite"], StringComparison.OrdinalIgnoreCase));
                if (_webSite == null)
                    throw new ApplicationException("There is no web site named " + args["WebSite"] + ".");
            }
            // When the switch is absent, the stored RootDeployment value is kept as the default.
            RootDeployment = args.Flag("RootDeployment", RootDeployment);
            WebApp = args["WebApp"] ?? _webApp;
            WebDir = args["WebDir"] ?? _webDir;
            // HostName and Protocol are not stored per instance, so they default to "" and "http"
            // on every run.
            HostName = args["HostName"] ?? "";
            Protocol = args["Protocol"] ?? "http";
            DbServer = args["DbServer"] ?? _dbServer;
            DbName = args["DbName"] ?? _dbName;
            DbUser = args["DbUser"] ?? DbUser;
            // The password comes only from the command line; nothing is read from the registry for
            // it.
            DbPassword = args["DbPassword"];
            DeleteDatabase = args.Flag("DeleteDatabase");
            ForceDowngrade = args.Flag("ForceDowngrade");
            DoGacNgen = args.Flag("GacNgen");
        }
    }
}
