// Stand-in for DevExpress.Skins.XtraForm.FormPainter (no registry serves DevExpress): the painter
// of a form's border and caption. The stand-in forms keep the system border, so the painter only
// records the form and the skin it was made for.
using System.Windows.Forms;

namespace DevExpress.Skins.XtraForm
{
    public class FormPainter
    {
        public FormPainter(Control owner, ISkinProvider provider)
        {
            Owner = owner;
            Provider = provider;
        }

        public Control Owner { get; }

        public ISkinProvider Provider { get; }
    }
}
