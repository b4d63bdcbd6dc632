/*
 * Wizard page that asks whether to replace the administrator domain account during an upgrade. The
 * text box is enabled only while the checkbox is ticked. Next stays enabled unless the box is
 * ticked and the trimmed text is empty. Both the ChangeUsername setter and the checkbox event go
 * through ControlUsername, so the enabled states stay in sync with the checkbox.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using ElviRa.Setup.Wizard;
using System.ComponentModel;

namespace Setup
{
    public class AdminUsernameChangeForm : BaseForm
    {
        private Label label1;
        private IContainer components;
        private CheckBox checkBox1;
        private TextBox textBox1;
        private Label label2;
        public AdminUsernameChangeForm(FormInfo info) : base(info)
        {
            InitializeComponent();
            // This runs after InitializeComponent so the controls exist, and it sets the initial
            // enabled states for the unticked checkbox.
            ControlUsername();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this.checkBox1 = new System.Windows.Forms.CheckBox();
            this.textBox1 = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel1
            // 
            this.panel1.Controls.AddRange(new System.Windows.Forms.Control[] {
            this.checkBox1,
            this.textBox1,
            this.label1,
            this.label2});
            // 
            // label1
            // 
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(376, 25);
            this.label1.TabIndex = 0;
            this.label1.Text = "Would you like to assign a different domain account as the Agility Administrator?" +
    "";
            // 
            // checkBox1
            // 
            this.checkBox1.Location = new System.Drawing.Point(0, 45);
            this.checkBox1.Name = "checkBox1";
            this.checkBox1.Size = new System.Drawing.Size(376, 20);
            this.checkBox1.TabIndex = 1;
            this.checkBox1.Text = "Change Agility Administrator to:";
            this.checkBox1.CheckedChanged += new System.EventHandler(this.checkBox1_CheckedChanged);
            // 
            // textBox1
            // 
            this.textBox1.Location = new System.Drawing.Point(0, 65);
            this.textBox1.Name = "textBox1";
            this.textBox1.Size = new System.Drawing.Size(376, 20);
            this.textBox1.TabIndex = 2;
            this.textBox1.TextChanged += new System.EventHandler(this.textBox1_TextChanged);
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(0, 100);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(376, 40);
            this.label2.TabIndex = 3;
            this.label2.Text = "Warning:  Setup will fail if the domain account for the Agility Administrator is already used by an existing user." +
    "";
            // 
            // AdminUsernameChangeForm
            // 
            this.Name = "AdminUsernameChangeForm";
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        private void checkBox1_CheckedChanged(object sender, EventArgs e)
        {
            ControlUsername();
        }

        private void textBox1_TextChanged(object sender, EventArgs e)
        {
            ControlNextButton();
        }

        private void ControlNextButton()
        {
            // Ticked with "  " gives a null Username, so Next is disabled; unticked always enables
            // Next, whatever the text is.
            buttonNext.Enabled = !checkBox1.Checked || Username != null;
        }

        private void ControlUsername()
        {
            textBox1.Enabled = checkBox1.Checked;
            ControlNextButton();
        }

        protected override Control DefaultFocus { get { return checkBox1; } }

        public bool ChangeUsername { get { return checkBox1.Checked; } set { checkBox1.Checked = value; ControlUsername(); } }
        public string Username
        {
            get
            {
                string user = textBox1.Text.Trim();
                // Whitespace-only input is reported as null, which the Next-button rule and the
                // wizard treat as missing.
                return (user.Length == 0) ? null : user;
            }
            set
            {
                // A null value clears the box instead of failing in Trim.
                if (value == null)
                    value = String.Empty;
                textBox1.Text = value.Trim();
            }
        }
    }
}
