// Stand-in for DevExpress.Utils.Drawing.ObjectState (no registry serves DevExpress): the states an
// element is painted in.
using System;

namespace DevExpress.Utils.Drawing
{
    [Flags]
    public enum ObjectState
    {
        Normal = 0,
        Hot = 1,
        Pressed = 2,
        Disabled = 4,
        Selected = 8,
    }
}
