/*
 * Install-only wizard step that shows the license agreement for the new product. It builds the
 * agreement link by inserting the product into a fixed format and hands it to the form when the
 * form is created. It refuses to proceed until the box is ticked.
 */
using System;
using ElviRa.Setup;
using ElviRa.Setup.Wizard;

namespace Setup
{
    public class AgreementWizard : BaseWizard
    {
        private const string _agreementFmt = "https://licensing.example/{0}LicenseAgreement";
        private readonly ISetupContext _ctx;
        public override bool PreActivate() { return _ctx.DoInstall; }

        public AgreementWizard(FormInfo forminfo, ISetupContext ctx) : base(forminfo)
        {
            _ctx = ctx;
        }

        protected override BaseForm CreateForm()
        {
            // The product's string form is inserted before the fixed "LicenseAgreement" suffix, so
            // each product gets its own agreement page.
            string href = String.Format(_agreementFmt, _ctx.NewProduct);
            return new AgreementForm(_forminfo) { AgreementHref = href };
        }

        public override bool Proceeding(out string message)
        {
            // This repeats the form's rule that disables Next, and it returns a message when the
            // form is unticked.
            if (!Form.Agreed)
            {
                message = "Please agree to these terms before installing.";
                return false;
            }

            message = null;
            return true;
        }

        protected AgreementForm Form { get { return (AgreementForm) _window; } }
    }
}
