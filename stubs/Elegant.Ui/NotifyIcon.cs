// Stand-in for Elegant.Ui.NotifyIcon (Elegant.Ui library): a tray icon with a balloon tip, on the Windows Forms NotifyIcon.
using System;
using System.ComponentModel;
using System.Drawing;
using WF = System.Windows.Forms;

namespace Elegant.Ui
{
    public class NotifyIcon : Component
    {
        private readonly WF.NotifyIcon _icon = new WF.NotifyIcon();
        private readonly WF.Timer _balloonTimer = new WF.Timer();

        public NotifyIcon()
        {
            _icon.BalloonTipClicked += (s, e) => { IsBalloonTipShown = false; BalloonTipClicked?.Invoke(this, e); };
            _icon.BalloonTipClosed += (s, e) => IsBalloonTipShown = false;
            _icon.Click += (s, e) => Click?.Invoke(this, e);
            _balloonTimer.Tick += (s, e) => { _balloonTimer.Stop(); IsBalloonTipShown = false; };
            // Mono would finalize the inner icon after the X connection is closed at process end.
            GC.SuppressFinalize(_icon);
        }

        public bool Visible { get => _icon.Visible; set => _icon.Visible = value; }
        public Icon Icon { get => _icon.Icon; set => _icon.Icon = value; }
        public string Text { get => _icon.Text; set => _icon.Text = value; }
        public string BalloonTipTitle { get => _icon.BalloonTipTitle; set => _icon.BalloonTipTitle = value; }
        public string BalloonTipText { get => _icon.BalloonTipText; set => _icon.BalloonTipText = value; }
        public WF.ToolTipIcon BalloonTipIcon { get => _icon.BalloonTipIcon; set => _icon.BalloonTipIcon = value; }
        /// <summary>True from ShowBalloonTip until the balloon is clicked, closed or its time is up.</summary>
        public bool IsBalloonTipShown { get; private set; }

        public event EventHandler BalloonTipClicked;
        public event EventHandler Click;

        public void ShowBalloonTip(int timeout)
        {
            IsBalloonTipShown = true;
            _balloonTimer.Stop();
            _balloonTimer.Interval = Math.Max(1, timeout);
            _balloonTimer.Start();
            _icon.ShowBalloonTip(timeout);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) { _balloonTimer.Dispose(); _icon.Dispose(); }
            base.Dispose(disposing);
        }
    }
}
