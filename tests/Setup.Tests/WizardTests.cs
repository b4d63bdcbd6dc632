using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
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
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "setup-tests", "registry-" + Guid.NewGuid().ToString("N")));
        }

        public WizardTests()
        {
            Machine.EnsureDisplay();
            Environment.SetEnvironmentVariable("SETUP_HOST_STATE", _machine.Host);
        }

        public void Dispose() { _machine.Dispose(); }

        /// <summary>Runs run; each window that comes up while it waits is handed once to onWindow.</summary>
        static T Drive<T>(Func<T> run, Action<Form> onWindow)
        {
            Form last = null;
            EventHandler idle = (sender, e) => {
                Form form = Application.OpenForms.Cast<Form>().ToArray().LastOrDefault(f => f.Visible);
                if (form != null && form != last)
                    onWindow(last = form);
            };
            Application.Idle += idle;
            try { return run(); }
            finally { Application.Idle -= idle; }
        }

        static IEnumerable<T> All<T>(Control control) where T : Control
        {
            return control.Controls.OfType<T>().Concat(control.Controls.Cast<Control>().SelectMany(All<T>));
        }

        [Fact]
        public void S1_WizardShowsEveryInstallPageAndCancelExitsWith1()
        {
            GlobalSetupBase.CommandLine = new CommandLine(new string[0]);
            var pages = new List<string>();
            string ready = null;
            int exit = Drive(() => (int)typeof(Global).Assembly.EntryPoint.Invoke(null, null), form => {
                pages.Add(form.GetType().Name);
                if (form is AgreementForm)
                    All<CheckBox>(form).Single().Checked = true;
                if (form is TextEntryForm && pages.Count(p => p == "TextEntryForm") == 1)
                    All<TextBox>(form).Single().Text = "wizard1";
                if (form is InfoForm && pages.Count > 1)
                {
                    ready = string.Join(" ", All<Label>(form).Select(l => l.Text));
                    ((Button)form.CancelButton).PerformClick();
                }
                else
                    ((Button)form.AcceptButton).PerformClick();
            });
            Assert.Equal(1, exit);
            Assert.Equal(new[] { "InfoForm", "RadioButtonForm", "AgreementForm", "RadioButtonForm", "TextEntryForm", "RadioButtonForm",
                "DatabaseInfoForm", "TextEntryForm", "CheckBoxForm", "CheckBoxForm", "InfoForm" }, pages);
            Assert.Contains("Instance: wizard1", ready);
            Assert.Null(_machine.Database("wizard1"));
        }

        [Fact]
        public void S14_AgreementPageKeepsNextDisabledUntilAcceptedAndOnlyOnInstall()
        {
            var agreement = new AgreementWizard(GlobalSetupBase.FormInfo, new EnterpriseSetupContext());
            var sequence = new Sequence("Setup");
            sequence.Add(agreement);
            GlobalSetupBase.DoInstall = false;
            Assert.True(sequence.Execute());

            GlobalSetupBase.DoInstall = true;
            bool? enabledBefore = null, enabledAfter = null;
            string refusal = null;
            bool done = Drive(() => sequence.Execute(), form => {
                var next = (Button)form.AcceptButton;
                enabledBefore = next.Enabled;
                agreement.Proceeding(out refusal);
                All<CheckBox>(form).Single().Checked = true;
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
