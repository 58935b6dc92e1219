// Stand-in for DevExpress.XtraScheduler.Localization (no registry serves DevExpress): the texts
// a scheduler shows, in English unless a derived localizer says otherwise.
namespace DevExpress.XtraScheduler.Localization
{
    public class SchedulerLocalizer
    {
        public static SchedulerLocalizer Active { get; set; } = new SchedulerLocalizer();

        public virtual string GetLocalizedString(SchedulerStringId id)
        {
            switch (id)
            {
                case SchedulerStringId.CaptionForEachDayHeaderInCompressedWeek:
                    return "dddd, MMMM d\r\nddd, MMMM d\r\nddd d\r\nM/d\r\ndd";
                default:
                    return id.ToString();
            }
        }
    }

    public enum SchedulerStringId
    {
        CaptionForEachDayHeaderInCompressedWeek,
    }
}
