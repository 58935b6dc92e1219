/*
 * Converts recurrence patterns to and from JSON for Newtonsoft.Json. WriteJson writes the shared
 * schedule fields for every pattern, then adds only the fields of the concrete type. ReadJson
 * reads the shared fields first, then uses the stored class name to pick the pattern type. It also
 * picks the constructor by which end rule is present: an end date, else an occurrence count, else
 * an open-ended schedule. Times travel as "c"-format strings and are parsed back with
 * TimeSpan.Parse.
 */
using System;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Nortavex.Business.Recurrence
{
    /// <summary>
    /// Writes a <see cref="Recurrence"/> as one JSON object (its kind, the common fields and the
    /// fields of its pattern) and reads it back through the pattern's constructor, since the
    /// abstract base cannot be created by the serializer.
    /// </summary>
    public class RecurrencePatternJsonConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            // Matches Recurrence and every subclass, so properties declared as the abstract base
            // type go through this converter.
            return typeof(Recurrence).IsAssignableFrom(objectType);
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            var recurrence = (Recurrence)value;
            // Kind is the bare class name, which ReadJson compares with nameof, so renaming a
            // pattern class makes its stored JSON unreadable.
            var o = new JObject
            {
                ["Kind"] = recurrence.GetType().Name,
                ["StartDate"] = recurrence.StartDate,
                ["EndDate"] = recurrence.EndDate,
                ["NumberOfOccurrences"] = recurrence.NumberOfOccurrences,
                ["Interval"] = recurrence.Interval,
                ["StartTime"] = recurrence.StartTime.ToString("c"),
                ["EndTime"] = recurrence.EndTime.ToString("c"),
            };
            // DailyRecurrence matches no case here; its JSON holds only the common fields above.
            switch (recurrence)
            {
                case WeeklyRecurrence weekly:
                    // Days are stored as their DayOfWeek numbers, for example Sunday as 0 and
                    // Monday as 1.
                    o["DaysOfTheWeek"] = new JArray(weekly.DaysOfTheWeek.Select(x => (int)x));
                    break;
                case MonthlyRecurrence monthly:
                    o["Day"] = monthly.Day;
                    break;
                case RelativeMonthlyRecurrence relativeMonthly:
                    // Enums are written as integers, so reordering the members of DayChoice or
                    // WeekdayChoice changes the meaning of stored data.
                    o["DayChoice"] = (int)relativeMonthly.DayChoice;
                    o["WeekdayChoice"] = (int)relativeMonthly.WeekdayChoice;
                    break;
                case YearlyRecurrence yearly:
                    o["Day"] = yearly.Day;
                    o["Month"] = yearly.Month;
                    break;
                case RelativeYearlyRecurrence relativeYearly:
                    o["DayChoice"] = (int)relativeYearly.DayChoice;
                    o["WeekdayChoice"] = (int)relativeYearly.WeekdayChoice;
                    o["Month"] = relativeYearly.Month;
                    break;
            }
            o.WriteTo(writer);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // A JSON null becomes a null recurrence rather than an attempt to load an object.
            if (reader.TokenType == JsonToken.Null)
            {
                return null;
            }
            var o = JObject.Load(reader);
            // A missing Kind reads as null, matches no case and ends in the unknown-kind
            // exception.
            string kind = (string)o["Kind"];
            DateTime startDate = (DateTime)o["StartDate"];
            // EndDate and NumberOfOccurrences are read as nullable, so either may be absent or
            // null; Interval and the times have no such fallback.
            DateTime? endDate = (DateTime?)o["EndDate"];
            int? count = (int?)o["NumberOfOccurrences"];
            int interval = (int)o["Interval"];
            TimeSpan startTime = TimeSpan.Parse((string)o["StartTime"]);
            TimeSpan endTime = TimeSpan.Parse((string)o["EndTime"]);

            switch (kind)
            {
                case nameof(DailyRecurrence):
                    // With EndDate set the end-date constructor wins even if a count is also
                    // stored; with only NumberOfOccurrences = 5 the count constructor is used;
                    // with neither the schedule has no end.
                    return endDate.HasValue ? new DailyRecurrence(startDate, endDate.Value, interval, startTime, endTime)
                        : count.HasValue ? new DailyRecurrence(startDate, interval, startTime, endTime, count.Value)
                        : new DailyRecurrence(startDate, interval, startTime, endTime);
                case nameof(WeeklyRecurrence):
                    // Each stored integer is cast back to DayOfWeek, reversing the mapping used in
                    // WriteJson.
                    var days = new DayOfWeekCollection(o["DaysOfTheWeek"].Select(x => (DayOfWeek)(int)x));
                    return endDate.HasValue ? new WeeklyRecurrence(startDate, endDate.Value, interval, startTime, endTime, days)
                        : count.HasValue ? new WeeklyRecurrence(startDate, interval, startTime, endTime, count.Value, days)
                        : new WeeklyRecurrence(startDate, interval, startTime, endTime, days);
                case nameof(MonthlyRecurrence):
                    int day = (int)o["Day"];
                    return endDate.HasValue ? new MonthlyRecurrence(startDate, endDate.Value, interval, startTime, endTime, day)
                        : count.HasValue ? new MonthlyRecurrence(startDate, interval, startTime, endTime, count.Value, day)
                        : new MonthlyRecurrence(startDate, interval, startTime, endTime, day);
                case nameof(RelativeMonthlyRecurrence):
                    var dayChoice = (DayChoice)(int)o["DayChoice"];
                    var weekdayChoice = (WeekdayChoice)(int)o["WeekdayChoice"];
                    return endDate.HasValue ? new RelativeMonthlyRecurrence(startDate, endDate.Value, interval, startTime, endTime, dayChoice, weekdayChoice)
                        : count.HasValue ? new RelativeMonthlyRecurrence(startDate, interval, startTime, endTime, count.Value, dayChoice, weekdayChoice)
                        : new RelativeMonthlyRecurrence(startDate, interval, startTime, endTime, dayChoice, weekdayChoice);
                case nameof(YearlyRecurrence):
                    // Yearly patterns reuse the "Day" key that monthly patterns write, and Kind
                    // keeps the two apart.
                    int yearDay = (int)o["Day"];
                    int month = (int)o["Month"];
                    return endDate.HasValue ? new YearlyRecurrence(startDate, endDate.Value, interval, startTime, endTime, yearDay, month)
                        : count.HasValue ? new YearlyRecurrence(startDate, interval, startTime, endTime, count.Value, yearDay, month)
                        : new YearlyRecurrence(startDate, interval, startTime, endTime, yearDay, month);
                case nameof(RelativeYearlyRecurrence):
                    var yearDayChoice = (DayChoice)(int)o["DayChoice"];
                    var yearWeekdayChoice = (WeekdayChoice)(int)o["WeekdayChoice"];
                    int yearMonth = (int)o["Month"];
                    return endDate.HasValue ? new RelativeYearlyRecurrence(startDate, endDate.Value, interval, startTime, endTime, yearDayChoice, yearWeekdayChoice, yearMonth)
                        : count.HasValue ? new RelativeYearlyRecurrence(startDate, interval, startTime, endTime, count.Value, yearDayChoice, yearWeekdayChoice, yearMonth)
                        : new RelativeYearlyRecurrence(startDate, interval, startTime, endTime, yearDayChoice, yearWeekdayChoice, yearMonth);
                default:
                    // Reached for any name not listed above, including a subclass that WriteJson
                    // can write but this switch cannot rebuild.
                    throw new JsonSerializationException("Unknown recurrence kind: " + kind);
            }
        }
    }
}
