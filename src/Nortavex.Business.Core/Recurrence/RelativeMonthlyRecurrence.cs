using OblaTec.BW2Browser.Tools;
using System;

namespace Nortavex.Business.Recurrence
{
	/// <summary>
	/// A monthly recurrence for a series of occurrences that happen every X months on a Y Z (e.g.: "every 3 months
	/// on the third friday").
	/// </summary>
	public sealed class RelativeMonthlyRecurrence : MonthlyRecurrenceBase
	{
		/// <summary>
		/// Which occurrence of the weekday in the month is used, for example Third.
		/// </summary>
		private DayChoice dayChoice;
		private WeekdayChoice weekdayChoice;

		public RelativeMonthlyRecurrence(System.DateTime startDate, int interval, System.TimeSpan startTime, System.TimeSpan endTime, DayChoice dayChoice, WeekdayChoice weekdayChoice)
			: base(startDate, interval, startTime, endTime)
		{
			InitDayAndWeekdayChoice(dayChoice, weekdayChoice);
		}
		public RelativeMonthlyRecurrence(System.DateTime startDate, System.DateTime endDate, int interval, System.TimeSpan startTime, System.TimeSpan endTime, DayChoice dayChoice, WeekdayChoice weekdayChoice)
			: base(startDate, endDate, interval, startTime, endTime)
		{
			InitDayAndWeekdayChoice(dayChoice, weekdayChoice);
		}
		public RelativeMonthlyRecurrence(System.DateTime startDate, int interval, System.TimeSpan startTime, System.TimeSpan endTime, int numberOfOccurrences, DayChoice dayChoice, WeekdayChoice weekdayChoice)
			: base(startDate, interval, startTime, endTime, numberOfOccurrences)
		{
			InitDayAndWeekdayChoice(dayChoice, weekdayChoice);
		}

		private void InitDayAndWeekdayChoice(DayChoice dayChoice, WeekdayChoice weekdayChoice)
		{
			this.dayChoice = dayChoice;
			this.weekdayChoice = weekdayChoice;
		}

		/// <summary>
		/// Recurrences of other types are never the same as this one.
		/// </summary>
		public override bool IsSame(Recurrence OtherRecurrence)
		{
			RelativeMonthlyRecurrence other = OtherRecurrence as RelativeMonthlyRecurrence;
			return
				base.IsSame(OtherRecurrence) && other != null &&
				this.dayChoice == other.dayChoice &&
				this.weekdayChoice == other.weekdayChoice;
		}

		/// <summary>
		/// Get or set the specific day to repeat this activity on
		/// </summary>
		public DayChoice DayChoice
		{
			get { return this.dayChoice; }
			set { this.dayChoice = value; }
		}
		/// <summary>
		/// Get or set the specific day/weekday to repeat this activity on
		/// </summary>
		public WeekdayChoice WeekdayChoice
		{
			get { return this.weekdayChoice; }
			set { this.weekdayChoice = value; }
		}

		/// <summary>
		/// The date is worked out per month from the ordinal and the weekday, for example Third and
		/// Friday give the third Friday of that month.
		/// </summary>
		protected override System.DateTime CalculateOccurenceDateInMonth(int year, int month)
		{
			return RecurrenceUtils.GetRuleDate(year, month, this.WeekdayChoice, this.DayChoice);
		}

		/// <summary>
		/// Differences found by the base class win. The ordinal and weekday are only compared when
		/// the base reports none.
		/// </summary>
		public override RecurrenceDifferences GetDifferences(object obj)
		{
			RecurrenceDifferences difference = base.GetDifferences(obj);
			if (difference != RecurrenceDifferences.None)
				return difference;

			// The "as" cast gives null for another type; this relies on the base comparison having
			// already reported a type difference.
			RelativeMonthlyRecurrence other = obj as RelativeMonthlyRecurrence;
			if(this.DayChoice != other.DayChoice)
				return RecurrenceDifferences.PatternTypeSpecific;

			if (this.WeekdayChoice != other.WeekdayChoice)
				return RecurrenceDifferences.PatternTypeSpecific;

			return RecurrenceDifferences.None;
		}
	}
}
