// Stand-in for DevExpress.XtraEditors.SimpleButton (no registry serves DevExpress): a WinForms
// Button with its image options.
using System.Windows.Forms;

namespace DevExpress.XtraEditors
{
    public class SimpleButton : Button
    {
        public SimpleButton()
        {
            ImageOptions = new SimpleButtonImageOptions(this);
            // Mono's button theme keeps the caption 4 pixels inside each edge and leaves out a line
            // that does not fit whole, so a 21 pixel high button showed none; DevExpress draws it
            // inside its 2 pixel frame.
            Padding = new Padding(0, -2, 0, -2);
        }

        public SimpleButtonImageOptions ImageOptions { get; }

        public DevExpress.LookAndFeel.UserLookAndFeel LookAndFeel { get; } = new DevExpress.LookAndFeel.UserLookAndFeel();

        public DevExpress.Utils.AppearanceObject Appearance { get; } = new DevExpress.Utils.AppearanceObject();

        public object StyleController { get; set; }
    }
}
