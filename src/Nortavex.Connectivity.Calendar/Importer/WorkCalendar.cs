/*
 * Adds a holiday import action to the standard work calendar item. The user picks a file, and the
 * holiday importer, built with the holiday repository, loads it into this calendar. The resulting
 * counts are logged and shown in a localized message.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.WorkCalendars;
using Nortavex.Diagnostics.Extensions;
using System.Diagnostics;

namespace Nortavex.Connectivity.Calendar.Importer
{
	public class WorkCalendar : StandardWorkCalendar
	{
		private static readonly TraceSource Trace = new TraceSource("Connectivity.Calendar");

		public void ImportHolidays()
		{
			// Any file type may be picked; an empty result means the dialog was cancelled, and
			// nothing happens.
			var calendarFile = FileDialog.OpenFile(string.Empty, "*.*|*.*");
			if (string.IsNullOrEmpty(calendarFile))
			{
				return;
			}

			try
			{
				var importer = new WorkCalendarHolidayImporter(new WorkCalendarHolidayRepository());
				// this.ID is the work calendar that the holidays are attached to.
				var result = importer.ImportWorkCalendarException(this.ID, calendarFile);
				Trace.Information0($"{result.ImportedItems} of {result.ItemsInFile} holiday(s) are imported.");

				var successfulHolidayImportMessage = new LocalizableMessage("SuccessfulHolidayImport", "iCal file [{path}] has been processed. [{created}] holidays from [{total}] created.");
				successfulHolidayImportMessage.SetString("path", calendarFile);
				successfulHolidayImportMessage.SetInt32("created", result.ImportedItems);
				successfulHolidayImportMessage.SetInt32("total", result.ItemsInFile);
				this.MsgBox(LocalizableMessageTranslator.Translate(successfulHolidayImportMessage),
					"Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly);
			}
			catch (Exception ex)
			{
				// Parse and database errors are logged with the exception and shown as a generic
				// error message instead of being rethrown.
				TraceSourceExtensions.Error1(Trace, ex, "Failed to import holidays into work calendar.");
				this.MsgBox("ImportHolidaysError", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly);
			}
		}
	}
}
