/*
 * Time period that also carries an absence's numeric Id and subject text.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    public class TimeAbsencePeriodInfo : TimePeriodInfo
    {
        public long Id { get; set; }

        public string Subject { get; set; }
    }
}
