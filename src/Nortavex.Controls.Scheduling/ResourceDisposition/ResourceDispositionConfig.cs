/*
 * Resource-disposition view settings extending the shared ViewConfig with display flags and
 * optional callbacks typed to the appointment class.
 */
using OblaTec.BW2Browser;
using System;

namespace Nortavex.Controls.ResourceDisposition
{
    /// <summary>
    /// RotateResourceHeaderCaption defaults to true; the action callbacks may be left unset.
    /// </summary>
    public class ResourceDispositionConfig<TAppointment> : ViewConfig where TAppointment : AppointmentInfo
    {
        public bool HideUnassignedAppointments { get; set; }

        public bool RotateResourceHeaderCaption { get; set; } = true;

        public bool ProhibitResourceChange { get; set; }

        public Action<IInteractive, TAppointment> AssignAppointment { get; set; }

        public Action<IInteractive, TAppointment> UnassignAppointment { get; set; }

        public Action<IInteractive, TAppointment> ResizeAppointment { get; set; }

        /// <summary>
        /// Returns a Task so callers can await it, unlike the other callbacks, which return
        /// nothing.
        /// </summary>
        public Func<IInteractive, long, System.Threading.Tasks.Task> OpenAppointmentAction { get; set; }

        /// <summary>
        /// Takes no arguments, so it gets neither the interactive context nor an appointment.
        /// </summary>
        public Action AssignTimeScale { get; set; }
    }
}
