// Stand-in for DevExpress.XtraBars.Alerter (no registry serves DevExpress): pop-up alerts. Each
// alert is a small top-most WinForms form with its caption, text and image, stacked up from the
// bottom right of the screen; BeforeFormShow may move or restyle it, and it closes after
// AutoFormDelay (reason TimeOut) or when closed by code (raising FormClosing once).
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;

namespace DevExpress.XtraBars.Alerter
{
    public class AlertControl : Component
    {
        public event AlertFormEventHandler BeforeFormShow;

        public event AlertFormClosingEventHandler FormClosing;

        /// <summary>Milliseconds an alert stays open.</summary>
        public int AutoFormDelay { get; set; } = 7000;

        /// <summary>
        /// These three flags are stored but nothing here reads them: this stub's alert form draws
        /// no close or pin button and does no hot-tracking, while DevExpress's alert window shows
        /// close and pin buttons.
        /// </summary>
        public bool ShowCloseButton { get; set; } = true;

        public bool ShowPinButton { get; set; } = true;

        public bool AllowHotTrack { get; set; } = true;

        public AppearanceObject AppearanceText { get; } = new AppearanceObject();

        public AppearanceObject AppearanceCaption { get; } = new AppearanceObject();

        /// <summary>The alerts open now, oldest first.</summary>
        public List<AlertForm> AlertFormList { get; } = new List<AlertForm>();

        public void Show(Form owner, AlertInfo info)
        {
            var form = new AlertForm(this, info);
            var area = Screen.PrimaryScreen.WorkingArea;
            var top = area.Bottom;
            foreach (var open in AlertFormList)
            {
                top = Math.Min(top, open.Top);
            }

            form.Location = new Point(area.Right - form.Width, top - form.Height);
            var e = new AlertFormEventArgs(form) { Location = form.Location };
            BeforeFormShow?.Invoke(this, e);
            form.Location = e.Location;
            AlertFormList.Add(form);
            form.ShowAlert(owner, AutoFormDelay);
        }

        public void RaiseFormClosing(AlertFormClosingEventArgs e)
        {
            if (!e.AlertForm.ClosingRaised)
            {
                e.AlertForm.ClosingRaised = true;
                FormClosing?.Invoke(this, e);
            }
        }

        internal void OnAlertClosed(AlertForm form, AlertFormCloseReason reason)
        {
            RaiseFormClosing(new AlertFormClosingEventArgs(form, reason));
            AlertFormList.Remove(form);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                foreach (var form in AlertFormList.ToArray())
                {
                    form.Close();
                }
            }

            base.Dispose(disposing);
        }
    }

    /// <summary>What an alert shows; Tag is kept for the caller.</summary>
    public class AlertInfo
    {
        public AlertInfo(string caption, string text)
            : this(caption, text, null, null, null)
        {
        }

        public AlertInfo(string caption, string text, string hotTrackedText, Image image, object tag)
            : this(caption, text, hotTrackedText, image, tag, false)
        {
        }

        /// <summary>
        /// hotTrackedText and autoHeight are ignored in this stub, so AlertInfo has no
        /// HotTrackedText, unlike DevExpress's AlertInfo, which keeps the hot-tracked text.
        /// </summary>
        public AlertInfo(string caption, string text, string hotTrackedText, Image image, object tag, bool autoHeight)
        {
            Caption = caption;
            Text = text;
            Image = image;
            Tag = tag;
        }

        public string Caption { get; set; }

        public string Text { get; set; }

        public Image Image { get; set; }

        public object Tag { get; set; }
    }

    public class AlertFormCore : Form
    {
        internal AlertFormCore(AlertInfo info)
        {
            Info = info;
        }

        public AlertInfo Info { get; }
    }

    public class AlertForm : AlertFormCore
    {
        private readonly AlertControl control;
        private readonly Timer timer = new Timer();
        private AlertFormCloseReason reason = AlertFormCloseReason.UserClosing;

        internal AlertForm(AlertControl control, AlertInfo info)
            : base(info)
        {
            this.control = control;
            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            ShowInTaskbar = false;
            TopMost = true;
            StartPosition = FormStartPosition.Manual;
            Size = new Size(260, 100);
            Text = info.Caption;
            timer.Tick += (s, e) =>
            {
                reason = AlertFormCloseReason.TimeOut;
                Close();
            };
        }

        public List<AlertButton> Buttons { get; } = new List<AlertButton>();

        public int StickBorderLength { get; set; }

        internal bool ClosingRaised { get; set; }

        protected override bool ShowWithoutActivation => true;

        internal void ShowAlert(Form owner, int delay)
        {
            if (delay > 0)
            {
                timer.Interval = delay;
                timer.Start();
            }

            if (owner != null)
            {
                Show(owner);
            }
            else
            {
                Show();
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var x = 8;
            if (Info.Image != null)
            {
                e.Graphics.DrawImage(Info.Image, new Rectangle(x, 8, 48, 48));
                x += 56;
            }

            // Only the ForeColor of AppearanceCaption and AppearanceText is used, falling back to
            // the form's own ForeColor when it is empty; in this stub their fonts and back colors
            // take no effect.
            var captionColor = control.AppearanceCaption.ForeColor.IsEmpty ? ForeColor : control.AppearanceCaption.ForeColor;
            var textColor = control.AppearanceText.ForeColor.IsEmpty ? ForeColor : control.AppearanceText.ForeColor;
            using (var bold = new Font(Font, FontStyle.Bold))
            {
                TextRenderer.DrawText(e.Graphics, Info.Caption, bold, new Rectangle(x, 8, Width - x - 8, 36), captionColor, TextFormatFlags.WordBreak);
            }

            TextRenderer.DrawText(e.Graphics, Info.Text, Font, new Rectangle(x, 46, Width - x - 8, Height - 54), textColor, TextFormatFlags.WordBreak);
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            timer.Dispose();
            control.OnAlertClosed(this, reason);
            base.OnFormClosed(e);
        }
    }

    public class AlertButton
    {
        public string Hint { get; set; }

        public Rectangle Bounds { get; set; }
    }

    public delegate void AlertFormEventHandler(object sender, AlertFormEventArgs e);

    public class AlertFormEventArgs : EventArgs
    {
        public AlertFormEventArgs(AlertForm alertForm)
        {
            AlertForm = alertForm;
        }

        public AlertForm AlertForm { get; }

        public Point Location { get; set; }
    }

    public delegate void AlertFormClosingEventHandler(object sender, AlertFormClosingEventArgs e);

    public class AlertFormClosingEventArgs : AlertFormEventArgs
    {
        public AlertFormClosingEventArgs(AlertForm alertForm, AlertFormCloseReason closeReason)
            : base(alertForm)
        {
            CloseReason = closeReason;
        }

        public AlertFormCloseReason CloseReason { get; }
    }

    public enum AlertFormCloseReason
    {
        UserClosing,
        TimeOut,
    }
}
