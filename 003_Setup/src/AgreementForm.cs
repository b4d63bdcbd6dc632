/*
 * Builds a license agreement page in code with a heading, a checkbox and a link label. Next stays
 * disabled until the checkbox is ticked. Clicking the underlined word opens AgreementHref through
 * the shell.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using ElviRa.Utility.Extensions;
using ElviRa.Setup.Wizard;

namespace Setup
{
    public class AgreementForm : BaseForm
    {
        readonly Label _heading;
        readonly LinkLabel _agreement;
        readonly CheckBox _agree;

        static readonly String _defaultHeaderText = "Agreement Confirmation";
        static readonly String _linkText = "agreement";
        static readonly String _defaultAgreeText = String.Format("Yes, I accept the terms of the {0}.", _linkText);

        public AgreementForm(FormInfo info) : base(info)
        {
            Name = "AgreementForm";
            _heading = new Label
                           {
                               Font = StandardFont,
                               Location = new Point(0, 0),
                               Size = new Size(MaxControlWidth, 30),
                               TabIndex = 1,
                               Text = _defaultHeaderText
                           };
            // The checkbox sits below the heading at y = 30, which is the heading's height.
            _agree = new CheckBox
                         {
                             Location = new Point(10, _heading.Size.Height),
                             Size = new Size(18, 18),
                             TabIndex = 2
                         };
            _agree.CheckedChanged += CheckChanged;
            // The link label starts at x = 28, which is 10 + 18, right after the checkbox, and on
            // the same row.
            _agreement = new LinkLabel
                             {
                                 Location = new Point(28, _agree.Location.Y),
                                 Size = new Size(300, 18),
                                 TabIndex = 3,
                                 FlatStyle = FlatStyle.Flat,
                                 LinkBehavior = LinkBehavior.AlwaysUnderline,
                                 LinkVisited = false,
                                 Text = _defaultAgreeText
                             };
            // Only the word "agreement" becomes clickable. It starts at index 31 of the agree text
            // and is 9 characters long.
            _agreement.Links.Add(_defaultAgreeText.IndexOfOrdinal(_linkText), _linkText.Length);
            _agreement.LinkClicked += AgreementLinkClicked;

            SuspendLayout();
            panel1.SuspendLayout();

            panel1.Controls.Add(_heading);
            panel1.Controls.Add(_agree);
            panel1.Controls.Add(_agreement);

            panel1.ResumeLayout();
            ResumeLayout();

            // The checkbox starts unticked, so this disables Next until the user agrees.
            ControlNextButton();
        }

        void AgreementLinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            String cwd = Environment.CurrentDirectory;
            // The working directory is switched to the temp folder only while the process is
            // started, and the finally block restores it even if Start throws.
            Environment.CurrentDirectory = System.IO.Path.GetTempPath();
            try
            {
                // The using block disposes any Process handle that is returned, and a null result
                // from Process.Start is skipped without error.
                using (System.Diagnostics.Process.Start(AgreementHref))
                { }
            }
            finally
            {
                Environment.CurrentDirectory = cwd;
            }
        }

        protected override Control DefaultFocus { get { return _agree; } }

        public String AgreementHref { get; set; }
        public bool Agreed { get { return _agree.Checked; } }
        void ControlNextButton()
        {
            buttonNext.Enabled = Agreed;
        }
        void CheckChanged(object sender, EventArgs e)
        {
            ControlNextButton();
        }
    }
}
