// Stand-in for DevExpress.Utils.ToolTipControllerShowEventArgs (no registry serves DevExpress):
// the object a tooltip is for and the title and text to show.
using System;

namespace DevExpress.Utils
{
    public class ToolTipControllerShowEventArgs : EventArgs
    {
        public ToolTipControllerShowEventArgs(object selectedObject, string toolTip)
        {
            SelectedObject = selectedObject;
            ToolTip = toolTip;
        }

        public object SelectedObject { get; }

        public string ToolTip { get; set; }

        public string Title { get; set; }

        public DefaultBoolean AllowHtmlText { get; set; } = DefaultBoolean.Default;

        public bool Show { get; set; } = true;
    }
}
