/*
 * Imports the appointments in an iCal file into the portal database as one batch.
 * ImportAppointments checks the path, parses the file with ICalParser and hands the parsed events
 * and the stored ImportSettings to CreateStrategy. CreateStrategy queues the inserts on a DB
 * script that begins a transaction and commits when it is executed. The returned result carries
 * the count from CreateStrategy and a localized success message naming the file.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using OblaTec.BW2Browser;
using iCal;
using Nortavex.Diagnostics.Extensions;
using Nortavex;
using Nortavex.Connectivity.Calendar.Importer;

namespace Nortavex.Connectivity.Calendar.AppointmentImporter
{
	public class AppointmentImporter
	{
		static readonly TraceSource Trace = new TraceSource("Connectivity.Calendar");

		private Portal portal;
		private ImportSettings importSettings;

		public AppointmentImporter(ImportSettings importSettings, Portal portal)
		{
			this.importSettings = importSettings;
			this.portal = portal;
		}

		public AppointmentImportResult ImportAppointments(String filePath)
		{
			// Checks if filePath input is valid, file is existing and sets the Attribute in a Normal state, in case the Calendar Item is set to read-only
			if (String.IsNullOrEmpty(filePath))
			{
				throw new ArgumentException("filePath");
			}

			if (!File.Exists(filePath))
			{
				throw new ArgumentException("File " + filePath + " does not exist");
			}

			// Changes the file on disk itself, not just an in-memory copy, before it is parsed.
			System.IO.File.SetAttributes(filePath, FileAttributes.Normal);

			Trace.Information0("Calendar import started.");
			
			// Get iCalEvents from parser
			var iCalParser = new ICalParser();
			var vCalendarEvents = iCalParser.GetICalendar(filePath);
			int size;

			using (var dbScript = this.portal.CreateDBScript())
			{
				dbScript.AddBeginTransaction();
				dbScript.AddCommitAllTransactionsOnExecute();

				const String ErrorMsgFileIsEmpty = "File doesn't contain any appointments.";

				// This check runs after the transaction was added but before Execute, so throwing
				// here leaves the queued script unexecuted while the using block still disposes
				// it.
				if (vCalendarEvents.Events.Count == 0)
				{
					throw new ArgumentException(ErrorMsgFileIsEmpty);
				}

				// Create all Event-Objects in the Database
				size = new CreateStrategy(this.portal).Do(dbScript, vCalendarEvents.Events, this.importSettings);
				// Runs every queued insert at once. If Do threw earlier, this line is never
				// reached and nothing from the file is executed.
				dbScript.Execute();
			}

			var successMessage = new LocalizableMessage("SuccessfulAppointmentImport", "iCal file [{path}] has been processed. [{imported}] appointments imported into calendar.");
			successMessage.SetString("path", filePath);
			successMessage.SetInt32("imported", size);

			Trace.Information0("Calendar import finished.");

			return new AppointmentImportResult(size, successMessage);
		}

	}
}
