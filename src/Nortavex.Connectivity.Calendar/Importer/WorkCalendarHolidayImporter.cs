/*
 * Imports holidays from an iCal file into one work calendar. Each parsed event gets a strategy:
 * create when the repository finds no holiday on that date, otherwise ignore. All creations are
 * queued in one DB script that runs inside a transaction at the end.
 */
using OblaTec.BW2Browser;
using Nortavex.Diagnostics.Extensions;
using System.Diagnostics;
using System.Linq;
using iCal;

namespace Nortavex.Connectivity.Calendar.Importer
{
	public class WorkCalendarHolidayImporter : IWorkCalendarExceptionImporter
	{
		private readonly IWorkCalendarHolidayRepository workCalendarRepository;

		public WorkCalendarHolidayImporter(IWorkCalendarHolidayRepository workCalendarRepository)
		{
			this.workCalendarRepository = workCalendarRepository;
		}

		private static readonly TraceSource Trace = new TraceSource("Connectivity.Calendar");

		private Portal Portal
		{
			get { return Portal.CurrentInstance; }
		}

		public ImportResult ImportWorkCalendarException(long workCalendarId, string filePath)
		{
			var iCalParser = new ICalParser();
			var calendar = iCalParser.GetICalendar(filePath);
			var importedItems = 0;
			Trace.Information0("Import of holidays starts.");

			using (var dbs = Portal.CreateDBScript())
			{
				// The begin and commit-on-execute entries wrap every queued insert, so the
				// holidays are written together when Execute runs.
				dbs.AddBeginTransaction();
				dbs.AddCommitAllTransactionsOnExecute();

				foreach (var calendarEvent in calendar.Events)
				{
					var status = SelectStrategy(workCalendarId, calendarEvent).Do(dbs, calendarEvent, workCalendarId);

					if (status != ImportStatus.Ignored)
					{
						importedItems++;
					}
				}

				// Reached only after every event is handled; an exception inside the loop leaves
				// the script unexecuted.
				dbs.Execute();
			}

			Trace.Information0("Import of holidays is finished.");
			// The total is the parsed, de-duplicated event count: 10 events with 3 dates already
			// present give 7 of 10.
			return new ImportResult(importedItems, calendar.Events.Count);
		}

		private IStrategy SelectStrategy(long calendarId, IEvent holiday)
		{
			// Only the date is compared, so an existing holiday on that day blocks the event
			// whatever its name.
			if (workCalendarRepository.GetHolidayId(calendarId, holiday.Start.Date) == 0)
			{
				return new CreateStrategy();
			}
			else
			{
				return new EmptyStrategy();
			}
		}
	}
}
