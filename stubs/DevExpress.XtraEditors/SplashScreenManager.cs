// Stand-in for DevExpress's SplashScreenManager and WaitForm (DevExpress.XtraEditors library): a wait form with a caption and a
// description, shown over its parent form. It is shown on the caller's thread (Mono's Windows Forms keeps to one UI thread)
// and repainted at each change.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.XtraWaitForm
{
    /// <summary>Base of the wait forms: a small borderless window with a caption and a description.</summary>
    public class WaitForm : Form
    {
        private readonly Label _caption = new Label { Dock = DockStyle.Top, Height = 24, Font = new Font(SystemFonts.DefaultFont, FontStyle.Bold) };
        private readonly Label _description = new Label { Dock = DockStyle.Fill };

        public WaitForm()
        {
            FormBorderStyle = FormBorderStyle.FixedSingle;
            ControlBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Size = new Size(260, 80);
            Padding = new Padding(8);
            _caption.Text = "Please wait";
            _description.Text = "Loading...";
            Controls.Add(_description);
            Controls.Add(_caption);
        }

        public virtual void SetCaption(string caption) { _caption.Text = caption; }
        public virtual void SetDescription(string description) { _description.Text = description; }
        public virtual void ProcessCommand(Enum cmd, object arg) { }
    }
}

namespace DevExpress.XtraSplashScreen
{
    using DevExpress.XtraWaitForm;

    public class SplashScreenManager : Component
    {
        private readonly Form _parent;
        private readonly Type _waitFormType;
        private Form _form;

        /// <summary>
        /// useFadeIn and useFadeOut are ignored in this stub, so the form appears and closes
        /// without fading, unlike DevExpress.
        /// </summary>
        public SplashScreenManager(Form parentForm, Type waitFormType, bool useFadeIn, bool useFadeOut)
        {
            _parent = parentForm;
            _waitFormType = waitFormType;
        }

        /// <summary>
        /// ClosingDelay is stored but never read: CloseWaitForm closes the form at once. DevExpress
        /// waits this many milliseconds before closing the splash form.
        /// </summary>
        public int ClosingDelay { get; set; }
        public bool IsSplashFormVisible => _form != null && !_form.IsDisposed && _form.Visible;

        public void ShowWaitForm()
        {
            if (IsSplashFormVisible) return;
            _form = (Form)Activator.CreateInstance(_waitFormType ?? typeof(WaitForm));
            if (_parent != null && _parent.Visible) { _form.StartPosition = FormStartPosition.Manual; _form.Location = Center(_parent.Bounds, _form.Size); _form.Show(_parent); }
            else { _form.StartPosition = FormStartPosition.CenterScreen; _form.Show(); }
            _form.Refresh();
        }

        private static Point Center(Rectangle r, Size s) => new Point(r.X + (r.Width - s.Width) / 2, r.Y + (r.Height - s.Height) / 2);

        public void SetWaitFormCaption(string caption)
        {
            if (_form == null || _form.IsDisposed) return;
            if (_form is WaitForm w) w.SetCaption(caption); else _form.Text = caption;
            _form.Refresh();
        }

        public void SetWaitFormDescription(string description)
        {
            if (_form == null || _form.IsDisposed) return;
            if (_form is WaitForm w) w.SetDescription(description);
            _form.Refresh();
        }

        public void CloseWaitForm()
        {
            if (_form == null) return;
            if (!_form.IsDisposed) _form.Close();
            _form = null;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) CloseWaitForm();
            base.Dispose(disposing);
        }
    }
}
