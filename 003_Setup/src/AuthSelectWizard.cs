/*
 * Wizard step that chooses between Agility and Windows Integrated authentication when not
 * uninstalling and integrated authentication is permitted. The chosen radio key, "V1" or "IIS", is
 * read from and written back to EnterpriseSetupBase.AuthKey. The integrated option is disabled,
 * with an explanatory line, when the required IIS component is missing.
 */
using ElviRa.Setup;
using ElviRa.Setup.Wizard;

namespace Setup
{
    public class AuthSelectWizard : BaseWizard
    {
        public AuthSelectWizard(FormInfo info) : base(info)
		{}

        protected RadioButtonForm Form { get { return (RadioButtonForm) _window; } }

        public override bool PreActivate()
        {
            return !GlobalSetupBase.DoUninstall && EnterpriseSetupBase.IsIntegratedAuthPermitted;
        }

        protected override BaseForm CreateForm()
        {
            RadioButtonForm window = new RadioButtonForm(_forminfo)
            {
                HeaderText = "Which authentication mode would you like to use?",
                HelpImageResourceName = "server-only"
            };
            // add options
            window.AddRadioButton("V1", "Agility");
            var iiswindows = window.AddRadioButton("IIS", "Windows Integrated");
            if (!EnterpriseSetupBase.CanInstallIntegratedAuth)
            {
                // The added newline puts the requirement note on a second line of the option's
                // label.
                iiswindows.Text += "\n(Requires Windows Authentication component of IIS 7)";
                iiswindows.Enabled = false;
            }
            return window;
        }

        protected override void  ActivateForm()
        {
            // This can preselect "IIS" from the saved key even when that option was disabled
            // above.
            Form.SelectedKey = EnterpriseSetupBase.AuthKey;
        }

	    public override bool Proceeding(out string message)
		{
            message = null;
		    // That preselection is why the IIS key is checked again here, so a disabled choice
		    // cannot pass.
		    if ("IIS" == Form.SelectedKey && !EnterpriseSetupBase.CanInstallIntegratedAuth)
		    {
		        message = "Please install Windows Authentication component of IIS 7 to enable Windows Integrated authentication mode.";
		        return false;
		    }

            return true;
		}

		public override void Proceeded()
        {
            EnterpriseSetupBase.AuthKey = Form.SelectedKey;
		}
	}
}
