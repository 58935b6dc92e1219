/*
 * Turns a recurrence pattern into a localizable message or translated text.
 * CreateLocalizableMessage chooses a message key from the concrete pattern type and whether the
 * interval is 1, and fills the type-specific parameters. The public methods add the interval and a
 * nested "timesanddates" message, with or without start and end times. The end date is included
 * only when the pattern has one.
 */
using OblaTec.BW2Browser;
using System;
using Nortavex.Business.Recurrence;

namespace Nortavex.Business.CRM.Activity.Appointments
{
	public class RecurrenceTranslationService : IRecurrenceTranslationService
	{
		private readonly Portal portal;

		public RecurrenceTranslationService(Portal portal)
		{
			this.portal = portal;
		}

		public string GetText(Nortavex.Business.Recurrence.Recurrence recurrence)
		{
			// Builds the full message, including times, and translates it in one step.
			return LocalizableMessageTranslator.Translate(GetLocalizableText(recurrence));
		}

		public LocalizableMessage GetLocalizableText(Nortavex.Business.Recurrence.Recurrence recurrence)
		{
			var message = CreateLocalizableMessage(recurrence);
			// The interval is always set, even though the keys used for an interval of 1 do not
			// reference it.
			message.SetInt32("interval", recurrence.Interval);
			// NoEndDate chooses between the two keys. Only the key with an end date gets endDate,
			// taken from EffectiveEndDate.Value.
			var timesAndDatesMessage = recurrence.NoEndDate ?
				new LocalizableMessage("Recurrence.Text.TimeIntervalAndStartDate", "from [{startTime}] till [{endTime}] starting from [{startDate:d}]")
				: new LocalizableMessage("Recurrence.Text.TimeIntervalAndStartDateUntilEndDate", "from [{startTime}] till [{endTime}] starting from [{startDate:d}] until [{endDate:d}]");
			// The escaped colon is needed in this time format string; a start time of 14:30
			// becomes "14:30".
			timesAndDatesMessage.SetString("startTime", recurrence.StartTime.ToString(@"hh\:mm"));
			timesAndDatesMessage.SetString("endTime", recurrence.EndTime.ToString(@"hh\:mm"));
			timesAndDatesMessage.SetDateTime("startDate", recurrence.StartDate);
			if (!recurrence.NoEndDate)
			{
				timesAndDatesMessage.SetDateTime("endDate", recurrence.EffectiveEndDate.Value);
			}
			message.SetLocalizableMessage("timesanddates", timesAndDatesMessage);
			return message;
		}

		/// <summary>
		/// Same as GetLocalizableText, but the nested message holds only the start date and, when
		/// present, the end date.
		/// </summary>
		public LocalizableMessage GetLocalizableTextWithoutTimeInterval(Nortavex.Business.Recurrence.Recurrence recurrence)
		{
			var message = CreateLocalizableMessage(recurrence);
			message.SetInt32("interval", recurrence.Interval);
			var timesAndDatesMessage = recurrence.NoEndDate ?
				new LocalizableMessage("Recurrence.Text.StartDate", "starting from [{startDate:d}]")
				: new LocalizableMessage("Recurrence.Text.StartDateUntilEndDate", "starting from [{startDate:d}] until [{endDate:d}]");
			timesAndDatesMessage.SetDateTime("startDate", recurrence.StartDate);
			if (!recurrence.NoEndDate)
			{
				timesAndDatesMessage.SetDateTime("endDate", recurrence.EffectiveEndDate.Value);
			}
			message.SetLocalizableMessage("timesanddates", timesAndDatesMessage);
			return message;
		}

		private LocalizableMessage CreateLocalizableMessage(Nortavex.Business.Recurrence.Recurrence recurrence)
		{
			LocalizableMessage message;
			// Dispatches on the runtime pattern type. An interval of 1 picks the shorter key. For
			// example, a weekly pattern with interval 2 uses EveryNWeeksOnWeekdays, and its days
			// are joined with ", ".
			switch (recurrence)
			{
				case DailyRecurrence _:
					message = recurrence.Interval == 1 ?
						new LocalizableMessage("Recurrence.Text.EveryDay", "Every day [{timesanddates}]")
						: new LocalizableMessage("Recurrence.Text.EveryNDays", "Every [{interval}] day [{timesanddates}]");
					break;
				case WeeklyRecurrence weeklyRecurrence:
					message = recurrence.Interval == 1 ?
						new LocalizableMessage("Recurrence.Text.EveryWeekOnWeekdays", "Every [{days}] [{timesanddates}]")
						: new LocalizableMessage("Recurrence.Text.EveryNWeeksOnWeekdays", "Every [{interval}] week on [{days}] [{timesanddates}]");
					message.SetString("days", string.Join(", ", weeklyRecurrence.DaysOfTheWeek));

					break;
				case MonthlyRecurrence monthlyRecurrence:
					message = recurrence.Interval == 1 ?
						new LocalizableMessage("Recurrence.Text.EveryMonth", "Every [{day}] [{timesanddates}]")
						: new LocalizableMessage("Recurrence.Text.EveryNMonths", "Every [{interval}] month on [{day}] [{timesanddates}]");
					message.SetInt32("day", monthlyRecurrence.Day);
					break;
				case RelativeMonthlyRecurrence relativeMonthlyRecurrence:
					message = recurrence.Interval == 1 ?
						new LocalizableMessage("Recurrence.Text.RelativeEveryMonth", "Every [{dayChoice}] [{weekdayChoice}] [{timesanddates}]")
						: new LocalizableMessage("Recurrence.Text.RelativeEveryNMonths", "Every [{interval}] month on [{dayChoice}] [{weekdayChoice}] [{timesanddates}]");
					// Relative choices are mapped to a guid and then to a portal item id, so SetId
					// lets the translator render them as items rather than as raw values.
					message.SetId("dayChoice", portal.GetItemIDbyGUID(RecurrenceFactory.ConverDayChoiceToGuid(relativeMonthlyRecurrence.DayChoice)));
					message.SetId("weekdayChoice", portal.GetItemIDbyGUID(RecurrenceFactory.ConvertWeekdayChoiceToGuid(relativeMonthlyRecurrence.WeekdayChoice)));
					break;
				case YearlyRecurrence yearlyRecurrence:
					message = recurrence.Interval == 1 ?
						new LocalizableMessage("Recurrence.Text.EveryYear", "Every [{day}] [{month}] [{timesanddates}]")
						: new LocalizableMessage("Recurrence.Text.EveryNYears", "Every [{interval}] year on [{day}] [{month}] [{timesanddates}]");
					message.SetInt32("day", yearlyRecurrence.Day);
					// The month is also passed as a portal item id obtained from its guid, while
					// the day stays a plain number.
					message.SetId("month", portal.GetItemIDbyGUID(RecurrenceFactory.ConverMonthToGuid(yearlyRecurrence.Month)));
					break;
				case RelativeYearlyRecurrence relativeYearlyRecurrence:
					message = recurrence.Interval == 1 ?
						new LocalizableMessage("Recurrence.Text.RelativeEveryYear", "Every [{dayChoice}] [{weekdayChoice}] of [{month}] [{timesanddates}]")
						: new LocalizableMessage("Recurrence.Text.RelativeEveryNYears", "Every [{interval}] year on [{dayChoice}] [{weekdayChoice}] of [{month}] [{timesanddates}]");
					message.SetId("dayChoice", portal.GetItemIDbyGUID(RecurrenceFactory.ConverDayChoiceToGuid(relativeYearlyRecurrence.DayChoice)));
					message.SetId("weekdayChoice", portal.GetItemIDbyGUID(RecurrenceFactory.ConvertWeekdayChoiceToGuid(relativeYearlyRecurrence.WeekdayChoice)));
					message.SetId("month", portal.GetItemIDbyGUID(RecurrenceFactory.ConverMonthToGuid(relativeYearlyRecurrence.Month)));
					break;
				default:
					// Any pattern type not listed above throws NotImplementedException, so a new
					// subclass needs its own case here.
					throw new NotImplementedException("Cannot create text representation of pattern " + recurrence.GetType().FullName);
			}

			return message;
		}
	}
}
