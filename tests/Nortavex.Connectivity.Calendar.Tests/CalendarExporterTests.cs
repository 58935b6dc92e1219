/*
 * Tests the calendar export by writing .ics files and reading them back with ICalParser or the
 * iCal library. Each test instance writes to its own temp file, which Dispose deletes afterwards.
 * The all-day test runs a fake client login. It imports a file with AppointmentImporter and takes
 * the SQL INSERT that the import issued. It then gives the column values of that INSERT back as
 * the rows of the export's query, so the exporter reads what the import stored. The last test
 * checks how the export refuses bad settings.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Nortavex;
using iCal;
using Nortavex.Business.CRM.Activity;
using Nortavex.Connectivity.Calendar.Exporter;
using Nortavex.Connectivity.Calendar.Importer;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Xunit;

namespace Nortavex.Connectivity.Calendar.Tests
{
	public class CalendarExporterTests : IDisposable
	{
		/// <summary>
		/// A new GUID per instance keeps tests from sharing a file. xUnit builds one instance per
		/// test and disposes it afterwards.
		/// </summary>
		private readonly string filePath = Path.Combine(Path.GetTempPath(), "export-" + Guid.NewGuid().ToString("N") + ".ics");

		public void Dispose()
		{
			File.Delete(this.filePath);
		}

		[Fact]
		public void Export_WritesAnAppointmentThatTheImportReadsBack()
		{
			// The Kind is Local because the parsed event is compared through its Local time.
			var start = new DateTime(2026, 3, 12, 9, 0, 0, DateTimeKind.Local);
			// No repository is given, because this overload receives the appointment's data
			// directly.
			new CalendarExporter(null).Export("Review", start, start.AddMinutes(90), "Room 2", "uid-42", "REQUEST", this.filePath);

			var calendarEvent = new ICalParser().GetICalendar(this.filePath).Events.Single();
			Assert.Equal(new[] { "Review", "Room 2", "uid-42" }, new[] { calendarEvent.Summary, calendarEvent.Location, calendarEvent.UID });
			Assert.Equal(start, calendarEvent.Start.Local);
			Assert.Equal(start.AddMinutes(90), calendarEvent.End.Local);
			// The METHOD property is read through the iCal library, since the check uses the
			// Method of the loaded calendar.
			Assert.Equal("REQUEST", iCalendar.LoadFromFile(this.filePath).Cast<IICalendar>().Single().Method);
		}

		[Fact]
		public void PrivateAppointment_IsExportedAsABusyBlockWithoutItsDetails()
		{
			var start = new DateTime(2026, 3, 12, 9, 0, 0);
			var calendar = new iCalendar();
			// The strategy adds the event to an in-memory calendar, and the library's serializer
			// then writes that calendar to the file.
			new ExportPrivateAppointmentStrategy().Do(calendar, new PortalCalendarItem("Doctor", start, start.AddHours(1), "Clinic", "uid-7"));
			new iCal.Serialization.iCalendar.iCalendarSerializer().Serialize(calendar, this.filePath);

			var calendarEvent = new ICalParser().GetICalendar(this.filePath).Events.Single();
			Assert.Equal("Private", calendarEvent.Summary);
			Assert.True(string.IsNullOrEmpty(calendarEvent.Location));
			// Only the summary and location are hidden, and the UID stays the same.
			Assert.Equal("uid-7", calendarEvent.UID);
		}

		/// <summary>
		/// An .ics file imported behind the login as the import wizard does (AppointmentImporter), then the
		/// team's calendar exported as the export wizard does (one file for team 8), from what the import wrote.
		/// </summary>
		[Fact]
		public void ImportedAllDayAppointment_IsExportedAllDayWithItsPlainRemarks()
		{
			// These are the appointment columns of terpActivities that the business object is
			// given.
			var fields = new[] { "Activity_ID", "Activity_BOID", "Activity_Subject", "Activity_DateStart", "Activity_DateEnd", "Activity_Location", "Activity_Remarks",
				"Activity_Account_ID", "Activity_AccountContact_ID", "Activity_PersonnelContact_ID", "Activity_Project_ID", "Activity_ProjectTask_ID",
				"Activity_AssignedTo_Team_ID", "Activity_AssignedTo_Personnel_ID", "Activity_Private_Dimension_ID" };
			var portal = ClientStart.Run(new[] { "tbw2Items.Item_ID", "tbw2Items.Item_BOID", "tbw2Items.Item_Guid", "terpTeams.Team_ID", "terpTeams.Team_BOID", "terpTeams.Team_Name" }.Concat(fields.Select(f => "terpActivities." + f)).ToArray(),
				OblaTec.BW2Global.LicenseState.Unknown, typeof(OblaTec.BW2Browser.BusinessObjects.BusinessItem), typeof(Nortavex.BW2Client.Extensions.Services.BusinessItemTextService),
				typeof(Nortavex.Business.CurrencyCalculator), typeof(OblaTec.BusinessSuite.Accounts.Account), typeof(Nortavex.Business.Taxes.TaxCalculator), typeof(CalendarExporter));
			// Each column's SQL type comes from its name: "_ID" endings become bigint, "BOID"
			// endings become int, names containing "Date" become datetime, and the rest become
			// nvarchar. For example, Activity_BOID becomes int and Activity_DateStart becomes
			// datetime.
			ClientStart.BusinessObject(98L, Nortavex.Business.Constants.Activities.Objects.Appointment.Guid, "", "terpActivities",
				fields.Select(f => (f, f.EndsWith("_ID") ? "bigint" : f.EndsWith("BOID") ? "int" : f.Contains("Date") ? "datetime" : "nvarchar", false)).ToArray());
			// Team 8 in the login's item cache, as the cache download gives it.
			ClientStart.BusinessObject(99L, Nortavex.Business.Constants.Organization.Objects.Team.Guid, "", "terpTeams", ("Team_ID", "bigint", false), ("Team_BOID", "int", false), ("Team_Name", "nvarchar", false));
			// The row for team 8 is named Sales and is returned to a team query, which UpdateCache
			// then loads for business object 99.
			LoggedInPortal.Rows("FROM terpTeams", "Team_ID, Team_Name", 8L, "Sales");
			portal.UpdateCache(new[] { 99L }, "", null, -1, 1);
			// The file holds one all-day event with a description, and this becomes the
			// appointment's remarks.
			File.WriteAllText(this.filePath, "BEGIN:VCALENDAR\r\nVERSION:2.0\r\nPRODID:-//test//EN\r\nBEGIN:VEVENT\r\nUID:day-1\r\n" +
				"DTSTART;VALUE=DATE:20260302\r\nDTEND;VALUE=DATE:20260303\r\nSUMMARY:Holiday\r\nDESCRIPTION:Office closed\r\nEND:VEVENT\r\nEND:VCALENDAR\r\n");
			var none = new long[0];
			// The import is set up for team 8 with public security, and every optional list is
			// left empty.
			new AppointmentImporter.AppointmentImporter(new AppointmentImporter.ImportSettings { ResponsibleTeam = 8, Security = Nortavex.Business.Constants.Common.Dimensions.SecurityPublic.Id,
				Tags = none, AdditionalRelations = none, AdditionalParticipants = none, ExternalParticipants = none, Ressources = none }, portal).ImportAppointments(this.filePath);

			// The database gives the export's query the appointment as the import's INSERT wrote it.
			var insert = Regex.Match(LoggedInPortal.Statements.Single(s => s.StartsWith("SQL INSERT INTO terpActivities (")), @"\( (.+) \) VALUES \((.+) \)(.*)$");
			// The INSERT's groups hold the column list, the value list and the trailing
			// parameters. This step maps each "@n" parameter to its value with the quotes removed.
			var args = Regex.Matches(insert.Groups[3].Value, @"@(\d+)=('([^']*)'|\S+)").Cast<Match>().ToDictionary(a => "@" + a.Groups[1].Value, a => a.Groups[2].Value.Trim('\''));
			// Each column is paired in order with its value token. A token starting with "@" is
			// replaced by its parameter value. Other tokens lose their braces, "ts " prefix and
			// quotes, so a timestamp literal becomes text that DateTime.Parse can read.
			var written = insert.Groups[1].Value.Split(new[] { ", " }, StringSplitOptions.None).Zip(Regex.Matches(insert.Groups[2].Value, @"\[\{[^}]*\}\]|\{ts '[^']*'\}|'[^']*'|[^, ]+").Cast<Match>(),
				(column, value) => new { column, value = value.Value.StartsWith("@") ? args[value.Value] : value.Value.Trim('{', '}').Replace("ts ", "").Trim('\'') }).ToDictionary(x => x.column, x => x.value);
			// The stored remarks are Base64 of UTF-16 text with a leading byte order mark. They
			// are decoded back to plain text before being handed to the export.
			LoggedInPortal.Rows("LEFT JOIN twofCalendarActivities", "Activity_ID, Activity_Subject, Activity_DateStart, Activity_DateEnd, Activity_Location, Activity_Remarks, Activity_Private_Dimension_ID, " +
				"Activity_Priority_Dimension_ID, Activity_DateReminder, Activity_AssignedTo_Personnel_ID, Activity_AssignedTo_Team_ID, Activity_Master_Activity_ID, CalendarActivity_CalendarUID, VisibleActivity_ID",
				4L, written["Activity_Subject"], DateTime.Parse(written["Activity_DateStart"]), DateTime.Parse(written["Activity_DateEnd"]), "",
				Encoding.Unicode.GetString(Convert.FromBase64String(written["Activity_Remarks"])).TrimStart('\uFEFF'), long.Parse(written["Activity_Private_Dimension_ID"]), 0L, DateTime.MinValue,
				0L, long.Parse(written["Activity_AssignedTo_Team_ID"]), 0L, "", 4L);
			// The export writes into a folder of its own because the file name it writes is
			// derived from the team, not taken from the given path.
			var folder = Path.Combine(Path.GetTempPath(), "export-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(folder);

			// The exporter comes from the container, so it loads the appointment through the query
			// that the rows above answer.
			ContainerFactory.GetItem<ICalendarExporter>().Export(new CalendarExportSettings { DateStart = new DateTime(2026, 3, 1), DateEnd = new DateTime(2026, 3, 31),
				Personnels = none, Teams = new[] { 8L } }, Path.Combine(folder, "calendar.ics"));

			var exported = Directory.GetFiles(folder).Single();
			// The all-day start must still be written as a DATE value.
			Assert.Contains("DTSTART;VALUE=DATE:20260302", File.ReadAllText(exported));
			Assert.Equal("Office closed", new ICalParser().GetICalendar(exported).Events.Single().Description);
		}

		[Fact]
		public void Export_RefusesAMissingFolderOrDatesOrNoEmployeeAndTeam()
		{
			var exporter = new CalendarExporter(null);
			var day = new DateTime(2026, 3, 12);
			var missingFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "cal.ics");

			// The folder part of this path is a new GUID that is never created.
			Assert.Throws<ArgumentException>(() => exporter.Export(Settings(day, day, 5), missingFolder));
			Assert.Contains("start date", Assert.Throws<ArgumentException>(() => exporter.Export(Settings(default(DateTime), day, 5), this.filePath)).Message);
			Assert.Contains("end date", Assert.Throws<ArgumentException>(() => exporter.Export(Settings(day, default(DateTime), 5), this.filePath)).Message);
			// Settings with no employees and no teams are refused.
			Assert.Contains("employee or team", Assert.Throws<ArgumentException>(() => exporter.Export(Settings(day, day), this.filePath)).Message);
		}

		private static CalendarExportSettings Settings(DateTime start, DateTime end, params long[] personnels)
		{
			// Teams is always empty here, so the employee list alone decides whether the settings
			// name anyone.
			return new CalendarExportSettings { DateStart = start, DateEnd = end, Personnels = personnels, Teams = new long[0] };
		}
	}
}
