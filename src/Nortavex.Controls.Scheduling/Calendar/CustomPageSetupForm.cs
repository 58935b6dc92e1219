/*
 * Extends the scheduler's page setup dialog so that outside code subscribed to OnPrintStyleChanged
 * is told whenever the print style selection changes.
 */
using System;
using System.Drawing.Imaging;
using System.Drawing.Printing;
using System.Windows.Forms;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Drawing;
using DevExpress.XtraScheduler.Forms;
using DevExpress.XtraScheduler.Printing.Native;

namespace Nortavex.Controls.Calendar
{
    internal class CustomPageSetupForm : PageSetupForm
    {
        private readonly CustomSchedulerControl _control;

        internal event Action<object, EventArgs> OnPrintStyleChanged;
        public CustomPageSetupForm(CustomSchedulerControl control) : base(control)
        {
            _control = control;
        }

        protected override void OnSelectionPrintStyleChanged(object sender, EventArgs e)
        {
            base.OnSelectionPrintStyleChanged(sender, e);
            // The event is raised after the base dialog has handled the change, and only when
            // someone has subscribed.
            if (OnPrintStyleChanged != null)
                OnPrintStyleChanged(sender, e);
        }
    }
}
