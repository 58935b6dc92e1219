/*
 * A resource disposition view built on the generic view contract, with a switchable time scale.
 */
namespace Nortavex.Controls.ResourceDisposition
{
	public interface IResourceDispositionView<TResource, TAppointment> 
		: IView<ResourceDispositionModel<TResource, TAppointment>, ResourceDispositionConfig<TAppointment>>
		where TResource : ResourceInfo
		where TAppointment : AppointmentInfo
	{
		#region properties
		/// <summary>
		/// отображаемый интервал времени
		/// </summary>
		TimeScaleType TimeScale { get; set; }
		#endregion

		#region functions

		/// <summary>
		/// Refreshes a single item by its id, using the given appointment data.
		/// </summary>
		void RefreshItem(long id, TAppointment appointment);

		#endregion
	}
}
