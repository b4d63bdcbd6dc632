/*
 * Builds the wizard windows in code. BaseForm lays out a fixed-size dialog with a white title
 * banner, a content panel and Back, Next and Cancel buttons. Each subclass puts its controls in
 * panel1 and exposes them through properties that the wizard pages read and set. Back and Cancel
 * close the dialog at once with Retry and Cancel. Next closes it with OK only when the Proceed
 * callback agrees, so a page can keep the user on it until its input is accepted.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace ElviRa.Setup.Wizard
{
    /// <summary>What every Setup window shows: its title.</summary>
    public class FormInfo
    {
        public FormInfo(string title) { Title = title; }

        public string Title { get; private set; }
    }

    /// <summary>A wizard page: a banner, the page's controls in panel1, and Back, Next and Cancel.</summary>
    public class BaseForm : Form
    {
        /// <summary>
        /// Placed at (20, 70), below the 50-pixel banner, and 376 by 240 in size; subclasses place
        /// their controls relative to it.
        /// </summary>
        protected Panel panel1;
        protected internal Button buttonBack, buttonNext, buttonCancel;
        /// <summary>Asked when Next is clicked; the page closes only when it answers true.</summary>
        internal Func<bool> Proceed;

        public BaseForm(FormInfo info)
        {
            Text = info.Title;
            // 376 plus a 20-pixel margin on each side gives a client width of 416.
            ClientSize = new Size(MaxControlWidth + 40, 360);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            var banner = new Label { Text = info.Title, Dock = DockStyle.Top, Height = 50, BackColor = Color.White, Font = new Font(StandardFont, FontStyle.Bold), Padding = new Padding(20, 0, 0, 0), TextAlign = ContentAlignment.MiddleLeft };
            panel1 = new Panel { Location = new Point(20, 70), Size = new Size(MaxControlWidth, 240) };
            // With MaxControlWidth 376 the buttons sit at x 156, 236 and 321, so Cancel ends at
            // 396, 20 pixels from the right edge. Back's Retry result closes the dialog without
            // any check.
            buttonBack = new Button { Text = "< Back", Location = new Point(MaxControlWidth - 220, 325), Size = new Size(75, 23), DialogResult = DialogResult.Retry };
            // Next has no DialogResult of its own; its Click handler decides whether the dialog
            // closes.
            buttonNext = new Button { Text = "Next >", Location = new Point(MaxControlWidth - 140, 325), Size = new Size(75, 23) };
            buttonCancel = new Button { Text = "Cancel", Location = new Point(MaxControlWidth - 55, 325), Size = new Size(75, 23), DialogResult = DialogResult.Cancel };
            buttonNext.Click += (sender, e) => {
                // With no Proceed set, Next always closes with OK; a false answer leaves the
                // dialog open.
                if (Proceed == null || Proceed())
                    DialogResult = DialogResult.OK;
            };
            Controls.AddRange(new Control[] { panel1, buttonBack, buttonNext, buttonCancel, banner });
            // Enter clicks Next and so passes the same Proceed check; Escape clicks Cancel.
            AcceptButton = buttonNext;
            CancelButton = buttonCancel;
            // Focus is set once the window has been shown, because a control cannot take focus
            // before it is visible.
            Shown += (sender, e) => {
                if (DefaultFocus != null)
                    DefaultFocus.Focus();
            };
        }

        protected virtual Control DefaultFocus { get { return null; } }

        /// <summary>
        /// Each call creates a new Font object.
        /// </summary>
        protected static Font StandardFont { get { return new Font("Microsoft Sans Serif", 8.25F); } }

        protected static int MaxControlWidth { get { return 376; } }

        protected Label AddLabel(string text, int top, int height)
        {
            // Each label spans the full panel width at x 0; the caller chooses its top and height.
            var label = new Label { Location = new Point(0, top), Size = new Size(MaxControlWidth, height), Text = text, Font = StandardFont };
            panel1.Controls.Add(label);
            return label;
        }
    }

    /// <summary>A heading and a paragraph.</summary>
    public class InfoForm : BaseForm
    {
        readonly Label _header, _text;

        public InfoForm(FormInfo info) : base(info)
        {
            // The header takes 0 to 30 and the text runs from 40 for 200 pixels, to the panel's
            // bottom at 240.
            _header = AddLabel("", 0, 30);
            _header.Font = new Font(StandardFont, FontStyle.Bold);
            _text = AddLabel("", 40, 200);
        }

        public string HeaderText { set { _header.Text = value; } }
        public string ExplanatoryText { set { _text.Text = value; } }
    }

    public class TextEntryForm : BaseForm
    {
        readonly Label _header;
        readonly TextBox _text;

        public TextEntryForm(FormInfo info) : base(info)
        {
            _header = AddLabel("", 0, 40);
            _text = new TextBox { Location = new Point(0, 45), Size = new Size(MaxControlWidth, 20) };
            panel1.Controls.Add(_text);
        }

        protected override Control DefaultFocus { get { return _text; } }

        public string HeaderText { set { _header.Text = value; } }
        /// <summary>
        /// Reads trimmed text; setting null gives an empty box.
        /// </summary>
        public string UserText { get { return _text.Text.Trim(); } set { _text.Text = value ?? ""; } }
    }

    public class CheckBoxForm : BaseForm
    {
        readonly Label _header, _text;
        readonly CheckBox _box;

        public CheckBoxForm(FormInfo info) : base(info)
        {
            _header = AddLabel("", 0, 30);
            _box = new CheckBox { Location = new Point(0, 35), Size = new Size(18, 18) };
            // The text is a separate label beside the 18-pixel box, at x 22; clicking it toggles
            // the box, as a CheckBox's own text would.
            _text = new Label { Location = new Point(22, 35), Size = new Size(MaxControlWidth - 22, 60), Font = StandardFont };
            _text.Click += (sender, e) => _box.Checked = !_box.Checked;
            panel1.Controls.AddRange(new Control[] { _box, _text });
        }

        protected override Control DefaultFocus { get { return _box; } }

        public string HeaderText { set { _header.Text = value; } }
        public string ExplanatoryText { set { _text.Text = value; } }
        public bool Value { get { return _box.Checked; } set { _box.Checked = value; } }
    }

    /// <summary>A choice among radio buttons, each with a key; an optional help image from the Setup's resources.</summary>
    public class RadioButtonForm : BaseForm
    {
        readonly Label _header;
        /// <summary>
        /// Sits at the right, x 276, in a 100-pixel square; Zoom keeps the image's aspect ratio.
        /// </summary>
        readonly PictureBox _help = new PictureBox { Location = new Point(MaxControlWidth - 100, 40), Size = new Size(100, 100), SizeMode = PictureBoxSizeMode.Zoom };
        /// <summary>
        /// The top of the next radio button, starting below the header.
        /// </summary>
        int _top = 40;

        public RadioButtonForm(FormInfo info) : base(info)
        {
            _header = AddLabel("", 0, 30);
            panel1.Controls.Add(_help);
        }

        public string HeaderText { set { _header.Text = value; } }

        /// <summary>Shows the embedded resource whose name ends with the given name plus ".png", if there is one.</summary>
        public string HelpImageResourceName
        {
            set
            {
                var assembly = typeof(RadioButtonForm).Assembly;
                // Matches name endings without regard to case, so "Install" matches a resource
                // named "X.Resources.Install.png". The first match wins, and no match clears the
                // image.
                string resource = assembly.GetManifestResourceNames().FirstOrDefault(n => n.EndsWith(value + ".png", StringComparison.OrdinalIgnoreCase));
                using (Stream stream = resource == null ? null : assembly.GetManifestResourceStream(resource))
                    _help.Image = stream == null ? null : Image.FromStream(stream);
            }
        }

        public RadioButton AddRadioButton(string key, string text)
        {
            // A width of 266 ends before the image at x 276. Buttons are 36 high on a 40-pixel
            // step, at 40, 80, 120 and so on. All buttons share panel1, so WinForms lets only one
            // be checked.
            var button = new RadioButton { Tag = key, Text = text, Location = new Point(0, _top), Size = new Size(MaxControlWidth - 110, 36), Font = StandardFont };
            _top += 40;
            panel1.Controls.Add(button);
            return button;
        }

        public string SelectedKey
        {
            // Null when no button is checked.
            get { return panel1.Controls.OfType<RadioButton>().Where(b => b.Checked).Select(b => (string)b.Tag).FirstOrDefault(); }
            set
            {
                // Checks the button whose key equals the value and clears the others; a value that
                // matches no key leaves none checked.
                foreach (RadioButton button in panel1.Controls.OfType<RadioButton>())
                    button.Checked = (string)button.Tag == value;
            }
        }
    }

    /// <summary>The database server and the account Setup connects with (none: Windows authentication).</summary>
    public class DatabaseInfoForm : BaseForm
    {
        readonly TextBox _server, _user, _password;

        public DatabaseInfoForm(FormInfo info) : base(info)
        {
            AddLabel("Which SQL Server should Setup use, and with which account? Leave the user blank for Windows authentication.", 0, 40);
            _server = Field("Server:", 50);
            _user = Field("User:", 80);
            _password = Field("Password:", 110);
            _password.UseSystemPasswordChar = true;
        }

        TextBox Field(string label, int top)
        {
            // The 80-pixel label sits 3 pixels lower to line up with the 20-high box, which runs
            // from x 90 to the panel's right edge.
            AddLabel(label, top + 3, 20).Width = 80;
            var box = new TextBox { Location = new Point(90, top), Size = new Size(MaxControlWidth - 90, 20) };
            panel1.Controls.Add(box);
            return box;
        }

        protected override Control DefaultFocus { get { return _server; } }

        public string Server { get { return _server.Text.Trim(); } set { _server.Text = value ?? ""; } }
        /// <summary>
        /// Blank or whitespace-only input gives null, which BuildConnectionString treats as Windows
        /// authentication.
        /// </summary>
        public string User { get { return _user.Text.Trim() == "" ? null : _user.Text.Trim(); } set { _user.Text = value ?? ""; } }
        /// <summary>
        /// Not trimmed, so leading and trailing spaces stay part of the password.
        /// </summary>
        public string Password { get { return _password.Text; } set { _password.Text = value ?? ""; } }
    }

    /// <summary>Shows why Setup failed and where its log is.</summary>
    public class ErrorForm : BaseForm
    {
        readonly Label _message, _log;

        public ErrorForm(FormInfo info) : base(info)
        {
            AddLabel("Setup failed.", 0, 25).Font = new Font(StandardFont, FontStyle.Bold);
            _message = AddLabel("", 30, 160);
            _log = AddLabel("", 200, 40);
        }

        public string ErrorMessage { set { _message.Text = value; } }
        /// <summary>
        /// A relative path is resolved against the current directory at the moment it is set.
        /// </summary>
        public string LogFilePath { set { _log.Text = "The log is in " + Path.GetFullPath(value) + "."; } }

        /// <summary>With canGoOn false only a Close button is left.</summary>
        public void SetButtons(bool canGoOn)
        {
            // Hides Back and Next; Cancel is relabelled Close and still closes with Cancel.
            buttonBack.Visible = buttonNext.Visible = canGoOn;
            buttonCancel.Text = canGoOn ? "Cancel" : "Close";
        }
    }
}
