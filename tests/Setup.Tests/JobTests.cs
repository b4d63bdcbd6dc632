/*
 * Drives Setup with command-line switches and checks its effects through the state XML files,
 * registry, web.config, app settings, database settings and SQL log reached through _m. Install
 * and upgrade tests record values after a first run and compare them after a second. Uninstall and
 * rollback tests check that entries made earlier are gone. Each test gets its own Machine,
 * disposed when the test ends.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using System.Xml.Linq;
using Xunit;

namespace Setup.Tests
{
    /// <summary>Each job of Setup.exe, run as a process in quiet mode against the stand-ins.</summary>
    public class JobTests : IDisposable
    {
        /// <summary>
        /// Registry path under which each instance gets its own key, named after the instance.
        /// </summary>
        const string Instances = @"SOFTWARE\ElviRa\Instances\";
        /// <summary>
        /// xUnit builds the class afresh for each test, so every test has its own Machine, released
        /// in Dispose.
        /// </summary>
        readonly Machine _m = new Machine();

        public void Dispose() { _m.Dispose(); }

        [Fact]
        public void QuietModeTakesItsValuesFromTheCommandLine()
        {
            // Every value comes from switches: /WebApp=pm becomes application path /pm, /HostName
            // gives the port 80 binding, and /SmtpHostName lands in the Smtp.HostName setting of
            // database s2db.
            var result = _m.Setup("s2", "/Quiet", "/Install", "/WebApp=pm", "/WebDir=" + _m.WebDir("s2"), "/DbName=s2db", "/HostName=pm.example", "/SmtpHostName=mail.example");
            Assert.Equal(0, result.ExitCode);
            Assert.Contains("Install web application pm", result.Out);
            var app = _m.State("iis.xml").Elements("Application").Single();
            Assert.Equal("/pm", (string)app.Attribute("path"));
            Assert.Equal("*:80:pm.example", (string)app.Attribute("binding"));
            Assert.Equal("mail.example", _m.Setting("s2db", "Smtp.HostName"));
            Assert.Equal("s2db", _m.Instance("s2", "DbName"));
        }

        [Fact]
        public void InstallCopiesTheWebAppAndSetsUpDatabaseRegistryAndEntries()
        {
            _m.Install("s3");
            Assert.True(File.Exists(Path.Combine(_m.WebDir("s3"), "Default.aspx")));
            Assert.Equal("1.0.0.0", _m.AppSetting("s3", "Version"));
            Assert.Contains("Initial Catalog=s3", _m.AppSetting("s3", "ConnectionString"));
            Assert.Equal("None", (string)_m.WebConfig("s3").Descendants("authentication").Single().Attribute("mode"));
            Assert.Equal("1.0.0.0", _m.Instance("s3", "Version"));
            Assert.Equal("Enterprise", _m.Setting("s3", "Product"));
            Assert.Equal("elvira-db-1", (string)_m.Database("s3").Element("Function").Attribute("value"));
            // The SecureUser login recorded in the instance key is the one placed in the
            // connection string.
            Assert.Contains(_m.Instance("s3", "SecureUser"), _m.AppSetting("s3", "ConnectionString"));
            Assert.Equal("/LM/W3SVC/1/ROOT", (string)_m.State("iis.xml").Element("Application").Attribute("site"));
            Assert.Equal("1.0.0.0", (string)_m.State("arp.xml").Element("Entry").Attribute("DisplayVersion"));
            Assert.Contains("create database", _m.SqlLog);
            Assert.Contains("create fulltext catalog", _m.SqlLog);
            // A fresh install leaves LandingPage.Completed unset.
            Assert.Null(_m.Setting("s3", "LandingPage.Completed"));
        }

        [Fact]
        public void UpgradeKeepsStableValuesAndReplacesTheDatabaseUserAndBuild()
        {
            _m.Install("s4");
            // Values captured before the upgrade: the signing key must survive, while the database
            // user must change.
            string signingKey = _m.AppSetting("s4", "ElviRa.Web.Authenticator.SigningKey");
            string oldUser = _m.Instance("s4", "SecureUser");
            // A file that is not part of the release must be gone after the upgrade.
            File.WriteAllText(Path.Combine(_m.WebDir("s4"), "stale.txt"), "from the old release");
            // /ForceDbUpgrade builds the database even after an install of the same build, and the
            // trial license step does not run on upgrade.
            var result = _m.Setup("s4", "/Quiet", "/Upgrade", "/ForceDbUpgrade");
            Assert.Equal(0, result.ExitCode);
            Assert.DoesNotContain("Install trial license", result.Out);
            Assert.Contains("Build database s4", result.Out);
            Assert.False(File.Exists(Path.Combine(_m.WebDir("s4"), "stale.txt")));
            Assert.Equal(signingKey, _m.AppSetting("s4", "ElviRa.Web.Authenticator.SigningKey"));
            Assert.NotEqual(oldUser, _m.Instance("s4", "SecureUser"));
            // Only the new SecureUser is listed as a database user; the old login is no longer
            // there.
            Assert.Equal(new[] { _m.Instance("s4", "SecureUser") }, _m.Database("s4").Elements("User").Select(u => (string)u.Attribute("login")));
        }

        [Fact]
        public void UpgradeSkipsTheDatabaseBuildWhenThumbprintsMatch()
        {
            _m.Install("s4b");
            // Upgrading right after installing the same build skips both the database build and
            // the full-text setup.
            var result = _m.Setup("s4b", "/Quiet", "/Upgrade");
            Assert.Equal(0, result.ExitCode);
            Assert.DoesNotContain("Build database", result.Out);
            Assert.DoesNotContain("Configure full-text search", result.Out);
        }

        [Fact]
        public void UpgradeFromAnotherThumbprintBuildsTheDatabaseAndConfiguresFullTextSearch()
        {
            _m.Install("s4c");
            var state = _m.State("sqlserver.xml");
            // Changing the stored Function value of database s4c makes the next upgrade build the
            // database and configure full-text search.
            state.Descendants("Database").Single(d => (string)d.Attribute("name") == "s4c").Element("Function").SetAttributeValue("value", "elvira-db-0");
            _m.SaveState("sqlserver.xml", state);
            var result = _m.Setup("s4c", "/Quiet", "/Upgrade");
            Assert.Equal(0, result.ExitCode);
            Assert.Contains("Build database s4c", result.Out);
            Assert.Contains("Configure full-text search", result.Out);
        }

        [Fact]
        public void UninstallRemovesEverythingTheInstallLeft()
        {
            _m.Install("s5");
            // With /DeleteDatabase, the uninstall removes the database and drops its login, as
            // well as the web directory, registry keys, IIS application and arp entry.
            var result = _m.Setup("s5", "/Quiet", "/Uninstall", "/DeleteDatabase");
            Assert.Equal(0, result.ExitCode);
            Assert.False(Directory.Exists(_m.WebDir("s5")));
            Assert.False(_m.RegKeyExists(Instances + "s5"));
            Assert.Null(_m.Reg(@"SOFTWARE\ElviRa\Versions\1.0.0.0", "s5"));
            Assert.Null(_m.Database("s5"));
            Assert.Empty(_m.State("iis.xml").Elements("Application"));
            Assert.Empty(_m.State("arp.xml").Elements("Entry"));
            Assert.Contains("drop login", _m.SqlLog);
        }

        [Fact]
        public void DeploySharedStaticCopiesTheStaticContentFolders()
        {
            // No instance name is given: this job copies only the shared static content into a
            // per-version folder under the site root, taking Content but not Data, and adds the
            // IIS application /shared.
            var result = _m.Setup("/Quiet", "/DeploySharedStatic=shared");
            Assert.Equal(0, result.ExitCode);
            string root = (string)_m.State("iis.xml").Element("Site").Attribute("path");
            Assert.True(File.Exists(Path.Combine(root, "shared", "1.0.0.0", "Content", "site.css")));
            Assert.False(Directory.Exists(Path.Combine(root, "shared", "1.0.0.0", "Data")));
            Assert.Equal("/shared", (string)_m.State("iis.xml").Element("Application").Attribute("path"));
        }

        [Fact]
        public void InstallWithSharedStaticPointsTheInstanceAtIt()
        {
            _m.Install("s6", "/SharedStatic=shared");
            Assert.Equal("shared/1.0.0.0", _m.AppSetting("s6", "SharedStatic"));
            Assert.Equal("shared/1.0.0.0", _m.Instance("s6", "SharedStaticVDir"));
            Assert.True(File.Exists(Path.Combine(_m.Instance("s6", "SharedStaticDir"), "Content", "site.css")));
        }

        [Fact]
        public void IntegratedAuthSetsAdminAndAnUpgradeChangesIt()
        {
            // IIS auth mode switches web.config to Windows authentication and writes the admin
            // name into the Login row with ID 20.
            _m.Install("s7", "/AuthMode=IIS", @"/AdminUsername=CORP\boss");
            Assert.Equal("Windows", (string)_m.WebConfig("s7").Descendants("authentication").Single().Attribute("mode"));
            Assert.Equal("IIS", _m.Instance("s7", "AuthMode"));
            Assert.Equal(@"CORP\boss", _m.Instance("s7", "AdminUsername"));
            Assert.Contains(@"update dbo.Login set Username='CORP\boss' where ID=20", _m.SqlLog);

            // An upgrade can change the admin name; the single quote is doubled in the SQL
            // literal, so o'neil is stored intact.
            Assert.Equal(0, _m.Setup("s7", "/Quiet", "/Upgrade", @"/AdminUsername=CORP\o'neil").ExitCode);
            Assert.Equal(@"CORP\o'neil", _m.Instance("s7", "AdminUsername"));
            Assert.Contains(@"Username='CORP\o''neil' where ID=20", _m.SqlLog);
        }

        [Fact]
        public void FeatureGuidanceChoiceIsSavedToTheDatabase()
        {
            _m.Install("s8", "/FeatureGuidanceEnabled");
            Assert.Equal("True", _m.Setting("s8", "FeatureGuidance.Enabled"));
        }

        [Fact]
        public async Task SampleDataIsPostedToTheInstalledWebApp()
        {
            // The site URL is set to a random local port, where an HttpListener receives the
            // sample-data import request.
            int port = new Random().Next(20000, 40000);
            _m.SaveState("iis.xml", new XElement("Iis", new XElement("Site", new XAttribute("id", 1), new XAttribute("name", "Default Web Site"),
                new XAttribute("url", "http://localhost:" + port), new XAttribute("path", Path.Combine(_m.Root, "wwwroot")))));
            using (var listener = new HttpListener())
            {
                listener.Prefixes.Add("http://localhost:" + port + "/");
                listener.Start();
                // The first request is captured as its URL, JALVERIA-Username header and UTF-8
                // body, then answered by closing the response.
                var received = listener.GetContextAsync().ContinueWith(t => {
                    var request = t.Result.Request;
                    var seen = new[] { request.RawUrl, request.Headers["JALVERIA-Username"], new StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd() };
                    t.Result.Response.Close();
                    return seen;
                });
                Assert.DoesNotContain("Failed to import sample data", _m.Install("s9", "/LoadSampleData").Out);
                // Fails when no request arrives within 10 seconds, instead of waiting forever.
                Assert.Same(received, await Task.WhenAny(received, Task.Delay(10000)));
                string[] post = await received;
                Assert.Equal("/s9/Default.aspx?menu=ImportPage&PrimaryScopeContext=Scope:0", post[0]);
                Assert.Equal("admin", post[1]);
                Assert.Contains("name=\"XLSFileUploadWidget\"; filename=\"sample.xls\"", post[2]);
                Assert.Contains("Sample Project", post[2]);
            }
        }

        [Fact]
        public void SampleDataFailureIsOnlyAWarning()
        {
            // With no listener the import fails, and the output shows only a warning saying Setup
            // continues.
            var result = _m.Install("s9b", "/LoadSampleData");
            Assert.Contains("WARNING: Failed to import sample data.  Setup will continue.", result.Out);
        }

        [Fact]
        public void SigningKeyFromTheCommandLineAndAGeneratedInstanceId()
        {
            // A signing key passed on the command line is used as given, while InstanceId is
            // generated as 64 lowercase hex characters. Both go to the app settings and to the
            // instance key.
            _m.Install("s10", "/SigningKey=00ff00ff");
            Assert.Equal("00ff00ff", _m.AppSetting("s10", "ElviRa.Web.Authenticator.SigningKey"));
            Assert.Equal("00ff00ff", _m.Instance("s10", "ElviRa.Web.Authenticator.SigningKey"));
            Assert.Matches("^[0-9a-f]{64}$", _m.AppSetting("s10", "ElviRa.Web.InstanceId"));
            Assert.Equal(_m.AppSetting("s10", "ElviRa.Web.InstanceId"), _m.Instance("s10", "ElviRa.Web.InstanceId"));
        }

        [Fact]
        public void ErrorLogGoesToFilesOrForHostedInstancesToTheDatabase()
        {
            // A default install logs errors to files in an existing directory; /Hosted with the
            // Elmah switches moves logging to a SQL database and sets cookies to require SSL.
            _m.Install("s11");
            var errorLog = _m.WebConfig("s11").Descendants("errorLog").Single();
            Assert.Equal("Elmah.XmlFileErrorLog, Elmah", (string)errorLog.Attribute("type"));
            Assert.Null(errorLog.Attribute("configSource"));
            Assert.True(Directory.Exists((string)errorLog.Attribute("logPath")));

            _m.Install("s11h", "/Hosted", "/ElmahDbServer=logs", "/ElmahDbName=errors", "/ElmahDbUserName=elmah", "/ElmahDbPassword=pw");
            var hosted = _m.WebConfig("s11h");
            Assert.Equal("Elmah.SqlErrorLog, Elmah", (string)hosted.Descendants("errorLog").Single().Attribute("type"));
            Assert.Contains("Initial Catalog=errors", (string)hosted.Descendants("add").Single(a => (string)a.Attribute("name") == "ElmahErrorLog").Attribute("connectionString"));
            Assert.Equal("true", (string)hosted.Descendants("httpCookies").Single().Attribute("requireSSL"));
        }

        [Fact]
        public void GacAndNgenAreInstalledAndUninstalledWithTheLastInstance()
        {
            // /GacNgen records the assemblies in gac.xml with a versioned reference, makes 32- and
            // 64-bit native images and stores the reference under the GAC registry key.
            // Uninstalling the only instance removes all three.
            _m.Install("s12", "/GacNgen");
            var gac = _m.State("gac.xml");
            var core = gac.Elements("Assembly").Single(a => ((string)a.Attribute("name")).StartsWith("ElviRa,"));
            Assert.Equal("ElviRa-Core-1.0.0.0", (string)core.Element("Reference").Attribute("name"));
            Assert.Equal(new[] { 32, 64 }, gac.Elements("NativeImage").Select(n => (int)n.Attribute("bits")));
            Assert.Equal("ElviRa-Core-1.0.0.0", _m.Reg(@"SOFTWARE\ElviRa\Versions\1.0.0.0\GAC", (string)core.Attribute("name")));

            Assert.Equal(0, _m.Setup("s12", "/Quiet", "/Uninstall").ExitCode);
            Assert.Empty(_m.State("gac.xml").Elements());
            Assert.False(_m.RegKeyExists(@"SOFTWARE\ElviRa\Versions\1.0.0.0\GAC"));
        }

        [Fact]
        public void EditionFixupsAndSchemaTagsComeFromTheConfigSections()
        {
            // The install writes Enterprise as the edition in app settings and in
            // Localization.config, and Core,Enterprise as SchemaTags.
            _m.Install("s13");
            Assert.Equal("Enterprise", _m.AppSetting("s13", "Edition"));
            Assert.Equal("Enterprise", (string)XDocument.Load(Path.Combine(_m.WebDir("s13"), "Localization.config")).Root.Attribute("edition"));
            Assert.Equal("Core,Enterprise", _m.Setting("s13", "SchemaTags"));
        }

        [Fact]
        public void TrialLicenseStepRunsOnInstallButMakesNoLicense()
        {
            var result = _m.Install("s14");
            Assert.Contains("Install trial license", result.Out);
            Assert.Contains("No trial license ships with this Setup; the instance stays unlicensed.", result.Out);
            Assert.Empty(Directory.GetFiles(_m.WebDir("s14"), "*.lic", SearchOption.AllDirectories));
        }

        [Fact]
        public void AFailedStepRollsBackAndExitsWith3()
        {
            // A plain file named file sits where a directory is needed on the WebDir path, so the
            // install fails part way. Setup exits with 3 and leaves no instance key, arp entry or
            // IIS application.
            File.WriteAllText(Path.Combine(_m.Root, "file"), "");
            var result = _m.Setup("s15", "/Quiet", "/Install", "/WebDir=" + Path.Combine(_m.Root, "file", "www"));
            Assert.Equal(3, result.ExitCode);
            Assert.StartsWith("Setup failed; its changes were rolled back.\n", result.Error);
            Assert.Contains("Failed: rolling back", result.Out);
            Assert.False(_m.RegKeyExists(Instances + "s15"));
            Assert.Empty(_m.State("arp.xml").Elements("Entry"));
            Assert.Empty(_m.State("iis.xml").Elements("Application"));
        }
    }
}
