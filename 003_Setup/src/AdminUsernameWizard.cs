using System.Security.Principal;
using System.Windows.Forms;
using ElviRa.Setup;
using ElviRa.Setup.Wizard;

namespace Setup
{
	public class AdminUsernameWizard : BaseWizard
	{
		public AdminUsernameWizard(FormInfo info) : base(info)
        {
		}

		protected TextEntryForm Form { get { return (TextEntryForm) _window; } }

        public override bool PreActivate()
        {
            return !GlobalSetupBase.DoUninstall && EnterpriseSetupBase.IsIntegratedAuth && EnterpriseSetupBase.IsAuthModeSwitch;
        }

        protected override BaseForm CreateForm()
        {
            return new TextEntryForm(_forminfo)
                       {
                           HeaderText = "What domain account would you like to assign as the Agility Administrator?"
                       };
        }

		protected override void ActivateForm()
		{
            Form.UserText = EnterpriseSetupBase.AdminUsername;
		}

		public override bool Proceeding(out string message)
		{
            if ((Form.UserText == null) || (Form.UserText.Length == 0))
			{
				message = "Please enter a non-blank domain account.";
				return false;
			}
            if (!GlobalBase.CheckDomainUsername(Form.UserText))
            {
                message = @"Please enter a valid domain account in ""<domain>\<username>"" format.";
                return false;
            }
		
            message = null;
			return true;
		}

		public override void Proceeded()
		{
            EnterpriseSetupBase.AdminUsername = Form.UserText;
            // This path always stores a new account, so the update flag is set unconditionally.
            EnterpriseSetupBase.UpdateAdminUsername = true;
		}
		
	}
}
