/*
 * Converts CRM calendar emails to and from iCalendar data. On the way out, ConvertToICalendar maps
 * the email's properties onto one event with at most one recurrence rule; ConvertToString
 * serializes it, and AddiCalAttachment adds it to a mail message as a text/calendar body part. On
 * the way in, the TryRead methods find and parse iCalendar text in body parts, attachments,
 * strings or readers, keeping the first calendar that has an event. ReadFromICalendar then writes
 * that event back onto the email, with SetStartEndDate and ConvertToRecurrence handling dates and
 * repeats. Times are written as UTC from the machine's local zone and read back as local time.
 */
using Ical.Net.DataTypes;
using MailBee.Mime;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.Recurrence;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.Mime.iCal
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.BusinessObjects;
    using Ical.Net;
    using Ical.Net.CalendarComponents;
    using Ical.Net.Collections;
    using Ical.Net.Serialization;
    using static Nortavex.Business.Constants;

    /// <summary>
    /// Class that converts <see cref="CalendarEmail"/> objects to and from iCalendar objects <see cref="Ical.Net.Calendar"/>. 
    /// </summary>
    public class CalendarConverter
    {
        /// <summary>
        /// Shared by all instances; it logs warnings when iCalendar input is empty, has no
        /// calendars or has no events.
        /// </summary>
        private static readonly TraceSource Trace = new TraceSource("Connectivity.Mime");

        /// <summary>
        /// Read from Portal.CurrentInstance on each access; it is only used to look up the assigned
        /// employee's display name.
        /// </summary>
        private Portal Portal
        {
            get { return Portal.CurrentInstance; }
        }

        /// <summary>
        /// Builds the calendar, serializes it, and adds it as a new text body part whose content
        /// type carries the calendar's METHOD, e.g. "text/calendar; method = REQUEST".
        /// </summary>
        internal void AddiCalAttachment(CalendarEmail email, MailMessage message)
        {
            var ical = ConvertToICalendar(email);
            CalendarSerializer iCalSerializer = new CalendarSerializer();
            var iCalText = iCalSerializer.SerializeToString(ical);

            TextBodyPart iCalendarPart = message.BodyParts.Add("text/calendar; method = " + ical.Method);
            iCalendarPart.Text = iCalText;
        }

        /// <summary>
        /// Converts <see cref="CalendarEmail"/> business item to its iCalendar counterpart.
        /// </summary>
        /// <param name="email">Instance of <see cref="CalendarEmail"/> business item</param>
        /// <returns>iCalendar text</returns>
        public string ConvertToString(CalendarEmail email)
        {
            var ical = ConvertToICalendar(email);

            CalendarSerializer iCalSerializer = new CalendarSerializer();
            var iCalText = iCalSerializer.SerializeToString(ical);

            return iCalText;
        }

        /// <summary>
        /// Expects every CalendarMail_ and Activity_ property read below to exist on the email; the
        /// result holds one event and no VTIMEZONE component.
        /// </summary>
        internal Ical.Net.Calendar ConvertToICalendar(CalendarEmail email)
        {
            Calendar calendar = new Calendar();

            // Built from the machine's local zone, starting a year before the event start; only
            // its TzId is used, so that ToUtc reads the stored local times in that zone.
            VTimeZone localTimeZone = VTimeZone.FromLocalTimeZone(email.Properties["CalendarMail_DtStart"].ValueAsDateTime.AddYears(-1), true);

            calendar.Method = email.Properties["CalendarMail_Method"].ValueAsString.ToUpper(CultureInfo.InvariantCulture);

            // REQUEST and CANCEL are treated as messages the user sends. Any other method, e.g.
            // REPLY, answers someone else's invitation, which swaps the organizer and attendee
            // addresses below.
            bool isInvitation = calendar.Method == "REQUEST" || calendar.Method == "CANCEL";

            var calendarEvent = calendar.Create<CalendarEvent>();

            var isAllDay = email.Properties["CalendarMail_IsAllDay"].ValueAsBoolean;
            var evtStart = email.Properties["CalendarMail_DtStart"].ValueAsDateTime;
            var evtEnd = email.Properties["CalendarMail_DtEnd"].ValueAsDateTime;

            if (isAllDay)
            {
                // in CRM all-day events end have midnight of the following day: 04/12/2006 0:00:00
                // in icalendar all-day events end have midnight of the last day: 04/11/2006 0:00:00
                evtEnd = evtEnd.AddDays(1);
            }

            // Stored values are local wall times, so they are converted to UTC here; for all-day
            // events both values are replaced just below.
            calendarEvent.Start = ToUtc(evtStart, localTimeZone.TzId);
            calendarEvent.End = ToUtc(evtEnd, localTimeZone.TzId);
            if (isAllDay)
            {
                // An all-day event is written with dates only (no time of day).
                calendarEvent.Start = new CalDateTime(value: evtStart, tzId: null, hasTime: false);
                calendarEvent.End = new CalDateTime(value: evtEnd, tzId: null, hasTime: false);
            }

            // The length is given by DTEND: Ical.Net 5 refuses DURATION beside it (RFC 5545 allows
            // only one of the two), where the older API recomputed the end from it.

            var status = email.Properties["CalendarMail_Status"].ValueAsString;
            // STATUS is only set for a non-empty value, so a blank property leaves the event
            // without a status.
            if (!string.IsNullOrEmpty(status))
            {
                calendarEvent.Status = status.ToUpper(CultureInfo.InvariantCulture);
            }

            calendarEvent.Location = email.Properties["CalendarMail_Location"].ValueAsString;
            calendarEvent.Summary = email.Properties["CalendarMail_Summary"].ValueAsString;
            // The event description takes the activity subject, while the summary has its own
            // property.
            calendarEvent.Description = email.Properties["Activity_Subject"].ValueAsString;

            string organizer = email.Properties["Activity_From"].ValueAsString;
            string to = email.Properties["Activity_To"].ValueAsString;

            // For an invitation, the organizer is the sender; otherwise it is the recipient.
            // Example: a REPLY from a@x to b@y gives organizer MAILTO:b@y and attendee MAILTO:a@x.
            calendarEvent.Organizer = new Organizer(string.Format("MAILTO:{0}", isInvitation ? organizer : to));
            calendarEvent.Organizer.CommonName = email.Properties["CalendarMail_Organizer"].ValueAsString;

            // Only one attendee is written, carrying the upper-cased PARTSTAT and the ROLE as
            // stored.
            Attendee attendee = new Attendee();

            string participationStatus = email.Properties["CalendarMail_PartStat"].ValueAsString.ToUpper(CultureInfo.InvariantCulture);
            attendee.ParticipationStatus = participationStatus;

            string role = email.Properties["CalendarMail_Role"].ValueAsString;
            attendee.Role = role;

            // The UID comes from the email, so an event keeps the same identity each time it is
            // converted.
            calendarEvent.Uid = email.ICalUid;
            if (isInvitation)
            {
                // I sent Outlook invitation to myself and Outlook displays invitation from me to me
                // I sent Outlook invitation to someone else and Outlook displays invitation from me to that person
                attendee.Value = new Uri(String.Format("MAILTO:{0}", to));
                attendee.CommonName = to;
                attendee.Rsvp = true;
            }
            else
            {
                // meeting request from someone else in Outlook doesn't display any attendees
                attendee.Value = new Uri(String.Format("MAILTO:{0}", organizer));
                // For a reply, the attendee name is the assigned employee's first and last name,
                // read through the portal cache by personnel ID.
                long employeeId = email.Properties["Activity_AssignedTo_Personnel_ID"].ValueAsInt64;
                attendee.CommonName = Portal.Cache.GetItemText(employeeId, "[{Personnel_FirstName}] [{Personnel_LastName}]");
            }
            calendarEvent.Attendees.Add(attendee);

            calendarEvent.Priority = GetEventPriority(email);

            // Yields no rule when the email has no recurrence, and otherwise a single RRULE.
            foreach (var localRecurrencePattern in ConvertToRecurrencePatterns(email.RecurrencePattern))
            {
                calendarEvent.RecurrenceRules.Add(localRecurrencePattern);
            }

            DateTime recurrenceId = email.Properties["CalendarMail_RecurrenceId"].ValueAsDateTime;
            // DateTime.MinValue marks "no recurrence ID", so RECURRENCE-ID is only written for an
            // email about a single occurrence.
            if (recurrenceId != DateTime.MinValue)
            {
                calendarEvent.RecurrenceId = ToUtc(recurrenceId, localTimeZone.TzId);
            }

            return calendar;
        }

        /// <summary>
        /// The local wall time <paramref name="value"/> of the zone <paramref name="tzId"/> as a UTC
        /// date-time. Ical.Net's constructors are called by parameter name: its date-only overloads
        /// name a type of Portable.System.DateTimeOnly, which is not referenced here.
        /// </summary>
        private static CalDateTime ToUtc(DateTime value, string tzId)
        {
            // The inner value reads the wall time in tzId, and AsUtc gives its UTC instant; the
            // outer value tags that instant as UTC. Example: 10:00 in a zone at UTC+2 becomes
            // 08:00Z.
            return new CalDateTime(value: new CalDateTime(value: value, tzId: tzId, hasTime: true).AsUtc, tzId: CalDateTime.UtcTzId, hasTime: true);
        }

        /// <summary>
        /// Returns an empty list for a null recurrence; otherwise the recurrence's type picks the
        /// frequency, and its Interval becomes the rule's INTERVAL.
        /// </summary>
        private static IReadOnlyList<RecurrencePattern> ConvertToRecurrencePatterns(Nortavex.Business.Recurrence.Recurrence recurrence)
        {
            if (recurrence == null)
            {
                return Array.Empty<RecurrencePattern>();
            }

            RecurrencePattern rule;

            switch (recurrence)
            {
                case DailyRecurrence dailyRecurrence:
                    rule = new RecurrencePattern(FrequencyType.Daily, recurrence.Interval);
                    break;
                case WeeklyRecurrence weeklyRecurrence:
                    rule = new RecurrencePattern(FrequencyType.Weekly, recurrence.Interval);
                    // Each selected weekday becomes a BYDAY entry with no ordinal, e.g. Monday and
                    // Thursday give BYDAY=MO,TH.
                    rule.ByDay.AddRange(weeklyRecurrence.DaysOfTheWeek.Select(x => new WeekDay(x)));
                    break;
                case MonthlyRecurrence monthlyRecurrence:
                    rule = new RecurrencePattern(FrequencyType.Monthly, recurrence.Interval);
                    rule.ByMonthDay.Add(monthlyRecurrence.Day);
                    break;
                case RelativeMonthlyRecurrence relativeMonthlyRecurrence:
                    rule = new RecurrencePattern(FrequencyType.Monthly, recurrence.Interval);
                    rule.ByDay.Add(new WeekDay(RecurrenceFactory.ConvertWeekdayChoiceToDayOfWeek(relativeMonthlyRecurrence.WeekdayChoice)));
                    rule.BySetPosition.Add(RecurrenceFactory.ConverDayChoiceToSetPosition(relativeMonthlyRecurrence.DayChoice));
                    throw new NotImplementedException();
                case YearlyRecurrence yearlyRecurrence:
                    rule = new RecurrencePattern(FrequencyType.Yearly, recurrence.Interval);
                    rule.ByMonthDay.Add(yearlyRecurrence.Day);
                    rule.ByMonth.Add(yearlyRecurrence.Month);
                    break;
                case RelativeYearlyRecurrence relativeYearlyRecurrence:
                    rule = new RecurrencePattern(FrequencyType.Yearly, recurrence.Interval);
                    rule.ByMonth.Add(relativeYearlyRecurrence.Month);
                    rule.ByDay.Add(new WeekDay(RecurrenceFactory.ConvertWeekdayChoiceToDayOfWeek(relativeYearlyRecurrence.WeekdayChoice)));
                    rule.BySetPosition.Add(RecurrenceFactory.ConverDayChoiceToSetPosition(relativeYearlyRecurrence.DayChoice));
                    throw new NotImplementedException();
                default:
                    throw new NotImplementedException($"Cannot create recurrence pattern {recurrence.GetType().FullName}");
            }

            // An end date takes precedence over an occurrence count, so at most one of UNTIL and
            // COUNT is written. With neither, the rule has no end. UNTIL is created with no time
            // zone.
            if (recurrence.EndDate.HasValue)
            {
                rule.Until = new CalDateTime(value: recurrence.EndDate.Value, tzId: null, hasTime: true);
            }
            else if (recurrence.NumberOfOccurrences.HasValue)
            {
                rule.Count = recurrence.NumberOfOccurrences.Value;
            }

            return new[] { rule };
        }

        /// <summary>
        /// Returns null for a null list. After filtering, exactly one rule is expected: more than
        /// one throws NotImplementedException, and none left makes the index on the following line
        /// throw.
        /// </summary>
        private static Nortavex.Business.Recurrence.Recurrence ConvertToRecurrence(IList<RecurrencePattern> patterns, DateTime eventStartDate, DateTime eventEndDate)
        {
            if (patterns == null)
            {
                return null;
            }

            // Rules with no valid frequency are dropped before counting, so they neither trigger the
            // multiple-rule error nor get picked as the rule.
            patterns = patterns.Where(x => Enum.IsDefined(typeof(FrequencyType), x.Frequency)).ToList();

            if (patterns.Count > 1)
            {
                throw new NotImplementedException("Multiple recurrence rules are not supported");
            }

            var pattern = patterns[0];

            // A COUNT of zero or less is treated as no count.
            int? occurences = pattern.Count > 0 ? pattern.Count : (int?)null;
            // The recurrence keeps dates and times of day apart. Example: an event from 09:30 to
            // 10:15 gives a start at midnight of its day, a durationBegin of 09:30 and a
            // durationEnd of 10:15.
            DateTime start = eventStartDate.Date;
            // A rule without UNTIL has no end date.
            DateTime? end = pattern.Until == null ? (DateTime?)null : pattern.Until.Value.Date;
            int interval = pattern.Interval;
            TimeSpan durationBegin = eventStartDate.TimeOfDay;
            TimeSpan durationEnd = eventEndDate.TimeOfDay;

            switch (pattern.Frequency)
            {
                case FrequencyType.Daily:
                    // Each frequency uses the same precedence as the writer: end date first, then
                    // occurrence count, then open-ended.
                    if (end.HasValue)
                    {
                        return new DailyRecurrence(start, end.Value, interval, durationBegin, durationEnd);
                    }
                    else if (occurences.HasValue)
                    {
                        return new DailyRecurrence(start, interval, durationBegin, durationEnd, occurences.Value);
                    }
                    else
                    {
                        return new DailyRecurrence(start, interval, durationBegin, durationEnd);
                    }
                case FrequencyType.Weekly:
                    // BYDAY ordinals are dropped; only the day of the week is kept.
                    DayOfWeekCollection daysOfWeek = new DayOfWeekCollection(pattern.ByDay.Select(x => x.DayOfWeek));
                    if (end.HasValue)
                    {
                        return new WeeklyRecurrence(start, end.Value, interval, durationBegin, durationEnd, daysOfWeek);
                    }
                    else if (occurences.HasValue)
                    {
                        return new WeeklyRecurrence(start, interval, durationBegin, durationEnd, occurences.Value, daysOfWeek);
                    }
                    else
                    {
                        return new WeeklyRecurrence(start, interval, durationBegin, durationEnd, daysOfWeek);
                    }
                case FrequencyType.Monthly:
                    // Single requires exactly one BYMONTHDAY value; none or several throws
                    // InvalidOperationException.
                    int day = pattern.ByMonthDay.Single();

                    if (end.HasValue)
                    {
                        return new MonthlyRecurrence(start, end.Value, interval, durationBegin, durationEnd, day);
                    }
                    else if (occurences.HasValue)
                    {
                        return new MonthlyRecurrence(start, interval, durationBegin, durationEnd, day, occurences.Value);
                    }
                    else
                    {
                        return new MonthlyRecurrence(start, interval, durationBegin, durationEnd, day);
                    }
                case FrequencyType.Yearly:
                    // Yearly rules need exactly one BYMONTHDAY and exactly one BYMONTH value, or
                    // Single throws.
                    day = pattern.ByMonthDay.Single();
                    int month = pattern.ByMonth.Single();

                    if (end.HasValue)
                    {
                        return new YearlyRecurrence(start, end.Value, interval, durationBegin, durationEnd, month, day);
                    }
                    else if (occurences.HasValue)
                    {
                        return new YearlyRecurrence(start, interval, durationBegin, durationEnd, month, day, occurences.Value);
                    }
                    else
                    {
                        return new YearlyRecurrence(start, interval, durationBegin, durationEnd, month, day);
                    }

                default:
                    // Any other frequency, e.g. hourly or weekly by set position, cannot be
                    // expressed and throws.
                    throw new NotImplementedException($"Cannot create recurrence for frequency {pattern.Frequency}");
            }
        }

        /// <summary>
        /// Maps the priority dimension to iCalendar PRIORITY, where 1 is highest, 9 is lowest and 0
        /// means undefined. Example: High gives 3 and Low gives 7; zero, Normal or any unknown ID
        /// gives 0.
        /// </summary>
        private static int GetEventPriority(CalendarEmail email)
        {
            var priorityId = email.Properties["Activity_Priority_Dimension_ID"].ValueAsInt64;
            if (priorityId == 0 || priorityId == Common.Dimensions.PriorityNormal.Id)
            {
                return 0;
            }
            else if (priorityId == Common.Dimensions.PriorityHigh.Id)
            {
                return 3;
            }
            else if (priorityId == Common.Dimensions.PriorityLow.Id)
            {
                return 7;
            }
            else if (priorityId == Common.Dimensions.PriorityVeryHigh.Id)
            {
                return 1;
            }
            else if (priorityId == Common.Dimensions.PriorityVeryLow.Id)
            {
                return 9;
            }

            return 0;
        }

        /// <summary>
        /// Tries to read <see cref="Ical.Net.Calendar"/> object from the specified <see cref="MailMessage"/>.
        /// </summary>
        /// <param name="message">Instance of <see cref="MailMessage"/> to read <see cref="Ical.Net.Calendar"/> from</param>
        /// <returns>
        /// If the read was successful, returns <see cref="Ical.Net.Calendar"/> instance.  
        /// If the message does not contain <see cref="Ical.Net.Calendar"/> information, returns <c>null</c>.
        /// </returns>
        internal Ical.Net.Calendar TryReadFromMailMessage(MailMessage message)
        {
            // Tries each iCalendar body part in order and returns the first one that parses to a
            // calendar with at least one event; parts that yield nothing are passed over.
            foreach (TextBodyPart part in message.BodyParts)
            {
                if (part.IsICalendar)
                {
                    var iCal = TryReadFromString(part.Text);
                    if (iCal != null)
                    {
                        return iCal;
                    }
                }
            }
            return null;
        }
        /// <summary>
        /// Only the first attachment whose content type is exactly "text/calendar" (case-sensitive)
        /// is read. Its result is returned even when null, and later attachments are not tried.
        /// </summary>
        internal Ical.Net.Calendar TryReadFromMailMessageAttachments(MailMessage message)
        {
            foreach (var attachment in message.Attachments.OfType<MailBee.Mime.Attachment>())
            {
                if (string.Equals(attachment.ContentType, "text/calendar"))
                {
                    // The attachment bytes are always decoded as UTF-8.
                    return TryReadFromStream(new StreamReader(new MemoryStream(attachment.GetData()), System.Text.Encoding.UTF8));
                }
            }

            return null;

        }

        /// <summary>
        /// Empty or null text is logged and gives null rather than an exception.
        /// </summary>
        internal Ical.Net.Calendar TryReadFromString(string text)
        {
            if (string.IsNullOrEmpty(text))
            {
                Trace.Warning1("iCalendar attachment is empty");
                return null;
            }

            return TryReadFromStream(new StringReader(text));
        }

        internal Ical.Net.Calendar TryReadFromStream(TextReader s)
        {
            // Empty input and multiple calendars are only logged; null is returned only when no
            // calendar has an event.
            CalendarCollection calendars = CalendarCollection.Load(s);

            if (calendars == null || calendars.Count == 0)
            {
                Trace.Warning1("iCalendar attachment does not contain iCal objects");
                return null;
            }

            if (calendars.Count > 1)
            {
                Trace.Warning1("iCalendar attachment contains {0} iCal object. Only the first one with at least one event will be processed", calendars.Count);
            }

            // Picks the first calendar with at least one event, so calendars holding only other
            // components are skipped.
            Ical.Net.Calendar iCalendar = calendars.FirstOrDefault(x => x.Events != null && x.Events.Count > 0);

            if (iCalendar == null)
            {
                Trace.Warning1("iCalendar attachment does not contain event information");
                return null;
            }

            return iCalendar;
        }

        /// <summary>
        /// Reads <see cref="CalendarEmail"/> business item from the specified iCal text.
        /// </summary>
        /// <param name="email">Instance of <see cref="CalendarEmail"/> business item to apply iCal information to</param>
        /// <param name="text">Instance of <see cref="String"/> that contains iCal information</param>
        public void ReadFromString(CalendarEmail email, string text)
        {
            // Does nothing when the text holds no usable calendar, leaving the email unchanged.
            var iCalendar = TryReadFromString(text);

            if (iCalendar != null)
            {
                ReadFromICalendar(email, iCalendar);
            }
        }

        /// <summary>
        /// Reads <see cref="CalendarEmail"/> business item from a stream that contains iCal information.
        /// </summary>
        /// <param name="email">Instance of <see cref="CalendarEmail"/> business item to apply iCal information to</param>
        /// <param name="stream">Instance of <see cref="TextReader"/> stream that contains iCal information</param>
        public void ReadFromStream(CalendarEmail email, TextReader stream)
        {
            // Does nothing when the reader holds no usable calendar, leaving the email unchanged.
            var iCalendar = TryReadFromStream(stream);

            if (iCalendar != null)
            {
                ReadFromICalendar(email, iCalendar);
            }
        }

        /// <summary>
        /// Unlike the TryRead methods, this throws ConversionException when there are no events or
        /// no METHOD. Only the first event is read, and properties not covered here keep their old
        /// values.
        /// </summary>
        internal void ReadFromICalendar(CalendarEmail email, Ical.Net.Calendar iCalendar)
        {
            if (iCalendar.Events == null || iCalendar.Events.Count == 0)
            {
                throw new ConversionException("iCalendar attachment does not contain event information");
            }
            if (iCalendar.Method == null)
            {
                throw new ConversionException("iCalendar attachment does not contain method information");
            }

            email.Properties["CalendarMail_Method"].Value = iCalendar.Method.ToUpper(CultureInfo.InvariantCulture);

            CalendarEvent iCalEvent = iCalendar.Events[0];

            email.Properties["CalendarMail_Status"].Value = iCalEvent.Status;
            email.Properties["CalendarMail_Location"].Value = iCalEvent.Location;

            // A missing organizer leaves the previous organizer name in place.
            if (iCalEvent.Organizer != null)
            {
                email.Properties["CalendarMail_Organizer"].Value = iCalEvent.Organizer.CommonName;
            }

            email.Properties["CalendarMail_Summary"].Value = iCalEvent.Summary;
            email.Properties["CalendarMail_UID"].Value = iCalEvent.Uid;

            // Must run before the recurrence conversion below, which reads the DtStart and DtEnd
            // values set here.
            SetStartEndDate(email, iCalEvent);

            // PARTSTAT is taken from the first attendee only.
            if (iCalEvent.Attendees != null && iCalEvent.Attendees.Count > 0)
            {
                Attendee attendee = iCalEvent.Attendees[0];

                email.Properties["CalendarMail_PartStat"].Value = attendee.ParticipationStatus;

            }

            // Remarks are only filled when the event has a description and the remarks are still
            // empty, so existing remarks are never overwritten; X-ALT-DESC is preferred over
            // DESCRIPTION when present.
            if (!string.IsNullOrEmpty(iCalEvent.Description) && email.Properties["Activity_Remarks"].IsEmpty)
            {
                string text = iCalEvent.Properties.Get<string>("X-ALT-DESC");
                if (!string.IsNullOrEmpty(text))
                {
                    email.Properties["Activity_Remarks"].Value = text;
                }
                else
                {
                    email.Properties["Activity_Remarks"].Value = iCalEvent.Description;
                }
            }

            // An event without rules leaves any existing RecurrencePattern untouched.
            if (iCalEvent.RecurrenceRules != null && iCalEvent.RecurrenceRules.Count > 0)
            {
                email.RecurrencePattern = ConvertToRecurrence(
                    iCalEvent.RecurrenceRules,
                    email.Properties["CalendarMail_DtStart"].ValueAsDateTime,
                    email.Properties["CalendarMail_DtEnd"].ValueAsDateTime);
            }

            if (iCalEvent.RecurrenceId != null)
            {
                // Stored as local time, the reverse of the UTC conversion done when writing.
                email.Properties["CalendarMail_RecurrenceId"].Value = iCalEvent.RecurrenceId.AsUtc.ToLocalTime();
            }
        }

        /// <summary>
        /// Fills in a missing boundary. With only an end, start is now if now is earlier, otherwise
        /// 15 minutes before the end. With only a start, or neither, end is 15 minutes after the
        /// start (or after now). Example: an end of 14:00 read at 15:00 gives a start of 13:45.
        /// </summary>
        private void SetStartEndDate(CalendarEmail email, CalendarEvent evt)
        {
            DateTime start, end;

            if (evt.End != null)
            {
                end = evt.End.AsUtc.ToLocalTime();
                if (evt.Start != null)
                {
                    start = evt.Start.AsUtc.ToLocalTime();
                }
                else
                {
                    // start should be earlier than the end
                    if (DateTime.Now < end)
                    {
                        start = DateTime.Now;
                    }
                    else
                    {
                        start = end.AddMinutes(-15);
                    }
                }
            }
            else
            {
                // calculate end using start (or current time)
                if (evt.Start != null)
                {
                    start = evt.Start.AsUtc.ToLocalTime();
                }
                else
                {
                    start = DateTime.Now;
                }
                end = start.AddMinutes(15);
            }

            // The all-day flag is only ever set to true here; for a timed event it keeps whatever
            // value it had.
            if (evt.IsAllDay)
            {
                email.Properties["CalendarMail_IsAllDay"].Value = true;

                start = start.Date;

                // in icalendar all-day events end have midnight of the last day: 04/11/2006 0:00:00
                // in CRM all-day events end have midnight of the following day: 04/12/2006 0:00:00
                end = end.Date.AddDays(-1);
            }

            // Both values are local times, and for all-day events both are midnights.
            email.Properties["CalendarMail_DtEnd"].Value = end;
            email.Properties["CalendarMail_DtStart"].Value = start;
        }
    }
}
