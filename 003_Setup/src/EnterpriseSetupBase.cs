/*
 * Holds the installer's product-specific state in static properties: the products and editions
 * named in the application configuration, the authentication mode, deployment choices, values that
 * later reach the database and web.config, and database checks. OnInstanceChanged fills the state
 * from the values stored for the chosen instance, and LoadParameters then lets the command line
 * override them. In quiet mode LoadParameters also checks the action flags and the admin username.
 * The database's existence and thumbprint are read once, before the sequences change them, and
 * EnterpriseSetupContext passes this state to code that takes an ISetupContext.
 */
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using ElviRa.Setup;
using ElviRa.Setup.Utility.IIS;
using Setup.Configuration;

namespace Setup
{
    /// <summary>
    /// The product's part of the Setup state: products and editions, authentication mode, the
    /// values saved to the database and web.config, and the database checks that know the product.
    /// </summary>
    internal class EnterpriseSetupBase : GlobalSetupBase
    {
        /// <summary>
        /// The authentication mode stored for the instance, kept as read and possibly null; AuthKey
        /// starts from it but defaults to "V1".
        /// </summary>
        static string _oldAuthKey;

        //-------------------------------------------------------------------
        // Products and editions (Setup.exe.config)

        /// <summary>appSettings "Products": the product names, lowest rank first.</summary>
        static Product[] Products
        {
            // Rebuilt on each read. A product's rank is its index in the space-separated list, so
            // for "A B C" product A has rank 0 and C has rank 2.
            get { return ConfigurationManager.AppSettings["Products"].Split(' ').Select((name, rank) => new Product(name, rank)).ToArray(); }
        }

        /// <summary>
        /// Null when no product has that name.
        /// </summary>
        static Product FindProduct(string name) { return Products.FirstOrDefault(p => p.Name == name); }

        /// <summary>appSettings "Product": the product this Setup installs.</summary>
        public static Product NewProduct { get { return FindProduct(ConfigurationManager.AppSettings["Product"]); } }
        /// <summary>
        /// Set only by OnInstanceChanged; null when the instance has no stored product, as on a new
        /// install.
        /// </summary>
        public static Product OldProduct { get; private set; }
        /// <summary>
        /// A new install has no OldProduct, so it is never a switch; only an instance that stored a
        /// different product name is.
        /// </summary>
        public static bool IsProductSwitch { get { return OldProduct != null && OldProduct.Name != NewProduct.Name; } }
        public static string EditionKey { get; set; }
        public static Editions Editions { get { return (Editions)ConfigurationManager.GetSection("Editions"); } }
        /// <summary>
        /// Null until an edition key is known, from the instance or from /Edition.
        /// </summary>
        public static Edition Edition { get { return EditionKey == null ? null : Editions[EditionKey]; } }
        public static SchemaTags SchemaTags { get { return (SchemaTags)ConfigurationManager.GetSection("SchemaTags"); } }

        //-------------------------------------------------------------------
        // Authentication: "V1" is the product's own login, "IIS" Windows Integrated.

        public static string AuthKey { get; set; }
        /// <summary>
        /// Any key other than "IIS", including null, counts as the product's own login.
        /// </summary>
        public static bool IsIntegratedAuth { get { return AuthKey == "IIS"; } }
        /// <summary>
        /// An instance with no stored mode counts as "V1", so choosing "V1" for it is no switch but
        /// choosing "IIS" is.
        /// </summary>
        public static bool IsAuthModeSwitch { get { return AuthKey != (_oldAuthKey ?? "V1"); } }
        /// <summary>
        /// Hosted deployments cannot use Windows Integrated authentication.
        /// </summary>
        public static bool IsIntegratedAuthPermitted { get { return !IsHosted; } }
        public static bool CanInstallIntegratedAuth { get { return IisServer.WindowsAuthenticationInstalled; } }
        public static string AdminUsername { get; set; }
        public static bool UpdateAdminUsername { get; set; }

        //-------------------------------------------------------------------
        // Deployment

        public static bool IsHosted { get; set; }
        /// <summary>
        /// Set from /DeploySharedStatic; a quiet run that deploys the shared static content skips
        /// the action and username checks in LoadParameters.
        /// </summary>
        public static string DeploySharedStatic { get; set; }
        public static bool IsDeploySharedStatic { get { return DeploySharedStatic != null; } }
        public static string SharedStatic { get; set; }
        public static bool IsUseExistingUser { get; set; }
        /// <summary>
        /// The check goes to the connected server on every read.
        /// </summary>
        public static bool CanInstallSecureUser { get { return Connection.Server.HasPermission("CanInstallSecureUser"); } }
        /// <summary>
        /// Any stored SecureUser value counts as installed.
        /// </summary>
        public static bool IsSecureUserInstalled { get { return StoredValue("SecureUser") != null; } }

        //-------------------------------------------------------------------
        // Values saved to the database and web.config

        public static string SmtpFromAddress { get; set; }
        public static string SmtpHostName { get; set; }
        public static string ServerBaseUrl { get; set; }
        public static string InnovationsUrl { get; set; }
        public static string InnovationsSecret { get; set; }
        public static string AnalyticsUrl { get; set; }
        public static string AnalyticsSigningKey { get; set; }
        public static string EstimablyServerUrl { get; set; }
        /// <summary>
        /// Looks only at the command line, unlike EstimablyServerUrl, which can also come from the
        /// instance.
        /// </summary>
        public static bool EstimablyServerUrlProvided { get { return CommandLine["EstimablyServerUrl"] != null; } }
        public static string ElmahDbServer { get; set; }
        public static string ElmahDbName { get; set; }
        public static string ElmahDbUserName { get; set; }
        public static string ElmahDbPassword { get; set; }
        /// <summary>
        /// Null means the default under the web directory. LoadParameters sets null whenever
        /// /ExceptionsFolder is absent.
        /// </summary>
        static string _exceptionsFolder;
        public static string ExceptionsFolder
        {
            // The default is worked out on each read, so it follows any later change to WebDir.
            get { return _exceptionsFolder ?? Path.Combine(WebDir, "App_Data", "Exceptions"); }
            set { _exceptionsFolder = value; }
        }
        public static bool FeatureGuidanceEnabled { get; set; }
        public static bool LoadSampleData { get; set; }

        //-------------------------------------------------------------------
        // Database

        public static bool ForceDbUpgrade { get; set; }

        // The database as it was before this run changed it: read on the first question, which
        // MakeDatabaseUpgrade asks while the install sequence is being built.
        static readonly Lazy<bool> _databaseExisted = new Lazy<bool>(() => DatabaseExists(DbName));
        /// <summary>
        /// The factory reads DatabaseExisted, so the first thumbprint read also fixes the existence
        /// answer. Both values are then kept for the rest of the process.
        /// </summary>
        static readonly Lazy<string> _oldThumbprint = new Lazy<string>(ReadThumbprint);

        /// <summary>Whether the database existed before the sequences ran.</summary>
        public static bool DatabaseExisted { get { return _databaseExisted.Value; } }

        /// <summary>The thumbprint dbo.Thumbprint() returned before the sequences ran; null where there was none.</summary>
        public static string OldThumbprint { get { return _oldThumbprint.Value; } }

        /// <summary>
        /// Asks the database only when it existed before the run.
        /// </summary>
        static string ReadThumbprint()
        {
            // An InvalidOperationException from the query is reported as no thumbprint, the same
            // as a missing database.
            try
            {
                return DatabaseExisted ? (string)Connection.Server.Scalar(DbName, "select dbo.Thumbprint()") : null;
            }
            catch (InvalidOperationException)
            {
                return null;
            }
        }

        /// <summary>The thumbprint attribute of Upgrade.xml.</summary>
        public static string NewThumbprint { get { return (string)XDocument.Load(SqlSource).Root.Attribute("thumbprint"); } }

        /// <summary>An existing database can be upgraded when this Setup knows all its schema tags and its release is not newer.</summary>
        public static bool CanUpgradeDatabase(string db, out string reason)
        {
            // Both settings are read from the target database; a missing setting passes its check.
            string tags = Connection.Server.GetSetting(db, "SchemaTags");
            string release = Connection.Server.GetSetting(db, "Version");
            reason = null;
            // The tag check runs first, so a database failing both checks reports only its tags.
            // The tags are comma-separated, and all of them must be known.
            if (tags != null && !SchemaTags.HasAll(tags.Split(',')))
                reason = string.Format("Database {0} holds schema tags that this Setup does not know: {1}.", db, tags);
            else if (release != null && new Version(release) > NewAppVersion && !ForceDowngrade)
                reason = string.Format("Database {0} is at release {1}, newer than this Setup's {2}.", db, release, NewAppVersion);
            return reason == null;
        }

        /// <summary>True while the database is new: it does not exist yet, or holds no release.</summary>
        public static bool IsDatabasePristine()
        {
            // Checks the server live rather than the cached DatabaseExisted, so it also reflects
            // what this run has already created.
            return !DatabaseExists(DbName) || Connection.Server.GetSetting(DbName, "Version") == null;
        }

        //-------------------------------------------------------------------
        // Instance and parameters

        public static void OnInstanceChanged(object sender, EventArgs e)
        {
            // The raw stored mode goes to _oldAuthKey before AuthKey gets its default, so
            // IsAuthModeSwitch can still tell an instance that stored no mode.
            AuthKey = _oldAuthKey = StoredValue("AuthMode");
            AuthKey = AuthKey ?? "V1";
            OldProduct = FindProduct(StoredValue("Product"));
            EditionKey = StoredValue("Edition");
            AdminUsername = StoredValue("AdminUsername");
            // The previous instance's choice must not carry over; only LoadParameters sets it
            // again, in quiet mode.
            UpdateAdminUsername = false;
            SharedStatic = StoredValue("SharedStatic");
            // True only when the stored text equals bool.TrueString exactly.
            IsUseExistingUser = StoredValue("UseExistingUser") == bool.TrueString;
            EstimablyServerUrl = StoredValue("EstimablyServerUrl");
        }

        /// <summary>
        /// Hides the base method. The base runs first so that CommandLine, Quiet and the action
        /// flags are in place before they are read here.
        /// </summary>
        public static new void LoadParameters(ISetupContext ctx)
        {
            GlobalSetupBase.LoadParameters(ctx);
            CommandLine args = CommandLine;
            DeploySharedStatic = args["DeploySharedStatic"];
            IsHosted = args.Flag("Hosted");
            // Values with ?? keep their current value, such as one OnInstanceChanged read from the
            // instance, when the switch is absent. Values without ?? become null or false.
            AuthKey = args["AuthMode"] ?? AuthKey;
            AdminUsername = args["AdminUsername"] ?? AdminUsername;
            EditionKey = args["Edition"] ?? EditionKey;
            SharedStatic = args["SharedStatic"] ?? SharedStatic;
            // The current value is passed as the fallback, so an instance's stored choice stands
            // unless the switch is given.
            IsUseExistingUser = args.Flag("UseExistingUser", IsUseExistingUser);
            FeatureGuidanceEnabled = args.Flag("FeatureGuidanceEnabled");
            LoadSampleData = args.Flag("LoadSampleData");
            SmtpFromAddress = args["SmtpFromAddress"];
            SmtpHostName = args["SmtpHostName"];
            ServerBaseUrl = args["ServerBaseUrl"];
            InnovationsUrl = args["InnovationsUrl"];
            InnovationsSecret = args["InnovationsSecret"];
            AnalyticsUrl = args["AnalyticsUrl"];
            AnalyticsSigningKey = args["AnalyticsSigningKey"];
            EstimablyServerUrl = args["EstimablyServerUrl"] ?? EstimablyServerUrl;
            ElmahDbServer = args["ElmahDbServer"];
            ElmahDbName = args["ElmahDbName"];
            ElmahDbUserName = args["ElmahDbUserName"];
            ElmahDbPassword = args["ElmahDbPassword"];
            ExceptionsFolder = args["ExceptionsFolder"];
            ForceDbUpgrade = args.Flag("ForceDbUpgrade");
            // Interactive runs and quiet shared-static deployments stop here; the pages or that
            // deployment need no action check.
            if (!Quiet || IsDeploySharedStatic)
                return;
            // In quiet mode these take the place of the action and admin username pages.
            if ((DoInstall ? 1 : 0) + (DoUpgrade ? 1 : 0) + (DoUninstall ? 1 : 0) != 1)
                throw new ApplicationException("Quiet mode needs one of /Install, /Upgrade or /Uninstall.");
            // Needed only when Windows Integrated authentication is chosen and either the mode
            // changes or /AdminUsername is given; an uninstall never checks.
            if (!DoUninstall && IsIntegratedAuth && (IsAuthModeSwitch || args["AdminUsername"] != null))
            {
                // AdminUsername may come from the instance when the mode switches without
                // /AdminUsername.
                if (!CheckDomainUsername(AdminUsername))
                    throw new ApplicationException(@"Please enter a valid domain account in ""<domain>\<username>"" format.");
                // Marks the checked name to be written, the step the admin username page takes in
                // an interactive run.
                UpdateAdminUsername = true;
            }
        }
    }

    /// <summary>
    /// Passes the static Setup state to code that works through ISetupContext.
    /// </summary>
    internal class EnterpriseSetupContext : ISetupContext
    {
        /// <summary>
        /// Each member reads the static state at call time, so the context follows later changes to
        /// it.
        /// </summary>
        public bool DoInstall { get { return GlobalSetupBase.DoInstall; } }
        public bool DoUpgrade { get { return GlobalSetupBase.DoUpgrade; } }
        public Product NewProduct { get { return EnterpriseSetupBase.NewProduct; } }
        public string DbName { get { return GlobalSetupBase.DbName; } }
        /// <summary>For this run's database, whether it existed before the sequences ran.</summary>
        public bool DatabaseExists(string db) { return db == DbName ? EnterpriseSetupBase.DatabaseExisted : GlobalSetupBase.DatabaseExists(db); }
    }
}
