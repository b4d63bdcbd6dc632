using System;
using System.Collections;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Windows.Forms;

using Microsoft.Win32;

using Setup.Actions;
using Setup.Configuration;
using Setup.Properties;

using ElviRa.Setup;
using ElviRa.Setup.Install;
using ElviRa.Setup.Install.Special;
using ElviRa.Setup.Progress;
using ElviRa.Setup.Utility;
using ElviRa.Setup.Wizard;
using ElviRa.Utility;
using ElviRa.Utility.Extensions;

using Logger = ElviRa.Setup.Utility.Logger;

namespace Setup
{
    class Global : EnterpriseSetupBase
    {
        public static readonly string SetupAppName = "Setup";

        static readonly ISetupContext Ctx = new EnterpriseSetupContext();

        static Global() {
            // This is the last-resort handler for exceptions that escape Main's own catch blocks.
            // It only shows the exception text, and it forces exit code 1 when the runtime is
            // terminating.
            AppDomain.CurrentDomain.UnhandledException += (sender, args) => {
                MessageBox.Show(args.ExceptionObject.ToString(), SetupAppName, MessageBoxButtons.OK, MessageBoxIcon.Error);
                if (args.IsTerminating) {
                    Environment.Exit(1);
                }
            };
        }

        [STAThread]
        static int Main() {
            // Every Regex built without its own timeout in this AppDomain throws
            // RegexMatchTimeoutException after 5 seconds. It must be set before any Regex is
            // created to take effect.
            AppDomain.CurrentDomain.SetData("REGEX_DEFAULT_MATCH_TIMEOUT", TimeSpan.FromSeconds(5));

            Application.EnableVisualStyles();

            GlobalSetupBase.InstanceChanged += EnterpriseSetupBase.OnInstanceChanged;

            // Relative paths, including LogFilename, resolve against the executable's folder
            // whatever directory Setup was launched from.
            Directory.SetCurrentDirectory(Path.GetDirectoryName(Application.ExecutablePath));
            using (var logger = new Logger(LogFilename)) {
                bool createdNew;
                // This named mutex is owned from creation until the using block ends, so a second
                // Setup process sees createdNew false and stops. The single-instance check lives
                // inside the try so that the refusal reaches the normal error dialog and exit code
                // 3.
                using (new Mutex(true, UniqueId, out createdNew)) {
                    try {
                        if (!createdNew) {
                            throw new ApplicationException("Another copy of Setup is already running; this copy will terminate.");
                        }
                        logger.Open();
                        LogSetupInfo(logger);
                        LogEnvironment(logger);
                        ValidateIIS(SetupAppName);

                        // Do the wizard first, to fill in the Instance Information
                        LoadParameters(Ctx);

                        // In quiet mode the wizard is skipped, and every setting comes from
                        // LoadParameters alone. A cancelled wizard returns 1 before any change is
                        // made.
                        if (!Quiet && !BuildWizard().Execute()) {
                            logger.WriteLine("Setup was cancelled by the user.");
                            return 1;
                        }
                        LogInstallInfo(logger);

                        if (IsDeploySharedStatic) {
                            // Shared static deployment runs only when CommandLine[null] is null.
                            // Otherwise it is refused rather than combined with an instance
                            // operation.
                            if (CommandLine[null] == null) {
                                ExecuteInstallSharedStatic(logger);
                            } else {
                                throw new ApplicationException(string.Format("Cannot install: instance {0} and Deploy Shared Static at the same time.", Instance));
                            }
                            return 0;
                        }

                        if (DoInstall || DoUpgrade) {
                            ValidateEnvironment(logger, ServerInfo, SetupAppName);
                        }

                        // Install, upgrade and uninstall each require a matching installed state
                        // for Instance. These checks throw before ExecuteSetup, so nothing has
                        // been changed yet.
                        if (DoInstall && IsInstanceInstalled) {
                            throw new ApplicationException(string.Format("Cannot install: instance {0} already exists.", Instance));
                        }
                        if (DoUpgrade && !IsInstanceInstalled) {
                            throw new ApplicationException(string.Format("Cannot upgrade: instance {0} does not exist.", Instance));
                        }
                        if (DoUninstall && !IsInstanceInstalled) {
                            throw new ApplicationException(string.Format("Cannot uninstall: instance {0} does not exist.", Instance));
                        }
                        if (DoUpgrade && IsProductSwitch && !NewProduct.CanUpgradeFrom(OldProduct)) {
                            throw new ApplicationException(string.Format("Cannot downgrade instance {0} from {1} to {2}.", Instance, OldProduct, NewProduct));
                        }
                        if (DoUpgrade) {
                            ValidateUpgradePath(WebApp, RootDeployment, WebSiteRootPath);   // throws ApplicationException
                        }
                        if (DoInstall) {
                            ValidateRootPath(RootDeployment, WebSiteRootPath);              // throws ApplicationException
                        }

                        ExecuteSetup(logger);
                    }
                    catch (PostTransactionFailure e) {
                        HandleNonReversibleError(logger, e);
                        return 1;
                    }
                    catch (CommitPhaseErrors e) {
                        HandleNonReversibleError(logger, e);
                        return 2;
                    }
                    catch (Exception e) {
                        // The full message is built before the log is closed, because the same
                        // text goes to the dialog and to standard error.
                        string errorMessage = GetFullExceptionMessage(e);
                        logger.Write("SETUP FAILED", e);
                        logger.Close();
                        if (!Quiet) {
                            var errorForm = new ErrorForm(FormInfo) { ErrorMessage = errorMessage, LogFilePath = LogFilename };
                            errorForm.SetButtons(false);
                            errorForm.ShowDialog();
                        }
                        Console.Error.WriteLine(errorMessage);
                        return 3;
                    }

                    if (!Quiet) {
                        MessageBox.Show(
                            "Setup Completed Successfully",
                            "Setup Succeeded",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information);
                    }
                }
                return 0;
            }
        }

        private static void ExecuteInstallSharedStatic(Logger logger) {
            string VirtualRoot = "/";
            using (DisposableProgressMonitor monitor = GetProgressMonitor(logger)) {
                // For example, DeploySharedStatic "s" and NewAppVersion "9.1" give "s/9.1".
                string contentDir = string.Format("{0}/{1}", DeploySharedStatic, NewAppVersion.ToString());

                InstallSequence seq = new InstallSequence(SetupAppName);

                seq.Add(new CopySharedStaticContent(
                    WebSource, DeploySharedStatic, WebDir, WebSite,
                    RootDeployment ? VirtualRoot : WebApp, contentDir, InstalledFrameworkInfo, RootDeployment
                ));

                // This reserves one more progress step than the sequence holds.
                monitor.PrepareSteps(seq.StepCount + 1);
                seq.ExecuteTransacted(monitor);
            }
        }

        private static Sequence BuildWizard() {
            Sequence seq = new Sequence(SetupAppName);
            seq.Add(new WelcomeScreenWizard(FormInfo, Ctx));
            seq.Add(new ActionSelectWizard(FormInfo, Ctx));
            seq.Add(new AgreementWizard(FormInfo, Ctx));
            seq.Add(new InstanceSelectWizard(FormInfo, Ctx));
            seq.Add(new WebSiteSelectWizard(FormInfo, Ctx));
            seq.Add(new InstanceNameWizard(FormInfo, Ctx));
            seq.Add(new AuthSelectWizard(FormInfo));
            seq.Add(new AdminUsernameWizard(FormInfo));
            seq.Add(new AdminUsernameChangeWizard(FormInfo));
            seq.Add(new DatabaseInfoWizard(FormInfo, Ctx));
            seq.Add(new DatabaseNameWizard(FormInfo, Ctx));
            seq.Add(new FeatureGuidanceWizard(FormInfo));
            seq.Add(new SampleDataWizard(FormInfo));
            seq.Add(new DeleteDatabaseWizard(FormInfo, Ctx));
            seq.Add(new ReadyWizard(FormInfo, Ctx));
            return seq;
        }

        /// <summary>
        /// Used when the main transaction already took effect and cannot be rolled back. It reports
        /// a warning, not a failure.
        /// </summary>
        private static void HandleNonReversibleError(Logger logger, Exception e) {
            string errorMessage = GetFullExceptionMessage(e);
            logger.Write("SETUP COMPLETED (with errors)", e);
            if (!Quiet) {
                MessageBox.Show(errorMessage, "Setup Completed (but with errors)", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            Console.Error.WriteLine(errorMessage);
        }

        /// <summary>
        /// This joins the messages from the outermost exception inward, each followed by "\n". For
        /// example, an outer "A" wrapping an inner "B" gives "A\nB\n". A null exception gives "".
        /// </summary>
        static string GetFullExceptionMessage(Exception e) {
            string message = "";
            while (e != null) {
                message += e.Message + "\n";
                e = e.InnerException;
            }
            return message;
        }

        // Validation errors result in an ApplicationException.  Permissions
        // needed to perform the given operations are raised when the wizards
        // or setup parameters are loaded, in SetupWizard, AuthSelectWizard and
        // AdminUsernameWizard.

        static void ValidateInstall() {
            if (Instance == null) {
                throw new ApplicationException("No instance was specified.");
            }
            if (!IsInstallCapable) {
                throw new ApplicationException("Cannot execute Setup from here.  Please use Add/Remove Programs in Control Panel.");
            }
            if (PriorUninstallRebootRequired) {
                throw new ApplicationException("Please reboot your system to complete prior uninstall operation before installing a new instance.");
            }
            // Checks run in order and the first failure throws, so the user sees only one reason
            // at a time.
            if (IsSystemDatabase(DbName)) {
                throw new ApplicationException("Setup cannot install into a system database.  Please pick another database or create a new one.");
            }
            if (!DatabaseExists(DbName) && !Permissions.CanCreateDatabase) {
                throw new ApplicationException("Your SQL Server permissions prevent you from creating a new database.  Please specify different SQL Server credentials or pick an existing database.");
            }
            if (!IsUseExistingUser && !CanInstallSecureUser) {
                throw new ApplicationException("Your SQL Server permissions prevent you from creating a new database user.  Please specify different SQL Server credentials or pick another database.");
            }
            if (!Permissions.CanExecuteDDL) {
                throw new ApplicationException("Your SQL Server permissions prevent you from changing database structure.  Please specify different SQL Server credentials or pick another database.");
            }
            string reason;
            if (DatabaseExists(DbName) && !CanUpgradeDatabase(DbName, out reason)) {
                throw new ApplicationException(reason);
            }
            // The key is checked before the cast so that a missing key gives a readable message.
            // The stored value must be a boxed int, or the cast throws InvalidCastException.
            if (!ServerInfo.Contains("IsFulltextInstalled")) {
                throw new ApplicationException("Unable to determine whether SQL Server Full-Text Search Service is installed.  Please install SQL Server Full-Text Search Service before proceeding.");
            }
            if ((int)ServerInfo["IsFulltextInstalled"] != 1) {
                throw new ApplicationException("Please install SQL Server Full-Text Search Service before proceeding.");
            }
            if (IsIntegratedAuth && !CanInstallIntegratedAuth) {
                throw new ApplicationException("Setup cannot install the application in Windows Integrated authentication mode.  Please install Windows Authentication component of IIS 7.");
            }
        }

        static void ValidateUninstall() {
            if (Instance == null) {
                throw new ApplicationException("No instance was specified.");
            }
            if (!IsInstanceInstalled) {
                throw new ApplicationException(string.Format("No instance '{0}' is installed.", Instance));
            }
            if (DeleteDatabase && !Permissions.CanCreateDatabase) {
                throw new ApplicationException("Your SQL Server permissions prevent you from deleting the database.  Please specify different SQL Server credentials.");
            }
        }

        private static void LogInstallInfo(Logger logger) {
            logger.WriteLine("Installation Information");
            logger.Indent();
            logger.WriteLine("Install? " + DoInstall);
            logger.WriteLine("Upgrade? " + DoUpgrade);
            logger.WriteLine("Uninstall? " + DoUninstall);
            if (!DoInstall) {
                logger.WriteLine("Old Release: " + OldAppVersion);
            }
            if (!DoUninstall) {
                logger.WriteLine("New Release: " + NewAppVersion);
            }
            if (DoUninstall) {
                logger.WriteLine("Delete Database? " + DeleteDatabase);
            }
            if (IsProductSwitch) {
                logger.WriteLine("Old Product: " + OldProduct);
            }
            logger.WriteLine("New Product: " + NewProduct);
            logger.WriteLine("Edition: " + EditionKey);
            logger.WriteLine("AuthMode: " + AuthKey);
            logger.WriteLine("AuthMode Switch? " + IsAuthModeSwitch);
            if (IsIntegratedAuth) {
                logger.WriteLine("Update Admin Username? " + UpdateAdminUsername);
                logger.WriteLine("Admin Username: " + AdminUsername);
            }

            logger.WriteLine("Shared Static: " + SharedStatic);
            logger.WriteLine("UseExistingUser? " + IsUseExistingUser);
            logger.Outdent();
        }

        //-------------------------------------------------------------------
        // Install/Upgrade/Uninstall

        public static void ExecuteSetup(Logger logger) {
            if (DoUninstall) {
                ExecuteUninstall(logger);
            } else {
                if ( !ForceDowngrade ) {
                    // ForceDowngrade bypasses both the minimum-release check and the downgrade
                    // check.
                    if (IsInstanceInstalled && OldAppVersion < MinimumUpgradeFromVersion) {
                        throw new ApplicationException(string.Format("Upgrade from release {0} is not supported.  Please first upgrade to at least release {1}.", OldAppVersion, MinimumUpgradeFromVersion));
                    }
                    if (IsInstanceInstalled && OldAppVersion > NewAppVersion) {
                        throw new ApplicationException(string.Format("Downgrade from release {0} to {1} is not supported.", OldAppVersion, NewAppVersion));
                    }
                }
                ExecuteInstallOrUpgrade(logger);
            }
        }

        private static void ExecuteUninstall(Logger logger) {
            LogConnectionInfo(logger, Ctx);
            LogServerInfo(logger, ServerInfo);
            ValidateUninstall();
            using (DisposableProgressMonitor monitor = GetProgressMonitor(logger)) {
                UninstallSequence seq = new UninstallSequence();
                seq.Add(new UninstallVirtualDir(WebSiteRootPath, WebApp));
                seq.Add(new StopWebApp(WebDir, WebApp));
                if (IsSecureUserInstalled) {
                    seq.Add(new RemoveSecureUser(DbName, InstanceKey, Connection));
                }
                if (DeleteDatabase) {
                    seq.Add(new UninstallDatabase(DbName, Connection));
                }
                seq.Add(new UninstallFolder(WebDir));
                seq.Add(new UninstallReg(InstanceKey));
                seq.Add(new UninstallReg(TrackOldVersionKey, Instance));
                seq.Add(new UninstallGacNgen(TrackOldVersionKey));
                seq.Add(new UninstallArp(UninstallKey, SetupDir, Ctx));
                // This runs right away, before the sequence executes and outside its transaction,
                // so its effect is not undone by a rollback.
                Database.ShakeDatabase(DbName, Connection);

                monitor.PrepareSteps(seq.StepCount);
                seq.ExecuteTransacted(monitor);
            }
        }

        private static void ExecuteInstallOrUpgrade(Logger logger) {
            LogConnectionInfo(logger, Ctx);
            LogServerInfo(logger, ServerInfo);
            ValidateInstall();
            using (DisposableProgressMonitor monitor = GetProgressMonitor(logger)) {
                // OrderedDictionary keeps insertion order, and Add throws ArgumentException on a
                // duplicate key. The same XPath must therefore not be added twice, including
                // through the edition fixups below.
                IDictionary fixups = new OrderedDictionary();

                // Store current install's release number in the web.config
                fixups.Add("//appSettings/add[@key='Version']/@value", NewAppVersion.ToString());

                fixups.Add("//appSettings/add[@key='Hosted']/@value", IsHosted.ToString());

                if (IsHosted) {
                    fixups.Add("/configuration/system.web/httpCookies/@requireSSL", "true");
                }

                InstallSequence install = new InstallSequence(SetupAppName);

                // Install ARP
                install.Add(new InstallArp(UninstallKey, SetupDir, "ElviRa", Ctx));

                // Track that this instance has been installed
                install.Add(new InstallReg(TrackOldVersionKey, Instance));
                // TrackNewVersionKey is written with an empty value.
                install.Add(new InstallReg(TrackNewVersionKey, Instance, ""));

                // Store basic instance info in the registry
                install.Add(new InstallReg(InstanceKey, "Version", NewAppVersion.ToString()));
                install.Add(new InstallReg(InstanceKey, "Product", NewProduct.Name));
                install.Add(new InstallReg(InstanceKey, "Edition", EditionKey));
                install.Add(new InstallReg(InstanceKey, "AuthMode", AuthKey));
                if (UpdateAdminUsername) {
                    install.Add(new InstallReg(InstanceKey, "AdminUsername", AdminUsername));
                }

                // Install and configure website
                const string VirtualRoot = "/";
                // The IIS binding has the form "address:port:host", where "*" means all addresses.
                // For example, HostName "pm" gives "*:80:pm".
                string ipAddresses = "*:80:" + HostName;
                install.Add(new InstallWeb(WebSource, WebDir, WebSiteRootPath,
                    RootDeployment ? VirtualRoot : WebApp, InstanceKey, SharedStatic,
                    InstalledFrameworkInfo, Protocol, ipAddresses, RootDeployment)
                );

                install.Add(new InstallSharedStaticContent(WebSource, WebDir, WebSite,
                    RootDeployment ? VirtualRoot : WebApp, InstanceKey, SharedStatic,
                    InstalledFrameworkInfo, fixups, RootDeployment)
                );

                // Commit IIS configuration changes now (and restart if needed).  Any
                // changes to IIS config that we write later won't be applied during this
                // setup execution!
                install.Add(new CommitIISConfigChanges());

                // Install trial license
                if (DoInstall && !IsHosted) {
                    install.Add(new InstallTrialLicense(WebDir));
                }

                // set signing key
                install.Add(new GenerateSigningKey(InstanceKey, fixups, CommandLine["SigningKey"]));
                // generate instance id
                install.Add(new GenerateInstanceId(InstanceKey, fixups));

                // Store database connection type. Needed to prevent conflicting setups from overwriting.
                install.Add(new SaveDatabaseParms(DbServer, DbName, DbUser, InstanceKey));

                // Ensure database exists
                if (!DatabaseExists(DbName)) {
                    install.Add(new CreateDatabase(DbServer, DbName, Connection));
                }

                // Configure the database and website based on the database connection
                // type and the authentication mode.  Since the connection string/username
                // is not known until the install try gets executed, we save a connection
                // string replacement that can only be evaluated at execution time.
                install.Add(new InstallReg(InstanceKey, "UseExistingUser", IsUseExistingUser.ToString(CultureInfo.InvariantCulture)));
                // connstring comes back through the out parameter when the step is built, and is
                // registered as a fixup before the step runs.
                string connstring;
                if (IsUseExistingUser) {
                    install.Add(new InstallExistingUser(Instance, DbServer, DbName, InstanceKey, out connstring));
                } else {
                    install.Add(new InstallSecureUser(Instance, DbServer, DbName, InstanceKey, out connstring, Connection));
                }
                fixups.Add("//appSettings/add[@key='ConnectionString']/@value", connstring);

                // Options are always applied to a database this run creates. For an existing
                // database they are applied only with ALTER permission.
                if (!DatabaseExists(DbName) || Permissions.CanAlterDatabase) {
                    install.Add(new SetDatabaseOptions(DbName, Connection));
                }

                // Set new database compatibility level
                if (!DatabaseExists(DbName)) {
                    install.Add(new SetHighestDatabaseCompatibilityLevel(DbName, Connection));
                }

                install.Add(MakeDatabaseUpgrade());

                // This is added empty so that its place in the order is fixed here. ConfigureAuth
                // fills it in later, before execution.
                InstallSequence updateAdminUsernameStep = new InstallSequence("Update Administrator Username");
                install.Add(updateAdminUsernameStep);

                // Uninstall secure user (dbuser) if kept, as a precaution to restore a secure
                // user that may have been deleted between versions.  The uninstall is also
                // done if switching authmode between windows and passthrough, since we need
                // to change the user account from the integrated (*) account back to the
                // dbuser database user account.  But if switching between passthrough and
                // database modes, we don't uninstall the secure user, although the user in
                // the application (web.config) will change.  During an upgrade we don't want
                // to reset the password.  During an install we may set the authmode to
                // passthrough or database mode, and the application will have the same
                // database privileges in either case, so we can keep the account.

                if (IsInstanceInstalled && IsSecureUserInstalled) {
                    // The secure user is removed only after InstallSecureUser/InstallExistingUser
                    // and the database upgrade in sequence order.
                    install.Add(new RemoveSecureUser(DbName, InstanceKey, Connection));
                }

                // Save current database release number, version of Setup, and optional
                // function for checking database compatibility
                install.Add(new SaveDatabaseVersionInfo(DbName, Connection, NewAppVersion, NewProduct.Name));
                install.Add(new SaveSchemaTags(DbName, Connection, SchemaTags));
                install.Add(new SaveSmtpInfo(DbName, Connection, SmtpFromAddress, SmtpHostName));
                install.Add(new SaveServerInfo(DbName, Connection, ServerBaseUrl));
                install.Add(new SaveInnovationsInfo(DbName, Connection, InnovationsUrl, InnovationsSecret));
                install.Add(new SaveAnalyticsIntegrationInfo(DbName, Connection, AnalyticsUrl, AnalyticsSigningKey));
                install.Add(new SaveFeatureGuidanceInfo(DbName, Connection, FeatureGuidanceEnabled));

                // Install Estimably Server URL if provided
                if (EstimablyServerUrlProvided) {
                    fixups.Add("//appSettings/add[@key='EstimablyServerUrl']/@value", EstimablyServerUrl);
                    install.Add(
                        new InstallReg(InstanceKey, "EstimablyServerUrl", EstimablyServerUrl));
                }

                // Mark existing database as migrated if upgrading from a landing page release
                install.Add(
                    new MarkLandingPageAsCompleted(DbName, Connection, NewProduct.Name, () => Ctx.DoUpgrade || Ctx.DatabaseExists(Ctx.DbName)));

                // Write any custom methodology to the database
                if (Edition != null) {
                    install.Add(new SaveMethodology(DbName, Connection, Edition.Key));
                }

                // Install standard web.config/Localization.config/CssLocalization.config fixups
                foreach (Fixups f in Edition ?? Editions[0]) {
                    // web.config fixups join the shared dictionary that FixupWebConfig applies.
                    // Every other file gets its own ModifyXmlFile step.
                    if (f.Filename.EqualsIgnoringCase("web.config")) {
                        foreach (Fixup fixup in f) {
                            fixups.Add(fixup.XPath, fixup.Value);
                        }
                    } else {
                        ModifyXmlFile localConfig = new ModifyXmlFile(Path.Combine(WebDir, f.Filename));
                        foreach (Fixup fixup in f) {
                            localConfig.Add(fixup.XPath, fixup.Value);
                        }
                        install.Add(localConfig);
                    }
                }

                // Turn Team Workspaces on only for new installs
                if (DoInstall) {
                    // The "if not exists" guard leaves any existing setting untouched, so the
                    // script can be repeated.
                    install.Add(new InstallSql(
                        "if not exists(select * from dbo.SystemConfig where Name = 'TeamWorkspaces.Enabled') insert dbo.SystemConfig(Name, Value) values('TeamWorkspaces.Enabled', 'true')",
                        Connection, DbName
                    ));
                }
                // Turn Commit Stream off only for new installs
                if (IsDatabasePristine()) {
                    install.Add(new InstallSql(
                        "if not exists(select * from dbo.SystemConfig where Name = 'CommitStream.Enabled') insert dbo.SystemConfig values('CommitStream.Enabled', 'false')",
                        Connection, DbName
                    ));
                }

                // Install Elmah.  Have to do this after the extraction of source
                // contents, and most other changes to the web.config.
                string appVirtualRoot = RootDeployment ? WebSiteRootPath : WebApp;
                InstallStep installElmahStep;
                if ( IsHosted ) {
                    installElmahStep = new InstallElmah(fixups, appVirtualRoot, ElmahDbServer, ElmahDbName, ElmahDbUserName, ElmahDbPassword);
                } else {
                    installElmahStep = new InstallElmah(fixups, appVirtualRoot, ExceptionsFolder);
                }
                install.Add(installElmahStep);

                // webconfig fixups
                FixupWebConfig webconfig = new FixupWebConfig(WebDir, fixups, appVirtualRoot);
                install.Add(webconfig);

                // Update the uninstall information in the registry after all other steps
                // so that the ARP key exists first (that's what the uninstall launcher
                // uses to check it).  Note that the ARP key is created above and here is
                // just about updating the uninstall information.
                install.Add(new UpdateRegistry());

                // gacnng version order
                // must be done after old version dll's are removed
                if (DoGacNgen) {
                    install.Add(new InstallGacNgen(TrackNewVersionKey, Path.Combine(WebSource, "bin"), Path.Combine(WebSource, "web.config")));
                }

                // Uninstall all prior versions.
                // must be done after new version dll's are installed
                install.Add(new UninstallGacNgen(TrackOldVersionKey));

                // Configure authmode in web.config and database
                ConfigureAuth(updateAdminUsernameStep, webconfig);

                // Long running database operations that must be performed outside a
                // transaction and are expected to potentially fail.

                PostTransactionInstallSequence postInstall = new PostTransactionInstallSequence("Post-transaction database configuration for " + DbName);
                // Post-transaction steps run in their own sequence after the main one commits.
                // Their ExecutePhaseErrors become PostTransactionFailure, which leads to exit code
                // 1.
                postInstall.Add(new DropRetiredObjects(DbName, Connection));  // Delete retired objects as late as possible so domain assembly will load
                if (!IsHosted) {
                    postInstall.Add(new UpdateDatabaseStats(DbName, Connection));
                }
                postInstall.Add(new ConfigureFulltextSearch(DbName, Connection, DbUpgradeCondition));
                postInstall.Add(new SetLegacyCardinalityEstimation(DbName, Connection));

                // The extra step is the StepForward call after the post-install sequence.
                monitor.PrepareSteps(install.StepCount + postInstall.StepCount + 1);

                // This database operation shrinks the database and may avert full-text search failures
                if (DatabaseExists(DbName) && Permissions.CanAlterOfflineDatabase) {
                    Database.ShakeDatabase(DbName, Connection);
                }

                install.ExecuteTransacted(monitor);

                try {
                    postInstall.ExecuteTransacted(monitor);
                } catch (ExecutePhaseErrors e) {
                    throw new PostTransactionFailure(e.Message, e);
                }
                monitor.StepForward();

                // A sample-data failure is only a warning and does not change the exit code.
                if (DoInstall && LoadSampleData) {
                    DoLoadSampleData(monitor);
                }
            }
        }

        // seq is Database upgrade sequence, built from SQL scripts in Upgrade.xml.
        // The "Utility.OfflineProject.GenerateUpgradeXml" console app will generate the Upgrade.xml file.
        static InstallSequence MakeDatabaseUpgrade() {
            BuildDatabase build = new BuildDatabase(SqlSource, DbName, Connection);

            // Special conversion for Note.Details from RichTextWithLinkIndex to Expression.
            // Does not require that the Note.Details property exists.  Unconditional.
            build.AddArbitraryDatabaseStep(new NoteToExpressionConverter(Connection));

            // Saves changes to EpicTimelinePanel XML in the Settings.Data column prior to upgrade.
            // Unconditional.  This ignores databases that don't have a Setting.Data column or that
            // don't have an EpicTimelinePanel storyboard configured.
            build.AddArbitraryDatabaseStep(new EpicTimelinePanelConverter(Connection));

            // Does not require that the SavedView.Columns property exists.  Unconditional.
            build.AddArbitraryDatabaseStep(new SavedViewConverter(Connection));

            // Converts scope+scope property values to scope+ids property values in SavedView.GroupFilters
            build.AddArbitraryDatabaseStep(new SavedViewCustomColumnNameConverter(Connection));

            // Converts ShowsClosed property values to/from ResolverValue. Unconditional.
            build.AddArbitraryDatabaseStep(new SavedViewShowClosedResolverValueConverter(Connection));

            // Converts (Scope = x) Filter expressions to CaptainCrunchScope operation. Unconditional.
            build.AddArbitraryDatabaseStep(new SavedViewScopeConverter(Connection));

            // Converts StoryBoardConfig if exists.
            if (DatabaseExists(DbName)) {
                new ConvertStoryBoardConfig(Connection).Modify(build);
            }

            // When ForceDbUpgrade is set, the condition is null and, per the property comment, the
            // upgrade runs unconditionally.
            InstallSequence seq = new InstallSequence(
                $"Database upgrade: from [{OldThumbprint}] to [{NewThumbprint}]",
                DbUpgradeCondition
            );
            seq.Add(new DisableFullTextIndexes(Connection));
            seq.Add(build);
            // Single quotes are doubled for the T-SQL literal, so ab'c becomes N'ab''c'. A null
            // thumbprint yields N''.
            seq.Add(new InstallSql($"create function dbo.Thumbprint() returns nvarchar(max) as begin return N'{NewThumbprint?.Replace("'", "''")}' end", Connection));

            return seq;
        }

        // Used to decide whether to run a database operation that is potentially slow.
        // If ForceDbUpgrade is true, the operation runs unconditionally.
        // OldThumbprint and NewThumbprint are optionally embedded as registry attributes in the Upgrade.xml file.
        static Func<bool> DbUpgradeCondition { get { return ForceDbUpgrade ? (Func<bool>)null : ThumbprintsDoNotMatch; } }

        // Returns true if either thumbprint was not specified or they differ.  This is to
        // preserve backwards compatibility with older and hand-made Upgrade.xml's that don't specify
        // thumbprints.  BuildXml must be run to generate a new Upgrade.xml whenever database changes are made.
        static bool ThumbprintsDoNotMatch() { return string.IsNullOrEmpty(NewThumbprint) || string.IsNullOrEmpty(OldThumbprint) || NewThumbprint != OldThumbprint; }

        /// <summary>
        /// Any exception is caught and logged as a warning, and Outdent always runs, so this never
        /// aborts Setup.
        /// </summary>
        static void DoLoadSampleData(ProgressMonitor p) {
            p.Message("Importing Sample Data");
            p.Indent();
            try {
                string uploadUrl = WebSite.Url + "/" + WebApp + "/Default.aspx?menu=ImportPage&PrimaryScopeContext=Scope:0";
                string sampleFile = Path.Combine(WebDir, @"Data\sample.xls");

                p.Message(uploadUrl);
                p.Message(sampleFile);

                HttpMultipartPost post = new HttpMultipartPost(uploadUrl);
                post.Headers["JALVERIA-Username"] = "admin";
                post.Headers["JALVERIA-Password"] = "admin";

                post.AddUpload("XLSFileUploadWidget", sampleFile, "application/vnd.ms-excel");

                post.Post();
            } catch (Exception e) {
                p.Message("Failed to import sample data.  Setup will continue.", ProgressMonitor.Severity.Warning, e);
            } finally {
                p.Outdent();
            }
        }

        //-------------------------------------------------------------------
        // Authentication

        private static void ConfigureAuth(InstallSequence dbbuild, ModifyXmlFile webconfig) {
            if (IsIntegratedAuth) {
                if (UpdateAdminUsername) {
                    // Doubling quotes keeps the name valid inside every '{0}' literal in the
                    // template, including the raiserror argument.
                    dbbuild.Add(new InstallSql(string.Format(_updateAdminUsernameSql, AdminUsername.Replace("'", "''")), Connection, DbName));
                }
                webconfig.Add("/configuration/system.web/authentication/@mode", "Windows");
            } else {
                webconfig.Add("/configuration/system.web/authentication/@mode", "None");
            }
        }

        /// <summary>
        /// This refuses to proceed if a Login row other than ID 20 already has the name. raiserror
        /// at severity 16 raises an error in the step instead of updating. Otherwise only the row
        /// with ID 20 is renamed.
        /// </summary>
        private const string _updateAdminUsernameSql =
@"-- Assign {0} as Administrator
if exists (select * from dbo.Login where Username='{0}' and ID<>20) raiserror('Unable to set Administrator username to ''%s''. This username is already in use.',16,1,'{0}') else update dbo.Login set Username='{0}' where ID=20";
    }
}
