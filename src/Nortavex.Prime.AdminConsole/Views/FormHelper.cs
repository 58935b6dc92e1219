/*
 * Extension methods that add either a ribbon docked at the top or a layout control filling the
 * form. Each wraps setup in BeginInit/EndInit and parents the control to the form. It then returns
 * the control for further configuration.
 */
using DevExpress.XtraBars.Ribbon;
using DevExpress.XtraBars.Ribbon.Drawing;
using DevExpress.XtraEditors;
using DevExpress.XtraLayout;
using System.Windows.Forms;

namespace Nortavex.Prime.AdminConsole.Views
{
    static class FormHelper
    {
        public static RibbonControl AddRibbon(this XtraForm form)
        {
            var ribbon = new RibbonControl();
            ribbon.BeginInit();
            ribbon.Dock = DockStyle.Top;
            // Setting Parent adds the control to the form's Controls collection.
            ribbon.Parent = form;
            ribbon.EndInit();
            return ribbon;
        }

        public static LayoutControl AddLayout(this XtraForm form)
        {
            var layout = new LayoutControl();
            layout.BeginInit();
            layout.Dock = DockStyle.Fill;
            layout.Parent = form;
            layout.EndInit();        
            return layout;
        }
    }
}
