/*
 * Upgrade wizard step that offers to change the administrator domain account. It appears only for
 * upgrades that keep integrated authentication without switching authentication mode. It loads the
 * saved name and flag into the form and rejects a blank or malformed account only when the change
 * is ticked. Then it writes both values back to EnterpriseSetupBase.
 */
using ElviRa.Setup;
using ElviRa.Setup.Wizard;

namespace Setup
{
	public class AdminUsernameChangeWizard : BaseWizard
	{
		public AdminUsernameChangeWizard(FormInfo info) : base(info)
        {
		}

		protected AdminUsernameChangeForm Form { get { return (AdminUsernameChangeForm) _window; } }

        public override bool PreActivate()
        {
            return GlobalSetupBase.DoUpgrade && EnterpriseSetupBase.IsIntegratedAuth && !EnterpriseSetupBase.IsAuthModeSwitch;
        }

        protected override BaseForm CreateForm()
		{
			return new AdminUsernameChangeForm(_forminfo);
		}

		protected override void ActivateForm()
		{
            Form.Username = EnterpriseSetupBase.AdminUsername;
            // The flag is set after the name, because the ChangeUsername setter recalculates the
            // Next button from the current text.
            Form.ChangeUsername = EnterpriseSetupBase.UpdateAdminUsername;
		}

		public override bool Proceeding(out string message)
		{
            if (Form.ChangeUsername)
            {
                if ((Form.Username == null) || (Form.Username.Length == 0))
                {
                    message = "Please enter a non-blank domain account.";
                    return false;
                }
                if (!GlobalBase.CheckDomainUsername(Form.Username))
                {
                    message = @"Please enter a valid domain account in ""<domain>\<username>"" format.";
                    return false;
                }
            }

            message = null;
            return true;
		}

		public override void Proceeded()
		{
            if (Form.ChangeUsername)
            {
                EnterpriseSetupBase.AdminUsername = Form.Username;
            }
            // The stored name is replaced only when ticked, but the flag always follows the
            // checkbox, so unticking keeps the old account.
            EnterpriseSetupBase.UpdateAdminUsername = Form.ChangeUsername;
		}
		
	}
}
