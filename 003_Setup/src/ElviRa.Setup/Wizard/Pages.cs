/*
 * Defines the Setup wizard's pages: welcome, action, instance choice, web site, new instance name,
 * database server and account, database name, database deletion, and a summary. Each time
 * BaseWizard.Show shows a page, CreateForm builds its form anew. ActivateForm then fills the form
 * from the static GlobalSetupBase state, Proceeding checks it, and after Next, Proceeded writes it
 * back. PreActivate hides pages that do not apply, so the chosen action decides which later pages
 * appear. The web site and instance name pages show only for an install, instance choice only for
 * an upgrade or uninstall, and deletion only for an uninstall.
 */
using System;
using System.Linq;
using System.Text.RegularExpressions;
using ElviRa.Setup.Utility.IIS;
using Setup.Host;

namespace ElviRa.Setup.Wizard
{
    // The generic pages of the Setup wizard. Each reads and sets the Setup state (GlobalSetupBase).

    public class WelcomeScreenWizard : BaseWizard
    {
        readonly ISetupContext _ctx;

        public WelcomeScreenWizard(FormInfo forminfo, ISetupContext ctx) : base(forminfo) { _ctx = ctx; }

        protected override BaseForm CreateForm()
        {
            // The product name comes from the context and the version from GlobalSetupBase.
            return new InfoForm(_forminfo) {
                HeaderText = "Welcome to " + _ctx.NewProduct + " Setup " + GlobalSetupBase.NewAppVersion,
                ExplanatoryText = "This program installs a new instance, upgrades an instance to this release, or uninstalls an instance.\n\nClick Next to continue."
            };
        }
    }

    public class ActionSelectWizard : BaseWizard
    {
        public ActionSelectWizard(FormInfo forminfo, ISetupContext ctx) : base(forminfo) { }

        /// <summary>
        /// Valid only while Show runs, which sets _window before ActivateForm and keeps it until
        /// after Proceeded.
        /// </summary>
        RadioButtonForm Form { get { return (RadioButtonForm)_window; } }

        protected override BaseForm CreateForm()
        {
            var form = new RadioButtonForm(_forminfo) { HeaderText = "What would you like to do?" };
            // With no existing instances, Upgrade and Uninstall are disabled and only Install
            // remains; this is checked each time the page is built.
            bool any = GlobalSetupBase.Instances.Any();
            form.AddRadioButton("Install", "Install a new instance");
            form.AddRadioButton("Upgrade", "Upgrade an instance").Enabled = any;
            form.AddRadioButton("Uninstall", "Uninstall an instance").Enabled = any;
            return form;
        }

        protected override void ActivateForm()
        {
            // Reselects the earlier choice when the user returns with Back; with neither flag set,
            // Install is chosen.
            Form.SelectedKey = GlobalSetupBase.DoUpgrade ? "Upgrade" : GlobalSetupBase.DoUninstall ? "Uninstall" : "Install";
        }

        public override void Proceeded()
        {
            // All three flags are written, so a choice made earlier and then changed after Back is
            // cleared.
            GlobalSetupBase.DoInstall = Form.SelectedKey == "Install";
            GlobalSetupBase.DoUpgrade = Form.SelectedKey == "Upgrade";
            GlobalSetupBase.DoUninstall = Form.SelectedKey == "Uninstall";
        }
    }

    public class InstanceSelectWizard : BaseWizard
    {
        public InstanceSelectWizard(FormInfo forminfo, ISetupContext ctx) : base(forminfo) { }

        RadioButtonForm Form { get { return (RadioButtonForm)_window; } }

        /// <summary>
        /// Shown only for an upgrade or uninstall; an install names a new instance instead.
        /// </summary>
        public override bool PreActivate() { return GlobalSetupBase.DoUpgrade || GlobalSetupBase.DoUninstall; }

        protected override BaseForm CreateForm()
        {
            var form = new RadioButtonForm(_forminfo) { HeaderText = "Which instance?" };
            // Each button's key and text are both the instance name.
            foreach (string instance in GlobalSetupBase.Instances)
                form.AddRadioButton(instance, instance);
            return form;
        }

        protected override void ActivateForm() { Form.SelectedKey = GlobalSetupBase.Instance; }

        public override bool Proceeding(out string message)
        {
            // With no button checked the key is null and the page is refused; BaseWizard.Show puts
            // the message in a warning box and the page stays open.
            message = Form.SelectedKey == null ? "Please select an instance." : null;
            return message == null;
        }

        public override void Proceeded() { GlobalSetupBase.Instance = Form.SelectedKey; }
    }

    public class WebSiteSelectWizard : BaseWizard
    {
        public WebSiteSelectWizard(FormInfo forminfo, ISetupContext ctx) : base(forminfo) { }

        RadioButtonForm Form { get { return (RadioButtonForm)_window; } }

        public override bool PreActivate() { return GlobalSetupBase.DoInstall; }

        protected override BaseForm CreateForm()
        {
            var form = new RadioButtonForm(_forminfo) { HeaderText = "Which web site should the instance be installed on?" };
            // Sites are keyed by root path because SelectedKey returns strings; the button text
            // shows the name and URL.
            foreach (WebSite site in IisServer.Sites)
                form.AddRadioButton(site.RootPath, site.Name + " (" + site.Url + ")");
            return form;
        }

        protected override void ActivateForm() { Form.SelectedKey = GlobalSetupBase.WebSite.RootPath; }

        /// <summary>
        /// Looks the site up again by its root path to store the WebSite object.
        /// </summary>
        public override void Proceeded() { GlobalSetupBase.WebSite = IisServer.Sites.First(s => s.RootPath == Form.SelectedKey); }
    }

    public class InstanceNameWizard : BaseWizard
    {
        /// <summary>
        /// Allows one or more ASCII letters, digits, '-' or '_': "Inst-1" passes, while "Inst 1"
        /// and empty text fail.
        /// </summary>
        static readonly Regex Name = new Regex(@"^[A-Za-z0-9_-]+$");

        public InstanceNameWizard(FormInfo forminfo, ISetupContext ctx) : base(forminfo) { }

        TextEntryForm Form { get { return (TextEntryForm)_window; } }

        public override bool PreActivate() { return GlobalSetupBase.DoInstall; }

        protected override BaseForm CreateForm()
        {
            return new TextEntryForm(_forminfo) { HeaderText = "What is the name of the new instance? It names its web application and database." };
        }

        protected override void ActivateForm() { Form.UserText = GlobalSetupBase.Instance; }

        public override bool Proceeding(out string message)
        {
            message = null;
            // The pattern is checked first, then duplicates, without regard to case, so "inst1" is
            // refused when "Inst1" exists.
            if (!Name.IsMatch(Form.UserText))
                message = "Please enter a name of letters, digits, '-' and '_'.";
            else if (GlobalSetupBase.Instances.Contains(Form.UserText, StringComparer.OrdinalIgnoreCase))
                message = string.Format("Instance {0} already exists.", Form.UserText);
            return message == null;
        }

        public override void Proceeded() { GlobalSetupBase.Instance = Form.UserText; }
    }

    public class DatabaseInfoWizard : BaseWizard
    {
        public DatabaseInfoWizard(FormInfo forminfo, ISetupContext ctx) : base(forminfo) { }

        DatabaseInfoForm Form { get { return (DatabaseInfoForm)_window; } }

        protected override BaseForm CreateForm() { return new DatabaseInfoForm(_forminfo); }

        protected override void ActivateForm()
        {
            Form.Server = GlobalSetupBase.DbServer;
            Form.User = GlobalSetupBase.DbUser;
            Form.Password = GlobalSetupBase.DbPassword;
        }

        public override bool Proceeding(out string message)
        {
            // Only the server is required. A blank user comes back null from the form, meaning
            // Windows authentication, and the password is taken as typed.
            message = Form.Server == "" ? "Please enter the database server." : null;
            return message == null;
        }

        public override void Proceeded()
        {
            GlobalSetupBase.DbServer = Form.Server;
            GlobalSetupBase.DbUser = Form.User;
            GlobalSetupBase.DbPassword = Form.Password;
        }
    }

    public class DatabaseNameWizard : BaseWizard
    {
        readonly ISetupContext _ctx;

        public DatabaseNameWizard(FormInfo forminfo, ISetupContext ctx) : base(forminfo) { _ctx = ctx; }

        TextEntryForm Form { get { return (TextEntryForm)_window; } }

        public override bool PreActivate() { return _ctx.DoInstall; }

        protected override BaseForm CreateForm()
        {
            return new TextEntryForm(_forminfo) { HeaderText = "Which database should the instance use? Setup creates it if it does not exist." };
        }

        protected override void ActivateForm() { Form.UserText = _ctx.DbName; }

        public override bool Proceeding(out string message)
        {
            // Empty text is checked first, then GlobalSetupBase.IsSystemDatabase; either refusal
            // keeps the page open.
            message = Form.UserText == "" ? "Please enter a database name."
                : GlobalSetupBase.IsSystemDatabase(Form.UserText) ? "Setup cannot install into a system database." : null;
            return message == null;
        }

        public override void Proceeded() { GlobalSetupBase.DbName = Form.UserText; }
    }

    public class DeleteDatabaseWizard : BaseWizard
    {
        public DeleteDatabaseWizard(FormInfo forminfo, ISetupContext ctx) : base(forminfo) { }

        CheckBoxForm Form { get { return (CheckBoxForm)_window; } }

        public override bool PreActivate() { return GlobalSetupBase.DoUninstall; }

        protected override BaseForm CreateForm()
        {
            // Built in CreateForm, so the text names the current database and server each time the
            // page is shown, for example after Back to change the server.
            return new CheckBoxForm(_forminfo) {
                HeaderText = "Delete the database?",
                ExplanatoryText = "Yes, delete database " + GlobalSetupBase.DbName + " on " + GlobalSetupBase.DbServer + ". Its data cannot be recovered."
            };
        }

        /// <summary>
        /// The box starts unchecked unless an earlier visit checked it.
        /// </summary>
        protected override void ActivateForm() { Form.Value = GlobalSetupBase.DeleteDatabase; }

        public override void Proceeded() { GlobalSetupBase.DeleteDatabase = Form.Value; }
    }

    public class ReadyWizard : BaseWizard
    {
        public ReadyWizard(FormInfo forminfo, ISetupContext ctx) : base(forminfo) { }

        protected override BaseForm CreateForm()
        {
            // If more than one flag is set, Install wins over Upgrade, and Upgrade over Uninstall.
            string action = GlobalSetupBase.DoInstall ? "Install" : GlobalSetupBase.DoUpgrade ? "Upgrade" : "Uninstall";
            var form = new InfoForm(_forminfo) {
                HeaderText = "Ready to " + action.ToLowerInvariant(),
                ExplanatoryText = string.Format("Instance: {0}\nWeb application: {1}{2}\nFolder: {3}\nDatabase: {4} on {5}\n\nClick {6} to begin.",
                    GlobalSetupBase.Instance, GlobalSetupBase.WebSite.Url, "/" + GlobalSetupBase.WebApp, GlobalSetupBase.WebDir,
                    GlobalSetupBase.DbName, GlobalSetupBase.DbServer, action)
            };
            // Next is relabelled with the action, e.g. "Uninstall". It still closes with OK, since
            // this page keeps the default Proceeding, which always agrees.
            form.buttonNext.Text = action;
            return form;
        }
    }
}
