// Stand-in for DevExpress.XtraEditors.Customization.CustomizationListBoxBase (no registry serves
// DevExpress): the list area of a customization window, a WinForms panel.
using System.Windows.Forms;

namespace DevExpress.XtraEditors.Customization
{
    public class CustomizationListBoxBase : Panel
    {
    }
}
