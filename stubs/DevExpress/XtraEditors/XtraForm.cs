// Stand-in for DevExpress.XtraEditors.XtraForm (no registry serves DevExpress): a WinForms Form.
using System.Windows.Forms;

namespace DevExpress.XtraEditors
{
    public class XtraForm : Form
    {
        /// <summary>
        /// Mono's ContainerControl.Validate does nothing: here the form's editors are validated, so
        /// their bindings write what the editors show to the data source.
        /// </summary>
        public new bool Validate() => ValidateChildren();
    }
}
