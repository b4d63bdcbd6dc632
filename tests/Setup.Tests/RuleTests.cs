/*
 * Runs Setup.exe in quiet mode into refusals and one partial failure, checking the exit code and
 * the text on standard error. Each test gets a new Machine through the field, so registry and
 * state files start empty, and Dispose removes them. State is either seeded with SaveState or
 * edited in place between runs. Exit code 3 means Setup refused before changing anything, 2 means
 * it hit errors after committing its changes, and Install asserts 0 for success.
 */
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace Setup.Tests
{
    /// <summary>The checks Setup makes before it changes anything, and its exit codes.</summary>
    public class RuleTests : System.IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance of the class for each test, so no test sees another's
        /// registry or state.
        /// </summary>
        readonly Machine _m = new Machine();

        public void Dispose() { _m.Dispose(); }

        void Refused(Machine.Result result, string message)
        {
            Assert.Equal(3, result.ExitCode);
            // The message plus "\n" must be the entire first line of standard error, so a message
            // that only matches the start of a longer line does not pass.
            Assert.StartsWith(message + "\n", result.Error);
        }

        [Fact]
        public void EachOperationNeedsTheMatchingInstalledState()
        {
            // With nothing installed, both upgrade and uninstall are refused. After the install
            // that follows, installing the same instance again is refused.
            Refused(_m.Setup("r1", "/Quiet", "/Upgrade"), "Cannot upgrade: instance r1 does not exist.");
            Refused(_m.Setup("r1", "/Quiet", "/Uninstall"), "Cannot uninstall: instance r1 does not exist.");
            _m.Install("r1");
            Refused(_m.Setup("r1", "/Quiet", "/Install"), "Cannot install: instance r1 already exists.");
            // Without an instance name, and without an operation in quiet mode, Setup refuses
            // before looking at any instance.
            Refused(_m.Setup("/Quiet", "/Install"), "No instance was specified.");
            Refused(_m.Setup("r1", "/Quiet"), "Quiet mode needs one of /Install, /Upgrade or /Uninstall.");
        }

        [Fact]
        public void UpgradeGatesOnProductAndRelease()
        {
            _m.Install("r2");
            // Edits the installed instance's registry values between runs, so each refusal below
            // is reached from a real install.
            _m.SetInstance("r2", "Product", "Ultimate");
            // An instance recorded as Ultimate is refused, since moving to Enterprise would be a
            // downgrade.
            Refused(_m.Setup("r2", "/Quiet", "/Upgrade"), "Cannot downgrade instance r2 from Ultimate to Enterprise.");
            _m.SetInstance("r2", "Product", "Team");
            _m.SetInstance("r2", "Version", "2.0");
            // Product is set back to an accepted value first, so the version check is the one that
            // refuses.
            Refused(_m.Setup("r2", "/Quiet", "/Upgrade"), "Downgrade from release 2.0 to 1.0.0.0 is not supported.");
            _m.SetInstance("r2", "Version", "0.9");
            // Release 0.9 is below the oldest release Setup upgrades from. The exact message,
            // including its double space, must match.
            Refused(_m.Setup("r2", "/Quiet", "/Upgrade"), "Upgrade from release 0.9 is not supported.  Please first upgrade to at least release 1.0.");
            // /ForceDowngrade lets the same 0.9 instance through, and afterwards the registry
            // product reads Enterprise.
            Assert.Equal(0, _m.Setup("r2", "/Quiet", "/Upgrade", "/ForceDowngrade").ExitCode);
            Assert.Equal("Enterprise", _m.Instance("r2", "Product"));
            // Replacing iis.xml with an empty Iis root removes the instance's web application, so
            // the next upgrade is refused.
            _m.SaveState("iis.xml", new XElement("Iis"));
            Refused(_m.Setup("r2", "/Quiet", "/Upgrade"), "Cannot upgrade: there is no web application '/r2' on web site /LM/W3SVC/1/ROOT.");
        }

        [Fact]
        public void DeploySharedStaticIsRefusedWithAnInstance()
        {
            // No /Install is given, and the instance name together with /DeploySharedStatic alone
            // is enough to be refused.
            Refused(_m.Setup("r3", "/Quiet", "/DeploySharedStatic=shared"), "Cannot install: instance r3 and Deploy Shared Static at the same time.");
        }

        [Fact]
        public void AdminUsernameMustBeADomainAccount()
        {
            // "boss" has no domain part, so the account check refuses it.
            Refused(_m.Setup("r4", "/Quiet", "/Install", "/AuthMode=IIS", "/AdminUsername=boss"), "Please enter a valid domain account in \"<domain>\\<username>\" format.");
        }

        /// <summary>
        /// Each row gives the state file to seed, its XML, extra arguments separated by spaces, and
        /// the expected refusal. The last row seeds nothing and refuses on a system database name
        /// alone.
        /// </summary>
        [Theory]
        [InlineData("arp.xml", "<Arp installCapable='false' />", "", "Cannot execute Setup from here.  Please use Add/Remove Programs in Control Panel.")]
        [InlineData("arp.xml", "<Arp rebootPending='true' />", "", "Please reboot your system to complete prior uninstall operation before installing a new instance.")]
        [InlineData("iis.xml", "<Iis windowsAuthentication='false' />", @"/AuthMode=IIS /AdminUsername=CORP\boss", "Setup cannot install the application in Windows Integrated authentication mode.  Please install Windows Authentication component of IIS 7.")]
        [InlineData("sqlserver.xml", "<SqlServer><Server name='(local)' version='15.0' fulltext='0' /></SqlServer>", "", "Please install SQL Server Full-Text Search Service before proceeding.")]
        [InlineData("sqlserver.xml", "<SqlServer><Server name='(local)' version='15.0' fulltext='1'><Database name='r5' sessions='0'><Setting name='SchemaTags' value='Core,Portfolio' /></Database></Server></SqlServer>", "",
            "Database r5 holds schema tags that this Setup does not know: Core,Portfolio.")]
        [InlineData("sqlserver.xml", "<SqlServer><Server name='(local)' version='15.0' fulltext='1'><Deny permission='CanCreateDatabase' /></Server></SqlServer>", "",
            "Your SQL Server permissions prevent you from creating a new database.  Please specify different SQL Server credentials or pick an existing database.")]
        [InlineData("iis.xml", "<Iis><Site id='1' name='Default Web Site' url='http://localhost' path='/tmp' /><Application site='/LM/W3SVC/1/ROOT' path='/' physicalPath='/tmp' /></Iis>", "/RootDeployment",
            "Cannot install at the root of web site /LM/W3SVC/1/ROOT: it already holds an application.")]
        [InlineData("", "", "/DbName=master", "Setup cannot install into a system database.  Please pick another database or create a new one.")]
        public void InstallIsRefusedWhereTheMachineCannotTakeIt(string file, string state, string args, string message)
        {
            // An empty file name leaves the machine with no seeded state.
            if (file != "")
                _m.SaveState(file, XElement.Parse(state));
            // RemoveEmptyEntries turns an empty argument string into no arguments. "/AuthMode=IIS
            // /AdminUsername=CORP\boss" becomes two arguments.
            var all = new[] { "r5", "/Quiet", "/Install", "/WebDir=" + _m.WebDir("r5") }.Concat(args.Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries));
            Refused(_m.Setup(all.ToArray()), message);
            // A refused install must not have created the web folder, which shows the refusal came
            // before any change.
            Assert.False(Directory.Exists(_m.WebDir("r5")));
        }

        [Fact]
        public void CommitPhaseErrorsExitWith2AfterTheChangesAreMade()
        {
            _m.Install("r6");
            var state = _m.State("sqlserver.xml");
            // Marking the database as having one session makes it in use. Single relies on the
            // install having created exactly one database.
            state.Descendants("Database").Single().SetAttributeValue("sessions", 1);
            _m.SaveState("sqlserver.xml", state);
            var result = _m.Setup("r6", "/Quiet", "/Uninstall", "/DeleteDatabase");
            Assert.Equal(2, result.ExitCode);
            // Contains is used because the commit-phase text follows other output on standard
            // error.
            Assert.Contains("Setup made its changes, but could not finish them all:\nCannot drop database \"r6\" because it is currently in use.", result.Error);
            // Despite exit code 2, the registry key and web folder are gone, so the uninstall
            // itself went through.
            Assert.False(_m.RegKeyExists(@"SOFTWARE\ElviRa\Instances\r6"));
            Assert.False(Directory.Exists(_m.WebDir("r6")));
        }
    }
}
