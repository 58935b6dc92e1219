// Stand-in for DevExpress.XtraScheduler.Native.ModalFormShowingRegistrator (no registry serves
// DevExpress): shows a form modally over a scheduler, which meanwhile reports a modal form open.
using System;
using System.Windows.Forms;

namespace DevExpress.XtraScheduler.Native
{
    public class ModalFormShowingRegistrator : IDisposable
    {
        private readonly SchedulerControl control;

        public ModalFormShowingRegistrator(SchedulerControl control)
        {
            this.control = control;
        }

        public DialogResult ShowForm(Form form, Control owner, object parameter)
        {
            control.SetModalFormOpened(true);
            try
            {
                return form.ShowDialog(owner?.FindForm());
            }
            finally
            {
                control.SetModalFormOpened(false);
            }
        }

        public void Dispose()
        {
            control.SetModalFormOpened(false);
        }
    }
}
