// Stand-in for DevExpress.XtraEditors.XtraScrollableControl (no registry serves DevExpress): a
// WinForms ScrollableControl; AddControl puts a control inside it.
using System.Windows.Forms;

namespace DevExpress.XtraEditors
{
    public class XtraScrollableControl : ScrollableControl
    {
        public DevExpress.Utils.AppearanceObject Appearance { get; } = new DevExpress.Utils.AppearanceObject();

        public bool AlwaysScrollActiveControlIntoView { get; set; } = true;

        protected override System.Drawing.Point ScrollToControl(Control activeControl)
        {
            return AlwaysScrollActiveControlIntoView ? base.ScrollToControl(activeControl) : DisplayRectangle.Location;
        }

        public void AddControl(Control control)
        {
            Controls.Add(control);
        }
    }
}
