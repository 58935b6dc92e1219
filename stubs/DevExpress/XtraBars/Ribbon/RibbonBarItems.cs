// Stand-in for DevExpress.XtraBars.Ribbon.RibbonBarItems (no registry serves DevExpress): the
// items a ribbon owns.
using System.Collections.ObjectModel;

namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonBarItems : Collection<BarItem>
    {
        public BarButtonItem CreateButton(string caption)
        {
            var button = new BarButtonItem { Caption = caption };
            Add(button);
            return button;
        }
    }
}
