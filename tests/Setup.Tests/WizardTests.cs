/*
 * Runs the Setup wizard forms inside the test process and clicks through them automatically. Drive
 * hooks Application.Idle, and each time the message loop goes idle it passes the topmost visible
 * form to a callback if that form differs from the one it passed before. Walk builds on this to
 * pick radio buttons, accept the agreement, fill text boxes, and press Next or Cancel, recording
 * each page's type name. The static constructor points Mono's registry at a fresh folder for the
 * whole class. Each test's constructor points SETUP_HOST_STATE at its own Machine and makes sure
 * an X display exists.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ElviRa.Setup;
using ElviRa.Setup.Wizard;
using Xunit;

namespace Setup.Tests
{
    /// <summary>The wizard, run in this process under an X display; the test clicks through its windows.</summary>
    public class WizardTests : IDisposable
    {
        readonly Machine _machine = new Machine();

        static WizardTests()
        {
            // Runs once for the class, before any test. The in-process registry, which the second
            // test writes to directly, lives in this folder rather than under a Machine's Root.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "setup-tests", "registry-" + Guid.NewGuid().ToString("N")));
        }

        public WizardTests()
        {
            // Windows Forms needs DISPLAY set in this process before the first form opens.
            Machine.EnsureDisplay();
            Environment.SetEnvironmentVariable("SETUP_HOST_STATE", _machine.Host);
        }

        public void Dispose() { _machine.Dispose(); }

        /// <summary>Runs run; each window that comes up while it waits is handed once to onWindow.</summary>
        static T Drive<T>(Func<T> run, Action<Form> onWindow)
        {
            Form last = null;
            EventHandler idle = (sender, e) => {
                // ToArray snapshots the open forms, and the last visible one is the most recently
                // opened window still showing.
                Form form = Application.OpenForms.Cast<Form>().ToArray().LastOrDefault(f => f.Visible);
                // Comparing with last stops a page that stays open across several idle events from
                // being handled again. A page that comes back after another one would be handed
                // over again.
                if (form != null && form != last)
                    onWindow(last = form);
            };
            Application.Idle += idle;
            // The handler is removed in finally, so a failing run does not leave it hooked for
            // later tests.
            try { return run(); }
            finally { Application.Idle -= idle; }
        }

        static IEnumerable<T> All<T>(Control control) where T : Control
        {
            // Returns matching direct children first, then matches at any depth inside each child,
            // since controls may sit inside panels.
            return control.Controls.OfType<T>().Concat(control.Controls.Cast<Control>().SelectMany(All<T>));
        }

        /// <summary>Runs run with no arguments on the command line: picks the radio buttons named in choices,
        /// ticks the agreement, fills empty text boxes from texts, clicks Next, and Cancel on the last page.</summary>
        static T Walk<T>(Func<T> run, List<string> pages, out string ready, string[] choices, params string[] texts)
        {
            // An empty command line makes the wizard ask for everything instead of taking values
            // from arguments.
            GlobalSetupBase.CommandLine = new CommandLine(new string[0]);
            // Texts are used in order, one for each empty box on a TextEntryForm page. Dequeue
            // throws if more boxes are empty than texts were given.
            var input = new Queue<string>(texts);
            string last = null;
            T exit = Drive(run, form => {
                pages.Add(form.GetType().Name);
                foreach (RadioButton radio in All<RadioButton>(form).Where(r => choices.Contains(r.Text)))
                    radio.Checked = true;
                if (form is AgreementForm)
                    All<CheckBox>(form).Single().Checked = true;
                foreach (TextBox box in All<TextBox>(form).Where(b => form is TextEntryForm && b.Text == ""))
                    box.Text = input.Dequeue();
                // The first InfoForm is the opening page and is passed with Next. A later
                // InfoForm, or any page whose Next button is hidden, is treated as the last page:
                // its labels are captured and Cancel is pressed.
                if (form is InfoForm && pages.Count > 1 || !((Button)form.AcceptButton).Visible)
                {
                    last = string.Join(" ", All<Label>(form).Select(l => l.Text));
                    ((Button)form.CancelButton).PerformClick();
                }
                else
                    ((Button)form.AcceptButton).PerformClick();
            });
            // Stays null if no page was cancelled.
            ready = last;
            return exit;
        }

        [Fact]
        public void WizardShowsEveryInstallPageAndCancelExitsWith1()
        {
            var pages = new List<string>();
            string ready;
            // Main runs once in this process: Mono keeps its named mutex, and a second run is refused.
            Func<int> main = () => (int)typeof(Global).Assembly.EntryPoint.Invoke(null, null);
            // Chooses Windows Integrated authentication. The two texts fill the instance name
            // first and the admin account second.
            int exit = Walk(main, pages, out ready, new[] { "Windows Integrated" }, "wizard1", @"CORP\admin");
            // Deletes the log that the in-process run writes next to the executable.
            File.Delete(Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), GlobalSetupBase.LogFilename));
            // Cancelling on the last page makes Main return 1.
            Assert.Equal(1, exit);
            Assert.Equal(new[] { "InfoForm", "RadioButtonForm", "AgreementForm", "RadioButtonForm", "TextEntryForm", "RadioButtonForm", "TextEntryForm",
                "DatabaseInfoForm", "TextEntryForm", "CheckBoxForm", "CheckBoxForm", "InfoForm" }, pages);
            Assert.Contains("Instance: wizard1", ready);
            Assert.Equal(@"CORP\admin", EnterpriseSetupBase.AdminUsername);
            // Cancelling before the end means no database appears in the host's SQL Server state.
            Assert.Null(_machine.Database("wizard1"));
        }

        [Fact]
        public void WizardShowsTheUpgradeAndUninstallPagesOfAnInstance()
        {
            using (var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(GlobalSetupBase.InstancesKey + @"\wizard2"))
            {
                key.SetValue("Version", "1.0.0.0");
                key.SetValue("AuthMode", "IIS");
                key.SetValue("DbName", "wizard2db");
            }
            // Main's own path: parameters, then the wizard.
            GlobalSetupBase.InstanceChanged += EnterpriseSetupBase.OnInstanceChanged;
            Func<bool> wizard = () => {
                EnterpriseSetupBase.LoadParameters(new EnterpriseSetupContext());
                // BuildWizard is private and static, so it is reached through reflection. Execute
                // returns false when the wizard is cancelled.
                return ((Sequence)typeof(Global).GetMethod("BuildWizard", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null)).Execute();
            };
            var pages = new List<string>();
            string ready;
            // The choices select the operation and then the instance from the radio pages.
            Assert.False(Walk(wizard, pages, out ready, new[] { "Upgrade an instance", "wizard2" }));
            Assert.Equal(new[] { "InfoForm", "RadioButtonForm", "RadioButtonForm", "RadioButtonForm", "AdminUsernameChangeForm",
                "DatabaseInfoForm", "CheckBoxForm", "InfoForm" }, pages);
            Assert.Contains("Database: wizard2db", ready);

            // The same wizard delegate runs again, now for uninstall, after clearing the recorded
            // pages.
            pages.Clear();
            Assert.False(Walk(wizard, pages, out ready, new[] { "Uninstall an instance", "wizard2" }));
            Assert.Equal(new[] { "InfoForm", "RadioButtonForm", "RadioButtonForm", "DatabaseInfoForm", "CheckBoxForm", "InfoForm" }, pages);
            Assert.Contains("Ready to uninstall", ready);
        }

        [Fact]
        public void AgreementPageKeepsNextDisabledUntilAcceptedAndOnlyOnInstall()
        {
            var agreement = new AgreementWizard(GlobalSetupBase.FormInfo, new EnterpriseSetupContext());
            var sequence = new Sequence("Setup");
            sequence.Add(agreement);
            // With DoInstall false, the agreement shows no page. No Drive hook is in place, so
            // this passes only if Execute returns without waiting on a form.
            GlobalSetupBase.DoInstall = false;
            Assert.True(sequence.Execute());

            GlobalSetupBase.DoInstall = true;
            bool? enabledBefore = null, enabledAfter = null;
            string refusal = null;
            bool done = Drive(() => sequence.Execute(), form => {
                var next = (Button)form.AcceptButton;
                enabledBefore = next.Enabled;
                // Proceeding is called while the box is still unticked, to capture the refusal
                // text it reports.
                agreement.Proceeding(out refusal);
                All<CheckBox>(form).Single().Checked = true;
                // Ticking the box is what enables Next, and the click then lets the sequence
                // finish and return true.
                enabledAfter = next.Enabled;
                next.PerformClick();
            });
            Assert.True(done);
            Assert.False(enabledBefore);
            Assert.Equal("Please agree to these terms before installing.", refusal);
            Assert.True(enabledAfter);
        }
    }
}
