/*
 * Gives each test its own scratch machine under the temp folder, runs Setup.exe against it as a
 * separate mono process, and reads back what Setup left there. Environment variables point Setup
 * at the scratch folder: MONO_REGISTRY_PATH sends registry writes to Root/registry, and
 * SETUP_HOST_STATE sends the host state files to Root/host. Tests can seed those state files with
 * SaveState before a run. The readers parse the registry and state files directly instead of going
 * through a registry API. One X display is found or started per test process and shared by every
 * run, and Dispose deletes all of Root.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Setup.Tests
{
    /// <summary>
    /// A machine for Setup runs: its own registry folder, stand-in state and web folder under the temp
    /// folder. Setup.exe runs as a process under an X display (Xvfb, started here when there is none).
    /// </summary>
    public sealed class Machine : IDisposable
    {
        /// <summary>
        /// Lazy runs the display search and any Xvfb start at most once per test process, on first
        /// use, and every later caller gets the same string.
        /// </summary>
        static readonly Lazy<string> Display = new Lazy<string>(StartDisplay);

        /// <summary>
        /// A new GUID formatted without dashes gives each Machine a folder no other Machine shares.
        /// Everything Setup writes for this machine goes below it.
        /// </summary>
        public readonly string Root = Path.Combine(Path.GetTempPath(), "setup-tests", Guid.NewGuid().ToString("N"));
        public string Host { get { return Path.Combine(Root, "host"); } }
        public string Www { get { return Path.Combine(Root, "www"); } }
        public string WebDir(string instance) { return Path.Combine(Www, instance); }

        public static string SetupExe
        {
            get
            {
                // BaseDirectory ends with a slash. Without the trim, GetDirectoryName would return
                // bin itself and config would become the framework folder name.
                string bin = AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/');
                // For a base directory ending in bin/Debug/net48, GetDirectoryName gives
                // .../bin/Debug and GetFileName gives "Debug".
                string config = Path.GetFileName(Path.GetDirectoryName(bin));
                // Five levels up from the framework folder passes net48, Debug, bin, the test
                // project folder and tests. The build configuration found above is then reused in
                // Setup's own output path.
                return Path.GetFullPath(Path.Combine(bin, "../../../../../003_Setup/src/bin", config, "net48/Setup.exe"));
            }
        }

        /// <summary>
        /// Only the host folder is created here. The registry folder is left for Mono to create
        /// when Setup first writes a key.
        /// </summary>
        public Machine() { Directory.CreateDirectory(Host); }

        /// <summary>Sets DISPLAY for this process (for in-process Windows Forms) and returns it.</summary>
        public static string EnsureDisplay() { return Display.Value; }

        static string StartDisplay()
        {
            // An existing DISPLAY is kept as is, and the loop below only runs while there is none.
            string display = Environment.GetEnvironmentVariable("DISPLAY");
            for (int n = 90; string.IsNullOrEmpty(display); n++)
            {
                // A lock file means an X server already holds that number, so the next number is
                // tried.
                if (File.Exists("/tmp/.X" + n + "-lock"))
                    continue;
                // Clears a socket left behind by an earlier server so the wait below cannot
                // mistake it for the new one.
                File.Delete("/tmp/.X11-unix/X" + n);
                var xvfb = Process.Start(new ProcessStartInfo("Xvfb", ":" + n + " -screen 0 1024x768x24 -nolisten tcp") { UseShellExecute = false });
                // Waits up to 100 × 100 ms, about ten seconds, for the server's socket to appear
                // or for the server to exit.
                for (int i = 0; i < 100 && !xvfb.HasExited && !File.Exists("/tmp/.X11-unix/X" + n); i++)
                    System.Threading.Thread.Sleep(100);
                // If Xvfb exited, for example because the number was taken, the loop moves on to
                // the next number.
                if (xvfb.HasExited)
                    continue;
                // Kill throws InvalidOperationException once the process has already exited, and
                // that is ignored here.
                EventHandler stop = (s, e) => { try { xvfb.Kill(); } catch (InvalidOperationException) { } };
                AppDomain.CurrentDomain.DomainUnload += stop;
                AppDomain.CurrentDomain.ProcessExit += stop;
                display = ":" + n;
                // Setting DISPLAY here also serves Windows Forms running inside the test process,
                // and it ends the loop.
                Environment.SetEnvironmentVariable("DISPLAY", display);
            }
            return display;
        }

        public class Result
        {
            public int ExitCode;
            public string Out, Error;
        }

        /// <summary>Runs Setup.exe with the arguments and waits for it.</summary>
        public Result Setup(params string[] args)
        {
            // Each argument is wrapped in quotes so a path with spaces reaches Setup as one
            // argument.
            var start = new ProcessStartInfo("mono", "\"" + SetupExe + "\" " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            start.EnvironmentVariables["DISPLAY"] = EnsureDisplay();
            // Asks Mono to map Windows-style paths onto the file system, and MONO_REGISTRY_PATH
            // keeps Setup's registry inside this machine's Root.
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            start.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(Root, "registry");
            start.EnvironmentVariables["SETUP_HOST_STATE"] = Host;
            using (var process = Process.Start(start))
            {
                // Standard error is drained asynchronously while standard output is read to the
                // end. If one pipe were left unread, Setup could block writing to it and never
                // exit.
                var error = process.StandardError.ReadToEndAsync();
                string output = process.StandardOutput.ReadToEnd();
                // 120000 ms is two minutes. A hang fails the test through the assertion.
                Assert.True(process.WaitForExit(120000), "Setup did not finish");
                // Mono's Windows Forms may write this X warning to standard error before Setup does.
                return new Result { ExitCode = process.ExitCode, Out = output, Error = error.Result.Replace("Could not set X locale modifiers\n", "") };
            }
        }

        /// <summary>A quiet install of the instance, with its web folder under Www; asserts that it succeeds.</summary>
        public Result Install(string instance, params string[] args)
        {
            // Extra arguments go after the fixed ones, so a caller can add options without
            // restating the instance, mode or web folder.
            var result = Setup(new[] { instance, "/Quiet", "/Install", "/WebDir=" + WebDir(instance) }.Concat(args).ToArray());
            // On failure, Setup's standard error becomes the assertion message.
            Assert.True(result.ExitCode == 0, result.Error);
            return result;
        }

        /// <summary>A registry value of HKEY_LOCAL_MACHINE\key, read from Mono's registry files; null when there is none.</summary>
        public string Reg(string key, string name)
        {
            // Mono stores keys as lower-cased folders. For example, SOFTWARE\A\B maps to
            // Root/registry/LocalMachine/software/a/b/values.xml.
            string file = Path.Combine(new[] { Root, "registry", "LocalMachine" }.Concat(key.ToLowerInvariant().Split('\\')).Concat(new[] { "values.xml" }).ToArray());
            // Returns the text of the first value element with the given name attribute. Returns
            // null when either the file or the element is missing.
            return File.Exists(file) ? XDocument.Load(file).Root.Elements("value").Where(v => (string)v.Attribute("name") == name).Select(v => v.Value).FirstOrDefault() : null;
        }

        /// <summary>Changes an instance's registry value in Mono's registry files.</summary>
        public void SetInstance(string instance, string name, string value)
        {
            string file = Path.Combine(Root, "registry", "LocalMachine", "software", "elvira", "instances", instance, "values.xml");
            var values = XDocument.Load(file);
            // Single requires exactly one value with that name, so this can only change a value
            // Setup already wrote. It cannot add one.
            values.Root.Elements("value").Single(v => (string)v.Attribute("name") == name).Value = value;
            values.Save(file);
        }

        public bool RegKeyExists(string key)
        {
            // A key counts as present when its folder exists, even if it holds no values.xml.
            return Directory.Exists(Path.Combine(new[] { Root, "registry", "LocalMachine" }.Concat(key.ToLowerInvariant().Split('\\')).ToArray()));
        }

        public string Instance(string instance, string name) { return Reg(@"SOFTWARE\ElviRa\Instances\" + instance, name); }

        /// <summary>A stand-in's state file (iis.xml, sqlserver.xml, gac.xml, arp.xml).</summary>
        public XElement State(string file)
        {
            string path = Path.Combine(Host, file);
            // A missing file gives an empty None element, so queries over it find nothing instead
            // of throwing.
            return File.Exists(path) ? XDocument.Load(path).Root : new XElement("None");
        }

        public void SaveState(string file, XElement root) { root.Save(Path.Combine(Host, file)); }

        public XElement Database(string db)
        {
            // Searches every Database element at any depth. Returns null when no database has that
            // name.
            return State("sqlserver.xml").Descendants("Database").FirstOrDefault(d => (string)d.Attribute("name") == db);
        }

        public string Setting(string db, string name)
        {
            return Database(db).Elements("Setting").Where(s => (string)s.Attribute("name") == name).Select(s => (string)s.Attribute("value")).FirstOrDefault();
        }

        public string SqlLog { get { return File.ReadAllText(Path.Combine(Host, "sqlserver.log")); } }

        public XDocument WebConfig(string instance) { return XDocument.Load(Path.Combine(WebDir(instance), "web.config")); }

        public string AppSetting(string instance, string key)
        {
            // Looks at every add element in the file, whatever section it sits in, and returns the
            // value of the first one with a matching key.
            return WebConfig(instance).Descendants("add").Where(a => (string)a.Attribute("key") == key).Select(a => (string)a.Attribute("value")).FirstOrDefault();
        }

        public void Dispose()
        {
            // Deletes recursively, removing the registry, state files and web folders of this
            // machine.
            if (Directory.Exists(Root))
                Directory.Delete(Root, true);
        }
    }
}
