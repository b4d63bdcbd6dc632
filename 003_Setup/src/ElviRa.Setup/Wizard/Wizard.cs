using System.Collections.Generic;
using System.Windows.Forms;

namespace ElviRa.Setup.Wizard
{
    /// <summary>
    /// One page of a wizard: PreActivate says whether it is shown, CreateForm makes its window,
    /// ActivateForm fills it from the Setup state, Proceeding checks it when Next is clicked and
    /// Proceeded stores it back.
    /// </summary>
    public abstract class BaseWizard
    {
        protected Form _window;
        protected readonly FormInfo _forminfo;

        protected BaseWizard(FormInfo forminfo) { _forminfo = forminfo; }

        public virtual bool PreActivate() { return true; }

        protected abstract BaseForm CreateForm();

        protected virtual void ActivateForm() { }

        public virtual bool Proceeding(out string message)
        {
            message = null;
            return true;
        }

        public virtual void Proceeded() { }

        /// <summary>Shows the page: OK for Next, Retry for Back, Cancel for Cancel.</summary>
        internal DialogResult Show(string title, bool canGoBack)
        {
            BaseForm form = CreateForm();
            using (form)
            {
                _window = form;
                form.Text = title;
                form.buttonBack.Enabled = canGoBack;
                ActivateForm();
                form.Proceed = () => {
                    string message;
                    if (Proceeding(out message))
                        return true;
                    if (message != null)
                        MessageBox.Show(form, message, title, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return false;
                };
                DialogResult result = form.ShowDialog();
                if (result == DialogResult.OK)
                    Proceeded();
                return result;
            }
        }
    }

    /// <summary>The pages of a wizard, shown in order; Back returns to the page shown before.</summary>
    public class Sequence
    {
        readonly string _title;
        readonly List<BaseWizard> _pages = new List<BaseWizard>();

        public Sequence(string title) { _title = title; }

        public void Add(BaseWizard page) { _pages.Add(page); }

        /// <summary>False when the user cancels.</summary>
        public bool Execute()
        {
            var shown = new Stack<int>();
            int i = 0;
            while (i < _pages.Count)
            {
                if (!_pages[i].PreActivate())
                {
                    i++;
                    continue;
                }
                DialogResult result = _pages[i].Show(_title, shown.Count > 0);
                if (result == DialogResult.OK)
                    shown.Push(i++);
                else if (result == DialogResult.Retry)
                    i = shown.Pop();
                else
                    return false;
            }
            return true;
        }
    }
}
