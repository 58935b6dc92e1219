/*
 * Defines the contract a resource disposition view fulfils: it exposes a WinForms control to host,
 * registers view actions under a category, and refreshes single appointments by id.
 */
using System;
using System.Windows.Forms;
using JetBrains.Annotations;

namespace Nortavex.Controls.ResourceDisposition
{
    internal interface IResourceDispositionView<TResource, TAppointment> :
        IView<ResourceDispositionModel<TResource, TAppointment>, ResourceDispositionConfig<TAppointment>>
        where TResource : ResourceInfo
        where TAppointment : AppointmentInfo
    {
        /// <summary>
        /// The control to display as UI
        /// </summary>
        Control Control { get; }

        /// <summary>
        /// initAction is marked CanBeNull, so callers may pass null when the added action needs no
        /// setup.
        /// </summary>
        void AddAction<TViewAction>(Category category, [CanBeNull] Action<TViewAction> initAction)
            where TViewAction : IViewAction;

        void RefreshItem(long id, TAppointment appointment);
    }

    /// <summary>
    /// Category declares a single value, View.
    /// </summary>
    internal enum Category
    {
        View
    }
}
