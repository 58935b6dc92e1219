/*
 * Tests ICalParser by writing .ics text to a temp file and reading it back. Each instance has its
 * own file, which Dispose deletes.
 */
using System;
using System.IO;
using System.Linq;
using Nortavex.Connectivity.Calendar.Importer;
using Xunit;

namespace Nortavex.Connectivity.Calendar.Tests
{
	public class ICalParserTests : IDisposable
	{
		private readonly string filePath = Path.Combine(Path.GetTempPath(), "holidays-" + Guid.NewGuid().ToString("N") + ".ics");

		public void Dispose()
		{
			File.Delete(this.filePath);
		}

		private static string Calendar(params string[] events)
		{
			// Lines end in CRLF as iCalendar requires, and several events can be joined into one
			// calendar.
			return "BEGIN:VCALENDAR\r\nVERSION:2.0\r\nPRODID:-//Test//Holidays//EN\r\n"
				+ string.Concat(events)
				+ "END:VCALENDAR\r\n";
		}

		private static string Holiday(string uid, string summary, string date)
		{
			// The start is given as a DATE value with no time, so each holiday is an all-day
			// event.
			return "BEGIN:VEVENT\r\nUID:" + uid + "\r\nDTSTAMP:20240101T000000Z\r\nSUMMARY:" + summary
				+ "\r\nDTSTART;VALUE=DATE:" + date + "\r\nEND:VEVENT\r\n";
		}

		[Fact]
		public void GetICalendar_MergesAllCalendarsOfTheFileAndDropsRepeatsOfSummaryAndDate()
		{
			// The file has two calendars. Event 3 repeats event 1's summary and day in the same
			// calendar, and event 5 repeats event 2's in the other calendar, so both are dropped.
			// Event 4 keeps its summary on another day and event 6 shares a day under another
			// summary, so both are kept in the order read.
			File.WriteAllText(this.filePath,
				Calendar(
					Holiday("1", "New Year", "20250101"),
					Holiday("2", "Labour Day", "20250501"),
					Holiday("3", "New Year", "20250101"))
				+ Calendar(
					Holiday("4", "New Year", "20260101"),
					Holiday("5", "Labour Day", "20250501"),
					Holiday("6", "Bank Holiday", "20250501")));

			var calendar = new ICalParser().GetICalendar(this.filePath);

			var holidays = calendar.Events.Select(x => x.Summary + " " + x.Start.Date.ToString("yyyy-MM-dd")).ToList();
			Assert.Equal(new[] { "New Year 2025-01-01", "Labour Day 2025-05-01", "New Year 2026-01-01", "Bank Holiday 2025-05-01" }, holidays);
		}

		[Fact]
		public void GetICalendar_ReadsTimedEventsInLocalTime()
		{
			// The times carry a Z and are UTC, and the event lasts ninety minutes.
			File.WriteAllText(this.filePath, Calendar(
				"BEGIN:VEVENT\r\nUID:7\r\nDTSTAMP:20240101T000000Z\r\nSUMMARY:Review\r\nLOCATION:Room 2\r\nPRIORITY:3\r\n"
				+ "DTSTART:20250312T080000Z\r\nDTEND:20250312T093000Z\r\nEND:VEVENT\r\n"));

			var calendarEvent = new ICalParser().GetICalendar(this.filePath).Events.Single();

			Assert.Equal("Room 2", calendarEvent.Location);
			Assert.Equal(3, calendarEvent.Priority);
			Assert.Equal(new DateTime(2025, 3, 12, 8, 0, 0, DateTimeKind.Utc).ToLocalTime(), calendarEvent.Start.Local);
			Assert.Equal(TimeSpan.FromMinutes(90), calendarEvent.End.Local - calendarEvent.Start.Local);
		}
	}
}
