using System;
using System.IO;
using System.Linq;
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
		public void ImportedAllDayAppointment_IsExportedAllDayWithItsPlainRemarks()
		{
			File.WriteAllText(this.filePath, "BEGIN:VCALENDAR\r\nVERSION:2.0\r\nPRODID:-//test//EN\r\nBEGIN:VEVENT\r\nUID:day-1\r\n" +
				"DTSTART;VALUE=DATE:20260302\r\nDTEND;VALUE=DATE:20260303\r\nSUMMARY:Holiday\r\nDESCRIPTION:Office closed\r\nEND:VEVENT\r\nEND:VCALENDAR\r\n");
			var imported = new ICalParser().GetICalendar(this.filePath).Events.Single();
			// The appointment as the import stores it (CreateStrategy): the plain description as its
			// remarks, a one-day event from midnight to the same midnight; as the export's query reads it.
			LoggedInPortal.Begin();
			var id = 700L;
			foreach (var known in new[] { Nortavex.Business.Constants.Common.Dimensions.SecurityPublic, Nortavex.Business.Constants.Common.Dimensions.SecurityPrivate,
				Nortavex.Business.Constants.Common.Dimensions.PriorityHigh, Nortavex.Business.Constants.Common.Dimensions.PriorityVeryHigh, Nortavex.Business.Constants.Activities.Objects.AppointmentResource })
				LoggedInPortal.Known(known.Guid, id++);
			var row = new OblaTec.BW2Browser.Tools.Table();
			foreach (var column in new[] { "Activity_ID", "Activity_Subject", "Activity_DateStart", "Activity_DateEnd", "Activity_Location", "Activity_Remarks",
				"Activity_Private_Dimension_ID", "Activity_Priority_Dimension_ID", "Activity_DateReminder", "VisibleActivity_ID",
				"Activity_AssignedTo_Personnel_ID", "Activity_AssignedTo_Team_ID", "CalendarActivity_CalendarUID" })
				row.Columns.Add(column, column.EndsWith("ID") ? OblaTec.BW2Global.DataTypeEnum.tLong : column.Contains("Date") ? OblaTec.BW2Global.DataTypeEnum.tDate : OblaTec.BW2Global.DataTypeEnum.tString);
			row.Rows.Add(1);
			foreach (var value in new object[] { "Activity_ID", 4L, "Activity_Subject", imported.Summary, "Activity_DateStart", imported.Start.Local, "Activity_DateEnd", imported.End.Local.AddDays(-1),
				"Activity_Location", "", "Activity_Remarks", imported.Description, "Activity_Private_Dimension_ID", 700L, "Activity_DateReminder", DateTime.MinValue, "VisibleActivity_ID", 4L, "CalendarActivity_CalendarUID", imported.UID }
				.Select((v, i) => new { v, i }).GroupBy(x => x.i / 2, x => x.v))
				row.SetValue(0, (string)value.First(), value.Last());
			var calendar = new iCalendar();

			new ExportAppointmentStrategy().Do(calendar, new PortalCalendarItem(row, 0));
			new iCal.Serialization.iCalendar.iCalendarSerializer().Serialize(calendar, this.filePath);

			var exported = File.ReadAllText(this.filePath);
			Assert.Contains("DTSTART;VALUE=DATE:20260302", exported);
			Assert.Equal("Office closed", new ICalParser().GetICalendar(this.filePath).Events.Single().Description);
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
