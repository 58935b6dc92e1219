using System;
using System.IO;
using System.Linq;
using iCal;
using Nortavex.Business.CRM.Activity;
using Nortavex.Connectivity.Calendar.Exporter;
using Nortavex.Connectivity.Calendar.Importer;
using Xunit;

namespace Nortavex.Connectivity.Calendar.Tests
{
	public class CalendarExporterTests : IDisposable
	{
		private readonly string filePath = Path.Combine(Path.GetTempPath(), "export-" + Guid.NewGuid().ToString("N") + ".ics");

		public void Dispose()
		{
			File.Delete(this.filePath);
		}

		[Fact]
		public void Export_WritesAnAppointmentThatTheImportReadsBack()
		{
			var start = new DateTime(2026, 3, 12, 9, 0, 0, DateTimeKind.Local);
			new CalendarExporter(null).Export("Review", start, start.AddMinutes(90), "Room 2", "uid-42", "REQUEST", this.filePath);

			var calendarEvent = new ICalParser().GetICalendar(this.filePath).Events.Single();
			Assert.Equal(new[] { "Review", "Room 2", "uid-42" }, new[] { calendarEvent.Summary, calendarEvent.Location, calendarEvent.UID });
			Assert.Equal(start, calendarEvent.Start.Local);
			Assert.Equal(start.AddMinutes(90), calendarEvent.End.Local);
			Assert.Equal("REQUEST", iCalendar.LoadFromFile(this.filePath).Cast<IICalendar>().Single().Method);
		}

		[Fact]
		public void PrivateAppointment_IsExportedAsABusyBlockWithoutItsDetails()
		{
			var start = new DateTime(2026, 3, 12, 9, 0, 0);
			var calendar = new iCalendar();
			new ExportPrivateAppointmentStrategy().Do(calendar, new PortalCalendarItem("Doctor", start, start.AddHours(1), "Clinic", "uid-7"));
			new iCal.Serialization.iCalendar.iCalendarSerializer().Serialize(calendar, this.filePath);

			var calendarEvent = new ICalParser().GetICalendar(this.filePath).Events.Single();
			Assert.Equal("Private", calendarEvent.Summary);
			Assert.True(string.IsNullOrEmpty(calendarEvent.Location));
			Assert.Equal("uid-7", calendarEvent.UID);
		}

		[Fact]
		public void Export_RefusesAMissingFolderOrDatesOrNoEmployeeAndTeam()
		{
			var exporter = new CalendarExporter(null);
			var day = new DateTime(2026, 3, 12);
			var missingFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "cal.ics");

			Assert.Throws<ArgumentException>(() => exporter.Export(Settings(day, day, 5), missingFolder));
			Assert.Contains("start date", Assert.Throws<ArgumentException>(() => exporter.Export(Settings(default(DateTime), day, 5), this.filePath)).Message);
			Assert.Contains("end date", Assert.Throws<ArgumentException>(() => exporter.Export(Settings(day, default(DateTime), 5), this.filePath)).Message);
			Assert.Contains("employee or team", Assert.Throws<ArgumentException>(() => exporter.Export(Settings(day, day), this.filePath)).Message);
		}

		private static CalendarExportSettings Settings(DateTime start, DateTime end, params long[] personnels)
		{
			return new CalendarExportSettings { DateStart = start, DateEnd = end, Personnels = personnels, Teams = new long[0] };
		}
	}
}
