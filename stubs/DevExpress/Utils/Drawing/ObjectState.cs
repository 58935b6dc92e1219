// Stand-in for DevExpress.Utils.Drawing.ObjectState (no registry serves DevExpress): the states an
// element is painted in.
using System;

namespace DevExpress.Utils.Drawing
{
    [Flags]
    public enum ObjectState
    {
        Normal = 0,
        Pressed = 2,
        Selected = 8,
    }
}
