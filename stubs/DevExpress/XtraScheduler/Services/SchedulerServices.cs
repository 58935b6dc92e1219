// Stand-in for DevExpress.XtraScheduler.Services (no registry serves DevExpress): the state a
// scheduler reports (dragging, resizing, open menu...) and the format strings of its time ruler,
// which a wrapper may change.
namespace DevExpress.XtraScheduler.Services
{
    public interface ISchedulerStateService
    {
        bool AreAppointmentsDragged { get; }

        bool IsAnimationActive { get; }

        bool IsAppointmentResized { get; }

        bool IsInplaceEditorOpened { get; }

        bool IsModalFormOpened { get; }

        bool IsPopupMenuOpened { get; }
    }

    public interface ITimeRulerFormatStringService
    {
        string GetHalfDayHourFormat(TimeRuler ruler);

        string GetHourFormat(TimeRuler ruler);

        string GetHourOnlyFormat(TimeRuler ruler);

        string GetMinutesOnlyFormat(TimeRuler ruler);

        string GetTimeDesignatorOnlyFormat(TimeRuler ruler);
    }

    /// <summary>The default formats: hours with the time designator unless the ruler hides it.</summary>
    public class TimeRulerFormatStringService : ITimeRulerFormatStringService
    {
        public virtual string GetHalfDayHourFormat(TimeRuler ruler) => "h tt";

        public virtual string GetHourFormat(TimeRuler ruler) => "H:mm";

        public virtual string GetHourOnlyFormat(TimeRuler ruler) => "H";

        public virtual string GetMinutesOnlyFormat(TimeRuler ruler) => "mm";

        public virtual string GetTimeDesignatorOnlyFormat(TimeRuler ruler) => "tt";
    }

    /// <summary>Hands each format on to the wrapped service unless a derived class says otherwise.</summary>
    public class TimeRulerFormatStringServiceWrapper : ITimeRulerFormatStringService
    {
        private readonly ITimeRulerFormatStringService service;

        public TimeRulerFormatStringServiceWrapper(ITimeRulerFormatStringService service)
        {
            this.service = service;
        }

        public virtual string GetHalfDayHourFormat(TimeRuler ruler) => service.GetHalfDayHourFormat(ruler);

        public virtual string GetHourFormat(TimeRuler ruler) => service.GetHourFormat(ruler);

        public virtual string GetHourOnlyFormat(TimeRuler ruler) => service.GetHourOnlyFormat(ruler);

        public virtual string GetMinutesOnlyFormat(TimeRuler ruler) => service.GetMinutesOnlyFormat(ruler);

        public virtual string GetTimeDesignatorOnlyFormat(TimeRuler ruler) => service.GetTimeDesignatorOnlyFormat(ruler);
    }
}
