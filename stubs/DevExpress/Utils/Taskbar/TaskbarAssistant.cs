// Stand-in for DevExpress.Utils.Taskbar.TaskbarAssistant (no registry serves DevExpress): the
// overlay icon of a form's taskbar button. The stand-in draws the overlay image over the lower
// right quarter of the form's own icon, which the taskbar shows.
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.Utils.Taskbar
{
    public class TaskbarAssistant
    {
        private Form form;
        private Icon originalIcon;
        private int updateCount;

        public static TaskbarAssistant Default { get; } = new TaskbarAssistant();

        public Image OverlayIcon { get; set; }

        /// <summary>The form whose taskbar button the assistant sets up.</summary>
        public void Assign(Form target)
        {
            form = target;
            originalIcon = target.Icon;
        }

        public void BeginUpdate()
        {
            updateCount++;
        }

        public void EndUpdate()
        {
            if (updateCount > 0 && --updateCount == 0)
            {
                Refresh();
            }
        }

        public void Refresh()
        {
            if (form == null || originalIcon == null)
            {
                return;
            }

            if (OverlayIcon == null)
            {
                form.Icon = originalIcon;
                return;
            }

            using (var bitmap = originalIcon.ToBitmap())
            using (var graphics = Graphics.FromImage(bitmap))
            {
                var size = bitmap.Width / 2;
                graphics.DrawImage(OverlayIcon, new Rectangle(bitmap.Width - size, bitmap.Height - size, size, size));
                form.Icon = Icon.FromHandle(bitmap.GetHicon());
            }
        }
    }
}
