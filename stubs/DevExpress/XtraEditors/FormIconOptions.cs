// Stand-in for DevExpress.XtraEditors.FormIconOptions (no registry serves DevExpress): the icon of
// an XtraForm, given as an Icon.
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.XtraEditors
{
    public class FormIconOptions
    {
        private readonly Form form;

        internal FormIconOptions(Form form)
        {
            this.form = form;
        }

        public Icon Icon
        {
            get => form.Icon;
            set => form.Icon = value;
        }
    }
}
