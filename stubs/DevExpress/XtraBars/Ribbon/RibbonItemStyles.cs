// Stand-in for DevExpress.XtraBars.Ribbon.RibbonItemStyles (no registry serves DevExpress): the
// sizes a ribbon item may be shown in.
using System;

namespace DevExpress.XtraBars.Ribbon
{
    [Flags]
    public enum RibbonItemStyles
    {
        Default = 0,
        Large = 1,
        SmallWithText = 2,
        SmallWithoutText = 4,
        All = 7,
    }
}
