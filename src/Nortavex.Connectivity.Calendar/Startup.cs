/*
 * Registers the calendar repository and exporter with the container, so ExportWizard's
 * ContainerFactory.GetItem<ICalendarExporter>() call receives a CalendarExporter.
 */
using Nortavex.Connectivity.Calendar.Exporter;
using Nortavex.Business.CRM.Activity;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Connectivity.Calendar
{
	public class Startup : IStartup
	{
		/// <summary>
		/// Nothing is held that needs releasing.
		/// </summary>
		public void Dispose()
		{
		}

		public void Init()
		{
			ContainerFactory.Register<CalendarRepository, ICalendarRepository>();
			ContainerFactory.Register<CalendarExporter, ICalendarExporter>();
		}
	}
}
