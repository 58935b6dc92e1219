// Stand-in for the option and appearance classes of DevExpress.XtraLayout.LayoutControl and its
// group event arguments (no registry serves DevExpress).
using System;
using System.Drawing;
using DevExpress.Utils;

namespace DevExpress.XtraLayout
{
    public class LayoutAppearanceCollection
    {
        public AppearanceObject Control { get; } = new AppearanceObject();

        public AppearanceObject ControlFocused { get; } = new AppearanceObject();

        public AppearanceObject ControlDisabled { get; } = new AppearanceObject();

        public AppearanceObject DisabledLayoutItem { get; } = new AppearanceObject();
    }

    public class OptionsView
    {
        public bool UseDefaultDragAndDropRendering { get; set; } = true;

        /// <summary>
        /// This flag is only stored in this stub. In DevExpress it adds indents inside groups that
        /// are drawn without borders.
        /// </summary>
        public bool EnableIndentsInGroupsWithoutBorders { get; set; }
    }

    public class OptionsCustomizationForm
    {
        public Rectangle DesignTimeCustomizationFormPositionAndSize { get; set; }
    }

    public class LayoutGroupEventArgs : EventArgs
    {
        public LayoutGroupEventArgs(LayoutControlGroup group)
        {
            Group = group;
        }

        public LayoutControlGroup Group { get; }
    }

    public delegate void LayoutGroupEventHandler(object sender, LayoutGroupEventArgs e);
}
