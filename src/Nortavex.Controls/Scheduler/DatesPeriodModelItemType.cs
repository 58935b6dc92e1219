/*
 * Period kinds: Absolute is 0 and so the default, and Today through Tomorrow follow as 1 to 4.
 */
namespace Nortavex.Controls.Scheduler
{
    public enum DatesPeriodModelItemType
    {
        Absolute,
        Today,
        Yesterday,
        Lately,
        Tomorrow
    }
}
