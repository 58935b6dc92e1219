/*
 * Tests for the extension methods that convert entities between the web-service model (alias Ws)
 * and the mobile model in both directions. Dates become Unix seconds on the mobile side,
 * referenced objects become id/name pairs, and minute counts are scaled by UnixTicksInMinutes.
 * Several tests pin the edge cases: missing dates, zero ids and absent references.
 */
using System;
using System.Linq;
using Nortavex.Mobile.Entities;
using Xunit;
using Ws = Nortavex.WS.Entities;

namespace Nortavex.Mobile.Tests
{
  public class EntityConversionExtensionsTests
  {
    /// <summary>
    /// Carries 700 ms so that the tests show fractions being dropped; UtcUnix is its whole seconds
    /// since 1970-01-01 UTC: 1577836800 for 2020-01-01, plus 86400 + 10800 + 240 + 5 = 1577934245.
    /// </summary>
    private static readonly DateTime Utc = new DateTime(2020, 1, 2, 3, 4, 5, 700, DateTimeKind.Utc);
    private const long UtcUnix = 1577934245;

    [Fact]
    public void UnixTime_DropsFractionsAndUsesZeroForNoDate()
    {
      Assert.Equal(UtcUnix, EntityConversionExtensions.ConvertToUnixTime(Utc));
      Assert.Equal(new DateTime(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc), EntityConversionExtensions.ConvertFromUnixTime(UtcUnix).ToUniversalTime());
      // The converted-back value is Local, so comparisons against UTC values first call
      // ToUniversalTime.
      Assert.Equal(DateTimeKind.Local, EntityConversionExtensions.ConvertFromUnixTime(UtcUnix).Kind);

      // A date before the epoch and DateTime.MinValue both map to 0, and 0 maps back to MinValue
      // rather than to 1970, so 0 means "no date" in both directions.
      Assert.Equal(0, EntityConversionExtensions.ConvertToUnixTime(new DateTime(1969, 12, 31, 0, 0, 0, DateTimeKind.Utc)));
      Assert.Equal(0, EntityConversionExtensions.ConvertToUnixTime(DateTime.MinValue));
      Assert.Equal(DateTime.MinValue, EntityConversionExtensions.ConvertFromUnixTime(0));
    }

    [Fact]
    public void Appointment_ToMobile_ScalesMinutesJoinsProjectAndSkipsMissingReferences()
    {
      // end is null, appointmentType is 1 rather than Default, and address is not set, which
      // exercises the to = 0, recurrence and missing-reference paths.
      var ws = new Ws.Appointment
      {
        id = 7, modified = 9, subject = "Besprechung", start = Utc, end = null,
        appointmentType = (Ws.AppointmentType)1,
        project = new Ws.TitleListItem(3, "P-100", "Umbau"),
        sensitivity = new Ws.TitleListItem(4, "priv", "Privat"),
        preprocessingMinutes = 15, showAs = AppointmentShowAsType.Free,
        extProperties = new Ws.ExtendedProperties { { "room", "1" } }
      };

      var m = ws.ConvertToMobileEntity();

      Assert.Equal(7, m.id);
      Assert.Equal(UtcUnix, m.from);
      Assert.Equal(0, m.to);
      Assert.True(m.reoccurrance);
      // The project appears as its code and name joined by "  -  " (two spaces either side).
      Assert.Equal("P-100  -  Umbau", m.projectName);
      // The sensitivity reference becomes privateId and privateName, the name being the item's
      // third constructor argument.
      Assert.Equal(4, m.privateId);
      Assert.Equal("Privat", m.privateName);
      // Minutes are multiplied by UnixTicksInMinutes, so 15 minutes arrive as 15 of those units;
      // unset postprocessing stays 0.
      Assert.Equal(15 * EntityConversionExtensions.UnixTicksInMinutes, m.preprocessing);
      Assert.Equal(0, m.postprocessing);
      Assert.Equal(AppointmentShowAsType.Free, m.showAs);
      Assert.Equal(0, m.addressId);
      Assert.Null(m.addressName);
      // Extended properties are passed by reference, not copied.
      Assert.Same(ws.extProperties, m.extProperties);

      // Only a type other than Default counts as a recurrence.
      ws.appointmentType = Ws.AppointmentType.Default;
      Assert.False(ws.ConvertToMobileEntity().reoccurrance);
    }

    [Fact]
    public void Appointment_ToWS_TruncatesMinutesAndLeavesZeroIdsWithoutReference()
    {
      // preprocessing is not a whole number of UnixTicksInMinutes; expecting 15 minutes shows the
      // division drops the remainder.
      var m = new Appointment
      {
        id = 7, from = UtcUnix, to = 0, notification = 0, addressId = 5, addressName = "Beispiel AG", addressSubName = "Zürich",
        preprocessing = 9500000, showAs = AppointmentShowAsType.Busy
      };

      var ws = m.ConvertToWSEntity();

      Assert.Equal(new DateTime(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc), ws.start.Value.ToUniversalTime());
      // For an appointment, to = 0 and notification = 0 both give DateTime.MinValue rather than
      // null.
      Assert.Equal(DateTime.MinValue, ws.end);
      Assert.Equal(DateTime.MinValue, ws.reminderDue);
      // A non-zero addressId builds an address reference from the id, name and subName fields;
      // contact, project and employee ids are zero, so those references stay null.
      Assert.Equal(5, ws.address.id);
      Assert.Equal("Beispiel AG", ws.address.name);
      Assert.Equal("Zürich", ws.address.subName);
      Assert.Null(ws.contact);
      Assert.Null(ws.project);
      Assert.Null(ws.employee);
      Assert.Equal(15, ws.preprocessingMinutes);
      Assert.Equal(0, ws.postprocessingMinutes);
      Assert.Equal(AppointmentShowAsType.Busy, ws.showAs);
    }

    [Fact]
    public void Reminder_TaskNeedsPositiveNotification_TelephoneCallAnyNonZero()
    {
      // A task sets a reminder only for a positive notification; a telephone call sets one for any
      // non-zero value, negative included.
      Assert.Null(new Task { notification = -5 }.ConvertToWSEntity().reminderDue);
      Assert.NotNull(new Task { notification = UtcUnix }.ConvertToWSEntity().reminderDue);

      Assert.NotNull(new TelephoneCall { notification = -5 }.ConvertToWSEntity().reminderDue);
      Assert.Null(new TelephoneCall { notification = 0 }.ConvertToWSEntity().reminderDue);

      // The call's start becomes its Unix date, the employee becomes the responsible person (id
      // and second constructor argument), and no reminder gives notification 0.
      var call = new Ws.TelephoneCall { id = 2, phone = "044", start = Utc, employee = new Ws.TitleListItem(8, "Meier", "Hans Meier") }.ConvertToMobileEntity();
      Assert.Equal(UtcUnix, call.date);
      Assert.Equal(8, call.responsibleId);
      Assert.Equal("Meier", call.responsibleName);
      Assert.Equal(0, call.notification);
    }

    [Fact]
    public void Address_RelatedIdsTravelToMobileOnlyWithTheirObject()
    {
      // CountryId is set while the country object is null; the mobile ids are taken from the
      // related objects, so the country comes out as 0 and null.
      var ws = new Ws.Address
      {
        id = 1, name = "Beispiel AG", CountryId = 5, country = null,
        CustomerStatusId = 6, customerStatus = new Ws.TitleListItem(6, "A", "Kunde")
      };

      var m = ws.ConvertToMobileEntity();
      Assert.Equal(0, m.countryId);
      Assert.Null(m.countryName);
      Assert.Equal(6, m.custStatId);
      Assert.Equal("Kunde", m.custStatName);

      // In the other direction the scalar ids are copied but no country object is created.
      var back = new Address { id = 1, countryId = 5, custStatId = 6, suppStatId = 0 }.ConvertToWSEntity();
      Assert.Equal(5, back.CountryId);
      Assert.Equal(6, back.CustomerStatusId);
      Assert.Null(back.country);
    }

    [Fact]
    public void Contact_ToWS_AlwaysCreatesAddressAndCountryReferences()
    {
      // For a contact, address and country references are created even for zero ids, while a null
      // birthday stays null.
      var ws = new Contact { id = 3, lastName = "Muster", addressId = 0, countryId = 0, birthday = null }.ConvertToWSEntity();
      Assert.NotNull(ws.address);
      Assert.Equal(0, ws.address.id);
      Assert.NotNull(ws.country);
      Assert.Null(ws.birthday);

      // The picture id and the country's third constructor argument are taken over; a missing
      // address gives addressId 0.
      var m = new Ws.Contact { id = 3, picture = new Ws.TitleListItem(44), country = new Ws.TitleListItem(5, "CH", "Schweiz") }.ConvertToMobileEntity();
      Assert.Equal(44, m.pictureId);
      Assert.Equal("Schweiz", m.countryName);
      Assert.Equal(0, m.addressId);
    }

    [Fact]
    public void SalesDocument_MinValueDateCountsAsNoneAndDatesBecomeLocal()
    {
      // A MinValue date counts as no date and becomes null.
      var m = new Ws.SalesDocument
      {
        id = 1, number = 1001, date = DateTime.MinValue, yourDate = new DateTime(2020, 5, 6),
        employee = new Ws.TitleListItem(8, "Meier", "Hans Meier"), amountTotal = 107.7m
      }.ConvertToMobileEntity();

      Assert.Null(m.date);
      Assert.Equal(new DateTime(2020, 5, 6), m.yourDate);
      // yourDate keeps its wall-clock value and is marked Local; the equality check above ignores
      // Kind, so Kind is asserted separately.
      Assert.Equal(DateTimeKind.Local, m.yourDate.Value.Kind);
      Assert.Equal("Meier", m.responsibleName);
      Assert.Equal(107.7m, m.amountTotal);
    }

    [Fact]
    public void CalendarEmail_CopiesMailAndCalendarFieldsBothWays()
    {
      // Covers the mail fields, the team and project references and the calendar fields; dtend =
      // MinValue checks the no-date mapping for calendar dates too.
      var ws = new Ws.CalendarEmail
      {
        id = 11, subject = "Einladung", date = Utc, to = "a@b.ch", bodyChanged = true,
        team = new Ws.TitleListItem(2, "Verkauf"), project = new Ws.TitleListItem(3, "P-1", "Umbau"),
        calendarMethod = CalendarEmailMethod.Reply, participationStatus = CalendarEmailParticipcationStatus.Accepted,
        dtstart = Utc, dtend = DateTime.MinValue, location = "Zürich"
      };

      var m = ws.ConvertToMobileEntity();
      Assert.Equal(UtcUnix, m.date);
      Assert.Equal(2, m.teamId);
      Assert.Equal("Verkauf", m.teamName);
      Assert.Equal("P-1  -  Umbau", m.projectName);
      Assert.True(m.bodyChanged);
      Assert.Equal(CalendarEmailMethod.Reply, m.method);
      Assert.Equal(CalendarEmailParticipcationStatus.Accepted, m.partstat);
      Assert.Equal(UtcUnix, m.dtstart);
      Assert.Equal(0, m.dtend);

      var back = m.ConvertToWSEntity();
      Assert.Equal(CalendarEmailMethod.Reply, back.calendarMethod);
      Assert.Equal(CalendarEmailParticipcationStatus.Accepted, back.participationStatus);
      Assert.Equal(DateTime.MinValue, back.dtend);
      // On the way back the joined "code  -  name" text becomes the project's name instead of
      // being split again, and the unset contact stays null.
      Assert.Equal("P-1  -  Umbau", back.project.name);
      Assert.Null(back.contact);
      Assert.Equal("Zürich", back.location);
    }

    [Fact]
    public void Lists_ConvertEachItemInOrder()
    {
      // Lists convert item by item in order; modified and the third constructor argument (subName)
      // are carried over.
      var titles = new Ws.TitleList { new Ws.TitleListItem(1, "a", "A") { modified = 10 }, new Ws.TitleListItem(2, "b") }.ConvertToMobileEntities();
      Assert.Equal(new long[] { 1, 2 }, titles.Select(t => t.id));
      Assert.Equal("A", titles[0].subName);
      Assert.Equal(10, titles[0].modified);

      // An email list item's date becomes from, and to stays 0.
      var mails = new Ws.EmailTitleList { new Ws.EmailTitleListItem { id = 5, name = "Offerte", date = Utc, isRead = true } }.ConvertToMobileEntities();
      var mail = Assert.Single(mails);
      Assert.Equal(UtcUnix, mail.from);
      Assert.Equal(0, mail.to);
      Assert.True(mail.isRead);

      var appts = new Ws.AppointmentTitleList
      {
        new Ws.AppointmentTitleListItem { id = 6, start = Utc, end = Utc.AddHours(1), postprocessingMinutes = 30, showAs = AppointmentShowAsType.OutOfOffice, address = new Ws.TitleListItem(9, "Beispiel AG") }
      }.ConvertToMobileEntities();
      var appt = Assert.Single(appts);
      // An end one hour after start gives to = UtcUnix + 3600.
      Assert.Equal(UtcUnix + 3600, appt.to);
      Assert.Equal(30 * EntityConversionExtensions.UnixTicksInMinutes, appt.postprocessing);
      Assert.Equal(AppointmentShowAsType.OutOfOffice, appt.showAs);
      Assert.Equal("Beispiel AG", appt.addressName);

      var accounts = new Ws.EmailAccounts
      {
        new Ws.EmailAccount { email = "me@b.ch", isDefault = true },
        new Ws.EmailAccount { email = "team@b.ch", team = new Ws.TitleListItem(2, "Verkauf") }
      }.ConvertToMobileEntities();
      // isTeamAccount follows whether a team is set, and the team's name is copied.
      Assert.False(accounts[0].isTeamAccount);
      Assert.True(accounts[0].isDefault);
      Assert.True(accounts[1].isTeamAccount);
      Assert.Equal("Verkauf", accounts[1].teamName);
    }
  }
}
