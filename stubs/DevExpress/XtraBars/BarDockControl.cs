// Stand-in for DevExpress.XtraBars.BarDockControl and BarAndDockingController (no registry
// serves DevExpress): the strip at one side of a form that holds the bars docked there (a
// WinForms Panel); the look shared by a form's bars and dock panels.
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.LookAndFeel;
using DevExpress.Utils;

namespace DevExpress.XtraBars
{
    public class BarDockControl : Panel
    {
        public BarDockControl()
        {
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
        }

        public BarManager Manager { get; set; }
    }

    public class BarAndDockingController : Component, ISupportInitialize
    {
        public BarAndDockingController()
        {
        }

        public BarAndDockingController(IContainer container)
        {
            container?.Add(this);
        }

        public UserLookAndFeel LookAndFeel { get; } = new UserLookAndFeel();

        public BarPropertiesOptions PropertiesBar { get; } = new BarPropertiesOptions();

        public BarControllerAppearances AppearancesBar { get; } = new BarControllerAppearances();

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }
    }

    public class BarPropertiesOptions
    {
        public bool AllowLinkLighting { get; set; } = true;
    }

    public class BarControllerAppearances
    {
        public AppearanceObject Bar { get; } = new AppearanceObject();
    }
}
