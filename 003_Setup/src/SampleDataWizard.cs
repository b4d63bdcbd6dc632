/*
 * Wizard step for fresh installs only that asks whether to create a sample project. The checkbox
 * is prefilled from EnterpriseSetupBase.LoadSampleData, and the result is written back there when
 * the user proceeds. Upgrades and uninstalls skip the page, so the stored flag is left as it was.
 */
using ElviRa.Setup;
using ElviRa.Setup.Wizard;

namespace Setup
{
    public class SampleDataWizard : BaseWizard
    {
        public SampleDataWizard(FormInfo forminfo) : base(forminfo){}

        CheckBoxForm Form { get { return (CheckBoxForm) _window; } }

        public override bool PreActivate()
        {
            return GlobalSetupBase.DoInstall;
        }

        protected override BaseForm CreateForm()
        {
            return new CheckBoxForm(_forminfo)
                       {
                           HeaderText = "Would you like to pre-load a sample project?",
                           ExplanatoryText = "Yes, create a sample project.  This can assist you to quickly start using the features most valuable to you."
                       };
        }

        protected override void ActivateForm()
        {
            Form.Value = EnterpriseSetupBase.LoadSampleData;
        }

        public override void Proceeded()
        {
            // The flag is stored only after the user moves past the page, and ActivateForm
            // restores it when the user returns to the page.
            EnterpriseSetupBase.LoadSampleData = Form.Value;
        }
    }
}
