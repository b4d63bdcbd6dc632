/*
 * Wizard step for installs and upgrades that asks whether to enable feature guidance through
 * anonymous usage tracking. The checkbox is prefilled from
 * EnterpriseSetupBase.FeatureGuidanceEnabled and written back when the user proceeds. Proceeding
 * is not overridden here, so this step adds no validation of its own.
 */
using ElviRa.Setup;
using ElviRa.Setup.Wizard;

namespace Setup
{
    public class FeatureGuidanceWizard : BaseWizard
    {
        public FeatureGuidanceWizard(FormInfo forminfo) : base(forminfo){}

        CheckBoxForm Form { get { return (CheckBoxForm)_window; } }

        public override bool PreActivate()
        {
            return GlobalSetupBase.DoInstall || GlobalSetupBase.DoUpgrade;
        }

        protected override BaseForm CreateForm()
        {
            return new CheckBoxForm(_forminfo)
                       {
                           HeaderText = "Enable Feature Guidance?",
                           ExplanatoryText = "Allow the application to provide personalized feature guidance by tracking anonymous usage data."
                       };
        }

        protected override void ActivateForm()
        {
            Form.Value = EnterpriseSetupBase.FeatureGuidanceEnabled;
        }

        public override void Proceeded()
        {
            // The value is stored only after the user moves past the page, and ActivateForm
            // reloads it when the page is shown again.
            EnterpriseSetupBase.FeatureGuidanceEnabled = Form.Value;
        }
    }
}
