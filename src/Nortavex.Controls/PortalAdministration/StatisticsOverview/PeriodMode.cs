/*
 * Statistics period choice; SixtyDays is 0 and so the default, TwentyFourHours is 1.
 */
namespace Nortavex.Controls.PortalAdministration.StatisticsOverview
{
    public enum PeriodMode
    {
        SixtyDays = 0,
        TwentyFourHours = 1
    }
}
