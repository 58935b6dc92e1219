/*
 * Translates between the GUIDs of lookup items and the recurrence enums, and builds a Recurrence
 * from stored field values. Each GUID-to-value conversion falls back to a default for unknown
 * input, while each reverse conversion searches its table and returns null on no match. The
 * private CreateRecurrence reads every field through a name-to-value delegate, resolves dimension
 * IDs to GUIDs through the portal, and picks a concrete recurrence type. The public overloads only
 * supply that delegate for a table row, a business item, or an item whose property names are
 * mapped.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Recurrence
{
	public static class RecurrenceFactory
	{
		#region Guids and associated enums

		/// <summary>
		/// Keys are lowercase GUID strings under the default ordinal comparer, so a GUID in another
		/// case or format misses and takes the lookup's default.
		/// </summary>
		private static readonly Dictionary<string, WeekdayChoice> WeekdayChoiceGuids = new Dictionary<string, WeekdayChoice>
		{
			{ "723f0e85-1010-4fea-8280-18c750495ccf", WeekdayChoice.Monday },
			{ "3147adf5-571a-4b5e-b90e-a3e55de0feb2", WeekdayChoice.Tuesday },
			{ "33a77391-a983-4e2a-b970-4fd9c0068dd6", WeekdayChoice.Wednesday },
			{ "87f952d3-fe7a-418e-b1a2-3b07a9ff4ace", WeekdayChoice.Thursday },
			{ "a68230fd-4439-4bdc-a30d-df0981ad03d7", WeekdayChoice.Friday },
			{ "62290f6f-c5a1-4ce0-975d-bbe2eabf8b75", WeekdayChoice.Saturday },
			{ "b54763c3-efb9-44f6-9359-e47fdd84b69f", WeekdayChoice.Sunday },
			{ "2d0156f7-ea12-46a9-922e-985eb14e3e87", WeekdayChoice.WorkingDay },
			{ "6b138363-32a5-4931-8c2f-65ce533887a0", WeekdayChoice.NonWorkingDay },
			{ "5caeccb0-8747-4dbf-837a-23ad2e5f05b1", WeekdayChoice.Day },
		};

		private static readonly Dictionary<string, DayChoice> DayChoiceGuids = new Dictionary<string, DayChoice>
		{
			{ "776318e5-52e8-4901-81ab-7c561fb5ad23", DayChoice.First },
			{ "4a33026c-5e9f-4b42-babf-a9612cbcd37f", DayChoice.Second },
			{ "86975d43-b825-4f22-880e-e2aeadb8eaac", DayChoice.Third },
			{ "6e083860-5384-4255-81a6-871843eeec57", DayChoice.Fourth },
			{ "6be59f51-37c6-4c31-b125-5769c8e76287", DayChoice.Last },
		};

		private static readonly Dictionary<string, PatternType> PatternTypeGuids = new Dictionary<string, PatternType>
		{
			{ "055da0ac-22ce-4266-87e2-acdb8adaf6df", PatternType.Daily },
			{ "fb89f815-8913-4254-afe7-84600ed9288b", PatternType.Weekly },
			{ "637a76a7-8bc5-434a-ae0e-fa827d08dc3c", PatternType.Monthly },
			{ "7d568211-59c1-4f0e-9b52-254f512565c1", PatternType.Yearly }
		};

		private static readonly Dictionary<string, int> MonthGuids = new Dictionary<string, int>
		{
			{ "201bb82f-0d3b-4b3e-8b7d-983830db65d2", 1 },
			{ "8051de95-0e9e-46cf-8675-e92a3bc62cd0", 2 },
			{ "5a21e1c2-c128-4a9d-81ff-14b4c5577f2f", 3 },
			{ "5ca0c99f-03a5-42f9-9838-0e2030b9a5b3", 4 },
			{ "74ddd3e1-7cf7-4d5a-935e-3349f5afc04a", 5 },
			{ "7d664a02-e656-49ab-a787-9b7aaeacaea4", 6 },
			{ "17bc93d7-4ca3-4efe-bd96-b8d6d264d583", 7 },
			{ "ea2aaabe-1a1e-4fcb-9e2f-0321a2fbed70", 8 },
			{ "6b538984-ea04-40ea-923d-6255c1c59694", 9 },
			{ "26229516-be96-4824-b6d5-86f281e00092", 10 },
			{ "9a4365ef-3727-4b95-aee9-aaaa294cb22b", 11 },
			{ "f7c3bcc9-fd84-4f5a-b903-2b7a8d1e752b", 12 },

		};

		/// <summary>
		/// Unknown GUIDs become WeekdayChoice.Day.
		/// </summary>
		public static WeekdayChoice ConvertGuidToWeekdayChoice(string value)
		{
			if (WeekdayChoiceGuids.ContainsKey(value))
				return WeekdayChoiceGuids[value];
			else
				return WeekdayChoice.Day;
		}
		/// <summary>
		/// Linear search over the values that returns the key of the first match, or null if there
		/// is none. Each value appears once in these tables, so the match is unique.
		/// </summary>
		public static string ConvertWeekdayChoiceToGuid(WeekdayChoice value)
		{
			if (WeekdayChoiceGuids.Any(x => x.Value == value))
				return WeekdayChoiceGuids.First(x => x.Value == value).Key;
			else
				return null;
		}
		/// <summary>
		/// Only the seven named days convert; WorkingDay, NonWorkingDay, Day and any other value
		/// throw ArgumentException.
		/// </summary>
		public static System.DayOfWeek ConvertWeekdayChoiceToDayOfWeek(WeekdayChoice value)
		{
			switch (value)
			{
				case WeekdayChoice.Monday:
					return System.DayOfWeek.Monday;
				case WeekdayChoice.Tuesday:
					return System.DayOfWeek.Tuesday;
				case WeekdayChoice.Wednesday:
					return System.DayOfWeek.Wednesday;
				case WeekdayChoice.Thursday:
					return System.DayOfWeek.Thursday;
				case WeekdayChoice.Friday:
					return System.DayOfWeek.Friday;
				case WeekdayChoice.Saturday:
					return System.DayOfWeek.Saturday;
				case WeekdayChoice.Sunday:
					return System.DayOfWeek.Sunday;
				default:
					throw new ArgumentException(string.Format("{0} cannot be converter to DayOfWeek", value));
			}
		}

		/// <summary>
		/// Unknown GUIDs become DayChoice.None, which CreateRecurrence reads as using the numeric
		/// day.
		/// </summary>
		public static DayChoice ConvertGuidToDayChoice(string value)
		{
			if (DayChoiceGuids.ContainsKey(value))
				return DayChoiceGuids[value];
			else
				return DayChoice.None;
		}
		public static string ConverDayChoiceToGuid(DayChoice value)
		{
			if (DayChoiceGuids.Any(x => x.Value == value))
				return DayChoiceGuids.First(x => x.Value == value).Key;
			else
				return null;
		}
		/// <summary>
		/// First through Fourth map to 1–4, Last to -1, and None or anything else to 0.
		/// </summary>
		public static int ConverDayChoiceToSetPosition(DayChoice value)
		{
			switch (value)
			{
				case DayChoice.First:
					return 1;
				case DayChoice.Second:
					return 2;
				case DayChoice.Third:
					return 3;
				case DayChoice.Fourth:
					return 4;
				case DayChoice.Last:
					return -1;
				default:
					return 0;
			}
		}
		/// <summary>
		/// Unknown GUIDs become Daily, so CreateRecurrence always lands in one of its four cases.
		/// </summary>
		public static PatternType ConvertGuidToPatternType(string value)
		{
			if (PatternTypeGuids.ContainsKey(value))
				return PatternTypeGuids[value];
			else
				return PatternType.Daily;
		}
		public static string ConverPatternTypeToGuid(PatternType value)
		{
			if (PatternTypeGuids.Any(x => x.Value == value))
				return PatternTypeGuids.First(x => x.Value == value).Key;
			else
				return null;
		}


		/// <summary>
		/// Unknown GUIDs become month 1; ConverMonthToGuid returns null outside 1–12.
		/// </summary>
		public static int ConvertGuidToMonth(string value)
		{
			if (MonthGuids.ContainsKey(value))
				return MonthGuids[value];
			else
				return 1;
		}
		public static string ConverMonthToGuid(int value)
		{
			if (MonthGuids.Any(x => x.Value == value))
				return MonthGuids.First(x => x.Value == value).Key;
			else
				return null;
		}

		#endregion


		/// <summary>
		/// Takes a field reader keyed by the canonical "Recurrence_" names.
		/// </summary>
		private static Recurrence CreateRecurrence(Func<string, Object> x, OblaTec.BW2Browser.Portal portal)
		{
			// Dates and times come from separate fields: the start date keeps only .Date and the
			// start time only .TimeOfDay. A time field holding any day at 09:30 contributes just
			// 09:30.
			DateTime dateStart = Convert.ToDateTime(x("Recurrence_DateStart")).Date;
			TimeSpan timeStart = Convert.ToDateTime(x("Recurrence_TimeStart")).TimeOfDay;
			DateTime dateEnd = Convert.ToDateTime(x("Recurrence_DateEnd")).Date;
			TimeSpan timeEnd = Convert.ToDateTime(x("Recurrence_TimeEnd")).TimeOfDay;

			bool noEndDate = Convert.ToBoolean(x("Recurrence_NoEndDate"));
			int endAfter = Convert.ToInt32(x("Recurrence_EndAfter"));

			PatternType patternType = ConvertGuidToPatternType(portal.GetItemGUIDbyID(Convert.ToInt64(x("Recurrence_Pattern_Dimension_ID"))));
			int interval = Convert.ToInt32(x("Recurrence_Interval"));
			// Convert.ToByte throws for a stored pattern below 0 or above 255.
			byte weekDayPattern = Convert.ToByte(x("Recurrence_WeekDayPattern"));
			int day = Convert.ToInt32(x("Recurrence_Day"));
			int month = ConvertGuidToMonth(portal.GetItemGUIDbyID(Convert.ToInt64(x("Recurrence_Month_Dimension_ID"))));
			DayChoice dayChoice = ConvertGuidToDayChoice(portal.GetItemGUIDbyID(Convert.ToInt64(x("Recurrence_Day_Dimension_ID"))));
			WeekdayChoice weekdayChoice = ConvertGuidToWeekdayChoice(portal.GetItemGUIDbyID(Convert.ToInt64(x("Recurrence_WeekDay_Dimension_ID"))));

			Recurrence myRecurrence = null;

			// Every branch uses the same end-condition precedence. NoEndDate wins; otherwise
			// EndAfter 0 means running until DateEnd, and any other EndAfter selects the count
			// constructor. Example: NoEndDate false and EndAfter 5 passes 5 as the count and
			// ignores DateEnd.
			switch (patternType)
			{
				case PatternType.Daily:
					if (noEndDate)
						myRecurrence = new DailyRecurrence(dateStart, interval, timeStart, timeEnd);
					else
					{
						if (endAfter == 0)
							myRecurrence = new DailyRecurrence(dateStart, dateEnd, interval, timeStart, timeEnd);
						else
							myRecurrence = new DailyRecurrence(dateStart, interval, timeStart, timeEnd, endAfter);
					}
					break;
				case PatternType.Weekly:
					DayOfWeekCollection weekDays = new DayOfWeekCollection(weekDayPattern);
					if (noEndDate)
						myRecurrence = new WeeklyRecurrence(dateStart, interval, timeStart, timeEnd, weekDays);
					else
					{
						if (endAfter == 0)
							myRecurrence = new WeeklyRecurrence(dateStart, dateEnd, interval, timeStart, timeEnd, weekDays);
						else
							myRecurrence = new WeeklyRecurrence(dateStart, interval, timeStart, timeEnd, endAfter, weekDays);
					}
					break;
				case PatternType.Monthly:
					// With no ordinal day choice, the numeric Day is used; otherwise the ordinal
					// and weekday choice are used together, such as Second plus Tuesday.
					if (dayChoice == DayChoice.None)
					{
						if (noEndDate)
							myRecurrence = new MonthlyRecurrence(dateStart, interval, timeStart, timeEnd, day);
						else
						{
							if (endAfter == 0)
								myRecurrence = new MonthlyRecurrence(dateStart, dateEnd, interval, timeStart, timeEnd, day);
							else
								myRecurrence = new MonthlyRecurrence(dateStart, interval, timeStart, timeEnd, endAfter, day);
						}
					}
					else
					{
						if (noEndDate)
							myRecurrence = new RelativeMonthlyRecurrence(dateStart, interval, timeStart, timeEnd, dayChoice, weekdayChoice);
						else
						{
							if (endAfter == 0)
								myRecurrence = new RelativeMonthlyRecurrence(dateStart, dateEnd, interval, timeStart, timeEnd, dayChoice, weekdayChoice);
							else
								myRecurrence = new RelativeMonthlyRecurrence(dateStart, interval, timeStart, timeEnd, endAfter, dayChoice, weekdayChoice);
						}
					}
					break;
				case PatternType.Yearly:
					// Same split as Monthly, with the month from the month dimension added.
					if (dayChoice == DayChoice.None)
					{
						if (noEndDate)
							myRecurrence = new YearlyRecurrence(dateStart, interval, timeStart, timeEnd, day, month);
						else
						{
							if (endAfter == 0)
								myRecurrence = new YearlyRecurrence(dateStart, dateEnd, interval, timeStart, timeEnd, day, month);
							else
								myRecurrence = new YearlyRecurrence(dateStart, interval, timeStart, timeEnd, endAfter, day, month);
						}
					}
					else
					{
						if (noEndDate)
							myRecurrence = new RelativeYearlyRecurrence(dateStart, interval, timeStart, timeEnd, dayChoice, weekdayChoice, month);
						else
						{
							if (endAfter == 0)
								myRecurrence = new RelativeYearlyRecurrence(dateStart, dateEnd, interval, timeStart, timeEnd, dayChoice, weekdayChoice, month);
							else
								myRecurrence = new RelativeYearlyRecurrence(dateStart, interval, timeStart, timeEnd, endAfter, dayChoice, weekdayChoice, month);
						}
					}
					break;
			}
			// Never null here, since the pattern lookup only yields the four handled types.
			return myRecurrence;
		}
		public static Recurrence CreateRecurrence(OblaTec.BW2Browser.Tools.Table t, int RowIndex, OblaTec.BW2Browser.Portal portal)
		{
			// Reads the named columns of one row of t.
			return CreateRecurrence((String x) => t.GetValue(RowIndex, x),portal);
		}
		public static Recurrence CreateRecurrence(BusinessItem item)
		{
			// Reads item properties named exactly as the canonical fields, resolving dimension IDs
			// through the item's portal.
			return CreateRecurrence((String x) => item.Properties[x].Value, item.Portal);
		}
		public static Recurrence CreateRecurrence(BusinessItem item, System.Collections.Generic.IDictionary<String,String> mapProperties)
		{
			// mapProperties translates each canonical "Recurrence_" name to the item's own
			// property name, so every field read must have an entry.
			return CreateRecurrence((String x) => item.Properties[mapProperties[x]].Value, item.Portal);

		}
	}
}
