/*
 * Read-only result of an appointment import that pairs the number of created appointments with a
 * localizable summary message for display.
 */
using Nortavex;

namespace Nortavex.Connectivity.Calendar.AppointmentImporter
{
	public class AppointmentImportResult
	{
		public AppointmentImportResult(int numberOfAppointments, LocalizableMessage summary)
		{
			this.NumberOfAppointments = numberOfAppointments;
			this.Summary = summary;
		}

		public int NumberOfAppointments { get; private set; }

		public LocalizableMessage Summary { get; private set; }
	}
}
