// Stand-in for DevExpress.XtraEditors.FormIconOptions (no registry serves DevExpress): the icon of
// an XtraForm, given as an Icon or an Image.
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.XtraEditors
{
    public class FormIconOptions
    {
        private readonly Form form;
        private Image image;

        internal FormIconOptions(Form form)
        {
            this.form = form;
        }

        public Icon Icon
        {
            get => form.Icon;
            set => form.Icon = value;
        }

        public Image Image
        {
            get => image;
            set
            {
                image = value;
                if (value is Bitmap bitmap)
                {
                    form.Icon = Icon.FromHandle(bitmap.GetHicon());
                }
            }
        }
    }
}
