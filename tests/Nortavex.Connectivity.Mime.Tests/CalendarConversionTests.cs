/*
 * Tests CalendarConverter on CalendarEmail items: ConvertToString writes an item as iCalendar
 * text, and ReadFromString fills another item from such text. Items are built with
 * MailConversionTests.Item over the CalendarFields property names. xUnit creates a new instance
 * for each test, so the constructor starts a LoggedInPortal session before every test.
 */
using System;
using Nortavex.Business.CRM.Activity;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.Connectivity.Mime.iCal;
using Xunit;

namespace Nortavex.Connectivity.Mime.Tests
{
	/// <summary>Meeting invitations (calendar e-mails) written as iCalendar and read back.</summary>
	public class CalendarConversionTests
	{
		/// <summary>
		/// These are the property names each test item gets, covering the calendar fields and the
		/// activity fields whose From and To addresses appear in the text.
		/// </summary>
		private static readonly string[] CalendarFields =
		{
			"CalendarMail_DtStart", "CalendarMail_DtEnd", "CalendarMail_Method", "CalendarMail_IsAllDay", "CalendarMail_Status",
			"CalendarMail_Location", "CalendarMail_Summary", "CalendarMail_Organizer", "CalendarMail_PartStat", "CalendarMail_Role",
			"CalendarMail_UID", "CalendarMail_RecurrenceId", "CalendarMail_RecurrencePattern_Dimension_ID", "Activity_Subject",
			"Activity_From", "Activity_To", "Activity_Remarks", "Activity_Priority_Dimension_ID", "Activity_AssignedTo_Personnel_ID",
		};

		public CalendarConversionTests()
		{
			LoggedInPortal.Begin();
		}

		/// <summary>
		/// Fills in a request invitation whose From and To addresses are written as mailto entries,
		/// which the first test checks.
		/// </summary>
		private static CalendarEmail Invitation(DateTime start, DateTime end, bool allDay)
		{
			var email = MailConversionTests.Item<CalendarEmail>(CalendarFields);
			email.Properties["CalendarMail_Method"].Value = "request";
			email.Properties["CalendarMail_DtStart"].Value = start;
			email.Properties["CalendarMail_DtEnd"].Value = end;
			email.Properties["CalendarMail_IsAllDay"].Value = allDay;
			email.Properties["CalendarMail_Location"].Value = "Room 4";
			email.Properties["CalendarMail_Summary"].Value = "Budget review";
			email.Properties["CalendarMail_Organizer"].Value = "Anna Meier";
			email.Properties["CalendarMail_PartStat"].Value = "needs-action";
			email.Properties["CalendarMail_Role"].Value = "REQ-PARTICIPANT";
			email.Properties["CalendarMail_UID"].Value = "uid-4711@example.org";
			email.Properties["Activity_From"].Value = "anna@example.org";
			email.Properties["Activity_To"].Value = "bob@example.org";
			return email;
		}

		[Fact]
		public void MeetingInvitationIsWrittenAndReadBack()
		{
			var start = new DateTime(2026, 12, 15, 10, 0, 0);
			var text = new CalendarConverter().ConvertToString(Invitation(start, start.AddHours(1.5), false));

			Assert.Contains("METHOD:REQUEST", text);
			Assert.Contains("UID:uid-4711@example.org", text);
			// A timed start is written in UTC with a Z suffix, so the expected text converts the
			// local start first, and reading the text back gives the local time again.
			Assert.Contains("DTSTART:" + start.ToUniversalTime().ToString("yyyyMMdd'T'HHmmss'Z'"), text);
			Assert.Contains("mailto:anna@example.org", text, StringComparison.OrdinalIgnoreCase);
			Assert.Contains("mailto:bob@example.org", text, StringComparison.OrdinalIgnoreCase);

			var read = MailConversionTests.Item<CalendarEmail>(CalendarFields);
			new CalendarConverter().ReadFromString(read, text);
			// The method and the participation status come back in upper case, even though they
			// were set in lower case.
			Assert.Equal("REQUEST", read.Properties["CalendarMail_Method"].ValueAsString);
			Assert.Equal("Budget review", read.Properties["CalendarMail_Summary"].ValueAsString);
			Assert.Equal("Room 4", read.Properties["CalendarMail_Location"].ValueAsString);
			Assert.Equal("Anna Meier", read.Properties["CalendarMail_Organizer"].ValueAsString);
			Assert.Equal("NEEDS-ACTION", read.Properties["CalendarMail_PartStat"].ValueAsString);
			Assert.Equal("uid-4711@example.org", read.ICalUid);
			Assert.Equal(start, read.Properties["CalendarMail_DtStart"].ValueAsDateTime);
			Assert.Equal(start.AddHours(1.5), read.Properties["CalendarMail_DtEnd"].ValueAsDateTime);
			Assert.False(read.Properties["CalendarMail_IsAllDay"].ValueAsBoolean);
		}

		/// <summary>A one-day event: the CRM ends it on its day, iCalendar at the next day's start.</summary>
		[Fact]
		public void AllDayEventKeepsItsDays()
		{
			var day = new DateTime(2026, 12, 15);
			// Start and end are the same day, and the written DTEND is the following day. Reading
			// the text back yields that same day for both start and end.
			var text = new CalendarConverter().ConvertToString(Invitation(day, day, true));

			Assert.Contains("DTSTART;VALUE=DATE:20261215", text);
			Assert.Contains("DTEND;VALUE=DATE:20261216", text);

			var read = MailConversionTests.Item<CalendarEmail>(CalendarFields);
			new CalendarConverter().ReadFromString(read, text);
			Assert.True(read.Properties["CalendarMail_IsAllDay"].ValueAsBoolean);
			Assert.Equal(day, read.Properties["CalendarMail_DtStart"].ValueAsDateTime);
			Assert.Equal(day, read.Properties["CalendarMail_DtEnd"].ValueAsDateTime);
		}

		/// <summary>No event: nothing is read; an event without METHOD is refused.</summary>
		[Fact]
		public void CalendarWithoutEventOrMethod()
		{
			var email = MailConversionTests.Item<CalendarEmail>(CalendarFields);
			// A calendar with a METHOD line but no VEVENT leaves the item unchanged, so the method
			// stays empty.
			new CalendarConverter().ReadFromString(email, "BEGIN:VCALENDAR\r\nVERSION:2.0\r\nMETHOD:REQUEST\r\nEND:VCALENDAR\r\n");
			Assert.True(email.Properties["CalendarMail_Method"].IsEmpty);

			var noMethod = "BEGIN:VCALENDAR\r\nVERSION:2.0\r\nBEGIN:VEVENT\r\nUID:x1\r\nDTSTART:20261215T090000Z\r\nSUMMARY:S\r\nEND:VEVENT\r\nEND:VCALENDAR\r\n";
			// This text has an event but no METHOD line, and ReadFromString refuses it with a
			// ConversionException.
			Assert.Throws<ConversionException>(() => new CalendarConverter().ReadFromString(email, noMethod));
		}
	}
}
